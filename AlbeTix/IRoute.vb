' Declares one order route's capabilities. It has a set of Boolean Allow flags and three functions
' that test an order type, a time in force or a volume type against the route, plus a Name and a
' default-route flag.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.Guid("32BB4A16-3A52-484C-B88B-330130A9498E")> _
Public Interface IRoute
    Function IsAllowableOrderType(ByVal nOrderType As IOrder.enuOrderType) As Boolean
    Function IsAllowableTIF(ByVal nTimeInForce As IOrder.enuTimeInForce) As Boolean
    Function IsAllowableVolumeType(ByVal nVolumeType As IOrder.enuVolumeType) As Boolean

    Property AllowConditional() As Boolean
    Property AllowDay() As Boolean
    Property AllowDayNB() As Boolean
    Property AllowDayPlus() As Boolean
    Property AllowDisc() As Boolean
    Property AllowDiscReserve() As Boolean
    Property AllowGTC() As Boolean
    Property AllowIOC() As Boolean
    Property AllowLOC() As Boolean
    Property AllowLOO() As Boolean
    Property AllowMarket() As Boolean
    Property AllowMOC() As Boolean
    Property AllowMOO() As Boolean
    Property AllowOptionsFutures() As Boolean
    Property AllowPref() As Boolean
    Property AllowReplace() As Boolean
    Property AllowReserve() As Boolean
    Property AllowStop() As Boolean
    Property AllowStopLimit() As Boolean
    Property AllowTimeTriggered() As Boolean
    Property AllowTrailingStop() As Boolean
    Property AllowTTO() As Boolean

    ''' <summary>
    ''' Boolean here, while IOrderSupport.DefaultRoute is a String; the two cannot be assigned to
    ''' each other under Option Strict.
    ''' </summary>
    Property DefaultRoute() As Boolean
    Property Name() As String

End Interface
