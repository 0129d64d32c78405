' Defines one broker connection: its settings, the account, order, position and route collections
' it keeps, and the trade, account and subscription operations run against it. Orders are
' described by a single TypePlaceOrderDetails value. Most operations that can fail return a
' Boolean and pass an error text back through a ByRef sError argument. Listeners subscribe through
' Advise methods that hand back a string handle, and that handle is what the matching Unadvise
' method takes. Quote subscriptions are instead keyed by symbol, quote service and listener. As an
' IDisposable, a client should be disposed after use.
Imports System.Runtime.InteropServices
Imports OT.Interface

<System.Runtime.InteropServices.Guid("05CF719D-0C99-46D2-8494-D122AD16E17C")> _
Public Interface IBrokerClient
    Inherits IDisposable

#Region " Interactive Broker Item Structures "
    ''' <summary>
    ''' Carries every order field in one value, so PlaceOrder and ReplaceOrder share one shape.
    ''' Fields a given order does not set keep their zero or Nothing defaults.
    ''' </summary>
    <Guid("61B3E0F3-8BBC-49A1-B08B-40251E11058E")> _
    Structure TypePlaceOrderDetails
        Dim sSymbol As String
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim nOrderAction As IOrder.enuOrderAction
        Dim nOrderType As IOrder.enuOrderType
        Dim nOrderTIF As IOrder.enuTimeInForce
        Dim sOrderRoute As String
        Dim fQuantity As Single
        Dim nShowQuantity As Integer
        Dim dStopPrice As Double
        Dim dLimitPrice As Double
        Dim dDiscPrice As Double
        Dim dUpperThresh As Double
        Dim dLowerThresh As Double
        Dim dTrailOffset As Double
        Dim bTimeTrigger As Boolean
        Dim bAllorNone As Boolean
        Dim dTriggerTime As Date
        Dim sAccountName As String
        Dim bStopLoss As Boolean
    End Structure
