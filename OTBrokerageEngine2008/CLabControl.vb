' Runs a lab-mode paper trading session that the caller advances one bar at a time.
' StartLabSession connects the paper client, clears fulcrums, deletes the accounts and adds one
' lab account with fixed commissions, while ContinueLabSession only reconnects, leaving accounts
' as they are. AdvanceBar gathers each distinct instrument referenced by active trade plans,
' fulcrums, open orders and open positions, then sends one vote per instrument to the client, its
' trade plan manager and its fulcrum manager and refreshes its chart. EndLabSession disconnects,
' and Dispose calls it.
Imports System.Windows.Forms
Imports dao
Imports AlbeTix
Imports OTBrokerageUtility2008
Imports OTUtility2008.modMathUtils

Friend Class CLabControl
    Implements ILabControl

#Region " Class Variables "

    Private moPaperClient As IBrokerClient
    Private moDataManager As IDataManager
    Private moAnalyzeManager As IAnalyzeManager
    Private moOTUtility As IOTUtility
    Private moNotifyManager As CNotificationManager
    Private moAlertManager As IAlertManager
    Private moBrokerageDB As Database
    ''' <summary>
    ''' Set by StartLabSession and passed as the lab account's starting balance; nothing else here
    ''' reads it.
    ''' </summary>
    Private mdStartBalance As Double

#End Region

