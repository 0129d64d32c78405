Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTBrokerageUtility2008

''' <summary>
''' The piece of CBrokerManager that the pilot language reaches the brokerage through (INSBrokerage):
''' each member goes to the broker client it names, its accounts, orders, positions and trade plan
''' manager. A broker is named by its connection name (as BrokerList gives it); "" is the default broker.
''' </summary>
Partial Public Class CBrokerManager
    Implements INSBrokerage

    ''' <summary>
    ''' The default client when sBroker is "" or its connection name; else the client registered under
    ''' sBroker, or under the broker of the saved connection sBroker. Nothing (with sError) when none is.
    ''' </summary>
    Private Function BrokerageClient(ByVal sBroker As String, Optional ByRef sError As String = "") As IBrokerClient
        ' The default client is checked first. Naming it by "" or by its own connection name never
        ' needs a registry or settings lookup.
        Dim oClient As IBrokerClient = IBrokerManager_DefaultBroker
        If Not oClient Is Nothing Then
            ' The match ignores case, so "live" finds a default client named "Live". With no
            ' default client, "" falls through to the registry and settings lookups below.
            If Len(sBroker) = 0 OrElse StrComp(oClient.Name, sBroker, CompareMethod.Text) = 0 Then Return oClient
        End If
        ' Second step: a client registered directly under the given name.
        If mcolBrokers.ContainsClient(sBroker) Then Return mcolBrokers.Client(sBroker)

        ' Third step: sBroker is treated as a saved connection, and the settings in the brokerage
        ' database give the broker it belongs to. For example, if "Paper" is not registered but
        ' its saved connection maps to key "SimBroker", and a client is registered under
        ' "SimBroker", that client is returned.
        Dim oSettings As CBrokerSettings = New CBrokerSettings(CDBUtils.BrokerageDBPath)
        Dim sKey As String = oSettings.GetBroker(sBroker)
        ' The settings object is disposed as soon as the key is read, before any return.
        oSettings.Dispose()
        If mcolBrokers.ContainsClient(sKey) Then Return mcolBrokers.Client(sKey)

        ' sError is set only on this path. Callers that pass no sError get just Nothing back.
        sError = TL("Broker '%1' does not exist!", sBroker)
        Return Nothing
    End Function

    ''' <summary>
    ''' Logs the exception with the current Err number and description. The native exception text
    ''' collected by the Catch filter is appended to the stack trace.
    ''' </summary>
    Private Sub LogBrokerageError(ByVal ex As Exception, ByVal sNativeFilter As String)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeFilter, False)
    End Sub

#Region "INSBrokerage - brokers"

    Private Function INSBrokerage_BrokerList(ByRef asBrokers() As String) As Integer Implements INSBrokerage.BrokerList
        ' Same list as IBrokerManager.BrokerList. The names it returns are the ones the other
        ' members accept as sBroker.
        Return IBrokerManager_BrokerList(asBrokers)
    End Function

    ''' <summary>Connects sBroker as the default broker, then makes sAccountName (when given) its default account.</summary>
    Private Function INSBrokerage_SetDefaultBroker(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean Implements INSBrokerage.SetDefaultBroker
        Dim sNativeFilter As String = String.Empty
        Try
            ' The broker must become the default first, because the account step below works on
            ' IBrokerManager_DefaultBroker.
            If Not IBrokerManager_SetDefaultBroker(sBroker, sError) Then Return False
            ' An empty account name means only the broker is changed. This counts as success.
            If Len(sAccountName) = 0 Then Return True
            ' A False result from SetDefaultAccount is taken to mean the account is unknown. The
            ' broker stays the default even then.
            If IBrokerManager_DefaultBroker.SetDefaultAccount(sAccountName) Then Return True
            sError = TL("The account '%1' does not exist.", sAccountName)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            LogBrokerageError(ex, sNativeFilter)
            sError = ex.Message
        End Try
        ' Reached when the account could not be set or an exception was caught. In both cases
        ' sError already holds the message.
        Return False
    End Function

    Private Function INSBrokerage_BrokerageDBPath() As String Implements INSBrokerage.BrokerageDBPath
        Return CDBUtils.BrokerageDBPath
    End Function

    Private Function INSBrokerage_Connected(ByVal sBroker As String) As Boolean Implements INSBrokerage.Connected
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        ' An unknown broker reads as not connected rather than raising an error.
        Return Not oClient Is Nothing AndAlso oClient.Connected
    End Function

    ''' <summary>The connection name of the default broker ("" while none is connected).</summary>
    Private ReadOnly Property INSBrokerage_CurrentBroker() As String Implements INSBrokerage.CurrentBroker
        Get
            Dim oClient As IBrokerClient = IBrokerManager_DefaultBroker
            If oClient Is Nothing Then Return ""
            Return oClient.Name
        End Get
    End Property

    Private Function INSBrokerage_DefaultRoute(ByVal sBroker As String) As String Implements INSBrokerage.DefaultRoute
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        ' Gives "" both for an unknown broker and for a broker without a default route.
        If oClient Is Nothing OrElse oClient.DefaultRoute Is Nothing Then Return ""
        Return oClient.DefaultRoute.Name
    End Function

    Private Sub INSBrokerage_ShowPositions(ByVal sBroker As String) Implements INSBrokerage.ShowPositions
        Dim sNativeFilter As String = String.Empty
        Try
            Dim oClient As IBrokerClient = BrokerageClient(sBroker)
            ' An unknown broker is ignored silently. No error is reported to the caller.
            If Not oClient Is Nothing Then oClient.ShowPositionInfo()
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            LogBrokerageError(ex, sNativeFilter)
        End Try
    End Sub

#End Region

#Region "INSBrokerage - accounts"

    Private Function INSBrokerage_Account(ByVal sBroker As String, ByVal sAccountName As String) As IAccount Implements INSBrokerage.Account
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return Nothing
        ' Returns whatever the account collection gives for the name. An unknown broker gives
        ' Nothing.
        Return oClient.AccountCollection.Account(sAccountName)
    End Function

    Private Function INSBrokerage_AccountNames(ByVal sBroker As String, ByRef asAccountNames() As String) As Integer Implements INSBrokerage.AccountNames
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        Return oClient.AccountCollection.GetAccountNames(asAccountNames)
    End Function

    ''' <summary>The name of the broker's default account ("" when it has none).</summary>
    Private Function INSBrokerage_DefaultAccount(ByVal sBroker As String) As String Implements INSBrokerage.DefaultAccount
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        ' Gives "" both for an unknown broker and for a broker without a default account.
        If oClient Is Nothing OrElse oClient.DefaultAccount Is Nothing Then Return ""
        Return oClient.DefaultAccount.AccountName
    End Function

    Private Function INSBrokerage_AddAccount(ByVal sBroker As String, ByVal sAccountName As String, _
                        ByVal sAccountNumber As String, ByVal dCash As Double, _
                        ByRef tCommissions As IAccount.TypeAccountCommission, _
                        ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, ByRef sError As String) As Boolean Implements INSBrokerage.AddAccount
        Dim sNativeFilter As String = String.Empty
        Try
            ' sError is passed on, so an unknown broker reports "Broker '%1' does not exist!" to
            ' the caller.
            Dim oClient As IBrokerClient = BrokerageClient(sBroker, sError)
            If oClient Is Nothing Then Return False
            ' Success and the error text come from the client itself.
            Return oClient.AddAccount(sAccountName, sAccountNumber, dCash, tCommissions, dMargin, bDefaultAccount, sError)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            LogBrokerageError(ex, sNativeFilter)
            ' After a caught exception there is no Return, so the function yields the Boolean
            ' default, False, and sError holds the exception message. DeleteAccount, ResetAccount
            ' and CreateTradePlan below end the same way.
            sError = ex.Message
        End Try
    End Function

    Private Function INSBrokerage_DeleteAccount(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean Implements INSBrokerage.DeleteAccount
        Dim sNativeFilter As String = String.Empty
        Try
            Dim oClient As IBrokerClient = BrokerageClient(sBroker, sError)
            If oClient Is Nothing Then Return False
            ' Success and the error text come from the client.
            Return oClient.DeleteAccount(sAccountName, sError)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            LogBrokerageError(ex, sNativeFilter)
            sError = ex.Message
        End Try
    End Function

    Private Function INSBrokerage_ResetAccount(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean Implements INSBrokerage.ResetAccount
        Dim sNativeFilter As String = String.Empty
        Try
            Dim oClient As IBrokerClient = BrokerageClient(sBroker, sError)
            If oClient Is Nothing Then Return False
            ' Success and the error text come from the client.
            Return oClient.ResetAccount(sAccountName, sError)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            LogBrokerageError(ex, sNativeFilter)
            sError = ex.Message
        End Try
    End Function

#End Region

#Region "INSBrokerage - open orders, open positions"

    Private Function INSBrokerage_OpenOrders(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
                        ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef aoOpenOrders() As IOrder) As Integer Implements INSBrokerage.OpenOrders
        ' The query members below don't use Try/Catch and give no error text. An unknown broker
        ' yields 0 or Nothing, the same as a broker with no matches.
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        ' Orders are filtered by account and by symbol, country, exchange and symbol type. They
        ' come back in aoOpenOrders, and the count is returned.
        Return oClient.OpenOrderCollection.OrdersExVB6(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, aoOpenOrders)
    End Function

    Private Function INSBrokerage_OpenOrderSymbols(ByVal sBroker As String, ByVal sAccountName As String, _
                              ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer Implements INSBrokerage.OpenOrderSymbols
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        ' The four ByRef arrays are filled by the collection and are read together as one symbol
        ' per index. The return value is their count.
        Return oClient.OpenOrderCollection.GetSymbols(sAccountName, asSymbols, asCountries, asExchanges, anSymbolTypes)
    End Function

    Private Function INSBrokerage_OpenPosition(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
                          ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IPosition Implements INSBrokerage.OpenPosition
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return Nothing
        ' Gives the account's one position for the symbol, as the collection resolves it.
        Return oClient.OpenPositionCollection.Position(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
    End Function

    Private Function INSBrokerage_OpenPositionSymbols(ByVal sBroker As String, ByVal sAccountName As String, _
                                 ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer Implements INSBrokerage.OpenPositionSymbols
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        ' Same parallel-array form as OpenOrderSymbols, but drawn from open positions.
        Return oClient.OpenPositionCollection.GetSymbols(sAccountName, asSymbols, asCountries, asExchanges, anSymbolTypes)
    End Function

    Private Function INSBrokerage_NumOpenOrders(ByVal sBroker As String, ByVal sAccountName As String) As Integer Implements INSBrokerage.NumOpenOrders
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        ' Counts are taken per account from the broker's own collections. Nothing is cached here.
        Return oClient.OpenOrderCollection.NumOrdersByAccount(sAccountName)
    End Function

    Private Function INSBrokerage_NumOpenPositions(ByVal sBroker As String, ByVal sAccountName As String) As Integer Implements INSBrokerage.NumOpenPositions
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        Return oClient.OpenPositionCollection.NumPositionsByAccount(sAccountName)
    End Function

    Private Function INSBrokerage_NumPositionsLong(ByVal sBroker As String, ByVal sAccountName As String) As Integer Implements INSBrokerage.NumPositionsLong
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        ' Long, active and pending counts each come from the open position collection of the named
        ' broker.
        Return oClient.OpenPositionCollection.NumLong(sAccountName)
    End Function

    Private Function INSBrokerage_NumPositionsActive(ByVal sBroker As String, ByVal sAccountName As String) As Integer Implements INSBrokerage.NumPositionsActive
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        Return oClient.OpenPositionCollection.NumActive(sAccountName)
    End Function

    Private Function INSBrokerage_NumPositionsPending(ByVal sBroker As String, ByVal sAccountName As String) As Integer Implements INSBrokerage.NumPositionsPending
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        Return oClient.OpenPositionCollection.NumPending(sAccountName)
    End Function

#End Region

#Region "INSBrokerage - trade plans"

    ''' <summary>A trade plan from template sTemplate for fQuantity (0: the template sizes it), on the current bar of sSymbol.</summary>
    Private Function INSBrokerage_CreateTradePlan(ByVal sBroker As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByRef sError As String) As Boolean Implements INSBrokerage.CreateTradePlan
        Dim sNativeFilter As String = String.Empty
        Try
            ' An unknown broker leaves sError set by BrokerageClient.
            Dim oClient As IBrokerClient = BrokerageClient(sBroker, sError)
            If oClient Is Nothing Then Return False
            ' The call passes symbol and country but no exchange or symbol type, and a fixed "" as
            ' the first argument.
            Return oClient.TradePlanManager.CreateTradePlanAutoEx("", sTemplate, sSymbol, sCountry, sAccountName, nOrderAction, fQuantity, sError)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            LogBrokerageError(ex, sNativeFilter)
            sError = ex.Message
        End Try
    End Function

    Private Function INSBrokerage_CreateTradePlanEx(ByVal sBroker As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nOrderAction As IOrder.enuOrderAction, ByRef sError As String) As Boolean Implements INSBrokerage.CreateTradePlanEx
        ' Calls CreateTradePlan with a quantity of 0, so the size comes from the template.
        Return INSBrokerage_CreateTradePlan(sBroker, sTemplate, sAccountName, sSymbol, sCountry, nOrderAction, 0, sError)
    End Function

    ''' <summary>Closes the trade plan of the symbol in the current trade plan manager (the default broker's).</summary>
    Private Function INSBrokerage_CloseTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean Implements INSBrokerage.CloseTradePlan
        ' Unlike the create and query members, there is no sBroker parameter. The call always goes
        ' to the current trade plan manager via WithCurrentTradePlanManager. The lambda hands
        ' sCallError straight back as the delegate's ByRef sError.
        Return WithCurrentTradePlanManager(Function(oPlanMgr As ITradePlanManager, ByRef sCallError As String) oPlanMgr.CloseTradePlan(sSymbol, sCountry, sExchange, nSymbolType, sCallError), sError)
    End Function

    Private Function INSBrokerage_CloseAllTradePlansInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements INSBrokerage.CloseAllTradePlansInAccount
        ' Closes every trade plan of the account in the current trade plan manager only.
        Return WithCurrentTradePlanManager(Function(oPlanMgr As ITradePlanManager, ByRef sCallError As String) oPlanMgr.CloseAllTradePlansInAccount(sAccountName, sCallError), sError)
    End Function

    Private Function INSBrokerage_CloseAllTradePlans(ByRef sError As String) As Boolean Implements INSBrokerage.CloseAllTradePlans
        ' Closes all trade plans in the current trade plan manager. Plans held by other registered
        ' brokers are not reached.
        Return WithCurrentTradePlanManager(Function(oPlanMgr As ITradePlanManager, ByRef sCallError As String) oPlanMgr.CloseAllTradePlans(sCallError), sError)
    End Function

    ''' <summary>A call on the current trade plan manager (the default broker's) that reports its error in sError.</summary>
    Private Delegate Function TradePlanManagerCall(ByVal oPlanMgr As ITradePlanManager, ByRef sError As String) As Boolean

    ''' <summary>Runs oCall on the current trade plan manager; False with sError when no broker is connected or the call fails.</summary>
    Private Function WithCurrentTradePlanManager(ByVal oCall As TradePlanManagerCall, ByRef sError As String) As Boolean
        ' Brings the lookup, the no-broker message and native exception logging into one place for
        ' the three Close members.
        Dim sNativeFilter As String = String.Empty
        Try
            Dim oPlanMgr As ITradePlanManager = CurrentTradePlanManager(True)
            ' A missing manager is reported as "No broker is connected." without calling oCall.
            If oPlanMgr Is Nothing Then
                sError = TL("No broker is connected.")
                Return False
            End If
            ' sError is passed ByRef through the delegate, so the caller sees the error text the
            ' manager wrote.
            Return oCall(oPlanMgr, sError)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            LogBrokerageError(ex, sNativeFilter)
            ' The function has no Return after the Catch, so it yields False, with the exception
            ' message in sError.
            sError = ex.Message
        End Try
    End Function

    Private Function INSBrokerage_ActiveTradeplan(ByVal sBroker As String, ByVal sAccountName As String, _
                             ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                             ByVal nSymbolType As enuSymbolType) As ITradePlan Implements INSBrokerage.ActiveTradeplan
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return Nothing
        ' Gives the account's active plan for the symbol. An unknown broker gives Nothing.
        Return oClient.TradePlanManager.ActiveTradePlan(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
    End Function

    Private Function INSBrokerage_ActiveTradeplanSymbols(ByVal sBroker As String, ByVal sAccountName As String, _
                                    ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer Implements INSBrokerage.ActiveTradeplanSymbols
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        ' Fills the same four parallel arrays as the position and order symbol lists and returns
        ' their count.
        Return oClient.TradePlanManager.ActiveTradeplanSymbols(sAccountName, asSymbols, asCountries, asExchanges, anSymbolTypes)
    End Function

    Private Function INSBrokerage_NumActiveTradeplans(ByVal sBroker As String, ByVal sAccountName As String) As Integer Implements INSBrokerage.NumActiveTradeplans
        Dim oClient As IBrokerClient = BrokerageClient(sBroker)
        If oClient Is Nothing Then Return 0
        ' Counted per account by the named broker's trade plan manager.
        Return oClient.TradePlanManager.NumActiveTradeplans(sAccountName)
    End Function

    ''' <summary>The state of the symbol's trade plan on its bars of the given periodicity and compression.</summary>
    Private Function INSBrokerage_TradeplanState(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ITradePlan.TypeTradePlanState Implements INSBrokerage.TradeplanState
        ' tState starts at the structure's default value. That value is returned for an unknown
        ' broker or after a caught exception, and there is no error text.
        Dim tState As ITradePlan.TypeTradePlanState
        Dim sNativeFilter As String = String.Empty
        Try
            Dim oClient As IBrokerClient = BrokerageClient(sBroker)
            If oClient Is Nothing Then Return tState
            ' The symbol's data for the given periodicity and compression comes from
            ' moDataManager.GetDP. The trade plan manager reads the state from it, with a fixed
            ' second argument of 0.
            tState = oClient.TradePlanManager.TradePlanState(moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression), 0)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            ' The exception is logged only. The caller cannot tell it apart from an unknown
            ' broker.
            LogBrokerageError(ex, sNativeFilter)
        End Try
        Return tState
    End Function

#End Region

End Class