#End Region

    ReadOnly Property Name() As String
    ReadOnly Property Broker() As String
    ReadOnly Property PaperBased() As Boolean
    ReadOnly Property Connected() As Boolean
    ReadOnly Property DefaultAccount() As IAccount
    ReadOnly Property DefaultRoute() As IRoute
    ReadOnly Property AccountCollection() As IAccountCollection
    ReadOnly Property OpenOrderCollection() As IOrderCollection
    ReadOnly Property HistOrderCollection() As IOrderHistoryList
    ReadOnly Property OpenPositionCollection() As IPositionCollection
    ReadOnly Property HistPositionCollection() As IPositionHistoryList
    ReadOnly Property RouteCollection() As IRouteCollection
    ReadOnly Property TradePlanManager() As ITradePlanManager
    ''' <summary>
    ''' Most of the settings from here to ForexContributor mirror arguments of Connect, and through
    ''' this interface they can only be read.
    ''' </summary>
    ReadOnly Property Country() As String
    ReadOnly Property UserID() As String
    ReadOnly Property Password() As String
    ReadOnly Property Timeout() As Integer
    ReadOnly Property Host() As String
    ReadOnly Property Port() As Integer
    ReadOnly Property ClientID() As Integer
    ReadOnly Property UsesSeperateHost() As Boolean
    ReadOnly Property UsesForexTranslation() As Boolean
    ReadOnly Property MaxLeverage() As Single
    ReadOnly Property ForexSpotCode() As String
    ReadOnly Property ForexContributor() As String
    ''' <summary>
    ''' sError is ByRef so the implementation can hand back a message alongside the Boolean result.
    ''' </summary>
    Function Connect(ByVal sUserID As String, ByVal sPassword As String, _
    ByVal sBrokerName As String, ByVal sHost As String, ByVal nPort As Integer, _
    ByVal nClientID As Integer, ByVal nTimeout As Integer, _
    ByVal fMaxLeverage As Single, ByVal sForexSpotCode As String, ByVal sForexContributor As String, _
    ByRef sError As String) As Boolean
    Function Disconnect() As Boolean
    Sub ShowAccountInfo()
    Sub ShowPositionInfo()
    Sub ShowOrderInfo()
    Function EditSettings() As Boolean
    Function OrderSupport(ByVal nSymbolType As enuSymbolType) As IOrderSupport

#Region " Trade Methods "
    ''' <summary>
    ''' Unlike the other trade methods, this hands back an order token by reference rather than an
    ''' error string.
    ''' </summary>
    Function PlaceOrder(ByVal tOrderDetails As TypePlaceOrderDetails, ByRef sOrderToken As String) As Boolean
    Function ReplaceOrder(ByVal sOrderNumber As String, ByVal tOrderDetails As TypePlaceOrderDetails, ByRef sError As String) As Boolean
    Function CancelOrder(ByVal sOrderNumber As String, ByRef sError As String) As Boolean
    ''' <summary>
    ''' CancelAllOrders narrows by account and symbol, and CancelAllOrdersInAccount by account
    ''' alone. The close methods below widen the same way: one position, one account, then all long,
    ''' all short or all positions.
    ''' </summary>
    Function CancelAllOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
    ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
    ByRef sError As String) As Boolean
    Function CancelAllOrdersInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean
    ''' <summary>
    ''' Among the close methods, only ClosePosition takes a per-call flag, bConfirmValues.
    ''' </summary>
    Function ClosePosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
    ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bConfirmValues As Boolean, ByRef sError As String) As Boolean
    Function CloseAllPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function CloseLongPositions(ByRef sError As String) As Boolean
    Function CloseShortPositions(ByRef sError As String) As Boolean
    Function CloseAllPositions(ByRef sError As String) As Boolean
#End Region
#Region " Account Methods "
    ''' <summary>
    ''' Commission settings arrive as the IAccount structure passed ByRef, so the caller supplies a
    ''' variable of that type.
    ''' </summary>
    Function AddAccount(ByVal sAccountName As String, ByVal sAccountNumber As String, _
    ByVal dCash As Double, ByRef tCommissions As IAccount.TypeAccountCommission, ByVal dMargin As Double, _
    ByVal bDefaultAccount As Boolean, ByRef sError As String) As Boolean
    Function ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function SetDefaultAccount(ByVal sAccountName As String) As Boolean
    Function DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function DeleteAllAccounts(ByRef sError As String) As Boolean
#End Region
    Sub CloseManagers()
    Sub AdviseBrokerEvents(ByVal oNotify As IBrokerEventsNotify, ByRef sHandle As String)
    Sub UnadviseBrokerEvents(ByVal sHandle As String)
    Sub AdviseAccountEvents(ByVal oNotify As IAccountEventsNotify, ByRef sHandle As String)
    Sub UnadviseAccountEvents(ByVal sHandle As String)
    Sub AdviseOrderEvents(ByVal oNotify As IOrderEventsNotify, ByRef sHandle As String)
    Sub UnadviseOrderEvents(ByVal sHandle As String)
    Sub AdviseOrderNotificationEvents(ByVal oNotify As IOrderNotificationEventsNotify, ByRef sHandle As String)
    Sub UnadviseOrderNotificationEvents(ByVal sHandle As String)
    Sub AdvisePositionEvents(ByVal oNotify As IPositionEventsNotify, ByRef sHandle As String)
    Sub UnadvisePositionEvents(ByVal sHandle As String)
    ''' <summary>
    ''' Quote subscriptions carry no handle, so UnadviseQuotes must be given the same symbol,
    ''' country, exchange, type, service and listener. UnadviseAllQuotes takes only the listener.
    ''' </summary>
    Sub AdviseQuotes(ByVal sSymbol As String, ByVal sCountry As String, _
    ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
    ByVal nQuoteService As IQuoteManager.enuQuoteService, ByVal oNotify As IQuoteEventsNotify)
    Sub UnadviseQuotes(ByVal sSymbol As String, ByVal sCountry As String, _
    ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
    ByVal nQuoteService As IQuoteManager.enuQuoteService, ByVal oNotify As IQuoteEventsNotify)
    Sub UnadviseAllQuotes(ByVal oQuoteNotify As IQuoteEventsNotify)
    Sub ImportPortfolio(ByVal sDBPath As String)
    Sub ShowNotifications()
    Function SupportedMode(ByVal nMode As enuMode) As Boolean
    Sub AddOpenNotification(ByVal oNotification As IOrderNotification)
    ''' <summary>
    ''' As throughout this interface, a symbol is identified by four values together: symbol,
    ''' country, exchange and symbol type.
    ''' </summary>
    Sub ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Function ValidateTradePlan(ByVal oTradePlan As ITradePlan, ByRef sError As String) As Boolean


    Sub ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Sub ProcessEntirePortfolio(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Function SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean
End Interface
