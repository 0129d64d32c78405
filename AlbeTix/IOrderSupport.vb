' Declares what a trading back end can handle, in two parts: account figures keyed by account
' name, and the capabilities of each order type. The order type capabilities are its allowed
' actions, routes and time-in-force values, and whether time triggers are allowed. Entries are
' registered with the Add methods and withdrawn with the Remove methods. They can be read by name
' or by an integer index, with NumSupportedAccounts and NumSupportedOrderTypes as the counterparts
' of the index-based getters. Array results are handed back by reassigning ByRef parameters.
Option Strict On
Option Explicit On

''' <summary>
''' The fixed GUID gives the interface a stable COM identity, so COM clients built against it keep
''' binding only while it stays the same.
''' </summary>
<System.Runtime.InteropServices.Guid("81AC3B1B-6E6B-4387-8CF7-0CD5A8AF048B")> _
Public Interface IOrderSupport
    Sub AddAccountSupport(ByVal sAccountName As String, _
            ByVal dMargin As Double, _
            ByVal dCurrentEquity As Double, _
            ByVal dCurrentBuyingPower As Double, _
            ByVal dStartingBalance As Double, _
            ByVal dAllocated As Double)

    Sub RemoveAccountSupport(ByVal sAccountName As String)
    Function GetAccountName(ByVal nIndex As Integer) As String
    ''' <summary>
    ''' The array variable is passed ByRef so the implementer can assign a new array to it, and any
    ''' array the caller passed in may be replaced.
    ''' </summary>
    Function GetAccountNames(ByRef asAccountNames() As String) As Integer

    Sub GetAccountSupport(ByVal sAccountName As String, _
            ByRef dMargin As Double, _
            ByRef dCurrentEquity As Double, _
            ByRef dCurrentBuyingPower As Double, _
            ByRef dStartingBalance As Double, _
            ByRef dAllocated As Double)

    ''' <summary>
    ''' Index-based twin of GetAccountSupport that returns no account name; call GetAccountName with
    ''' the same index to know which account the figures belong to.
    ''' </summary>
    Sub GetAccountSupportByIndex(ByVal nIndex As Integer, _
            ByRef dMargin As Double, _
            ByRef dCurrentEquity As Double, _
            ByRef dCurrentBuyingPower As Double, _
            ByRef dStartingBalance As Double, _
            ByRef dAllocated As Double)

    Function IsAccountSupported(ByVal sAccountName As String) As Boolean

    ''' <summary>
    ''' The order type given here is the same key that the per-type query functions below take as
    ''' their first argument.
    ''' </summary>
    Sub AddOrderTypeSupport(ByVal nOrderType As IOrder.enuOrderType, _
            ByVal anOrderActions() As IOrder.enuOrderAction, _
            ByVal asOrderRoutes() As String, _
            ByVal anOrderTIFs() As IOrder.enuTimeInForce, _
            ByVal bAllowTimeTrigger As Boolean)

    Sub RemoveOrderTypeSupport(ByVal nOrderType As IOrder.enuOrderType)
    Function IsOrderTypeSupported(ByVal nOrderType As IOrder.enuOrderType) As Boolean
    Function IsOrderActionSupported(ByVal nOrderType As IOrder.enuOrderType, ByVal nOrderAction As IOrder.enuOrderAction) As Boolean
    Function IsOrderRouteSupported(ByVal nOrderType As IOrder.enuOrderType, ByVal sOrderRoute As String) As Boolean
    Function IsOrderTIFSupported(ByVal nOrderType As IOrder.enuOrderType, ByVal nOrderTIF As IOrder.enuTimeInForce) As Boolean
    Function IsTimeTriggerSupported(ByVal nOrderType As IOrder.enuOrderType) As Boolean
    Function GetOrderType(ByVal nIndex As Integer) As IOrder.enuOrderType
    Function GetOrderTypes(ByRef anOrderTypes() As IOrder.enuOrderType) As Integer

    Sub GetOrderTypeSupport(ByVal nOrderType As IOrder.enuOrderType, _
            ByRef anOrderActions() As IOrder.enuOrderAction, _
            ByRef asOrderRoutes() As String, _
            ByRef anOrderTIFs() As IOrder.enuTimeInForce, _
            ByRef bAllowTimeTrigger As Boolean)

    Sub GetOrderTypeSupportByIndex(ByVal nIndex As Integer, _
            ByRef anOrderActions() As IOrder.enuOrderAction, _
            ByRef asOrderRoutes() As String, _
            ByRef anOrderTIFs() As IOrder.enuTimeInForce, _
            ByRef bAllowTimeTrigger As Boolean)

    ReadOnly Property NumSupportedAccounts() As Integer
    ReadOnly Property NumSupportedOrderTypes() As Integer

    ''' <summary>
    ''' These four settings belong to the whole object rather than to one account or one order type.
    ''' </summary>
    Property DefaultRoute() As String
    Property PaperBased() As Boolean
    Property AllorNone() As Boolean
    Property MaxLeverage() As Single

End Interface
