Option Explicit On

Imports AlbeTix
Imports dao
Imports OTBrokerageUtility2008
Imports OTBrokerageUI2008
Imports OTUtility2008

''' <summary>
''' The paper (simulated) broker: accounts, orders, positions and notifications kept in
''' Brokerage.otd under the client's name, and orders filled from the program's own prices (the
''' bars of the symbol's data, and its real-time ticks).
''' Fill rules, for the first bar after the bar an order was placed on (or a later tick):
''' market at the bar's open (or the tick); limit buy at the open when it is at or below the
''' limit, else at the limit when the low reaches it (sell mirrored); stop buy at the open when
''' it is at or above the stop, else at the stop when the high reaches it (sell mirrored); a
''' stop-limit becomes a limit once its stop is reached; on-close orders at the bar's close.
''' A day order not filled on its first bar is cancelled.
''' </summary>
Partial Public Class CPaperClient

    ''' <summary>
    ''' This name is used when the constructor gets no name. It then becomes the key for the
    ''' Brokerage tables and for every notification-manager call.
    ''' </summary>
    Private Const PAPER_BROKER As String = "Paper"

    ''' <summary>
    ''' msName keys every data object, every Advise/Notify call and the account delete query. Two
    ''' clients with the same name would therefore read and write the same rows.
    ''' </summary>
    Private msName As String
    Private mnMode As enuMode
    Private moAnalyzeManager As IAnalyzeManager
    Private moBrokerageDB As Database
    Private moAccountData As CAccountData
    Private moPositionData As CPositionData
    ''' <summary>
    ''' Made on first read of the TradePlanManager property, or forced in NotifyVote, and disposed
    ''' in Dispose.
    ''' </summary>
    Private moTradePlanManager As ITradePlanManager
    ''' <summary>
    ''' Executions kept for the user to confirm. The open set is loaded at start-up and grows
    ''' through AddOpenConfirmation; the historical set is only loaded.
    ''' </summary>
    Private mcolOpenConfirmations As IOrderCollection
    Private mcolHistConfirmations As IOrderCollection
    ''' <summary>
    ''' Cached on the first OrderSupport call and then returned for every symbol type.
    ''' </summary>
    Private moOrderSupport As IOrderSupport
    ''' <summary>
    ''' Makes Dispose run once. It also stops the TradePlanManager property from building a new
    ''' manager after teardown.
    ''' </summary>
    Private mbDisposed As Boolean
    ''' <summary>
    ''' Reflects only Connect and Disconnect; placing and filling orders do not read it.
    ''' </summary>
    Private mbConnected As Boolean
    ''' <summary>
    ''' Holds the single paper route that the constructor adds under COrderUtils.DefaultRoute.
    ''' </summary>
    Private moRoutes As New CRouteCollection

    ''' <summary>The notifications window is the order-notification manager of this client.</summary>
    Private WithEvents moOrderNotifyMgr As frmNotifyConfirm

    ''' <summary>
    ''' sName: the client's name in the Brokerage tables ("" for the main paper broker, which is
    ''' named Paper). nMode: the program mode the client serves (live, lab, game).
    ''' </summary>
    Public Sub New(ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oOTUtility As IOTUtility, _
                   ByVal oNotifyMgr As CNotificationManager, ByVal oBrokerageDB As Database, _
                   Optional ByVal sName As String = "", Optional ByVal nMode As enuMode = enuMode.LiveUpdateMode)
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moOTUtility = oOTUtility
        moNotifyManager = oNotifyMgr
        moBrokerageDB = oBrokerageDB
        ' Both Nothing and "" become PAPER_BROKER, so New(..., sName:="") yields msName "Paper".
        msName = If(sName Is Nothing OrElse sName.Length = 0, PAPER_BROKER, sName)
        mnMode = nMode

        ' The collections are created empty before any load. Without a database the client still
        ' runs, with empty in-memory state.
        mcolAccounts = New CAccountCollection
        mcolOpenOrders = New COrderCollection
        mcolHistOrders = New COrderHistoryList
        mcolOpenPositions = New CPositionCollection
        mcolHistPositions = New CPositionHistoryList
        mcolOpenNotifications = New COrderNotificationCollection
        mcolHistNotifications = New COrderNotificationCollection
        mcolOpenConfirmations = New COrderCollection
        mcolHistConfirmations = New COrderCollection
        moRoutes.AddRoute(COrderUtils.DefaultRoute, CRoute.PaperRoute())

        ' All four data objects get the same name and database. Dispose releases each of them.
        moAccountData = New CAccountData(msName, oBrokerageDB)
        moOrderData = New COrderData(msName, oBrokerageDB)
        moPositionData = New CPositionData(msName, oBrokerageDB)
        moNotificationData = New COrderNotificationData(msName, oBrokerageDB)

        ' Without a database the loads are skipped. The notification data object also does nothing
        ' on a Nothing database, and the other data objects are built the same way.
        If oBrokerageDB IsNot Nothing Then
            moAccountData.Load(mcolAccounts)
            moOrderData.LoadOpenOrders(mcolOpenOrders)
            moOrderData.LoadHistOrders(mcolHistOrders)
            moOrderData.LoadOpenConfirmations(mcolOpenConfirmations)
            moOrderData.LoadHistConfirmations(mcolHistConfirmations)
            moPositionData.LoadOpenPositions(mcolOpenPositions)
            moPositionData.LoadHistPositions(mcolHistPositions)
            ' The same data object fills both collections; the flag selects the open or the
            ' historical table.
            moNotificationData.Load(mcolOpenNotifications, False)
            moNotificationData.Load(mcolHistNotifications, True)
        End If

        ' Ticks of every symbol reach NotifyTrades; finished analyses (new bars) reach NotifyVote.
        If moDataManager IsNot Nothing Then moDataManager.AddNotifyTicks(Me)
        If moAnalyzeManager IsNot Nothing Then moAnalyzeManager.Notify(Me)
    End Sub

#Region " IBrokerClient properties "
    ''' <summary>
    ''' One property answers three interfaces. The tick feed, the analyze manager and broker users
    ''' therefore all see the same msName.
    ''' </summary>
    Private ReadOnly Property IBrokerClient_Name() As String Implements IBrokerClient.Name, IOTDataNotifyTicks.Name, INSAnalyzeNotify.Name
        Get
            Return msName
        End Get
    End Property
    ' Each paper client is a broker of its own: notifications are keyed by this name.
    Private ReadOnly Property Broker() As String Implements IBrokerClient.Broker
        Get
            Return msName
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_PaperBased() As Boolean Implements IBrokerClient.PaperBased
        Get
            Return True
        End Get
    End Property
    ''' <summary>Between Connect and Disconnect (the broker manager and the game/lab controls open the session).</summary>
    Private ReadOnly Property IBrokerClient_Connected() As Boolean Implements IBrokerClient.Connected
        Get
            Return mbConnected
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_DefaultAccount() As IAccount Implements IBrokerClient.DefaultAccount
        Get
            ' This can be Nothing when no account exists yet. OrderFromDetails then refuses orders
            ' that name no account.
            Return mcolAccounts.DefaultAccount
        End Get
    End Property
    ''' <summary>The paper broker's single route (COrderUtils.DefaultRoute).</summary>
    Private ReadOnly Property IBrokerClient_DefaultRoute() As IRoute Implements IBrokerClient.DefaultRoute
        Get
            Return moRoutes.DefaultRoute
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_AccountCollection() As IAccountCollection Implements IBrokerClient.AccountCollection
        Get
            Return mcolAccounts
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_OpenOrderCollection() As IOrderCollection Implements IBrokerClient.OpenOrderCollection
        Get
            Return mcolOpenOrders
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_HistOrderCollection() As IOrderHistoryList Implements IBrokerClient.HistOrderCollection
        Get
            Return mcolHistOrders
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_OpenPositionCollection() As IPositionCollection Implements IBrokerClient.OpenPositionCollection
        Get
            Return mcolOpenPositions
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_HistPositionCollection() As IPositionHistoryList Implements IBrokerClient.HistPositionCollection
        Get
            Return mcolHistPositions
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_RouteCollection() As IRouteCollection Implements IBrokerClient.RouteCollection
        Get
            Return moRoutes
        End Get
    End Property
    ''' <summary>The client's trade plan manager, made on first use.</summary>
    Private ReadOnly Property IBrokerClient_TradePlanManager() As ITradePlanManager Implements IBrokerClient.TradePlanManager
        Get
            ' The manager is built once and only before disposal. After Dispose the field stays
            ' Nothing, and so does the property.
            If moTradePlanManager Is Nothing AndAlso Not mbDisposed Then
                ' The manager gets this client together with the same data manager, analyze
                ' manager, utility and database that the client holds.
                moTradePlanManager = New OTTradePlanEngine2008.CTradePlanManager(Me, moDataManager, moAnalyzeManager, moOTUtility, moBrokerageDB)
            End If
            Return moTradePlanManager
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_Country() As String Implements IBrokerClient.Country
        Get
            Return ""
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_UserID() As String Implements IBrokerClient.UserID
        Get
            Return ""
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_Password() As String Implements IBrokerClient.Password
        Get
            Return ""
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_Timeout() As Integer Implements IBrokerClient.Timeout
        Get
            Return 0
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_Host() As String Implements IBrokerClient.Host
        Get
            Return ""
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_Port() As Integer Implements IBrokerClient.Port
        Get
            Return 0
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_ClientID() As Integer Implements IBrokerClient.ClientID
        Get
            Return 0
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_UsesSeperateHost() As Boolean Implements IBrokerClient.UsesSeperateHost
        Get
            Return False
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_UsesForexTranslation() As Boolean Implements IBrokerClient.UsesForexTranslation
        Get
            Return False
        End Get
    End Property
    ''' <summary>No leverage limit beyond each account's margin.</summary>
    Private ReadOnly Property IBrokerClient_MaxLeverage() As Single Implements IBrokerClient.MaxLeverage
        Get
            Return 0
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_ForexSpotCode() As String Implements IBrokerClient.ForexSpotCode
        Get
            Return ""
        End Get
    End Property
    Private ReadOnly Property IBrokerClient_ForexContributor() As String Implements IBrokerClient.ForexContributor
        Get
            Return ""
        End Get
    End Property
#End Region

#Region " Connection, windows, settings "
    Private Function Connect(ByVal sUserID As String, ByVal sPassword As String, ByVal sBrokerName As String, ByVal sHost As String, ByVal nPort As Integer, _
                             ByVal nClientID As Integer, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, ByVal sForexSpotCode As String, _
                             ByVal sForexContributor As String, ByRef sError As String) As Boolean Implements IBrokerClient.Connect
        ' Every argument is ignored and the call never fails; sError is left as the caller passed
        ' it.
        mbConnected = True
        ' Subscribers advised under msName hear the connect through the shared notification
        ' manager.
        If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyBrokerEvent(msName, "", CNotificationManager.enuBrokerEvent.enuConnect, True)
        Return True
    End Function

    Private Function Disconnect() As Boolean Implements IBrokerClient.Disconnect
        mbConnected = False
        If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyBrokerEvent(msName, "", CNotificationManager.enuBrokerEvent.enuDisconnect, True)
        Return True
    End Function

    ''' <summary>Opens (or brings forward) the broker manager window on its accounts, orders and positions.</summary>
    Private Sub ShowManager()
        ' A window the user closed is disposed, so IsDisposed leads to a fresh window being built
        ' and filled. A window that is still open is only brought forward.
        If moNSManager Is Nothing OrElse moNSManager.IsDisposed Then
            moNSManager = New frmBrokerManager
            ' The INI object is disposed in Finally, so it is released even if Initialize throws.
            Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
            Try
                moNSManager.Initialize(msName, oIni, False)
            Finally
                oIni.Dispose()
            End Try
            ' The new window is filled from the in-memory collections. Later changes reach it
            ' through the moNSManager checks in AddOpenOrder, UpdateAccount, AddPosition and the
            ' other update paths.
            For Each oAccount As IAccount In mcolAccounts.Accounts
                moNSManager.AddAccount(oAccount)
            Next
            moNSManager.AddOpenOrders(mcolOpenOrders)
            moNSManager.AddOpenPositions(mcolOpenPositions)
            ' Handlers are joined only when a window is created. Each window gets one set, and a
            ' reused window is not subscribed twice.
            JoinManagerEvents()
        End If
        moNSManager.Show()
        moNSManager.WindowState = FormWindowState.Normal
        moNSManager.BringToFront()
    End Sub

    ''' <summary>The broker manager window's requests go to this client's handlers.</summary>
    Private Sub JoinManagerEvents()
        ' Each window event goes to the handler of the same name. The account handlers in this
        ' file open dialogs owned by moNSManager, so they need the window to exist.
        AddHandler moNSManager.OnTransactionAdd, AddressOf moNSManager_OnTransactionAdd
        AddHandler moNSManager.OnTransactionEdit, AddressOf moNSManager_OnTransactionEdit
        AddHandler moNSManager.OnTransactionDelete, AddressOf moNSManager_OnTransactionDelete
        AddHandler moNSManager.OnPlaceOrder, AddressOf moNSManager_OnPlaceOrder
        AddHandler moNSManager.OnEditOrder, AddressOf moNSManager_OnEditOrder
        AddHandler moNSManager.OnCancelOrder, AddressOf moNSManager_OnCancelOrder
        AddHandler moNSManager.OnDeleteOrder, AddressOf moNSManager_OnDeleteOrder
        AddHandler moNSManager.OnCancelAllOrdersByAcct, AddressOf moNSManager_OnCancelAllOrdersByAcct
        AddHandler moNSManager.OnOpenPosition, AddressOf moNSManager_OnOpenPosition
        AddHandler moNSManager.OnEditPosition, AddressOf moNSManager_OnEditPosition
        AddHandler moNSManager.OnClosePosition, AddressOf moNSManager_OnClosePosition
        AddHandler moNSManager.OnCloseAllPositions, AddressOf moNSManager_OnCloseAllPositions
        AddHandler moNSManager.OnCloseAllPositionsByAcct, AddressOf moNSManager_OnCloseAllPositionsByAcct
        AddHandler moNSManager.OnHistoricalPositionAdded, AddressOf moNSManager_OnHistoricalPositionAdded
        AddHandler moNSManager.OnPositionRemoved, AddressOf moNSManager_OnPositionRemoved
        AddHandler moNSManager.OnPositionUpdated, AddressOf moNSManager_OnPositionUpdated
        AddHandler moNSManager.OnAccountAdd, AddressOf moNSManager_OnAccountAdd
        AddHandler moNSManager.OnAccountEdit, AddressOf moNSManager_OnAccountEdit
        AddHandler moNSManager.OnAccountRemove, AddressOf moNSManager_OnAccountRemove
        AddHandler moNSManager.OnAccountImport, AddressOf moNSManager_OnAccountImport
    End Sub

    Private Sub ShowAccountInfo() Implements IBrokerClient.ShowAccountInfo
        ShowManager()
    End Sub
    Private Sub ShowPositionInfo() Implements IBrokerClient.ShowPositionInfo
        ShowManager()
    End Sub
    Private Sub ShowOrderInfo() Implements IBrokerClient.ShowOrderInfo
        ShowManager()
    End Sub

    ''' <summary>The paper broker has no connection settings.</summary>
    Private Function EditSettings() As Boolean Implements IBrokerClient.EditSettings
        Return False
    End Function

    ''' <summary>The paper broker takes the base order types for every symbol type.</summary>
    Private Function OrderSupport(ByVal nSymbolType As enuSymbolType) As IOrderSupport Implements IBrokerClient.OrderSupport
        ' Built on the first call and reused afterwards; nSymbolType is never consulted.
        If moOrderSupport Is Nothing Then moOrderSupport = COrderUtils.GetBaseOrderSupport()
        Return moOrderSupport
    End Function

    Private Function SupportedMode(ByVal nMode As enuMode) As Boolean Implements IBrokerClient.SupportedMode
        Return True
    End Function

    Private Sub CloseManagers() Implements IBrokerClient.CloseManagers
        ' Terminate receives the INI before the window closes. The INI is disposed even if
        ' Terminate throws.
        If moNSManager IsNot Nothing AndAlso Not moNSManager.IsDisposed Then
            Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
            Try
                moNSManager.Terminate(oIni)
            Finally
                oIni.Dispose()
            End Try
            moNSManager.Close()
        End If
        ' The fields are cleared even when the windows were already gone, so ShowManager and
        ' ShowNotifications build new ones next time.
        moNSManager = Nothing
        If moNotifyConfirm IsNot Nothing AndAlso Not moNotifyConfirm.IsDisposed Then moNotifyConfirm.Close()
        moNotifyConfirm = Nothing
        ' moOrderNotifyMgr refers to the same form as moNotifyConfirm. Setting this WithEvents
        ' field to Nothing detaches its event handlers.
        moOrderNotifyMgr = Nothing
    End Sub

    Private Sub Dispose() Implements IDisposable.Dispose
        ' mbDisposed is set before teardown, so a second Dispose returns at once and the
        ' TradePlanManager property cannot rebuild the manager during teardown.
        If mbDisposed Then Exit Sub
        mbDisposed = True
        CloseManagers()
        ' Unsubscribing stops NotifyTrades and NotifyVote from being called on a disposed client.
        If moDataManager IsNot Nothing Then moDataManager.RemoveNotifyTicks(Me)
        If moAnalyzeManager IsNot Nothing Then moAnalyzeManager.UnNotify(Me)
        If moTradePlanManager IsNot Nothing Then DirectCast(moTradePlanManager, IDisposable).Dispose()
        moTradePlanManager = Nothing
        ' Drops every subscriber that was registered under msName.
        If moNotifyManager IsNot Nothing Then moNotifyManager.UnadviseAll(msName)
        ' The data objects go last, after the feeds and the trade plan manager that could drive
        ' writes through them have been released.
        moOrderData.Dispose()
        moPositionData.Dispose()
        moAccountData.Dispose()
        moNotificationData.Dispose()
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Event subscriptions "
    Private Sub AdviseBrokerEvents(ByVal oNotify As IBrokerEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseBrokerEvents
        ' Subscriptions are keyed by msName inside the shared notification manager. The sHandle it
        ' returns is what the matching Unadvise call takes. Unlike the Notify helpers, these calls
        ' need moNotifyManager to be set.
        moNotifyManager.AdviseBrokerEvents(msName, oNotify, sHandle)
    End Sub
    Private Sub UnadviseBrokerEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseBrokerEvents
        moNotifyManager.UnadviseBrokerEvents(msName, sHandle)
    End Sub
    Private Sub AdviseAccountEvents(ByVal oNotify As IAccountEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseAccountEvents
        moNotifyManager.AdviseAccountEvents(msName, oNotify, sHandle)
    End Sub
    Private Sub UnadviseAccountEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseAccountEvents
        moNotifyManager.UnadviseAccountEvents(msName, sHandle)
    End Sub
    Private Sub AdviseOrderEvents(ByVal oNotify As IOrderEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseOrderEvents
        moNotifyManager.AdviseOrderEvents(msName, oNotify, sHandle)
    End Sub
    Private Sub UnadviseOrderEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseOrderEvents
        moNotifyManager.UnadviseOrderEvents(msName, sHandle)
    End Sub
    Private Sub AdviseOrderNotificationEvents(ByVal oNotify As IOrderNotificationEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseOrderNotificationEvents
        moNotifyManager.AdviseOrderNotificationEvents(msName, oNotify, sHandle)
    End Sub
    Private Sub UnadviseOrderNotificationEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseOrderNotificationEvents
        moNotifyManager.UnadviseOrderNotificationEvents(msName, sHandle)
    End Sub
    Private Sub AdvisePositionEvents(ByVal oNotify As IPositionEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdvisePositionEvents
        moNotifyManager.AdvisePositionEvents(msName, oNotify, sHandle)
    End Sub
    Private Sub UnadvisePositionEvents(ByVal sHandle As String) Implements IBrokerClient.UnadvisePositionEvents
        moNotifyManager.UnadvisePositionEvents(msName, sHandle)
    End Sub

    ''' <summary>The paper broker serves no quotes: quotes come from the program's own data feed.</summary>
    Private Sub AdviseQuotes(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                             ByVal nQuoteService As IQuoteManager.enuQuoteService, ByVal oNotify As IQuoteEventsNotify) Implements IBrokerClient.AdviseQuotes
    End Sub
    Private Sub UnadviseQuotes(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                               ByVal nQuoteService As IQuoteManager.enuQuoteService, ByVal oNotify As IQuoteEventsNotify) Implements IBrokerClient.UnadviseQuotes
    End Sub
    Private Sub UnadviseAllQuotes(ByVal oQuoteNotify As IQuoteEventsNotify) Implements IBrokerClient.UnadviseAllQuotes
    End Sub