#Region " Construction Code "

    ''' <summary>
    ''' Only stores the references; the client is not connected until a session is started or
    ''' continued.
    ''' </summary>
    Friend Sub New(ByVal oDataManager As IDataManager, _
               ByVal oAnalyzeManager As IAnalyzeManager, _
               ByVal oPaperClient As IBrokerClient, _
               ByVal oOTUtility As IOTUtility, _
               ByVal oNotifyManager As CNotificationManager, _
                ByVal oAlertManager As IAlertManager, _
               ByVal oBrokerageDB As Database)

        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moPaperClient = oPaperClient
        moOTUtility = oOTUtility
        moNotifyManager = oNotifyManager
        moAlertManager = oAlertManager
        moBrokerageDB = oBrokerageDB

    End Sub

    ''' <summary>
    ''' EndLabSession runs before the client reference is cleared, since it only disconnects while a
    ''' client is still held.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose

        EndLabSession()

        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moPaperClient = Nothing
        moOTUtility = Nothing
        moNotifyManager = Nothing
        moBrokerageDB = Nothing

        System.GC.SuppressFinalize(Me)

    End Sub

#End Region

#Region " ILabControl Interface Members "

    Private Sub StartLabSession(ByVal dStartDate As Date, _
                                ByVal dStartingCapital As Double) _
                                Implements ILabControl.StartLabSession

        Dim tAccountComm As IAccount.TypeAccountCommission

        mdStartBalance = dStartingCapital

        ' Minimum, maximum and incremental commissions are off; stocks cost 0.01 and options 0.05
        ' per share and futures 2.0, with stocks and futures referenced to quantity, and funds
        ' cost nothing.
        tAccountComm.bMaxCommissionEnabled = False
        tAccountComm.bMinCommissionEnabled = False
        tAccountComm.bIncrementalCommissionEnabled = False
        tAccountComm.dCommissionStocks = 0.01
        tAccountComm.nCommissionTypeStocks = enuCalculationMethod.PerShare
        tAccountComm.nCommissionReferenceStocks = IAccount.enuCommissionReference.Quantity
        tAccountComm.dCommissionFunds = 0.0
        tAccountComm.nCommissionTypeFunds = enuCalculationMethod.PerShare
        tAccountComm.dCommissionFutures = 2.0
        tAccountComm.nCommissionTypeFutures = enuCalculationMethod.PerShare
        tAccountComm.nCommissionReferenceFutures = IAccount.enuCommissionReference.Quantity
        tAccountComm.dCommissionOptions = 0.05
        tAccountComm.nCommissionTypeOptions = enuCalculationMethod.PerShare


        ' Unlike game mode, the account is reset through the connected client, so Connect has to
        ' come before the deletion and the new account.
        moPaperClient.Connect("", "", "", "", 0, 0, 0, 0.0F, "", "", "")

        moPaperClient.TradePlanManager.FulcrumManager.ClearFulcrums()
        ' Every account is deleted, not only the lab one, so the lab account added next is the
        ' only account this method creates.
        moPaperClient.DeleteAllAccounts("")
        moPaperClient.AddAccount(CAccountData.LabModeAccountName, _
                                 CAccountData.LabModeAccountName, mdStartBalance, _
                                 tAccountComm, 0.50, True, "")

    End Sub

    ''' <summary>
    ''' Exits only when there is no client; it reconnects without deleting or recreating accounts,
    ''' so the existing account state is kept.
    ''' </summary>
    Private Sub ContinueLabSession() Implements ILabControl.ContinueLabSession

        If moPaperClient Is Nothing Then Exit Sub

        moPaperClient.Connect("", "", "", "", 0, 0, 0, 0.0F, "", "", "")

    End Sub

    ''' <summary>
    ''' Disconnects only a client that is present and connected, so repeated calls are harmless.
    ''' </summary>
    Private Sub EndLabSession() Implements ILabControl.EndLabSession

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.Disconnect()
        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless the client exists and is connected.
    ''' </summary>
    Private Sub AdvanceBar(ByVal nPeriodicity As enuPeriodicity, _
                           ByVal nCompression As Short) Implements ILabControl.AdvanceBar

        Dim nSymbolTypes() As enuSymbolType
        Dim sSymbols() As String
        Dim sCountries() As String
        Dim sExchanges() As String
        ' Keyed by CollectionKey, the sorted list merges the four sources into one entry per
        ' instrument and sends the votes in key order.
        Dim sKeys As New SortedList
        Dim sKey As String
        Dim i As Integer
        Dim iCount As Integer
        Dim oAccount As IAccount
        Dim oPAN As INSAnalyzeNotify
        Dim oFPAN As INSAnalyzeNotify
        Dim oFulcrum As IFulcrum
        Dim oPaperAccountNotify As INSAnalyzeNotify
        Dim oOrder As IOrder
        Dim oPosition As IPosition
        Dim tSymbolInfo As TypeSymbolInfo

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub

        For Each oAccount In moPaperClient.AccountCollection.Accounts
            ' ActiveTradeplanSymbols fills the four parallel arrays and returns how many entries
            ' to read; the loop relies on that count rather than on the array lengths.
            iCount = moPaperClient.TradePlanManager.ActiveTradeplanSymbols(oAccount.AccountName, sSymbols, sCountries, sExchanges, nSymbolTypes)

            For i = 0 To iCount - 1
                sKey = CollectionKey(sSymbols(i), sCountries(i), sExchanges(i), nSymbolTypes(i))

                ' The first source to name an instrument adds it; later sources naming the same
                ' key are skipped.
                If sKeys.Contains(sKey) = False Then
                    tSymbolInfo = New TypeSymbolInfo
                    tSymbolInfo.sName = sSymbols(i)
                    tSymbolInfo.sCountry = sCountries(i)
                    tSymbolInfo.sExchange = sExchanges(i)
                    tSymbolInfo.nSymbolType = nSymbolTypes(i)
                    sKeys.Add(sKey, tSymbolInfo)
                End If
            Next i
        Next oAccount

        For Each oFulcrum In moPaperClient.TradePlanManager.FulcrumManager.Fulcrums().Values
            sKey = CollectionKey(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)

            If sKeys.Contains(sKey) = False Then
                tSymbolInfo = New TypeSymbolInfo
                tSymbolInfo.sName = oFulcrum.Symbol
                tSymbolInfo.sCountry = oFulcrum.Country
                tSymbolInfo.sExchange = oFulcrum.Exchange
                tSymbolInfo.nSymbolType = oFulcrum.SymbolType
                sKeys.Add(sKey, tSymbolInfo)
            End If
        Next

        For Each oOrder In moPaperClient.OpenOrderCollection.Orders
            sKey = CollectionKey(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType)

            If sKeys.Contains(sKey) = False Then
                tSymbolInfo = New TypeSymbolInfo
                tSymbolInfo.sName = oOrder.Symbol
                tSymbolInfo.sCountry = oOrder.Country
                tSymbolInfo.sExchange = oOrder.Exchange
                tSymbolInfo.nSymbolType = oOrder.SymbolType
                sKeys.Add(sKey, tSymbolInfo)
            End If
        Next oOrder

        For Each oPosition In moPaperClient.OpenPositionCollection.Positions
            sKey = CollectionKey(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType)

            If sKeys.Contains(sKey) = False Then
                tSymbolInfo = New TypeSymbolInfo
                tSymbolInfo.sName = oPosition.Symbol
                tSymbolInfo.sCountry = oPosition.Country
                tSymbolInfo.sExchange = oPosition.Exchange
                tSymbolInfo.nSymbolType = oPosition.SymbolType
                sKeys.Add(sKey, tSymbolInfo)
            End If
        Next oPosition

        ' The client, its trade plan manager and its fulcrum manager are each used through the
        ' same notify interface so they can receive the same vote.
        oPaperAccountNotify = moPaperClient
        oFPAN = moPaperClient.TradePlanManager
        oPAN = moPaperClient.TradePlanManager.FulcrumManager

        For Each tSymbolInfo In sKeys.Values
            ' For each instrument the client is notified first, then the trade plan manager, then
            ' the fulcrum manager; only the instrument, periodicity and compression are passed,
            ' with the other arguments empty or zero.
            oPaperAccountNotify.NotifyVote(tSymbolInfo.sName, tSymbolInfo.sCountry, tSymbolInfo.sExchange, tSymbolInfo.nSymbolType, nPeriodicity, nCompression, "", "", 0, 0, 0, 0, 0, 0)
            oFPAN.NotifyVote(tSymbolInfo.sName, tSymbolInfo.sCountry, tSymbolInfo.sExchange, tSymbolInfo.nSymbolType, nPeriodicity, nCompression, "", "", 0, 0, 0, 0, 0, 0)
            oPAN.NotifyVote(tSymbolInfo.sName, tSymbolInfo.sCountry, tSymbolInfo.sExchange, tSymbolInfo.nSymbolType, nPeriodicity, nCompression, "", "", 0, 0, 0, 0, 0, 0)

            ' The chart is refreshed after all three notifications for that instrument.
            moOTUtility.RefreshChart(tSymbolInfo.sName, tSymbolInfo.sCountry, tSymbolInfo.sExchange, tSymbolInfo.nSymbolType)
        Next tSymbolInfo

    End Sub

    Private Sub ShowAccountInfo() Implements ILabControl.ShowAccountInfo

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.ShowAccountInfo()
        End If

    End Sub

    Private Sub ShowPositionInfo() Implements ILabControl.ShowPositionInfo

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.ShowPositionInfo()
        End If

    End Sub

    Private Sub ShowOrderInfo() Implements ILabControl.ShowOrderInfo

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.ShowOrderInfo()
        End If

    End Sub

    Private Sub ShowNotifications() Implements ILabControl.ShowNotifications

        If moPaperClient IsNot Nothing Then
            If moPaperClient.Connected = False Then Exit Sub

            moPaperClient.ShowNotifications()
        End If

    End Sub

    Private ReadOnly Property Client() As IBrokerClient Implements ILabControl.Client

        Get
            Client = moPaperClient
        End Get

    End Property

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Builds the dedup key from symbol, country, exchange and the numeric symbol type; for example
    ''' "ABC", "US", "NYSE" and a type of value 1 give "ABC-US-NYSE-1".
    ''' </summary>
    Private Function CollectionKey(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String

        CollectionKey = sSymbol & "-" & sCountry & "-" & sExchange & "-" & CStr(nSymbolType)

    End Function

#End Region

End Class
