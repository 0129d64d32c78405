Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' STAND-IN (stubs/Brokers) for the outside brokers' connectors (MB Trading, Interactive Brokers): no broker server
''' can be reached from here, so a connector keeps its settings, never connects (Connect returns False with the reason)
''' and every order or account request answers False with "not connected". The program creates them only behind
''' AuthorizedBrokerage, which stays off.
''' </summary>
Public MustInherit Class CBrokerStandIn
    Implements IBrokerClient

    Private ReadOnly msName As String
    Private ReadOnly msBroker As String
    Private msUserID As String = ""
    Private msPassword As String = ""
    Private msHost As String = ""
    Private mnPort As Integer
    Private mnClientID As Integer
    Private mnTimeout As Integer
    Private mfMaxLeverage As Single
    Private msForexSpotCode As String = ""
    Private msForexContributor As String = ""

    Protected Sub New(ByVal sBroker As String)
        msName = sBroker
        msBroker = sBroker
    End Sub

    Private Function NotConnectedMessage() As String
        Return msBroker & " is not connected: its trading server cannot be reached from this machine."
    End Function

    Public ReadOnly Property Name() As String Implements IBrokerClient.Name
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property Broker() As String Implements IBrokerClient.Broker
        Get
            Return msBroker
        End Get
    End Property

    Public ReadOnly Property PaperBased() As Boolean Implements IBrokerClient.PaperBased
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean Implements IBrokerClient.Connected
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DefaultAccount() As IAccount Implements IBrokerClient.DefaultAccount
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DefaultRoute() As IRoute Implements IBrokerClient.DefaultRoute
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property AccountCollection() As IAccountCollection Implements IBrokerClient.AccountCollection
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property OpenOrderCollection() As IOrderCollection Implements IBrokerClient.OpenOrderCollection
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HistOrderCollection() As IOrderHistoryList Implements IBrokerClient.HistOrderCollection
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property OpenPositionCollection() As IPositionCollection Implements IBrokerClient.OpenPositionCollection
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HistPositionCollection() As IPositionHistoryList Implements IBrokerClient.HistPositionCollection
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property RouteCollection() As IRouteCollection Implements IBrokerClient.RouteCollection
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TradePlanManager() As ITradePlanManager Implements IBrokerClient.TradePlanManager
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Country() As String Implements IBrokerClient.Country
        Get
            Return "US"
        End Get
    End Property

    Public ReadOnly Property UserID() As String Implements IBrokerClient.UserID
        Get
            Return msUserID
        End Get
    End Property

    Public ReadOnly Property Password() As String Implements IBrokerClient.Password
        Get
            Return msPassword
        End Get
    End Property

    Public ReadOnly Property Timeout() As Integer Implements IBrokerClient.Timeout
        Get
            Return mnTimeout
        End Get
    End Property

    Public ReadOnly Property Host() As String Implements IBrokerClient.Host
        Get
            Return msHost
        End Get
    End Property

    Public ReadOnly Property Port() As Integer Implements IBrokerClient.Port
        Get
            Return mnPort
        End Get
    End Property

    Public ReadOnly Property ClientID() As Integer Implements IBrokerClient.ClientID
        Get
            Return mnClientID
        End Get
    End Property

    Public ReadOnly Property UsesSeperateHost() As Boolean Implements IBrokerClient.UsesSeperateHost
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property UsesForexTranslation() As Boolean Implements IBrokerClient.UsesForexTranslation
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property MaxLeverage() As Single Implements IBrokerClient.MaxLeverage
        Get
            Return mfMaxLeverage
        End Get
    End Property

    Public ReadOnly Property ForexSpotCode() As String Implements IBrokerClient.ForexSpotCode
        Get
            Return msForexSpotCode
        End Get
    End Property

    Public ReadOnly Property ForexContributor() As String Implements IBrokerClient.ForexContributor
        Get
            Return msForexContributor
        End Get
    End Property

    Public Function Connect(ByVal sUserID As String, ByVal sPassword As String, ByVal sBrokerName As String, ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, ByVal sForexSpotCode As String, ByVal sForexContributor As String, ByRef sError As String) As Boolean Implements IBrokerClient.Connect
        msUserID = sUserID : msPassword = sPassword : msHost = sHost : mnPort = nPort : mnClientID = nClientID
        mnTimeout = nTimeout : mfMaxLeverage = fMaxLeverage : msForexSpotCode = sForexSpotCode : msForexContributor = sForexContributor
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function Disconnect() As Boolean Implements IBrokerClient.Disconnect
        Return False
    End Function

    Public Sub ShowAccountInfo() Implements IBrokerClient.ShowAccountInfo
    End Sub

    Public Sub ShowPositionInfo() Implements IBrokerClient.ShowPositionInfo
    End Sub

    Public Sub ShowOrderInfo() Implements IBrokerClient.ShowOrderInfo
    End Sub

    Public Function EditSettings() As Boolean Implements IBrokerClient.EditSettings
        Return False
    End Function

    Public Function OrderSupport(ByVal nSymbolType As enuSymbolType) As IOrderSupport Implements IBrokerClient.OrderSupport
        Return Nothing
    End Function

    Public Function PlaceOrder(ByVal tOrderDetails As IBrokerClient.TypePlaceOrderDetails, ByRef sOrderToken As String) As Boolean Implements IBrokerClient.PlaceOrder
        sOrderToken = ""
        Return False
    End Function

    Public Function ReplaceOrder(ByVal sOrderNumber As String, ByVal tOrderDetails As IBrokerClient.TypePlaceOrderDetails, ByRef sError As String) As Boolean Implements IBrokerClient.ReplaceOrder
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function CancelOrder(ByVal sOrderNumber As String, ByRef sError As String) As Boolean Implements IBrokerClient.CancelOrder
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function CancelAllOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean Implements IBrokerClient.CancelAllOrders
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function CancelAllOrdersInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.CancelAllOrdersInAccount
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function ClosePosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bConfirmValues As Boolean, ByRef sError As String) As Boolean Implements IBrokerClient.ClosePosition
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function CloseAllPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.CloseAllPositionsInAccount
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function CloseLongPositions(ByRef sError As String) As Boolean Implements IBrokerClient.CloseLongPositions
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function CloseShortPositions(ByRef sError As String) As Boolean Implements IBrokerClient.CloseShortPositions
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function CloseAllPositions(ByRef sError As String) As Boolean Implements IBrokerClient.CloseAllPositions
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function AddAccount(ByVal sAccountName As String, ByVal sAccountNumber As String, ByVal dCash As Double, ByRef tCommissions As IAccount.TypeAccountCommission, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, ByRef sError As String) As Boolean Implements IBrokerClient.AddAccount
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.ResetAccount
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function SetDefaultAccount(ByVal sAccountName As String) As Boolean Implements IBrokerClient.SetDefaultAccount
        Return False
    End Function

    Public Function DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.DeleteAccount
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Function DeleteAllAccounts(ByRef sError As String) As Boolean Implements IBrokerClient.DeleteAllAccounts
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Sub CloseManagers() Implements IBrokerClient.CloseManagers
    End Sub

    Public Sub AdviseBrokerEvents(ByVal oNotify As IBrokerEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseBrokerEvents
        sHandle = ""
    End Sub

    Public Sub UnadviseBrokerEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseBrokerEvents
    End Sub

    Public Sub AdviseAccountEvents(ByVal oNotify As IAccountEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseAccountEvents
        sHandle = ""
    End Sub

    Public Sub UnadviseAccountEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseAccountEvents
    End Sub

    Public Sub AdviseOrderEvents(ByVal oNotify As IOrderEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseOrderEvents
        sHandle = ""
    End Sub

    Public Sub UnadviseOrderEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseOrderEvents
    End Sub

    Public Sub AdviseOrderNotificationEvents(ByVal oNotify As IOrderNotificationEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseOrderNotificationEvents
        sHandle = ""
    End Sub

    Public Sub UnadviseOrderNotificationEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseOrderNotificationEvents
    End Sub

    Public Sub AdvisePositionEvents(ByVal oNotify As IPositionEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdvisePositionEvents
        sHandle = ""
    End Sub

    Public Sub UnadvisePositionEvents(ByVal sHandle As String) Implements IBrokerClient.UnadvisePositionEvents
    End Sub

    Public Sub AdviseQuotes(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nQuoteService As IQuoteManager.enuQuoteService, ByVal oNotify As IQuoteEventsNotify) Implements IBrokerClient.AdviseQuotes
    End Sub

    Public Sub UnadviseQuotes(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nQuoteService As IQuoteManager.enuQuoteService, ByVal oNotify As IQuoteEventsNotify) Implements IBrokerClient.UnadviseQuotes
    End Sub

    Public Sub UnadviseAllQuotes(ByVal oQuoteNotify As IQuoteEventsNotify) Implements IBrokerClient.UnadviseAllQuotes
    End Sub

    Public Sub ImportPortfolio(ByVal sDBPath As String) Implements IBrokerClient.ImportPortfolio
    End Sub

    Public Sub ShowNotifications() Implements IBrokerClient.ShowNotifications
    End Sub

    Public Function SupportedMode(ByVal nMode As enuMode) As Boolean Implements IBrokerClient.SupportedMode
        Return False
    End Function

    Public Sub AddOpenNotification(ByVal oNotification As IOrderNotification) Implements IBrokerClient.AddOpenNotification
    End Sub

    Public Sub ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IBrokerClient.ClearOpenNotifications
    End Sub

    Public Function ValidateTradePlan(ByVal oTradePlan As ITradePlan, ByRef sError As String) As Boolean Implements IBrokerClient.ValidateTradePlan
        sError = NotConnectedMessage()
        Return False
    End Function

    Public Sub ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IBrokerClient.ProcessSymbolPortfolio
    End Sub

    Public Sub ProcessEntirePortfolio(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IBrokerClient.ProcessEntirePortfolio
    End Sub

    Public Function SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean Implements IBrokerClient.SafeToClosePosition
        sError = NotConnectedMessage()
        Return False
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