#End Region

#Region " Orders "
    ''' <summary>
    ''' A new paper order from a trade plan or OmniPilot: it is given a number and the token
    ''' (the number), placed on the last bar of its symbol's data, and filled from the next bar
    ''' (or tick) on.
    ''' </summary>
    Private Function PlaceOrder(ByVal tOrderDetails As IBrokerClient.TypePlaceOrderDetails, ByRef sOrderToken As String) As Boolean Implements IBrokerClient.PlaceOrder
        ' OrderFromDetails returns Nothing when no account can be found. In that case no order is
        ' made and sOrderToken keeps its incoming value.
        Dim oOrder As IOrder = OrderFromDetails(tOrderDetails, New COrder)
        If oOrder Is Nothing Then Return False
        Dim oDP As CNSDPBase = Nothing
        Dim nBar As Integer
        ' With bNewOrder True, SetOrder stamps the order number, token and dates, and returns the
        ' symbol's data and its last bar.
        If Not SetOrder(oOrder, oDP, nBar, True) Then Return False
        ' The order is stored before processing because ProcessOrder skips orders missing from
        ' mcolOpenOrders, and CloseOrder must find the order there to move it.
        AddOpenOrder(oOrder)
        sOrderToken = oOrder.Token
        ' This call usually fills nothing. BarSubmittedDate is the last bar's date, so
        ' FirstBarAfter returns -1 until a newer bar arrives, and the fill then comes from
        ' ProcessSymbolPortfolio or NotifyTrades.
        ProcessOrder(oOrder, oDP, nBar, Now)
        Return True
    End Function

    ''' <summary>The order's symbol key comes from the account's position or the details' symbol; the country and exchange from the open position or the data.</summary>
    Private Function OrderFromDetails(ByVal tOrderDetails As IBrokerClient.TypePlaceOrderDetails, ByVal oOrder As IOrder) As IOrder
        ' An empty account name means the default account. With default "Main", "" becomes "Main";
        ' with no default the order is refused.
        Dim sAccount As String = tOrderDetails.sAccountName
        If sAccount Is Nothing OrElse sAccount.Length = 0 Then
            If mcolAccounts.DefaultAccount Is Nothing Then Return Nothing
            sAccount = mcolAccounts.DefaultAccount.AccountName
        End If
        If Not mcolAccounts.ContainsAccount(sAccount) Then Return Nothing
        Dim tSymbol As New tSymbol
        Dim oSymbol As INSSymbol = Nothing
        With oOrder
            .AccountName = sAccount
            .Symbol = tOrderDetails.sSymbol
            ' Country, exchange, symbol type and margin come only from the symbol-info lookup.
            ' When the lookup fails they keep COrder's initial values and PriceFactor is 1.
            If moOTUtility IsNot Nothing AndAlso moOTUtility.GetSymbolInfo(tOrderDetails.sSymbol, "", oSymbol) AndAlso oSymbol IsNot Nothing Then
                .Country = oSymbol.Country
                .Exchange = oSymbol.Exchange
                .SymbolType = oSymbol.SymbolType
                .Margin = oSymbol.Margin
                ' A price factor of zero or less becomes 1, so later value and commission products
                ' are never multiplied by zero.
                .PriceFactor = If(oSymbol.PriceFactor > 0, oSymbol.PriceFactor, 1)
            Else
                .PriceFactor = 1
            End If
            .Periodicity = tOrderDetails.nPeriodicity
            .Compression = tOrderDetails.nCompression
            .OrderAction = tOrderDetails.nOrderAction
            .OrderType = tOrderDetails.nOrderType
            .TimeInForce = tOrderDetails.nOrderTIF
            .Route = tOrderDetails.sOrderRoute
            .Quantity = tOrderDetails.fQuantity
            ' SetOrder recomputes QuantityRemaining from QuantityFilled anyway; here it simply
            ' starts equal to Quantity.
            .QuantityRemaining = tOrderDetails.fQuantity
            .StopPrice = tOrderDetails.dStopPrice
            .LimitPrice = tOrderDetails.dLimitPrice
            .DiscPrice = tOrderDetails.dDiscPrice
            .TrailOffset = tOrderDetails.dTrailOffset
            .StopLossType = tOrderDetails.bStopLoss
            ' OrderAtTime is set only for time-triggered orders. Otherwise it stays at the default
            ' date, which ProcessOrder and NotifyTrades treat as no time gate.
            If tOrderDetails.bTimeTrigger Then .OrderAtTime = tOrderDetails.dTriggerTime
        End With
        Return oOrder
    End Function

    ''' <summary>
    ''' Prepares an order before it is stored: finds its symbol's data (oDP, the last bar nBar),
    ''' stamps the order and bar dates and, for a new order, its number and token. False when the
    ''' order cannot be placed (no account, no quantity, no data, or a limit/stop price missing).
    ''' </summary>
    Private Function SetOrder(ByVal oOrder As IOrder, ByRef oDP As CNSDPBase, ByRef nBar As Integer, ByVal bNewOrder As Boolean) As Boolean
        ' These checks run before the data lookup. For example, a limit buy with LimitPrice 0, or
        ' a stop-limit missing either price, is refused.
        If Not mcolAccounts.ContainsAccount(oOrder.AccountName) Then Return False
        If oOrder.Quantity <= 0 Then Return False
        If COrderUtils.IsLimitOrder(oOrder.OrderType) AndAlso oOrder.LimitPrice <= 0 Then Return False
        If COrderUtils.IsStopOrder(oOrder.OrderType) AndAlso oOrder.StopPrice <= 0 Then Return False

        oDP = Nothing
        If moDataManager IsNot Nothing Then oDP = moDataManager.GetDP(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, oOrder.Periodicity, oOrder.Compression)
        ' A symbol with no bars cannot take orders, because both the submitted bar and every bar
        ' fill come from this data.
        If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Return False

        Dim dLastDate As Date
        Dim dLastClose As Double
        ' nBar, dLastDate and dLastClose come back ByRef; SetOrder's caller receives nBar and oDP
        ' for the first ProcessOrder call.
        moDataManager.GetLastBarInfo(oDP, nBar, dLastDate, dLastClose)
        ' A zero timeframe takes the data's own, so the order records the timeframe it was
        ' actually found on.
        If oOrder.Periodicity = 0 Then oOrder.Periodicity = oDP.Periodicity
        If oOrder.Compression = 0 Then oOrder.Compression = oDP.Compression
        ' Only new orders get a number, token and dates. A replaced order keeps its
        ' BarSubmittedDate and still fills from the bar after its original placement.
        If bNewOrder Then
            ' A Nothing route is passed on as "".
            oOrder.OrderNumber = moOrderData.CreateOrderNumber(If(oOrder.Route, ""), Now)
            ' The token equals OrderNumber, so the token returned to callers is also the key of
            ' mcolOpenOrders and what ReplaceOrder and CancelOrder take.
            oOrder.Token = oOrder.OrderNumber
            oOrder.OrderDate = Now
            oOrder.BarSubmittedDate = dLastDate
            oOrder.QuantityFilled = 0
        End If
        ' Quantity 100 with 0 filled gives 100 remaining. A replace with fQuantity 50 after 30
        ' filled gives Quantity 80 and 50 remaining.
        oOrder.QuantityRemaining = oOrder.Quantity - oOrder.QuantityFilled
        oOrder.LastPrice = dLastClose
        ' Every order that passes is marked Live. The close check in SafeToClosePosition looks
        ' only for Enter or ReplacePlaced events, so orders prepared here never hold up a close.
        oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderLive
        oOrder.Submitted = True
        Return True
    End Function

    Private Sub AddOpenOrder(ByVal oOrder As IOrder)
        ' Stored under OrderNumber, then written to storage, shown in the window if one is open,
        ' and announced as submitted, in that order.
        mcolOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)
        moOrderData.Insert(oOrder, False, False)
        If moNSManager IsNot Nothing Then moNSManager.AddOpenOrder(oOrder)
        NotifyOrder(CNotificationManager.enuOrderEvent.enuOrderSubmitted, oOrder)
    End Sub

    Private Sub EditOrder(ByVal oOrder As IOrder)
        moOrderData.Update(oOrder, False, False)
        If moNSManager IsNot Nothing Then moNSManager.UpdateOpenOrder(oOrder)
        NotifyOrder(CNotificationManager.enuOrderEvent.enuOrderReplacePlaced, oOrder)
    End Sub

    ''' <summary>An execution kept for the user to confirm (open confirmations).</summary>
    Private Sub AddOpenConfirmation(ByVal oOrder As IOrder)
        ' A repeated order number is ignored, so each execution is queued for confirmation once.
        If mcolOpenConfirmations.ContainsOrder(oOrder.OrderNumber) Then Exit Sub
        mcolOpenConfirmations.AddOrder(oOrder.OrderNumber, oOrder)
        ' The flag pair (False, True) sends the order to the confirmation store; open orders use
        ' (False, False) and history uses (True, False).
        moOrderData.Insert(oOrder, False, True)
    End Sub

    Private Sub NotifyOrder(ByVal nEvent As CNotificationManager.enuOrderEvent, ByVal oOrder As IOrder)
        If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyOrderEvent(msName, nEvent, oOrder)
    End Sub

    Private Sub NotifyPosition(ByVal nEvent As CNotificationManager.enuPositionEvent, ByVal oPosition As IPosition)
        If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyPositionEvent(msName, nEvent, oPosition)
    End Sub

    Private Sub NotifyAccount(ByVal nEvent As CNotificationManager.enuAccountEvent, ByVal oAccount As IAccount)
        If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyAccountEvent(msName, nEvent, oAccount)
    End Sub

    Private Function ReplaceOrder(ByVal sOrderNumber As String, ByVal tOrderDetails As IBrokerClient.TypePlaceOrderDetails, ByRef sError As String) As Boolean Implements IBrokerClient.ReplaceOrder
        If Not mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            sError = TL("Order '%1' is not open.", sOrderNumber)
            Return False
        End If
        Dim oOrder As IOrder = mcolOpenOrders.Order(sOrderNumber)
        With oOrder
            .OrderType = tOrderDetails.nOrderType
            .TimeInForce = tOrderDetails.nOrderTIF
            .StopPrice = tOrderDetails.dStopPrice
            .LimitPrice = tOrderDetails.dLimitPrice
            .TrailOffset = tOrderDetails.dTrailOffset
            ' fQuantity is the new amount still to fill: 30 filled plus fQuantity 50 gives
            ' Quantity 80. A value of zero or less leaves Quantity unchanged.
            If tOrderDetails.fQuantity > 0 Then .Quantity = .QuantityFilled + tOrderDetails.fQuantity
        End With
        Dim oDP As CNSDPBase = Nothing
        Dim nBar As Integer
        ' The fields change before SetOrder checks them. On rejection EditOrder is skipped, so
        ' storage and the window keep the earlier values.
        If Not SetOrder(oOrder, oDP, nBar, False) Then
            sError = TL("Order '%1' could not be replaced.", sOrderNumber)
            NotifyOrder(CNotificationManager.enuOrderEvent.enuOrderReplaceRejected, oOrder)
            Return False
        End If
        EditOrder(oOrder)
        Return True
    End Function

    Private Function CancelOrder(ByVal sOrderNumber As String, ByRef sError As String) As Boolean Implements IBrokerClient.CancelOrder
        If Not mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            sError = TL("Order '%1' is not open.", sOrderNumber)
            Return False
        End If
        Dim oOrder As IOrder = mcolOpenOrders.Order(sOrderNumber)
        ' The event is set before CloseOrder, which reads it to announce a removal rather than an
        ' execution.
        oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderCanceled
        CloseOrder(oOrder)
        Return True
    End Function

    ''' <summary>Moves a cancelled or executed order from the open orders to the order history.</summary>
    Private Sub CloseOrder(ByVal oOrder As IOrder)
        ' The order leaves the open collection, the open store and the window, then joins the
        ' history. Subscribers hear executed or removed first, then history-added.
        mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)
        moOrderData.Remove(oOrder, False, False)
        If moNSManager IsNot Nothing Then moNSManager.RemoveOpenOrder(oOrder)
        mcolHistOrders.AddOrder(oOrder)
        moOrderData.Insert(oOrder, True, False)
        If oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted Then
            NotifyOrder(CNotificationManager.enuOrderEvent.enuOrderExecuted, oOrder)
        Else
            NotifyOrder(CNotificationManager.enuOrderEvent.enuOrderRemoved, oOrder)
        End If
        NotifyOrder(CNotificationManager.enuOrderEvent.enuOrderHistoryAdded, oOrder)
    End Sub

    Private Function CancelAllOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                     ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean Implements IBrokerClient.CancelAllOrders
        Dim bPass As Boolean = True
        ' And, unlike AndAlso, does not short-circuit, so every matching order is tried. The
        ' result is False if any cancel failed, and sError holds the last error.
        For Each oOrder As IOrder In mcolOpenOrders.OrdersEx(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            bPass = CancelOrder(oOrder.OrderNumber, sError) And bPass
        Next
        Return bPass
    End Function

    Private Function CancelAllOrdersInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.CancelAllOrdersInAccount
        Dim bPass As Boolean = True
        For Each oOrder As IOrder In mcolOpenOrders.OrdersByAccount(sAccountName)
            bPass = CancelOrder(oOrder.OrderNumber, sError) And bPass
        Next
        Return bPass
    End Function
#End Region

#Region " The fill engine "
    ''' <summary>
    ''' Fills the order from the bars after the bar it was placed on, up to nBar (the last bar).
    ''' True when the order was executed (or expired) by this call.
    ''' </summary>
    Private Function ProcessOrder(ByVal oOrder As IOrder, ByVal oDP As CNSDPBase, ByVal nBar As Integer, ByVal dNow As Date) As Boolean
        ' Orders already filled or cancelled are no longer in the collection and are skipped, so
        ' repeated calls on the same order are harmless.
        If oDP Is Nothing OrElse Not mcolOpenOrders.ContainsOrder(oOrder.OrderNumber) Then Return False
        ' A time-triggered order waits: while dNow is before OrderAtTime, no bar is tried.
        If oOrder.OrderAtTime <> Nothing AndAlso dNow < oOrder.OrderAtTime Then Return False
        ' Filling starts at the first bar dated after the bar of placement. For an order placed
        ' with the last bar at 10:00 and bars at 10:00 and 10:05, it starts at the 10:05 bar.
        Dim nStart As Integer = FirstBarAfter(oDP, oOrder.BarSubmittedDate)
        If nStart < 0 Then Return False
        ' Math.Min keeps the loop inside the records even if nBar points past the last one.
        For nRec As Integer = nStart To Math.Min(nBar, oDP.NumRec - 1)
            Dim dPrice As Double
            If BarFillPrice(oOrder, oDP, nRec, dPrice) Then
                ExecuteOrder(oOrder, oDP.Date(nRec), oDP.Date(nRec), dPrice)
                Return True
            End If
            ' Day and IOC orders get exactly one bar: unfilled on the first bar tried, they are
            ' cancelled there and moved to the history.
            If oOrder.TimeInForce = IOrder.enuTimeInForce.enuDay OrElse oOrder.TimeInForce = IOrder.enuTimeInForce.enuIOC Then
                oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderCanceled
                CloseOrder(oOrder)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Index of the first bar dated after dDate; -1 when there is none yet.</summary>
    Private Shared Function FirstBarAfter(ByVal oDP As CNSDPBase, ByVal dDate As Date) As Integer
        ' The scan runs from the newest bar. With bars dated 1, 2, 3 at indices 0 to 2: dDate 2
        ' returns 2, dDate 3 returns -1, and a dDate before every bar returns 0.
        For nRec As Integer = oDP.NumRec - 1 To 0 Step -1
            If oDP.Date(nRec) <= dDate Then
                If nRec + 1 < oDP.NumRec Then Return nRec + 1
                Return -1
            End If
        Next
        Return If(oDP.NumRec > 0, 0, -1)
    End Function

    Private Shared Function IsBuy(ByVal nAction As IOrder.enuOrderAction) As Boolean
        ' Buy and Cover add to the position; every other action subtracts, through the sign
        ' ExecuteOrder gives the quantity.
        Return nAction = IOrder.enuOrderAction.enuBuy OrElse nAction = IOrder.enuOrderAction.enuCover
    End Function

    Private Shared Function IsOnClose(ByVal nType As IOrder.enuOrderType) As Boolean
        Return nType = IOrder.enuOrderType.enuMarketClose OrElse nType = IOrder.enuOrderType.enuLimitClose
    End Function

    ''' <summary>The price the order fills at on bar nRec, by the rules in the class summary.</summary>
    Private Shared Function BarFillPrice(ByVal oOrder As IOrder, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByRef dPrice As Double) As Boolean
        Dim dOpen As Double = oDP.Open(nRec)
        Dim dHigh As Double = oDP.High(nRec)
        Dim dLow As Double = oDP.Low(nRec)
        Dim dClose As Double = oDP.Close(nRec)
        Dim bBuy As Boolean = IsBuy(oOrder.OrderAction)
        Dim nType As IOrder.enuOrderType = oOrder.OrderType
        Dim bStop As Boolean = COrderUtils.IsStopOrder(nType)
        Dim bLimit As Boolean = COrderUtils.IsLimitOrder(nType)

        If IsOnClose(nType) Then
            ' A limit-on-close buy at 10 does not fill on a close of 10.5 and fills on 9.8 at 9.8.
            ' Sells are mirrored.
            If nType = IOrder.enuOrderType.enuLimitClose AndAlso (If(bBuy, dClose > oOrder.LimitPrice, dClose < oOrder.LimitPrice)) Then Return False
            dPrice = dClose
            Return True
        End If

        ' dStart is the first price the order can trade at: the open, or the stop when the stop is
        ' crossed inside the bar.
        Dim dStart As Double = dOpen
        If bStop Then
            If bBuy Then
                If dHigh < oOrder.StopPrice Then Return False
                ' Buy stop at 10: a bar opening at 9.5 with high 10.2 fills at 10; a bar opening
                ' at 10.3 fills at 10.3.
                dStart = Math.Max(dOpen, oOrder.StopPrice)
            Else
                If dLow > oOrder.StopPrice Then Return False
                dStart = Math.Min(dOpen, oOrder.StopPrice)
            End If
            ' A stop-limit falls through to the limit test, with the stop trigger price as its
            ' starting price.
            If Not bLimit Then
                dPrice = dStart
                Return True
            End If
        End If

        If bLimit Then
            If bBuy Then
                ' Buy limit at 10: open 9.7 fills at 9.7; open 10.2 with low 9.9 fills at 10; low
                ' 10.1 does not fill.
                If dStart <= oOrder.LimitPrice Then
                    dPrice = dStart
                ElseIf dLow <= oOrder.LimitPrice Then
                    dPrice = oOrder.LimitPrice
                Else
                    Return False
                End If
            Else
                If dStart >= oOrder.LimitPrice Then
                    dPrice = dStart
                ElseIf dHigh >= oOrder.LimitPrice Then
                    dPrice = oOrder.LimitPrice
                Else
                    Return False
                End If
            End If
            Return True
        End If

        ' Market (and the other unpriced kinds) at the open.
        dPrice = dOpen
        Return True
    End Function

    ''' <summary>The price the order fills at on a tick; the same rules with the tick as open, high, low and close.</summary>
    Private Shared Function TickFillPrice(ByVal oOrder As IOrder, ByVal fTick As Single, ByRef dPrice As Double) As Boolean
        Dim bBuy As Boolean = IsBuy(oOrder.OrderAction)
        Dim nType As IOrder.enuOrderType = oOrder.OrderType
        ' On-close orders never fill on ticks and wait for a bar.
        If IsOnClose(nType) Then Return False
        If COrderUtils.IsStopOrder(nType) Then
            ' Buy stop at 10: a tick of 9.9 is refused, a tick of 10.0 passes.
            If If(bBuy, fTick < oOrder.StopPrice, fTick > oOrder.StopPrice) Then Return False
        End If
        If COrderUtils.IsLimitOrder(nType) Then
            ' A stop-limit tick has to pass both the stop test and the limit test.
            If If(bBuy, fTick > oOrder.LimitPrice, fTick < oOrder.LimitPrice) Then Return False
        End If
        ' The fill is at the tick itself, widened from Single to Double.
        dPrice = fTick
        Return True
    End Function

    ''' <summary>Commission of a fill by the account's settings for the symbol's type (per share/contract or per trade, amount or percent of value, minimum and maximum).</summary>
    Public Shared Function CalculateCommission(ByVal tCommissions As IAccount.TypeAccountCommission, ByVal nSymbolType As enuSymbolType, _
                                               ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dPriceFactor As Double) As Double
        Dim dRate As Double
        Dim nMethod As enuCalculationMethod
        ' Per trade is the default. Funds and options keep it, because their reference settings
        ' are never read.
        Dim nReference As IAccount.enuCommissionReference = IAccount.enuCommissionReference.enuTrade
        With tCommissions
            Select Case nSymbolType
                Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeFutureSpread, enuSymbolType.enuSymbolTypeCommodity
                    dRate = .dCommissionFutures : nMethod = .nCommissionTypeFutures : nReference = .nCommissionReferenceFutures
                Case enuSymbolType.enuSymbolTypeFund
                    dRate = .dCommissionFunds : nMethod = .nCommissionTypeFunds
                Case enuSymbolType.enuSymbolTypeOption
                    dRate = .dCommissionOptions : nMethod = .nCommissionTypeOptions
                Case Else
                    dRate = .dCommissionStocks : nMethod = .nCommissionTypeStocks : nReference = .nCommissionReferenceStocks
            End Select
            ' Value uses the absolute quantity, so buys and sells cost alike; a price factor of
            ' zero or less counts as 1.
            Dim dValue As Double = Math.Abs(fQuantity) * dPrice * If(dPriceFactor > 0, dPriceFactor, 1)
            Dim dCommission As Double
            ' For 100 shares at 50 with factor 1 the value is 5000: a 0.1 percent rate gives 5, a
            ' per-share rate of 0.01 gives 1, and a per-trade rate of 5 gives 5.
            If nMethod = enuCalculationMethod.enuCalculationMethodPercent Then
                dCommission = dValue * dRate / 100
            ElseIf nReference = IAccount.enuCommissionReference.enuShareContract Then
                dCommission = Math.Abs(fQuantity) * dRate
            Else
                dCommission = dRate
            End If
            ' The minimum is applied before the maximum, so the maximum wins when they conflict. A
            ' 0.5 percent cap on a value of 5000 limits the commission to 25.
            If .bMinCommissionEnabled AndAlso dCommission < .dMinCommission Then dCommission = .dMinCommission
            If .bMaxCommissionEnabled Then
                Dim dMax As Double = If(.nMaxCommissionType = enuCalculationMethod.enuCalculationMethodPercent, dValue * .dMaxCommission / 100, .dMaxCommission)
                If dCommission > dMax Then dCommission = dMax
            End If
            Return dCommission
        End With
    End Function

    ''' <summary>
    ''' Books a fill: the order is executed and moved to the history, the account's position in
    ''' the symbol is opened, added to or reduced (closed positions go to the history with
    ''' their realized P/L), and the account's cash moves by the amount.
    ''' </summary>
    Private Sub ExecuteOrder(ByVal oOrder As IOrder, ByVal dExecutionDate As Date, ByVal dBarDate As Date, ByVal dPrice As Double)
        Dim oAccount As IAccount = mcolAccounts.Account(oOrder.AccountName)
        ' The whole remaining quantity fills at once; there are no partial fills. A remaining
        ' quantity of zero or less falls back to Quantity.
        Dim fQuantity As Single = oOrder.QuantityRemaining
        If fQuantity <= 0 Then fQuantity = oOrder.Quantity
        Dim dFactor As Double = If(oOrder.PriceFactor > 0, oOrder.PriceFactor, 1)
        Dim dCommission As Double = CalculateCommission(oAccount.Commissions, oOrder.SymbolType, fQuantity, dPrice, dFactor)
        ' Buy 100 gives +100; Sell 100 gives -100.
        Dim fSigned As Single = If(IsBuy(oOrder.OrderAction), fQuantity, -fQuantity)
        ' Buy 100 at 50 with factor 1 and commission 5 gives -5005 in cash; the matching sell
        ' gives +4995.
        Dim dAmount As Double = -fSigned * dPrice * dFactor - dCommission

        With oOrder
            .ExecutionDate = dExecutionDate
            .BarExecutedDate = dBarDate
            .ExecutionPrice = dPrice
            ' The order is marked fully filled whatever it was before.
            .QuantityFilled = .Quantity
            .QuantityRemaining = 0
            .Commission = dCommission
            .OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted
        End With

        Dim oPosition As IPosition
        ' There is one open position per account and symbol key, so this fill joins it.
        If mcolOpenPositions.ContainsPosition(oOrder.AccountName, oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType) Then
            oPosition = mcolOpenPositions.Position(oOrder.AccountName, oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType)
            ' The position's value is taken out at its old quantity and price and added back after
            ' the change, so the account's long and short totals stay in step.
            RemovePositionValueFromAccount(oPosition, oAccount)
            oPosition.AddTransaction(dExecutionDate, oOrder.OrderAction, oOrder.OrderType, fSigned, dPrice, dCommission, dAmount)
            Dim fOld As Single = oPosition.AggregateQuantity
            Dim fNew As Single = fOld + fSigned
            ' Same signs mean the position grows: long 100 at 50 plus a buy of 100 at 60 gives an
            ' entry of 55. A reducing fill keeps the entry price.
            If Math.Sign(fOld) = Math.Sign(fSigned) Then
                ' Added to: the entry price becomes the average cost.
                oPosition.EntryPrice = (oPosition.EntryPrice * Math.Abs(fOld) + dPrice * fQuantity) / Math.Abs(fNew)
            End If
            oPosition.AggregateQuantity = fNew
            ' CloseableQuantity follows the aggregate on every fill.
            oPosition.CloseableQuantity = fNew
            oPosition.CurrentCommission += dCommission
            oPosition.LastPrice = dPrice
            oAccount.CurrentCash += dAmount
            If fNew = 0 Then
                ' Closed: realized P/L is the sum of its transaction amounts.
                oPosition.ExitDate = dExecutionDate
                oPosition.BarExitDate = dBarDate
                oPosition.ExitPrice = dPrice
                oPosition.RealizedPL = 0
                ' Realized P/L includes the commissions: -5005 for the buy plus +5495 for selling
                ' 100 at 55 gives 490.
                For Each tTrans As IPosition.TypePositionTransaction In oPosition.Transactions
                    oPosition.RealizedPL += tTrans.dAmount
                Next
                oPosition.CurrentPL = 0
                ' Cash already moved by dAmount above, so the history insert below passes False
                ' and does not credit the realized P/L to cash again.
                oAccount.RealizedPL += oPosition.RealizedPL
                ' The position leaves the open set and its window row, then joins the history.
                RemoveOpenPosition(oPosition, True)
                AddPosition(oPosition, False, True)
            Else
                ' Long 100 followed by a sell of 150 leaves -50. The entry price and dates restart
                ' at this fill, while the transactions keep the full trail. A position at zero
                ' also lands here, since Math.Sign(0) is 0.
                If Math.Sign(fNew) <> Math.Sign(fOld) Then
                    ' Reversed through zero: the rest is a new position at this price.
                    oPosition.EntryPrice = dPrice
                    oPosition.EntryDate = dExecutionDate
                    oPosition.BarEntryDate = dBarDate
                End If
                UpdatePositionPL(oPosition)
                UpdateOpenPosition(oPosition)
                AddPositionValueToAccount(oPosition, oAccount)
            End If
        Else
            oPosition = New CPosition
            With oPosition
                .AccountName = oOrder.AccountName
                .Symbol = oOrder.Symbol
                .Country = oOrder.Country
                .Exchange = oOrder.Exchange
                .SymbolType = oOrder.SymbolType
                .Periodicity = oOrder.Periodicity
                .Compression = oOrder.Compression
                .PriceFactor = dFactor
                .Margin = oOrder.Margin
                .EntryDate = dExecutionDate
                .BarEntryDate = dBarDate
                .EntryPrice = dPrice
                ' The order price is the limit if set, else the stop, else the fill price.
                .OrderPrice = If(oOrder.LimitPrice > 0, oOrder.LimitPrice, If(oOrder.StopPrice > 0, oOrder.StopPrice, dPrice))
                .LastPrice = dPrice
                .AggregateQuantity = fSigned
                .CloseableQuantity = fSigned
                .CurrentCommission = dCommission
                .AddTransaction(dExecutionDate, oOrder.OrderAction, oOrder.OrderType, fSigned, dPrice, dCommission, dAmount)
            End With
            UpdatePositionPL(oPosition)
            oAccount.CurrentCash += dAmount
            AddPosition(oPosition, False, False)
            AddPositionValueToAccount(oPosition, oAccount)
        End If

        ' The account is saved with its new cash, values and equity, and subscribers are told.
        UpdateAccount(oAccount, True)
        ' The order is closed after the position and the account, so subscribers that hear of the
        ' execution see both already updated.
        CloseOrder(oOrder)
        ' Only accounts that require confirmation queue the execution.
        If oAccount.RequireNotificationConfirmation Then AddOpenConfirmation(oOrder)
    End Sub

    ''' <summary>The open P/L of a position at its last price, net of its commission (the brokerage reports show CurrentPL as Net PL).</summary>
    Private Shared Sub UpdatePositionPL(ByVal oPosition As IPosition)
        Dim dFactor As Double = If(oPosition.PriceFactor > 0, oPosition.PriceFactor, 1)
        ' Long 100 with entry 50, last 55, factor 1 and commission 10 gives 490. Short -100 with
        ' entry 50 and last 45 gives 500 less commission.
        oPosition.CurrentPL = (oPosition.LastPrice - oPosition.EntryPrice) * oPosition.AggregateQuantity * dFactor - oPosition.CurrentCommission
    End Sub

    ''' <summary>Marks the symbol's open positions (all accounts) at dPrice and saves them with their accounts.</summary>
    Private Sub UpdatePositionsPL(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                  ByVal dDate As Date, ByVal dPrice As Double)
        ' Non-positive prices are ignored, so an empty quote never marks a position at zero.
        If dPrice <= 0 Then Exit Sub
        For Each oPosition As IPosition In mcolOpenPositions.Positions
            If StrComp(oPosition.Symbol, sSymbol, CompareMethod.Text) = 0 AndAlso StrComp(oPosition.Country, sCountry, CompareMethod.Text) = 0 _
               AndAlso StrComp(oPosition.Exchange, sExchange, CompareMethod.Text) = 0 AndAlso oPosition.SymbolType = nSymbolType Then
                ' Positions of an account that no longer exists are still marked, but no account
                ' total moves.
                Dim oAccount As IAccount = If(mcolAccounts.ContainsAccount(oPosition.AccountName), mcolAccounts.Account(oPosition.AccountName), Nothing)
                If oAccount IsNot Nothing Then RemovePositionValueFromAccount(oPosition, oAccount)
                oPosition.LastPrice = dPrice
                ' While the position is open, ExitDate holds the date of its last mark.
                oPosition.ExitDate = dDate
                UpdatePositionPL(oPosition)
                UpdateOpenPosition(oPosition)
                If oAccount IsNot Nothing Then
                    AddPositionValueToAccount(oPosition, oAccount)
                    ' False: price marks save and refresh the window but raise no account-updated
                    ' event.
                    UpdateAccount(oAccount, False)
                End If
            End If
        Next
    End Sub

    ''' <summary>Adds the position's market value to the account's long or short value and equity.</summary>
    Private Shared Sub AddPositionValueToAccount(ByVal oPosition As IPosition, ByVal oAccount As IAccount)
        ' The sign follows the quantity: a short of -100 at 45 adds -4500 to ShortPositionsValue.
        ' Equity is cash plus both totals.
        Dim dValue As Double = oPosition.AggregateQuantity * oPosition.LastPrice * If(oPosition.PriceFactor > 0, oPosition.PriceFactor, 1)
        If dValue >= 0 Then
            oAccount.LongPositionsValue += dValue
        Else
            oAccount.ShortPositionsValue += dValue
        End If
        oAccount.CurrentEquity = oAccount.CurrentCash + oAccount.LongPositionsValue + oAccount.ShortPositionsValue
    End Sub

    ''' <summary>
    ''' This must see the same quantity, price and factor that were used when the value was added;
    ''' otherwise the long and short totals drift.
    ''' </summary>
    Private Shared Sub RemovePositionValueFromAccount(ByVal oPosition As IPosition, ByVal oAccount As IAccount)
        Dim dValue As Double = oPosition.AggregateQuantity * oPosition.LastPrice * If(oPosition.PriceFactor > 0, oPosition.PriceFactor, 1)
        If dValue >= 0 Then
            oAccount.LongPositionsValue -= dValue
        Else
            oAccount.ShortPositionsValue -= dValue
        End If
        oAccount.CurrentEquity = oAccount.CurrentCash + oAccount.LongPositionsValue + oAccount.ShortPositionsValue
    End Sub

    ''' <summary>
    ''' Stores a position (open or historical). bUpdateAccount: an open position made by hand or
    ''' imported moves the account by its transactions' amounts and value; a closed one by its
    ''' realized P/L.
    ''' </summary>
    Private Sub AddPosition(ByVal oPosition As IPosition, ByVal bUpdateAccount As Boolean, ByVal bHistorical As Boolean)
        ' With no matching account the position is stored without moving any account.
        Dim oAccount As IAccount = If(mcolAccounts.ContainsAccount(oPosition.AccountName), mcolAccounts.Account(oPosition.AccountName), Nothing)
        If bHistorical Then
            mcolHistPositions.AddPosition(oPosition)
            moPositionData.Insert(oPosition, True)
            ' Hand-added closed positions move cash and RealizedPL by their realized P/L.
            ' ExecuteOrder passes False, since its cash has already moved.
            If bUpdateAccount AndAlso oAccount IsNot Nothing Then
                oAccount.CurrentCash += oPosition.RealizedPL
                oAccount.RealizedPL += oPosition.RealizedPL
                UpdateAccount(oAccount, True)
            End If
            NotifyPosition(CNotificationManager.enuPositionEvent.enuPositionHistoryAdded, oPosition)
        Else
            mcolOpenPositions.AddPosition(oPosition)
            moPositionData.Insert(oPosition, False)
            If moNSManager IsNot Nothing Then moNSManager.AddOpenPosition(oPosition)
            ' An open position made by hand or imported moves cash by every transaction amount,
            ' then adds its market value.
            If bUpdateAccount AndAlso oAccount IsNot Nothing Then
                For Each tTrans As IPosition.TypePositionTransaction In oPosition.Transactions
                    oAccount.CurrentCash += tTrans.dAmount
                Next
                AddPositionValueToAccount(oPosition, oAccount)
                UpdateAccount(oAccount, True)
            End If
            NotifyPosition(CNotificationManager.enuPositionEvent.enuPositionAdded, oPosition)
        End If
    End Sub

    Private Sub UpdateOpenPosition(ByVal oPosition As IPosition)
        moPositionData.Update(oPosition, False)
        If moNSManager IsNot Nothing Then moNSManager.UpdateOpenPosition(oPosition)
        NotifyPosition(CNotificationManager.enuPositionEvent.enuPositionUpdated, oPosition)
    End Sub

    Private Sub UpdateHistoricalPosition(ByVal oPosition As IPosition)
        moPositionData.Update(oPosition, True)
        NotifyPosition(CNotificationManager.enuPositionEvent.enuPositionHistoryUpdated, oPosition)
    End Sub

    Private Sub RemoveOpenPosition(ByVal oPosition As IPosition, Optional ByVal bUpdateUI As Boolean = True)
        ' ExecuteOrder uses this when a position closes, before adding the position to the
        ' history.
        mcolOpenPositions.RemovePosition(oPosition)
        moPositionData.Remove(oPosition, False)
        If bUpdateUI AndAlso moNSManager IsNot Nothing Then moNSManager.RemoveOpenPosition(oPosition)
        NotifyPosition(CNotificationManager.enuPositionEvent.enuPositionRemoved, oPosition)
    End Sub

    Private Sub RemoveHistPosition(ByVal oPosition As IPosition, Optional ByVal bUpdateUI As Boolean = True)
        mcolHistPositions.RemovePosition(oPosition)
        moPositionData.Remove(oPosition, True)
        NotifyPosition(CNotificationManager.enuPositionEvent.enuPositionHistoryRemoved, oPosition)
    End Sub

    ''' <summary>Fills the symbol's open orders from its bars of the given timeframe and marks its positions at the last close.</summary>
    Private Sub ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                       ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IBrokerClient.ProcessSymbolPortfolio
        If moDataManager Is Nothing Then Exit Sub
        Dim oDP As CNSDPBase = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
        If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Exit Sub
        Dim nBar As Integer
        Dim dLastDate As Date
        Dim dLastClose As Double
        moDataManager.GetLastBarInfo(oDP, nBar, dLastDate, dLastClose)
        ' Only the symbol key is matched. An order's own periodicity and compression are not
        ' compared, so these bars fill it whatever timeframe it was placed on.
        For Each oOrder As IOrder In mcolOpenOrders.Orders
            If StrComp(oOrder.Symbol, sSymbol, CompareMethod.Text) = 0 AndAlso StrComp(oOrder.Country, sCountry, CompareMethod.Text) = 0 _
               AndAlso StrComp(oOrder.Exchange, sExchange, CompareMethod.Text) = 0 AndAlso oOrder.SymbolType = nSymbolType Then
                ProcessOrder(oOrder, oDP, nBar, Now)
            End If
        Next
        ' Positions are marked at the last close even when no order was processed.
        UpdatePositionsPL(sSymbol, sCountry, sExchange, nSymbolType, dLastDate, dLastClose)
    End Sub

    Private Sub ProcessEntirePortfolio(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IBrokerClient.ProcessEntirePortfolio
        ' Keys look like "ABC|US|XYZ|n", so each symbol is processed once even with several orders
        ' and a position. The key is case-sensitive, while the matching inside uses text
        ' comparison.
        Dim colDone As New Hashtable
        For Each oOrder As IOrder In mcolOpenOrders.Orders
            Dim sKey As String = oOrder.Symbol & "|" & oOrder.Country & "|" & oOrder.Exchange & "|" & CInt(oOrder.SymbolType)
            If Not colDone.ContainsKey(sKey) Then
                colDone(sKey) = True
                ProcessSymbolPortfolio(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, nPeriodicity, nCompression)
            End If
        Next
        For Each oPosition As IPosition In mcolOpenPositions.Positions
            Dim sKey As String = oPosition.Symbol & "|" & oPosition.Country & "|" & oPosition.Exchange & "|" & CInt(oPosition.SymbolType)
            If Not colDone.ContainsKey(sKey) Then
                colDone(sKey) = True
                ProcessSymbolPortfolio(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, nPeriodicity, nCompression)
            End If
        Next
    End Sub

    ''' <summary>Ticks of a symbol: its open orders fill at the first tick after they were placed that meets them; positions are marked at the last tick.</summary>
    Private Sub NotifyTrades(ByVal oRTData As IOTRTData, ByRef afTicks() As Single, ByRef adTimes() As Date) Implements IOTDataNotifyTicks.NotifyTrades
        ' A call without ticks changes nothing.
        If oRTData Is Nothing OrElse afTicks Is Nothing OrElse afTicks.Length = 0 Then Exit Sub
        For Each oOrder As IOrder In mcolOpenOrders.Orders
            If StrComp(oOrder.Symbol, oRTData.Symbol, CompareMethod.Text) = 0 AndAlso StrComp(oOrder.Country, oRTData.Country, CompareMethod.Text) = 0 _
               AndAlso StrComp(oOrder.Exchange, oRTData.Exchange, CompareMethod.Text) = 0 AndAlso oOrder.SymbolType = oRTData.SymbolType Then
                ' Ticks are scanned in order. The first one after OrderDate that meets the order
                ' fills it, and the rest are skipped for that order.
                For nTick As Integer = 0 To afTicks.Length - 1
                    ' A tick without a time counts as Now.
                    Dim dTime As Date = If(adTimes IsNot Nothing AndAlso nTick < adTimes.Length, adTimes(nTick), Now)
                    ' Ticks at or before the placement time are ignored, so the tick that led to
                    ' an order cannot also fill it.
                    If dTime <= oOrder.OrderDate Then Continue For
                    If oOrder.OrderAtTime <> Nothing AndAlso dTime < oOrder.OrderAtTime Then Continue For
                    Dim dPrice As Double
                    If TickFillPrice(oOrder, afTicks(nTick), dPrice) Then
                        ExecuteOrder(oOrder, dTime, dTime, dPrice)
                        Exit For
                    End If
                Next
            End If
        Next
        ' Positions are marked at the last tick even when orders filled at earlier ticks.
        Dim nLast As Integer = afTicks.Length - 1
        UpdatePositionsPL(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType, _
                          If(adTimes IsNot Nothing AndAlso nLast < adTimes.Length, adTimes(nLast), Now), afTicks(nLast))
    End Sub

    ''' <summary>A finished analysis means new bars: the symbol's orders and positions are processed on that timeframe.</summary>
    Private Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                           ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, _
                           ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, _
                           ByVal nCurrentSignalUnMasked As Integer, ByVal nPreviousSignalUnMasked As Integer) Implements INSAnalyzeNotify.NotifyVote
        ' The saved trade plans are restored before this update fills their orders, so each plan hears of its own order's fill.
        If moTradePlanManager Is Nothing Then moTradePlanManager = IBrokerClient_TradePlanManager
        ' Processing runs whenever the client holds any open order or any open position;
        ' ProcessSymbolPortfolio then limits the work to this symbol.
        If mcolOpenOrders.ContainsOrderEx("", sSymbol, sCountry, sExchange, nSymbolType) OrElse mcolOpenOrders.NumOrders > 0 OrElse mcolOpenPositions.NumPositions > 0 Then
            ProcessSymbolPortfolio(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
        End If
    End Sub
#End Region

#Region " Positions "
    ''' <summary>Closes the account's position in the symbol with a market order (filled from the next bar or tick).</summary>
    Private Function ClosePosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                   ByVal nSymbolType As enuSymbolType, ByVal bConfirmValues As Boolean, ByRef sError As String) As Boolean Implements IBrokerClient.ClosePosition
        If Not mcolOpenPositions.ContainsPosition(sAccountName, sSymbol, sCountry, sExchange, nSymbolType) Then
            sError = TL("There is no open position in '%1'.", sSymbol)
            Return False
        End If
        Dim oPosition As IPosition = mcolOpenPositions.Position(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
        ' A zero-quantity position counts as closed, and no order is made.
        If oPosition.AggregateQuantity = 0 Then Return True
        ' When asked, answering No returns False and leaves the open orders untouched.
        If bConfirmValues AndAlso MsgBox(TL("Close the position in '%1'?", sSymbol), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, TL("Close Position")) <> MsgBoxResult.Yes Then Return False
        ' The symbol's other open orders are cancelled first, so a pending stop or limit cannot
        ' also fill beside the closing order. Failures here are not reported.
        CancelAllOrders(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, sError)
        Dim oOrder As IOrder = New COrder
        With oOrder
            .AccountName = sAccountName
            .Symbol = sSymbol
            .Country = sCountry
            .Exchange = sExchange
            .SymbolType = nSymbolType
            .Periodicity = oPosition.Periodicity
            .Compression = oPosition.Compression
            .PriceFactor = oPosition.PriceFactor
            .Margin = oPosition.Margin
            ' Long positions close with Sell and short ones with Cover, for the absolute quantity.
            ' GTC keeps the order open past its first bar.
            .OrderAction = If(oPosition.AggregateQuantity > 0, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuCover)
            .OrderType = IOrder.enuOrderType.enuMarket
            .TimeInForce = IOrder.enuTimeInForce.enuGTC
            .Quantity = Math.Abs(oPosition.AggregateQuantity)
        End With
        Dim oDP As CNSDPBase = Nothing
        Dim nBar As Integer
        ' The closing order is placed on the last bar and, like any other order, fills from the
        ' next bar or tick.
        If Not SetOrder(oOrder, oDP, nBar, True) Then
            sError = TL("There is no data for '%1' to close the position with.", sSymbol)
            Return False
        End If
        AddOpenOrder(oOrder)
        ProcessOrder(oOrder, oDP, nBar, Now)
        Return True
    End Function

    Private Function CloseAllPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.CloseAllPositionsInAccount
        Dim bPass As Boolean = True
        For Each oPosition As IPosition In mcolOpenPositions.PositionsByAccount(sAccountName)
            bPass = ClosePosition(sAccountName, oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, False, sError) And bPass
        Next
        Return bPass
    End Function

    Private Function CloseSide(ByVal nSign As Integer, ByRef sError As String) As Boolean
        Dim bPass As Boolean = True
        For Each oPosition As IPosition In mcolOpenPositions.Positions
            ' nSign 0 closes all positions, 1 longs and -1 shorts. A zero-quantity position
            ' matches only 0, and ClosePosition then returns True without an order.
            If nSign = 0 OrElse Math.Sign(oPosition.AggregateQuantity) = nSign Then
                bPass = ClosePosition(oPosition.AccountName, oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, False, sError) And bPass
            End If
        Next
        Return bPass
    End Function

    Private Function CloseLongPositions(ByRef sError As String) As Boolean Implements IBrokerClient.CloseLongPositions
        Return CloseSide(1, sError)
    End Function
    Private Function CloseShortPositions(ByRef sError As String) As Boolean Implements IBrokerClient.CloseShortPositions
        Return CloseSide(-1, sError)
    End Function
    Private Function CloseAllPositions(ByRef sError As String) As Boolean Implements IBrokerClient.CloseAllPositions
        Return CloseSide(0, sError)
    End Function

    ''' <summary>A position may be closed when no order of it is still on its way (entered or replaced, not yet live): its live
    ''' orders are cancelled by the close (the trade-plan manager's CloseTradePlan cancels them next).</summary>
    Private Function SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                         ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean Implements IBrokerClient.SafeToClosePosition
        ' Only orders still marked Enter or ReplacePlaced block a close. Orders prepared by
        ' SetOrder are Live and are cancelled by ClosePosition.
        For Each oOrder As IOrder In mcolOpenOrders.Orders
            If StrComp(oOrder.Symbol, sSymbol, CompareMethod.Text) = 0 AndAlso StrComp(oOrder.Country, sCountry, CompareMethod.Text) = 0 _
               AndAlso StrComp(oOrder.Exchange, sExchange, CompareMethod.Text) = 0 AndAlso oOrder.SymbolType = nSymbolType _
               AndAlso (oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderEnter OrElse oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderReplacePlaced) Then
                sError = TL("An order for '%1' is still open.", sSymbol)
                Return False
            End If
        Next
        Return True
    End Function
#End Region

#Region " Accounts "
    ''' <summary>No commission: the settings a new account starts from.</summary>
    Private Shared Function InitializeCommissions() As IAccount.TypeAccountCommission
        ' Stocks are per trade and futures per contract, all Net, with the rates left at their
        ' defaults, so new accounts pay nothing unless a minimum is enabled.
        Dim tCommissions As New IAccount.TypeAccountCommission
        tCommissions.nCommissionTypeStocks = enuCalculationMethod.enuCalculationMethodNet
        tCommissions.nCommissionReferenceStocks = IAccount.enuCommissionReference.enuTrade
        tCommissions.nCommissionTypeFutures = enuCalculationMethod.enuCalculationMethodNet
        tCommissions.nCommissionReferenceFutures = IAccount.enuCommissionReference.enuShareContract
        tCommissions.nCommissionTypeFunds = enuCalculationMethod.enuCalculationMethodNet
        tCommissions.nCommissionTypeOptions = enuCalculationMethod.enuCalculationMethodNet
        Return tCommissions
    End Function

    Private Sub UpdateAccount(ByVal oAccount As IAccount, ByVal bNotify As Boolean)
        ' Equity is recomputed before saving, so the stored equity always equals cash plus the
        ' long and short values.
        oAccount.CurrentEquity = oAccount.CurrentCash + oAccount.LongPositionsValue + oAccount.ShortPositionsValue
        moAccountData.Update(oAccount)
        If moNSManager IsNot Nothing Then moNSManager.UpdateAccount(oAccount)
        If bNotify Then NotifyAccount(CNotificationManager.enuAccountEvent.enuAccountUpdated, oAccount)
    End Sub

    Private Function AddAccount(ByVal sAccountName As String, ByVal sAccountNumber As String, ByVal dCash As Double, _
                                ByRef tCommissions As IAccount.TypeAccountCommission, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, _
                                ByRef sError As String) As Boolean Implements IBrokerClient.AddAccount
        ' Names that are only spaces are refused.
        If sAccountName Is Nothing OrElse sAccountName.Trim.Length = 0 Then
            sError = TL("An account needs a name.")
            Return False
        End If
        If mcolAccounts.ContainsAccount(sAccountName) Then
            sError = TL("The account '%1' already exists.", sAccountName)
            Return False
        End If
        Dim oAccount As IAccount = New CAccount
        With oAccount
            .AccountName = sAccountName
            ' A blank number becomes the account name. DeleteAccount removes the stored row by
            ' this number.
            .AccountNumber = If(sAccountNumber Is Nothing OrElse sAccountNumber.Length = 0, sAccountName, sAccountNumber)
            .OpeningBalance = dCash
            .CurrentCash = dCash
            .MorningCash = dCash
            .CurrentEquity = dCash
            .Margin = dMargin
            .SetCommissions(tCommissions)
            ' The opening deposit is the account's first transaction; ResetAccount keeps only this
            ' one.
            .AddTransaction(Now, IAccount.enuTransactionType.enuDeposit, dCash, TL("Opening balance"))
        End With
        mcolAccounts.AddAccount(sAccountName, oAccount)
        ' The first account becomes the default even when bDefaultAccount is False.
        If bDefaultAccount OrElse mcolAccounts.NumAccounts = 1 Then mcolAccounts.SetDefaultAccount(sAccountName)
        ' Update also writes a new account; no separate insert is made.
        moAccountData.Update(oAccount)
        If moNSManager IsNot Nothing Then moNSManager.AddAccount(oAccount)
        NotifyAccount(CNotificationManager.enuAccountEvent.enuAccountAdded, oAccount)
        Return True
    End Function

    ''' <summary>Empties the account (orders, positions, history) and restores its opening balance.</summary>
    Private Function ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.ResetAccount
        If Not mcolAccounts.ContainsAccount(sAccountName) Then
            sError = TL("The account '%1' does not exist.", sAccountName)
            Return False
        End If
        Dim oAccount As IAccount = mcolAccounts.Account(sAccountName)
        RemoveAccountContents(sAccountName)
        With oAccount
            ' Deletion runs from the end down to a single transaction: with 5, indexes 4, 3, 2 and
            ' 1 go.
            Do While .NumTransactions > 1
                .DeleteTransaction(.NumTransactions - 1)
            Loop
            ' UpdateAccount below recomputes equity from the restored cash and the zeroed values.
            .CurrentCash = .OpeningBalance
            .MorningCash = .OpeningBalance
            .LongPositionsValue = 0
            .ShortPositionsValue = 0
            .RealizedPL = 0
        End With
        UpdateAccount(oAccount, True)
        Return True
    End Function

    Private Sub RemoveAccountContents(ByVal sAccountName As String)
        ' Orders and positions leave memory and the window one by one but raise no events. Their
        ' stored rows go in bulk below.
        For Each oOrder As IOrder In mcolOpenOrders.OrdersByAccount(sAccountName)
            mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)
            If moNSManager IsNot Nothing Then moNSManager.RemoveOpenOrder(oOrder)
        Next
        For Each oOrder As IOrder In mcolHistOrders.OrdersByAccount(sAccountName)
            mcolHistOrders.RemoveOrder(oOrder)
        Next
        For Each oPosition As IPosition In mcolOpenPositions.PositionsByAccount(sAccountName)
            mcolOpenPositions.RemovePosition(oPosition)
            If moNSManager IsNot Nothing Then moNSManager.RemoveOpenPosition(oPosition)
        Next
        For Each oPosition As IPosition In mcolHistPositions.PositionsByAccount(sAccountName)
            mcolHistPositions.RemovePosition(oPosition)
        Next
        moOrderData.RemoveAllByAccount(sAccountName)
        moPositionData.RemoveAllByAccount(sAccountName)
        ' Trade plans of the account are removed only if the manager has been made.
        If moTradePlanManager IsNot Nothing Then moTradePlanManager.RemovePlansByAccount(sAccountName)
    End Sub

    Private Function SetDefaultAccount(ByVal sAccountName As String) As Boolean Implements IBrokerClient.SetDefaultAccount
        If Not mcolAccounts.SetDefaultAccount(sAccountName) Then Return False
        ' Every account is rewritten, since the previous default's flag changed too.
        For Each oAccount As IAccount In mcolAccounts.Accounts
            moAccountData.Update(oAccount)
        Next
        NotifyAccount(CNotificationManager.enuAccountEvent.enuAccountDefaultChanged, mcolAccounts.Account(sAccountName))
        Return True
    End Function

    Private Function DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.DeleteAccount
        If Not mcolAccounts.ContainsAccount(sAccountName) Then
            sError = TL("The account '%1' does not exist.", sAccountName)
            Return False
        End If
        Dim oAccount As IAccount = mcolAccounts.Account(sAccountName)
        RemoveAccountContents(sAccountName)
        ' The account leaves memory, then its Accounts row is deleted by broker and number through
        ' a parameterized query.
        mcolAccounts.RemoveAccount(sAccountName)
        If moBrokerageDB IsNot Nothing Then
            Dim oQD As QueryDef = moBrokerageDB.CreateQueryDef("", "PARAMETERS [parBrokerage] Text, [parAccountNumber] Text; " & _
                                                                "Delete From [Accounts] Where [Brokerage] = [parBrokerage] And [AccountNumber] = [parAccountNumber]")
            oQD.Parameters("parBrokerage").Value = msName
            oQD.Parameters("parAccountNumber").Value = oAccount.AccountNumber
            oQD.Execute()
        End If
        If moNSManager IsNot Nothing Then moNSManager.RemoveAccount(sAccountName)
        NotifyAccount(CNotificationManager.enuAccountEvent.enuAccountRemoved, oAccount)
        Return True
    End Function

    Private Function DeleteAllAccounts(ByRef sError As String) As Boolean Implements IBrokerClient.DeleteAllAccounts
        Dim bPass As Boolean = True
        Dim asNames() As String = Nothing
        If mcolAccounts.GetAccountNames(asNames) > 0 Then
            For Each sName As String In asNames
                bPass = DeleteAccount(sName, sError) And bPass
            Next
        End If
        Return bPass
    End Function

    Private Sub moNSManager_OnAccountAdd()
        Dim oAccount As IAccount = New CAccount
        Dim asNames() As String = Nothing
        mcolAccounts.GetAccountNames(asNames)
        ' asNumbers matches asNames in length; with no accounts it is an empty array, with upper
        ' bound -1.
        Dim asNumbers(If(asNames Is Nothing, -1, asNames.Length - 1)) As String
        For nIndex As Integer = 0 To asNumbers.Length - 1
            asNumbers(nIndex) = mcolAccounts.Account(asNames(nIndex)).AccountNumber
        Next
        Dim oSetup As New frmAccountSetup
        oSetup.Initialize(asNames, asNumbers, Nothing, True)
        If oSetup.ShowDialog(moNSManager) <> DialogResult.OK Then Exit Sub
        oSetup.GetValues(oAccount)
        Dim sError As String = ""
        ' Copied into a local because AddAccount takes the commissions ByRef.
        Dim tCommissions As IAccount.TypeAccountCommission = oAccount.Commissions
        If Not AddAccount(oAccount.AccountName, oAccount.AccountNumber, oAccount.OpeningBalance, tCommissions, oAccount.Margin, oAccount.DefaultAccount, sError) Then
            MsgBox(sError, MsgBoxStyle.Exclamation, TL("Add Account"))
            Exit Sub
        End If
        ' Settings that AddAccount does not take are copied onto the stored account afterwards and
        ' saved with it.
        Dim oNew As IAccount = mcolAccounts.Account(oAccount.AccountName)
        oNew.TaxType = oAccount.TaxType
        oNew.RequireNotificationConfirmation = oAccount.RequireNotificationConfirmation
        oNew.CurrentBP = oAccount.CurrentBP
        UpdateAccount(oNew, True)
    End Sub

    Private Sub moNSManager_OnAccountEdit(ByVal sAccountName As String)
        If Not mcolAccounts.ContainsAccount(sAccountName) Then Exit Sub
        Dim oAccount As IAccount = mcolAccounts.Account(sAccountName)
        Dim oSetup As New frmAccountSetup
        ' GetValues writes straight into the live account object, which is then saved and
        ' announced.
        oSetup.Initialize(New String() {}, New String() {}, oAccount, True)
        If oSetup.ShowDialog(moNSManager) <> DialogResult.OK Then Exit Sub
        oSetup.GetValues(oAccount)
        UpdateAccount(oAccount, True)
    End Sub

    Private Sub moNSManager_OnAccountRemove(ByVal sAccountName As String)
        If MsgBox(TL("Delete the account '%1' with its orders and positions?", sAccountName), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, TL("Delete Account")) <> MsgBoxResult.Yes Then Exit Sub
        Dim sError As String = ""
        If Not DeleteAccount(sAccountName, sError) Then MsgBox(sError, MsgBoxStyle.Exclamation, TL("Delete Account"))
    End Sub

    ''' <summary>Imports a broker statement file into the account (ImportPortfolio's readers).</summary>
    Private Sub moNSManager_OnAccountImport(ByVal sAccountName As String)
        ' Using disposes the dialog on every exit, including a cancel.
        Using oDialog As New OpenFileDialog
            oDialog.Title = TL("Import Portfolio")
            oDialog.Filter = TL("Statement files") & " (*.csv;*.txt)|*.csv;*.txt|" & TL("All files") & " (*.*)|*.*"
            If oDialog.ShowDialog(moNSManager) <> DialogResult.OK Then Exit Sub
            Dim sError As String = ""
            Dim nOpen As Integer
            Dim nHist As Integer
            If ImportStatement(oDialog.FileName, sAccountName, nOpen, nHist, sError) Then
                MsgBox(TL("Imported %1 open and %2 closed position entries.", nOpen, nHist), MsgBoxStyle.Information, TL("Import Portfolio"))
            Else
                MsgBox(sError, MsgBoxStyle.Exclamation, TL("Import Portfolio"))
            End If
        End Using
    End Sub
#End Region

#Region " Portfolio import, notifications, trade plans "
    ''' <summary>
    ''' Imports a portfolio: a statement file of Interactive Brokers or MB Trading (told apart by
    ''' the header line) into the default account.
    ''' </summary>
    Private Sub ImportPortfolio(ByVal sDBPath As String) Implements IBrokerClient.ImportPortfolio
        ' Nothing happens without a default account or when the file does not exist; sDBPath is
        ' the statement file passed to ImportStatement.
        If mcolAccounts.DefaultAccount Is Nothing OrElse Not IO.File.Exists(sDBPath) Then Exit Sub
        Dim sError As String = ""
        Dim nOpen As Integer
        Dim nHist As Integer
        If Not ImportStatement(sDBPath, mcolAccounts.DefaultAccount.AccountName, nOpen, nHist, sError) Then
            ' Failures are logged, not shown, since this path has no dialog of its own.
            LogError(New InvalidOperationException(sError), 0, sError, "", False)
        End If
    End Sub

    ''' <summary>Reads the statement's header and hands the rest to the reader of its broker.</summary>
    Private Function ImportStatement(ByVal sFile As String, ByVal sAccountName As String, ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        ' Using closes the file on every return, including returns from inside the readers.
        Using oReader As New IO.StreamReader(sFile)
            Dim sHeader As String = oReader.ReadLine
            If sHeader Is Nothing Then
                sError = TL("The file is empty.")
                Return False
            End If
            ' MB Trading statements carry TradeDate and BuySellCode columns; Interactive Brokers'
            ' (tab separated) Symbol, Date Time, Quantity, Price.
            If InStr(sHeader, "TradeDate", CompareMethod.Text) > 0 OrElse InStr(sHeader, "BuySellCode", CompareMethod.Text) > 0 Then
                Return LoadMBTradingFile(sHeader, oReader, sAccountName, nOpenPositions, nHistPositions, sError)
            End If
            Return LoadIBFile(sHeader, oReader, sAccountName, nOpenPositions, nHistPositions, sError)
        End Using
    End Function

    Private Sub ShowNotifications() Implements IBrokerClient.ShowNotifications
        ' The window is built and filled once, with open notifications marked True and historical
        ' ones False.
        If moNotifyConfirm Is Nothing OrElse moNotifyConfirm.IsDisposed Then
            moNotifyConfirm = New frmNotifyConfirm
            ' Assigning the form to the WithEvents field hooks its handled events.
            moOrderNotifyMgr = moNotifyConfirm
            For Each oNotify As IOrderNotification In mcolOpenNotifications.Notifications
                moNotifyConfirm.AddNotification(oNotify, True)
            Next
            For Each oNotify As IOrderNotification In mcolHistNotifications.Notifications
                moNotifyConfirm.AddNotification(oNotify, False)
            Next
        End If
        moNotifyConfirm.Show()
        moNotifyConfirm.BringToFront()
    End Sub

    Private Sub AddOpenNotification(ByVal oNotification As IOrderNotification) Implements IBrokerClient.AddOpenNotification
        With oNotification
            ' Duplicates by account, symbol key and Date are ignored; these are the same fields
            ' the stored row is later deleted by.
            If mcolOpenNotifications.ContainsNotification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date) Then Exit Sub
        End With
        mcolOpenNotifications.AddNotification(oNotification)
        moNotificationData.Insert(oNotification, False)
        If moNotifyConfirm IsNot Nothing AndAlso Not moNotifyConfirm.IsDisposed Then moNotifyConfirm.AddNotification(oNotification, True)
        ' Subscribers get Nothing in place of the notification, so they learn that something
        ' changed but not what.
        If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyOrderNotificationEvent(msName, CNotificationManager.enuOrderNotificationEvent.enuOrderSubmitted, Nothing)
    End Sub

    Private Sub ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IBrokerClient.ClearOpenNotifications
        ' Matching ignores case. Each match leaves memory, storage and the window; historical
        ' notifications are not touched.
        For Each oNotify As IOrderNotification In mcolOpenNotifications.Notifications
            If StrComp(oNotify.AccountName, sAccountName, CompareMethod.Text) = 0 AndAlso StrComp(oNotify.Symbol, sSymbol, CompareMethod.Text) = 0 _
               AndAlso StrComp(oNotify.Country, sCountry, CompareMethod.Text) = 0 AndAlso StrComp(oNotify.Exchange, sExchange, CompareMethod.Text) = 0 _
               AndAlso oNotify.SymbolType = nSymbolType Then
                mcolOpenNotifications.RemoveNotification(oNotify.AccountName, oNotify.Symbol, oNotify.Country, oNotify.Exchange, oNotify.SymbolType, oNotify.Date)
                moNotificationData.Remove(oNotify, False)
                If moNotifyConfirm IsNot Nothing AndAlso Not moNotifyConfirm.IsDisposed Then moNotifyConfirm.RemoveNotification(oNotify, True)
            End If
        Next
    End Sub

    ''' <summary>Any plan the trade plan engine accepts can run on paper.</summary>
    Private Function ValidateTradePlan(ByVal oTradePlan As ITradePlan, ByRef sError As String) As Boolean Implements IBrokerClient.ValidateTradePlan
        If oTradePlan Is Nothing Then
            sError = TL("There is no trade plan.")
            Return False
        End If
        ' Only the plan's existence and its account are checked here.
        If Not mcolAccounts.ContainsAccount(oTradePlan.AccountName) Then
            sError = TL("The account '%1' does not exist.", oTradePlan.AccountName)
            Return False
        End If
        Return True
    End Function
#End Region

End Class
