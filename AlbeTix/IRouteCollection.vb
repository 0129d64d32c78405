' Declares a set of IRoute objects keyed by route name, with add, remove, clear and lookup by
' name, plus a read-only DefaultRoute and array and count views.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.Guid("6742BF54-45B2-4B25-BF79-E7958CFDCA75")> _
Public Interface IRouteCollection

    Sub ClearRoutes()
    Sub RemoveRoute(ByVal sRouteName As String)
    Function ContainsRoute(ByVal sRouteName As String) As Boolean
    ''' <summary>
    ''' The key is passed apart from the route, so it is not tied to oRoute.Name by this signature.
    ''' </summary>
    Sub AddRoute(ByVal sRouteName As String, ByVal oRoute As IRoute)

    Default Property Route(ByVal sRouteName As String) As IRoute
    ReadOnly Property DefaultRoute() As IRoute
    ReadOnly Property Routes() As IRoute()
    ReadOnly Property NumRoutes() As Integer

End Interface
