' Coordinates the brokerage side of the application: it owns the brokerage database, the shared
' utility, data, analysis, alert and global trade plan managers, and a name-keyed collection of
' broker clients made up of three paper clients plus optional Nirvana, MB Trading and Interactive
' Brokers clients. Initialize must run first; it builds these objects in dependency order,
' subscribes this object to each client's broker, account, order and position events, imports any
' leftover legacy portfolio and connects the saved default broker or falls back to Paper. Most
' later calls are routed by the utility's Mode: game and lab mode go to their own paper clients,
' and any other mode goes to moDefaultClient, the one connected live or paper client. Event
' callbacks mostly log and pass the event on to the utility. Dispose unsubscribes, disposes and
' releases everything, after which trade plan lookups return Nothing.
Option Strict Off
Option Explicit On

Imports System.IO

Imports AlbeTix
Imports OTUtility2008
Imports OTBrokerageUtility2008
Imports OTMBTrading2008
Imports OTInteractiveBrokers2008
Imports MelneRex
Imports OTTradePlanEngine2008
Imports OTReportingEngine2008
Imports System.Collections.Specialized
Imports dao

Public Class CBrokerManager
	Implements IBrokerManager
	Implements IDisposable
    Implements IBrokerEventsNotify
    Implements IAccountEventsNotify
    Implements IOrderEventsNotify
    Implements IPositionEventsNotify
	Implements IOTVBAScriptNotify

	'private constant fields
    Private Const INI_SECTION_LOG As String = "Brokerage Log"
    ''' <summary>
    ''' Legacy INI section and item under which UpdatePortfolio stores the portfolio update date and
    ''' PortfolioDateUpdated reads it back.
    ''' </summary>
    Private Const INI_ITEM_PORTFOLIO_UPDATED As String = "Portfolio Updated"
    ''' <summary>
    ''' Legacy portfolio and OT database files, given relative to AppPath; Initialize imports them
    ''' into the Paper account once, and the portfolio file is then deleted.
    ''' </summary>
    Private Const OLD_PORTFOLIO_PATH As String = "\Brokerage\portfoli.otd"
    Private Const OLD_OTDB_PATH As String = "\Brokerage\OT.otd"
    Private Const CHECK_TIMEOUT As Integer = 5000

	'private fields

	Private mcolBrokers As IBrokerClientCollection
	''' <summary>
	''' The client currently chosen for normal (non-game, non-lab) mode. It is Nothing until a
	''' connection succeeds, and SetDefaultBrokerInternal disconnects it and sets it back to Nothing
	''' before each switch, so a failed switch leaves it empty.
	''' </summary>
	Private moDefaultClient As IBrokerClient
	''' <summary>
	''' Single open handle to the brokerage database, shared by every client, the trade plan manager
	''' and the game and lab controls; Dispose closes it after they are disposed.
	''' </summary>
	Private moBrokerageDB As Database
	''' <summary>
	''' Shared with every broker client and with the game and lab controls.
	''' </summary>
	Private moNotifyManager As CNotificationManager

	''' <summary>
	''' Managers created in Initialize and passed into the clients; they are exposed through the
	''' read-only properties below and disposed in Dispose.
	''' </summary>
	Private moDataManager As IDataManager
	Private moAnalyzeManager As IAnalyzeManager
	Private moOTUtility As IOTUtility
    Private moAlertManager As IAlertManager
    ''' <summary>
    ''' Global trade plan manager built without a client. CurrentTradePlanManager(False) falls back
    ''' to it when no default client is connected in normal mode.
    ''' </summary>
    Private moDefaultTradePlanMgr As ITradePlanManager
	''' <summary>
	''' Game and lab mode controllers, each tied to its own dedicated paper client ("Paper-GameMode"
	''' and "Paper-LabMode").
	''' </summary>
	Private moGameControl As IGameControl
	Private moLabControl As ILabControl

    ''' <summary>
    ''' Event subscription handles keyed by client name, one collection per event kind; Dispose
    ''' passes the value stored under each client's name back to the matching Unadvise call.
    ''' </summary>
    Private mcolBrokerEventHandles As NameValueCollection
    Private mcolAccountEventHandles As NameValueCollection
    Private mcolOrderEventHandles As NameValueCollection
    Private mcolPositionEventHandles As NameValueCollection

    ''' <summary>
    ''' Thread synchronisation form passed only to the MB Trading and Interactive Brokers clients.
    ''' </summary>
    Private moThreadSynch As frmThreadSynch

    ''' <summary>
    ''' Set at the end of Dispose; CurrentTradePlanManager checks it so chart and mouse calls
    ''' arriving after shutdown get Nothing instead of touching released objects.
    ''' </summary>
    Private mbDisposed As Boolean
    Private mnVBAScriptUniqueID As Integer


#Region "Public Methods"

    ''' <summary>
    ''' Tears down in reverse dependency order: clients are unsubscribed before they are disposed so
    ''' no event reaches this object mid-teardown, then the managers go, and the database is closed
    ''' last because clients and managers hold the same handle. The global goSecurity reference is
    ''' cleared as well.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Dim oClient As IBrokerClient

        ' Every client in the collection was advised in Initialize, so each one is unadvised here
        ' with the handle stored under its name.
        For Each oClient In mcolBrokers.Clients
            oClient.UnadviseBrokerEvents(mcolBrokerEventHandles.Item(oClient.Name))
            oClient.UnadviseAccountEvents(mcolAccountEventHandles.Item(oClient.Name))
            oClient.UnadviseOrderEvents(mcolOrderEventHandles.Item(oClient.Name))
            oClient.UnadvisePositionEvents(mcolPositionEventHandles.Item(oClient.Name))
            oClient.Dispose()
        Next oClient

		If moAlertManager IsNot Nothing Then CType(moAlertManager, IDisposable).Dispose()
		If moGameControl IsNot Nothing Then CType(moGameControl, IDisposable).Dispose()
		If moLabControl IsNot Nothing Then CType(moLabControl, IDisposable).Dispose()

		If moNotifyManager IsNot Nothing Then moNotifyManager.Dispose()
		If moDataManager IsNot Nothing Then CType(moDataManager, IDisposable).Dispose()
		If moAnalyzeManager IsNot Nothing Then CType(moAnalyzeManager, IDisposable).Dispose()
		If moOTUtility IsNot Nothing Then CType(moOTUtility, IDisposable).Dispose()

		' The VBA folder is cleared before the global trade plan manager is disposed; Initialize
		' clears it the same way on startup.
		If moDefaultTradePlanMgr IsNot Nothing Then
			moDefaultTradePlanMgr.ClearVBAFolder()
			CType(moDefaultTradePlanMgr, IDisposable).Dispose()
		End If

		If moBrokerageDB IsNot Nothing Then moBrokerageDB.Close()

		mcolBrokers = Nothing
		moDataManager = Nothing
		moAnalyzeManager = Nothing
		moOTUtility = Nothing
		moDefaultTradePlanMgr = Nothing
		moAlertManager = Nothing
		moBrokerageDB = Nothing
		moGameControl = Nothing
		moLabControl = Nothing
		goSecurity = Nothing

        mcolBrokerEventHandles = Nothing
        mcolAccountEventHandles = Nothing
        mcolOrderEventHandles = Nothing
		mcolPositionEventHandles = Nothing

		' Once set, CurrentTradePlanManager returns Nothing for every later call.
		mbDisposed = True

		System.GC.SuppressFinalize(Me)

    End Sub

	''' <summary>
	''' Builds the whole brokerage engine and connects the default broker. Order matters: the
	''' database must exist before it is opened, the utility must exist before UpdateDB and before
	''' any manager or client that takes it, and clients must be in the collection before events are
	''' advised and before the lab and game controls look them up by name.
	''' </summary>
	Private Sub IBrokerManager_Initialize(ByVal oSignalWatch As IOTSignalWatch, ByVal oDPMgr As IOTDPMgr, _
										ByVal oOTAlertNotify As IAlertNotify, ByVal oOTFulcrumNotify As IFulcrumNotify, _
										ByVal oOTOrderNotify As IOrderEventsNotify, ByVal oPositionNotify As IPositionEventsNotify, _
										ByVal oOTOrderNotificationNotify As IOrderNotificationEventsNotify, ByVal oOTBrokerNotify As IBrokerEventsNotify, _
                                        ByVal nCustNum As Integer) Implements IBrokerManager.Initialize
        Dim bDefault As Boolean
        Dim nMaxLeverage As Single

        Dim nClientID As Integer
        Dim nTimeout As Integer
        Dim nPort As Integer
        Dim sHost As String
        Dim sUserID As String
        Dim sPassword As String
        Dim sBroker As String
        Dim sDefaultBroker As String

        Dim oClient As IBrokerClient

		Dim bConnect As Boolean
		Dim sUserMsg As String, sTitle As String
		Dim nAnswer As DialogResult

		Dim bCurrentTradePlanManager As Boolean
		Dim bSDKTradePlanManager As Boolean

		goProcess.ProcessMajor = "Initializing Brokerage Engine"
		goSecurity.Initialize()

		' Creates the brokerage database file only when it is missing, then opens the single
		' shared handle kept in moBrokerageDB.
		CThreadPool.Initialize("", 30000)
		If Not IO.File.Exists(CDBUtils.BrokerageDBPath) Then CreateBrokerageDB(CDBUtils.BrokerageDBPath)
		moBrokerageDB = goDBEngine.OpenDatabase(CDBUtils.BrokerageDBPath)

		' Settings object reading the same database; it stays open until the default broker name
		' and the global options have been read further down.
		Dim oSettings As CBrokerSettings = New CBrokerSettings(CDBUtils.BrokerageDBPath)

		moOTUtility = New COTUtility(oSignalWatch, oOTAlertNotify, oOTFulcrumNotify, oOTOrderNotify, oPositionNotify, oOTOrderNotificationNotify, oOTBrokerNotify, nCustNum)

		' The schema update runs on the freshly opened handle before the INI table is read for
		' logging settings.
		UpdateDB(moBrokerageDB, moOTUtility)

        ' Logging is configured from the INI table stored in the brokerage database, then the
        ' previous log is archived so this session starts a fresh log.
        Dim oIni As CIni = New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)

        CLogUtils.Initialize(oIni)
        oIni.Dispose()
        CLogUtils.ArchiveLog()
        CLogUtils.LogIt("********BrokerageEngine initialization (OT startup)..********", CLogUtils.enuLogFrequency.OneTime)

        moNotifyManager = New CNotificationManager()

        moDataManager = New CDataManager(oSignalWatch, oDPMgr)
        moAnalyzeManager = New CAnalyzeManager(moOTUtility)
        moAlertManager = New CAlertManager(moDataManager, moAnalyzeManager, moOTUtility, CDBUtils.BrokerageDBPath)
        ' The global trade plan manager gets no client-specific arguments, only the utility and
        ' the database, which is why it can serve charts when no broker is connected.
        moDefaultTradePlanMgr = New CTradePlanManager(Nothing, Nothing, _
                                                      Nothing, moOTUtility, moBrokerageDB)
        moThreadSynch = New frmThreadSynch

        ' Clears leftover VBA files before anything can compile trade plans, and initialises the
        ' synch form before the MB and IB clients receive it.
        moDefaultTradePlanMgr.ClearVBAFolder()
        moThreadSynch.Initialize()

        ' The three paper clients are always added: "Paper" runs in live update mode, and the
        ' other two carry their own names and run in lab and game mode. Later code relies on these
        ' exact names.
        mcolBrokers.AddClient("Paper", New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, "", enuMode.LiveUpdateMode))
        mcolBrokers.AddClient("Paper-LabMode", New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, "Paper-LabMode", enuMode.LabMode))
        mcolBrokers.AddClient("Paper-GameMode", New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, "Paper-GameMode", enuMode.GameMode))

        ' The remaining clients are added only when the matching authorization is present;
        ' ReInitSecurity can add the MB and IB clients later if authorization is granted
        ' afterwards.
        If goSecurity.AuthorizedPRO Then mcolBrokers.AddClient("Nirvana", New CNirvanaClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB))

        If goSecurity.AuthorizedBrokerage Then
            mcolBrokers.AddClient("MB Trading", New CMBClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, moThreadSynch))
            mcolBrokers.AddClient("Interactive Brokers", New CIBClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, moThreadSynch))
        End If

		' Each control receives its dedicated paper client from the collection, so these lookups
		' must come after the AddClient calls above.
		moLabControl = New CLabControl(moDataManager, moAnalyzeManager, mcolBrokers.Client("Paper-LabMode"), moOTUtility, moNotifyManager, moAlertManager, moBrokerageDB)
		moGameControl = New CGameControl(moDataManager, moAnalyzeManager, mcolBrokers.Client("Paper-GameMode"), moOTUtility, moNotifyManager, moBrokerageDB)

        mcolBrokerEventHandles = New NameValueCollection
        mcolAccountEventHandles = New NameValueCollection
        mcolOrderEventHandles = New NameValueCollection
        mcolPositionEventHandles = New NameValueCollection

        ' Subscribes this object to all four event kinds on every client present at this point,
        ' storing the handles by client name for Dispose.
        For Each oClient In mcolBrokers.Clients
            oClient.AdviseBrokerEvents(Me, mcolBrokerEventHandles.Item(oClient.Name))
            oClient.AdviseAccountEvents(Me, mcolAccountEventHandles.Item(oClient.Name))
            oClient.AdviseOrderEvents(Me, mcolOrderEventHandles.Item(oClient.Name))
			oClient.AdvisePositionEvents(Me, mcolPositionEventHandles.Item(oClient.Name))
		Next oClient

		'Check to see if there is a portfolio file in the Brokerage Folder.
		'If yes, then import the portfolio into the database automatically.
		IBrokerManager_ImportPortfolio(AppPath & OLD_PORTFOLIO_PATH, AppPath & OLD_OTDB_PATH)

		' Reads the saved default connection name and the broker type it maps to; the connection
		' name is what the user sees, the broker type decides which client is used.
		sDefaultBroker = oSettings.GetDefaultBroker
		sBroker = oSettings.GetBroker(sDefaultBroker)

		' Only the third output, the auto-connect flag, is used; the first two outputs are both
		' written into the same throwaway variable.
		oSettings.GetGlobalOptions(bDefault, bDefault, bConnect)
		oSettings.Dispose()

		' The user is asked only when auto-connect is off and the default is not Paper (compared
		' case-insensitively). For example, a default connection backed by a live broker with
		' auto-connect off shows the Yes/No prompt, and answering No connects Paper instead.
		If (bConnect = False And StrComp(sBroker, "Paper", CompareMethod.Text) <> 0) Then

			sUserMsg = TL("Are you sure you want to connect to '%1' (%2)?", sDefaultBroker, sBroker)

			sTitle = TL("Connect to '%1'?", sBroker)

			nAnswer = CFormUtils.TopMostMessageBox(sUserMsg, sTitle, MessageBoxButtons.YesNo)

			If nAnswer = DialogResult.Yes Then
				bConnect = True
			Else
				bConnect = False
			End If

		End If

		' A failed connection inside SetDefaultBroker already falls back to Paper, so after this
		' call some client is normally the default.
		If bConnect = True Then
			IBrokerManager_SetDefaultBroker(sDefaultBroker, "")
        Else
            IBrokerManager_SetDefaultBroker("Paper", "")
        End If

		goProcess.ProcessMajor = ""

	End Sub

	''' <summary>
	''' Re-reads the security rights and adds the MB Trading and Interactive Brokers clients if
	''' brokerage use is now authorized and they are not yet in the collection. Clients are only
	''' ever added here, never removed, and the broker list is refreshed only when at least one
	''' client was added.
	''' </summary>
	Private Sub IBrokerManager_ReInitSecurity() Implements IBrokerManager.ReInitSecurity

		Dim bNewPlanManagerAdded As Boolean

		If Not goSecurity Is Nothing And Not moOTUtility Is Nothing Then

			goSecurity.Initialize()

			If goSecurity.AuthorizedBrokerage = True Then

				If mcolBrokers.ContainsClient("MB Trading") = False Then
					mcolBrokers.AddClient("MB Trading", New CMBClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, moThreadSynch))
					bNewPlanManagerAdded = True
				End If

				If mcolBrokers.ContainsClient("Interactive Brokers") = False Then
					mcolBrokers.AddClient("Interactive Brokers", New CIBClient(moDataManager, moAnalyzeManager, moOTUtility, moNotifyManager, moBrokerageDB, moThreadSynch))
					bNewPlanManagerAdded = True
				End If

				If bNewPlanManagerAdded = True Then moOTUtility.RefreshBrokerList()

			End If

		End If

	End Sub

	''' <summary>
	''' Silently does nothing when there is no Paper client or the portfolio file is absent.
	''' Otherwise the Paper client is connected with empty settings, used for the import and then
	''' disconnected, and the file is deleted so the same portfolio is never imported twice.
	''' </summary>
	Private Sub IBrokerManager_ImportPortfolio(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String) Implements IBrokerManager.ImportPortfolio
		'This procedure imports a portfolio file into the brokerage database.  It
		'imports the open orders and positions into the paper account.

        Dim oPortfolioDBFile As FileInfo = New FileInfo(sPortfolioDBPath)
        Dim oPortfolioBroker As IBrokerClient

        'Make sure that the broker collection has a paper account entry.
        If mcolBrokers.ContainsClient("Paper") = False Then Exit Sub

        'Make sure that the portfolio file exists.
        If oPortfolioDBFile.Exists = False Then
            Exit Sub
        End If

        'Connect to the paper broker in the broker collection.
        oPortfolioBroker = mcolBrokers.Client("Paper")

        ' Paper connections need no credentials, so every connection argument is empty or zero.
        oPortfolioBroker.Connect("", "", "", "", 0, 0, 0, System.Convert.ToSingle(0.0#), "", "", "")

        'Import the portfolio into that broker's database.
        oPortfolioBroker.ImportPortfolio(sPortfolioDBPath)

        ' Alerts are imported from both legacy files together, while the Paper client is still
        ' connected.
        moAlertManager.ImportAlerts(sPortfolioDBPath, sOTDBPath)

        'Disconnect the paper broker connection.
        oPortfolioBroker.Disconnect()

        'Erase the portfolio file since it has now been imported.
        oPortfolioDBFile.Delete()

    End Sub

    ''' <summary>
    ''' Pushes the current signal to every symbol that has an open order or position in the default
    ''' client, then records today's date as the last portfolio update. It runs only when that
    ''' client is connected and is named "Paper"; a live broker or a disconnected client makes it
    ''' return without doing anything.
    ''' </summary>
    Private Sub IBrokerManager_UpdatePortfolio() Implements IBrokerManager.UpdatePortfolio
        ' Local constants with the same names and values as the class-level ones; inside this
        ' method they are used instead of the class constants.
        Const INI_ITEM_PORTFOLIO_UPDATED As String = "Portfolio Updated"
        Const INI_SECTION_LOG As String = "Brokerage Log"
        Dim oAnalyze As INSAnalyzeNotify
        Dim nSignal As Short
        Dim dSignalDateTime As Date
        Dim enuPeriodicity As enuPeriodicity
        Dim SymbolCol As New SortedList
        Dim oOrder As IOrder
        Dim oPos As IPosition
        Dim sKey As String
        Dim SymInf As TypeSymbolInfo
        Dim O As Integer
        Dim SortedListEnumerator As Object
        Dim OTDB As CIni
        Dim dPortfolioDateUpdated As Date

        If Not moDefaultClient Is Nothing Then

            If Not moDefaultClient.Connected Then Exit Sub
            If StrComp(moDefaultClient.Name, "Paper", CompareMethod.Text) <> 0 Then Exit Sub

            goProcess.ProcessMajor = TL("Updating portfolio with latest data.")

            'Retrieve the current signal time.
            moOTUtility.GetCurrentPC(enuPeriodicity, nSignal)

            'Create a collection of symbols to remove duplicates for the given broker client.
            For Each oOrder In moDefaultClient.OpenOrderCollection.Orders
                ' The key joins symbol, country, exchange and symbol type with dashes, so an order
                ' and a position on the same instrument, e.g. "ABC-US-NYSE-1" from both, are
                ' collected only once.
                sKey = oOrder.Symbol & "-" & oOrder.Country & "-" & oOrder.Exchange & "-" & oOrder.SymbolType
                If Not SymbolCol.Contains(sKey) Then

                    SymInf = New TypeSymbolInfo
                    SymInf.sName = oOrder.Symbol
                    SymInf.sCountry = oOrder.Country
                    SymInf.sExchange = oOrder.Exchange
                    SymInf.nSymbolType = oOrder.SymbolType
                    SymbolCol.Add(sKey, SymInf)

                End If
            Next oOrder

            ' Positions are merged into the same list, so a symbol with both an open order and an
            ' open position is still processed only once.
            For Each oPos In moDefaultClient.OpenPositionCollection.Positions
                sKey = oPos.Symbol & "-" & oPos.Country & "-" & oPos.Exchange & "-" & oPos.SymbolType
                If Not SymbolCol.Contains(sKey) Then
                    SymInf = New TypeSymbolInfo
                    SymInf.sName = oPos.Symbol
                    SymInf.sCountry = oPos.Country
                    SymInf.sExchange = oPos.Exchange
                    SymInf.nSymbolType = oPos.SymbolType
                    SymbolCol.Add(sKey, SymInf)
                End If
            Next oPos

            ' SortedList keeps its values ordered by key, so symbols are processed in alphabetical
            ' order of their composite keys.
            For Each SortedListEnumerator In SymbolCol.Values
                SymInf = CType(SortedListEnumerator, TypeSymbolInfo)

                'Update all the open positions.
                oAnalyze = moDefaultClient
                oAnalyze.NotifyVote(SymInf.sName, SymInf.sCountry, SymInf.sExchange, SymInf.nSymbolType, enuPeriodicity, nSignal, "", "", 0, 0, 0, 0, 0, 0)

                'Update all the charts with open positions.
                oAnalyze = moDefaultClient.TradePlanManager
                ' The same vote is sent to the client's trade plan manager, and the chart for the
                ' symbol is refreshed afterwards so it shows both updates.
                oAnalyze.NotifyVote(SymInf.sName, SymInf.sCountry, SymInf.sExchange, SymInf.nSymbolType, enuPeriodicity, nSignal, "", "", 0, 0, 0, 0, 0, 0)

                moOTUtility.RefreshChart(SymInf.sName, SymInf.sCountry, SymInf.sExchange, SymInf.nSymbolType)

            Next SortedListEnumerator

            ' Stores today's date (time removed) so PortfolioDateUpdated can report when this last
            ' ran.
            OTDB = New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
            OTDB.SaveData(INI_SECTION_LOG, INI_ITEM_PORTFOLIO_UPDATED, Now.Date)

            OTDB.Dispose()

            goProcess.ProcessMajor = ""

        End If


    End Sub

	''' <summary>
	''' Returns the saved connection names plus "Paper", sorted, and the total count. With saved
	''' connections "B" and "A" the array becomes {"A","B","Paper"} and 3 is returned; with none it
	''' is {"Paper"} and 1.
	''' </summary>
	Private Function IBrokerManager_BrokerList(ByRef asBrokers() As String) As Integer Implements IBrokerManager.BrokerList
        Dim asConnections() As String
        Dim nBrokerCount As Integer
        Dim i As Integer
        Dim nCount As Integer

        Dim oSettings As CBrokerSettings = New CBrokerSettings(CDBUtils.BrokerageDBPath)

        nBrokerCount = oSettings.GetNames(asConnections)
        oSettings.Dispose()

        ' The array grows by one slot per name; because it is ReDim'd from zero each time, any
        ' earlier contents of the caller's array beyond the new bounds are dropped.
        For i = 0 To nBrokerCount - 1
            ReDim Preserve asBrokers(0 To nCount)
            asBrokers(nCount) = asConnections(i)
            nCount = nCount + 1
        Next i

        ' "Paper" is always appended, since it is not among the saved connections read above.
        ReDim Preserve asBrokers(0 To nCount)
        asBrokers(nCount) = "Paper"
        nCount = nCount + 1

        System.Array.Sort(asBrokers)

        IBrokerManager_BrokerList = nCount

    End Function

    ''' <summary>
    ''' Makes the named saved connection the default broker. A Nothing name or a name with no stored
    ''' broker fails at once and leaves the current connection untouched. If the current client
    ''' already matches the requested settings it is kept without reconnecting. Otherwise the
    ''' requested broker is connected, and on failure Paper is connected instead. The return value
    ''' reports only the requested broker, so it is False even when the Paper fallback succeeds.
    ''' </summary>
    Private Function IBrokerManager_SetDefaultBroker(ByVal sName As String, ByRef sError As String) As Boolean Implements IBrokerManager.SetDefaultBroker
        Dim bSuccess As Boolean
        Dim sBroker As String
        Dim sUserID As String
        Dim sPassword As String
        Dim sHost As String
        Dim nPort As Integer
        Dim nClientID As Integer
        Dim nTimeout As Integer
        Dim nMaxLeverage As Single
        Dim sForexSpotCode As String
        Dim sForexContributor As String

        Dim oSettings As CBrokerSettings = New CBrokerSettings(CDBUtils.BrokerageDBPath)

        If sName Is Nothing Then

            oSettings.Dispose()

            sError = TL("A broker connection name must be given to switch brokers.")
			IBrokerManager_SetDefaultBroker = False
			Exit Function

		End If

		' GetBroker maps the connection name to its broker type; an empty result is treated as an
		' unknown connection.
		sBroker = oSettings.GetBroker(sName)

		If sBroker = "" Then

			oSettings.Dispose()

			sError = TL("Broker connection with name '%1' does not exist!", sName)

			IBrokerManager_SetDefaultBroker = False
			Exit Function

        End If

        ' Loads the stored settings for this connection; they are compared with the live client
        ' below and used for the new connection.
        oSettings.GetBrokerInfo(sName, sUserID, sPassword, sHost, nPort, nClientID, nTimeout, nMaxLeverage, sForexSpotCode, sForexContributor)

        'Only disconnect from the current broker if necessary.
        If Not moDefaultClient Is Nothing Then

            If moDefaultClient.Connected Then

                ' For clients that use a separate host, the current connection is reused only when
                ' the name and every host and connection setting match the stored values. A
                ' difference in any one of them, such as the port, forces a reconnect.
                If moDefaultClient.UsesSeperateHost = True Then

                    'If the broker is not paper-based or if it of the same dll, version, name, host, port,
                    'clientid, timeout, and maxleverage, then do nothing.  We are already connected to that broker.
                    If StrComp(sName, moDefaultClient.Name, CompareMethod.Text) = 0 And _
                      StrComp(moDefaultClient.Host, sHost, CompareMethod.Text) = 0 And _
                      (moDefaultClient.Port).CompareTo(nPort) = 0 And _
                      (moDefaultClient.ClientID).CompareTo(nClientID) = 0 And _
                      (moDefaultClient.Timeout).CompareTo(nTimeout) = 0 And _
                      (moDefaultClient.MaxLeverage).CompareTo(nMaxLeverage) = 0 And _
                      StrComp(moDefaultClient.ForexSpotCode, sForexSpotCode, CompareMethod.Text) = 0 And _
                      StrComp(moDefaultClient.ForexContributor, sForexContributor, CompareMethod.Text) = 0 Then

                        bSuccess = True

                    End If

                ElseIf StrComp(sName, moDefaultClient.Name, CompareMethod.Text) = 0 Then

                    ' With the same name, a paper-based client is always kept as is. A non-paper
                    ' client is kept only when user ID, password, timeout, leverage and both forex
                    ' settings all match.
                    bSuccess = moDefaultClient.PaperBased

                    'If the broker name is the same and the simulation flag is the same, and the client id is set correctly, then no need diconnect.
                    If (Not bSuccess AndAlso (StrComp(moDefaultClient.UserID, sUserID, CompareMethod.Text) = 0 And StrComp(moDefaultClient.Password, sPassword, CompareMethod.Text) = 0 And (moDefaultClient.Timeout).CompareTo(nTimeout) = 0)) And _
                       (moDefaultClient.MaxLeverage).CompareTo(nMaxLeverage) = 0 And StrComp(moDefaultClient.ForexSpotCode, sForexSpotCode, CompareMethod.Text) = 0 And StrComp(moDefaultClient.ForexContributor, sForexContributor, CompareMethod.Text) = 0 Then
                        bSuccess = True
                    End If

                End If

            End If

        End If

        ' Reached when the current client cannot be reused; the switch disconnects the old default
        ' before connecting the new one.
        If bSuccess = False Then bSuccess = SetDefaultBrokerInternal(sBroker, sUserID, sPassword, sName, sHost, nPort, nClientID, nTimeout, nMaxLeverage, sForexSpotCode, sForexContributor, sError)

        If bSuccess = True Then

            ' Both the utility and the stored settings receive the connection name, not the broker
            ' type.
            moOTUtility.SetBroker(sName)
            oSettings.SetDefaultBroker(sName)

        Else

            'If the requested default broker failed, then load the paper account instead.
            SetDefaultBrokerInternal("Paper", sUserID, sPassword, sName, sHost, nPort, nClientID, nTimeout, nMaxLeverage, sForexSpotCode, sForexContributor, sError)

            moOTUtility.SetBroker("Paper")
            oSettings.SetDefaultBroker("Paper")

        End If

        ' Runs whatever the outcome so listeners and charts always see the connection state after
        ' the switch.
        moOTUtility.RelayBrokerConnection(True)
        oSettings.Dispose()

		moOTUtility.RefreshCharts()

		IBrokerManager_SetDefaultBroker = bSuccess

	End Function

	''' <summary>
	''' The four Show methods share one pattern: game and lab mode always go to their controls, and
	''' any other mode goes to the default client only when one exists and is connected; otherwise
	''' the call does nothing.
	''' </summary>
	Private Sub IBrokerManager_ShowAccountInfo() Implements IBrokerManager.ShowAccountInfo

		Select Case moOTUtility.Mode
			Case enuMode.GameMode
				moGameControl.ShowAccountInfo()
			Case enuMode.LabMode
				moLabControl.ShowAccountInfo()
			Case Else
				If Not moDefaultClient Is Nothing Then
					If moDefaultClient.Connected Then moDefaultClient.ShowAccountInfo()
				End If
		End Select

	End Sub

	Private Sub IBrokerManager_ShowPositionInfo() Implements IBrokerManager.ShowPositionInfo

		Select Case moOTUtility.Mode
			Case enuMode.GameMode
				moGameControl.ShowPositionInfo()
			Case enuMode.LabMode
				moLabControl.ShowPositionInfo()
			Case Else
				If Not moDefaultClient Is Nothing Then
					If moDefaultClient.Connected Then moDefaultClient.ShowPositionInfo()
				End If
		End Select

	End Sub

	Private Sub IBrokerManager_ShowOrderInfo() Implements IBrokerManager.ShowOrderInfo

		Select Case moOTUtility.Mode
			Case enuMode.GameMode
				moGameControl.ShowOrderInfo()
			Case enuMode.LabMode
				moLabControl.ShowOrderInfo()
			Case Else
				If Not moDefaultClient Is Nothing Then
					If moDefaultClient.Connected Then moDefaultClient.ShowOrderInfo()
				End If
		End Select

	End Sub

	Private Sub IBrokerManager_ShowNotifications() Implements IBrokerManager.ShowNotifications

		Select Case moOTUtility.Mode
			Case enuMode.GameMode
				moGameControl.ShowNotifications()
			Case enuMode.LabMode
				moLabControl.ShowNotifications()
			Case Else
				If Not moDefaultClient Is Nothing Then
					If moDefaultClient.Connected Then moDefaultClient.ShowNotifications()
				End If
		End Select

	End Sub

	''' <summary>
	''' Rebuilds the utility's open position values from scratch. The list is reset first, so when
	''' the mode's broker is missing or disconnected the utility ends up with no positions at all.
	''' </summary>
	Private Sub IBrokerManager_SynchOpenPositions() Implements IBrokerManager.SynchOpenPositions
		Dim oPos As IPosition

		Dim oClient As IBrokerClient

		If moOTUtility Is Nothing Then Exit Sub

		moOTUtility.ResetOpenPositions()

		' The DefaultBroker property picks the game, lab or default client by mode, so this
		' follows the active mode rather than always using moDefaultClient.
		oClient = IBrokerManager_DefaultBroker

		If oClient Is Nothing Then Exit Sub

		If oClient.Connected Then

			For Each oPos In oClient.OpenPositionCollection.Positions
				moOTUtility.SetFLPositionValue(oPos)
			Next oPos

		End If

    End Sub

    ''' <summary>
    ''' Reports always run against moDefaultClient whatever the mode. A report type not listed in
    ''' the Select leaves the Boolean result at False, and the reporting object is disposed in every
    ''' case.
    ''' </summary>
    Private Function IBrokerManager_GenerateReport(ByVal oDPMgr As IOTDPMgr, ByVal nReportType As enuReportTypes, _
                                       ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, _
                                       ByVal bShortTerm As Boolean, ByVal bPrint As Boolean) As Boolean Implements IBrokerManager.GenerateReport

        Dim oReport As CReporting = New CReporting(moDefaultClient)

        Select Case nReportType

            Case enuReportTypes.AccountReport
                IBrokerManager_GenerateReport = oReport.GenerateAccountReport(bPrint)
            Case enuReportTypes.OpenPositionsReport
                IBrokerManager_GenerateReport = oReport.GenerateOpenPositionsReport(sAccountName, bPrint)
            Case enuReportTypes.ClosedPositionsReport
                IBrokerManager_GenerateReport = oReport.GenerateClosedPositionsReport(sAccountName, dBeginDate, dEndDate, bPrint)
            Case enuReportTypes.OpenOrdersReport
                IBrokerManager_GenerateReport = oReport.GenerateOpenOrdersReport(sAccountName, bPrint)
            Case enuReportTypes.ClosedPositionsReportScheduleD
                IBrokerManager_GenerateReport = oReport.GenerateScheduleDReport(sAccountName, dBeginDate, dEndDate, bShortTerm, bPrint)
            Case enuReportTypes.TransactionReport
                IBrokerManager_GenerateReport = oReport.GenerateTransactionReport(sAccountName, dBeginDate, dEndDate, bPrint)

        End Select

        oReport.Dispose()

    End Function

    ''' <summary>
    ''' Opens the settings editor with the current clients and the vendor's forex code lists, then
    ''' refreshes the broker list and reconnects whatever default the user left saved, even if it is
    ''' unchanged.
    ''' </summary>
    Private Function IBrokerManager_EditSettings() As Boolean Implements IBrokerManager.EditSettings

		Dim bDefault As Boolean
		Dim nMaxLeverage As Single

		Dim nClientID As Integer
		Dim nTimeout As Integer
		Dim nPort As Integer
		Dim sHost As String
		Dim sUserID As String
		Dim sPassword As String
		Dim oClient As IBrokerClient
        Dim oSettings As CBrokerSettings = New CBrokerSettings(CDBUtils.BrokerageDBPath)
        Dim oVendor As CVendorUtils = New CVendorUtils
		Dim sBroker As String
		Dim sName As String
		Dim sExPath As String
		Dim sSpotCode As String
		Dim sForexContributor As String

        goProcess.ProcessMajor = TL("Editing Brokerage Settings.")

        ' Both lookup lists are loaded before the vendor utility is disposed, because the editor
        ' needs them afterwards.
        Dim scForexSpotForwardRateCodes As SortedList = oVendor.GetForexSpotForwardRateCodes
        Dim scForexContributors As SortedList = oVendor.GetForexContributors

        oVendor.Dispose()

        oSettings.EditSettings(mcolBrokers, scForexSpotForwardRateCodes, scForexContributors)

        'determine whether to connect to a broker or not.
        sBroker = oSettings.GetDefaultBroker

        oSettings.Dispose()

        moOTUtility.RefreshBrokerList()

        ' SetDefaultBroker may reuse the current connection when the stored settings still match,
        ' so closing the editor without changes does not force a reconnect.
        IBrokerManager_SetDefaultBroker(sBroker, vbNullString)

        goProcess.ProcessMajor = TL("Done.")

    End Function

    ''' <summary>
    ''' Same teardown as Dispose, so the manager cannot be used afterwards.
    ''' </summary>
    Private Sub IBrokerManager_Shutdown() Implements IBrokerManager.Shutdown
        Call IDisposable_Dispose()
    End Sub

	''' <summary>
	''' Lists the accounts of both simulation clients: Paper names first, then Paper-LabMode names
	''' with " (Lab Mode)" appended. For example, paper {"Main"} and lab {"Test"} give {"Main","Test
	''' (Lab Mode)"} and a return of 2. When both lists are empty, the caller's array is left
	''' unchanged and 0 is returned.
	''' </summary>
	Private Function IBrokerManager_GetSimulationAccounts(ByRef asAccountNames() As String) As Integer Implements IBrokerManager.GetSimulationAccounts
		
		Dim i As Integer
		Dim nAccountCount As Integer
		Dim oPaperAccountBroker As IBrokerClient
		Dim oLabAccountBroker As IBrokerClient
		Dim asPaperAccountNames() As String
		Dim asLabAccountNames() As String
		Dim j As Integer
		Dim k As Integer
		
		oPaperAccountBroker = mcolBrokers.Client("Paper")
		oLabAccountBroker = mcolBrokers.Client("Paper-LabMode")
		
		' Each client is connected only long enough to read its account names, then disconnected
		' unless it is the current default client (matched by name, case-insensitively), so an
		' active paper connection is not dropped.
		If oPaperAccountBroker.Connected = False Then oPaperAccountBroker.Connect("", "", "", "", 0, 0, 0, System.Convert.ToSingle(0.0#), "", "", "")
		
		oPaperAccountBroker.AccountCollection.GetAccountNames(asPaperAccountNames)
		
		' When there is no default client at all, neither simulation client is disconnected and
		' both stay connected after the call.
		If Not (moDefaultClient Is Nothing) Then
			If StrComp(moDefaultClient.Name, oPaperAccountBroker.Name, CompareMethod.Text) <> 0 Then
				oPaperAccountBroker.Disconnect()
			End If
		End If
		
		If oLabAccountBroker.Connected = False Then oLabAccountBroker.Connect("", "", "", "", 0, 0, 0, System.Convert.ToSingle(0.0#), "", "", "")
		
		oLabAccountBroker.AccountCollection.GetAccountNames(asLabAccountNames)
		
		If Not (moDefaultClient Is Nothing) Then
			If StrComp(moDefaultClient.Name, oLabAccountBroker.Name, CompareMethod.Text) <> 0 Then
				oLabAccountBroker.Disconnect()
			End If
		End If
		
		'Add the paper account names to the output array.
		If Not asPaperAccountNames Is Nothing Then
			If asPaperAccountNames.Length > 0 Then
				For i = 0 To asPaperAccountNames.Length - 1
					ReDim Preserve asAccountNames(0 To nAccountCount)
					asAccountNames(nAccountCount) = asPaperAccountNames(i)
					nAccountCount = nAccountCount + 1
				Next i
			End If
		End If
		
		'Add the lab account names to the output array (adding the '(LAB MODE)' suffix so that we
		'know that the report is specific to lab mode).
		If Not asLabAccountNames Is Nothing Then
			If asLabAccountNames.Length > 0 Then
				For j = 0 To asLabAccountNames.Length - 1
					ReDim Preserve asAccountNames(0 To nAccountCount)
					' The suffix added here is what GetSimulationOrdersFromPortfolio looks for to
					' route a name back to the lab client.
					asAccountNames(nAccountCount) = asLabAccountNames(j) & " (Lab Mode)"
					nAccountCount = nAccountCount + 1
				Next j
			End If
		End If
		
		'Return the account count.
		IBrokerManager_GetSimulationAccounts = nAccountCount
		
	End Function
	
	''' <summary>
	''' Reverses the naming used by GetSimulationAccounts: a name containing " (Lab Mode)" (any
	''' case) is routed to the lab client with the suffix removed, e.g. "Test (Lab Mode)" becomes
	''' "Test" on Paper-LabMode, and any other name goes to Paper. The client is connected if
	''' needed, and afterwards disconnected unless it is the current default.
	''' </summary>
	Private Function IBrokerManager_GetSimulationOrdersFromPortfolio(ByVal sAccountName As String, ByRef aoOrders() As CEquityOrder) As Integer Implements IBrokerManager.GetSimulationOrdersFromPortfolio
		
		Dim oBroker As IBrokerClient
		Dim oReport As CReporting
		
		If InStr(sAccountName, " (Lab Mode)", CompareMethod.Text) > 0 Then
			oBroker = mcolBrokers.Client("Paper-LabMode")
			sAccountName = Replace(sAccountName, " (Lab Mode)", "", 1, -1, CompareMethod.Text)
		Else
			oBroker = mcolBrokers.Client("Paper")
		End If
		
		If oBroker.Connected = False Then oBroker.Connect("", "", "", "", 0, 0, 0, System.Convert.ToSingle(0.0#), "", "", "")
		
		oReport = New CReporting(oBroker)
		
		'Get the simulation orders.
		IBrokerManager_GetSimulationOrdersFromPortfolio = oReport.GetSimulationOrders(sAccountName, aoOrders)
		oReport.Dispose()
		
		If Not (moDefaultClient Is Nothing) Then
			If StrComp(moDefaultClient.Name, oBroker.Name, CompareMethod.Text) <> 0 Then
				oBroker.Disconnect()
			End If
		End If
		
	End Function
	
	''' <summary>
	''' Chart calls from here down use CurrentTradePlanManager(False), so in normal mode with no
	''' connected broker the global trade plan manager still draws and handles charts. Only after
	''' Dispose does the lookup return Nothing, and then these calls do nothing and return zero or
	''' False.
	''' </summary>
	Private Function IBrokerManager_ChevronAreaWidth(ByVal sChartID As String, ByVal oPicture As IOTPicture, ByVal oDP As CNSDPBase) As Integer Implements IBrokerManager.ChevronAreaWidth
		
		Dim oPlanMgr As ITradePlanManager
		
		oPlanMgr = CurrentTradePlanManager(False)
		
		If Not (oPlanMgr Is Nothing) Then
			IBrokerManager_ChevronAreaWidth = oPlanMgr.ChevronAreaWidth(sChartID, oPicture, oDP)
		End If
		
	End Function
	
	Private Sub IBrokerManager_DrawIntoBuffers(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal sChartID As String) Implements IBrokerManager.DrawIntoBuffers
		
		Dim oPlanMgr As ITradePlanManager
		
		oPlanMgr = CurrentTradePlanManager(False)
		
		If Not (oPlanMgr Is Nothing) Then
			oPlanMgr.DrawIntoBuffers(oDP, oPlot, sChartID)
		End If
		
	End Sub
	
	Private Sub IBrokerManager_DrawBuffers(ByVal sChartID As String) Implements IBrokerManager.DrawBuffers
		
		Dim oPlanMgr As ITradePlanManager
		
		oPlanMgr = CurrentTradePlanManager(False)
		
		If Not (oPlanMgr Is Nothing) Then
			oPlanMgr.DrawBuffers(sChartID)
		End If
		
	End Sub
	
	Private Sub IBrokerManager_DestroyPlot(ByVal sChartID As String) Implements IBrokerManager.DestroyPlot
		
		Dim oPlanMgr As ITradePlanManager
		
		' A Nothing chart ID is ignored before any manager is looked up.
		If sChartID Is Nothing Then Exit Sub
		
		oPlanMgr = CurrentTradePlanManager(False)
		
		If Not (oPlanMgr Is Nothing) Then
			oPlanMgr.DestroyPlot(sChartID)
		End If
		
	End Sub
	
	''' <summary>
	''' The three mouse handlers find the graph object for the chart through the current trade plan
	''' manager and pass the event on. They return False when there is no manager or no graph object
	''' for that chart ID.
	''' </summary>
	Private Function IBrokerManager_MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal sChartID As String) As Boolean Implements IBrokerManager.MouseMove
		
		Dim oPlanMgr As ITradePlanManager
		Dim oGraphObject_Renamed As CGraphBase
		
		oPlanMgr = CurrentTradePlanManager(False)
		
		If Not (oPlanMgr Is Nothing) Then
			'Get the graph object.
			oGraphObject_Renamed = oPlanMgr.GraphObject(sChartID)
			
			If Not (oGraphObject_Renamed Is Nothing) Then
				IBrokerManager_MouseMove = oGraphObject_Renamed.MouseMove(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
			End If
			
		End If
		
	End Function
	
	Private Function IBrokerManager_MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal sChartID As String) As Boolean Implements IBrokerManager.MouseDown
		
		Dim oPlanMgr As ITradePlanManager
		Dim oGraphObject_Renamed As CGraphBase
		
		oPlanMgr = CurrentTradePlanManager(False)
		
		If Not (oPlanMgr Is Nothing) Then
			'Get the graph object.
			oGraphObject_Renamed = oPlanMgr.GraphObject(sChartID)
			
			If Not (oGraphObject_Renamed Is Nothing) Then
				IBrokerManager_MouseDown = oGraphObject_Renamed.MouseDown(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
			End If
			
		End If
		
	End Function
	
	Private Function IBrokerManager_MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal sChartID As String) As Boolean Implements IBrokerManager.MouseUp
		
		Dim oPlanMgr As ITradePlanManager
		Dim oGraphObject_Renamed As CGraphBase
		
		oPlanMgr = CurrentTradePlanManager(False)
		
		If Not (oPlanMgr Is Nothing) Then
			'Get the graph object.
			oGraphObject_Renamed = oPlanMgr.GraphObject(sChartID)
			
			If Not (oGraphObject_Renamed Is Nothing) Then
				IBrokerManager_MouseUp = oGraphObject_Renamed.MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
			End If
			
		End If
		
    End Function

#End Region

#Region "Public Properties"

    Private ReadOnly Property IBrokerManager_AlertManager() As IAlertManager Implements IBrokerManager.AlertManager
        Get
            IBrokerManager_AlertManager = moAlertManager
        End Get
    End Property

    ''' <summary>
    ''' Always the client-independent manager created in Initialize, whatever the mode or connection
    ''' state.
    ''' </summary>
    Private ReadOnly Property IBrokerManager_GlobalTradePlanManager() As ITradePlanManager Implements IBrokerManager.GlobalTradePlanManager
		Get
            IBrokerManager_GlobalTradePlanManager = moDefaultTradePlanMgr
        End Get
    End Property

	''' <summary>
	''' Unlike the chart calls, this passes True, which returns Nothing rather than the global
	''' manager when in normal mode with no connected default client, so callers must handle
	''' Nothing.
	''' </summary>
	Private ReadOnly Property IBrokerManager_TradePlanManager() As ITradePlanManager Implements IBrokerManager.TradePlanManager
		Get
			
			IBrokerManager_TradePlanManager = CurrentTradePlanManager(True)
			
		End Get
	End Property
	
	Private ReadOnly Property IBrokerManager_GameControl() As IGameControl Implements IBrokerManager.GameControl
		Get
			
			IBrokerManager_GameControl = moGameControl
			
		End Get
	End Property
	
	Private ReadOnly Property IBrokerManager_LabControl() As ILabControl Implements IBrokerManager.LabControl
		Get
			
			IBrokerManager_LabControl = moLabControl
			
		End Get
	End Property
	
	Private ReadOnly Property IBrokerManager_DataManager() As IDataManager Implements IBrokerManager.DataManager
		Get
			
			IBrokerManager_DataManager = moDataManager
			
		End Get
	End Property
	
	Private ReadOnly Property IBrokerManager_AnalyzeManager() As IAnalyzeManager Implements IBrokerManager.AnalyzeManager
		Get
			
			IBrokerManager_AnalyzeManager = moAnalyzeManager
			
		End Get
	End Property
	
	Private ReadOnly Property IBrokerManager_OTUtility() As IOTUtility Implements IBrokerManager.OTUtility
		Get
			
			IBrokerManager_OTUtility = moOTUtility
			
		End Get
	End Property
	
	Private ReadOnly Property IBrokerManager_BrokerClients() As IBrokerClientCollection Implements IBrokerManager.BrokerClients
		Get
			
			IBrokerManager_BrokerClients = mcolBrokers
			
		End Get
	End Property
	
    ''' <summary>
    ''' Mode-dependent: game and lab mode return their controls' paper clients, and any other mode
    ''' returns moDefaultClient, which may be Nothing. It also returns Nothing when the utility has
    ''' not been created.
    ''' </summary>
    Private ReadOnly Property IBrokerManager_DefaultBroker() As IBrokerClient Implements IBrokerManager.DefaultBroker
        Get

            If moOTUtility Is Nothing Then Return Nothing

            Select Case moOTUtility.Mode
                Case enuMode.GameMode
                    Return moGameControl.Client
                Case enuMode.LabMode
                    Return moLabControl.Client
                Case Else
                    Return moDefaultClient
            End Select

        End Get
    End Property

    Private ReadOnly Property IBrokerManager_BrokerageDB() As Object Implements IBrokerManager.BrokerageDB
        Get

            Return moBrokerageDB

        End Get
    End Property

    ''' <summary>
    ''' Reads the date written by UpdatePortfolio from the INI table, or the fixed fallback date in
    ''' the code when none has been saved.
    ''' </summary>
    Private ReadOnly Property IBrokerManager_PortfolioDateUpdated() As Date Implements IBrokerManager.PortfolioDateUpdated
        Get
            Dim oIni As CIni = New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
            Dim dtDate As Date = oIni.LoadData(INI_SECTION_LOG, INI_ITEM_PORTFOLIO_UPDATED, #1/1/1998#)
            oIni.Dispose()
            Return dtDate
        End Get
    End Property

#End Region

#Region "Implements IBrokerEventsNotify"

    ''' <summary>
    ''' Broker names containing "Paper" anywhere (case-insensitive, e.g. "Paper-LabMode") skip the
    ''' status text and log line; every event is still passed on to the utility.
    ''' </summary>
    Private Sub IBrokerEventsNotify_OnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.OnConnect
        If InStr(sBroker, "Paper", CompareMethod.Text) <= 0 Then
            goProcess.ProcessMajor = TL("Connection made to '%1'.", sBroker)
            CLogUtils.LogIt(String.Format("{0}: Connection established.", sBroker), CLogUtils.enuLogFrequency.OneTime)
        End If

        CType(moOTUtility, IBrokerEventsNotify).OnConnect(sBroker)
    End Sub

    ''' <summary>
    ''' Besides passing the event on, a disconnect refreshes charts so trade plan drawings reflect
    ''' the lost connection.
    ''' </summary>
    Private Sub IBrokerEventsNotify_OnDisconnect(ByVal sBroker As String) Implements IBrokerEventsNotify.OnDisconnect
        If InStr(sBroker, "Paper", CompareMethod.Text) <= 0 Then
            goProcess.ProcessMajor = TL("Disconnected from '%1'.", sBroker)
            CLogUtils.LogIt(String.Format("{0}: Disconnected.", sBroker), CLogUtils.enuLogFrequency.OneTime)
        End If

        CType(moOTUtility, IBrokerEventsNotify).OnDisconnect(sBroker)
        moOTUtility.RefreshCharts()
    End Sub

    ''' <summary>
    ''' Successful and failed logons are logged differently for non-paper brokers, and charts are
    ''' refreshed either way after the utility is notified.
    ''' </summary>
    Private Sub IBrokerEventsNotify_OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.OnLogon

        If InStr(sBroker, "Paper", CompareMethod.Text) <= 0 Then

            If bSucceeded Then
                goProcess.ProcessMajor = TL("Successful login made to '%1'.", sBroker)
                CLogUtils.LogIt(String.Format("{0}: Successful login.", sBroker), CLogUtils.enuLogFrequency.OneTime)
            Else
                goProcess.ProcessMajor = TL("Unsuccessful login made to '%1'.", sBroker)
                CLogUtils.LogIt(String.Format("{0}: Unsuccessful login.", sBroker), CLogUtils.enuLogFrequency.OneTime)
            End If

        End If

        CType(moOTUtility, IBrokerEventsNotify).OnLogon(sBroker, bSucceeded)
        moOTUtility.RefreshCharts()

    End Sub

    ''' <summary>
    ''' Quote server events have no paper filter: they are always shown, logged and passed on.
    ''' </summary>
    Private Sub IBrokerEventsNotify_QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.QuotesOnLogon
        If bSucceeded Then
            goProcess.ProcessMajor = TL("Successful login made to the '%1' Quotes Server.", sBroker)
            CLogUtils.LogIt(String.Format("{0}: Successful login to quotes server.", sBroker), CLogUtils.enuLogFrequency.OneTime)
        Else
            goProcess.ProcessMajor = TL("Unsuccessful login made to the '%1' Quotes Server.", sBroker)
            CLogUtils.LogIt(String.Format("{0}: Unsuccessful login to quotes server.", sBroker), CLogUtils.enuLogFrequency.OneTime)
        End If

        CType(moOTUtility, IBrokerEventsNotify).QuotesOnLogon(sBroker, bSucceeded)
    End Sub

    Private Sub IBrokerEventsNotify_QuotesOnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnConnect
        goProcess.ProcessMajor = TL("Connection made to the '%1' Quote Server.", sBroker)
        CLogUtils.LogIt(String.Format("{0}: Connection made to quotes server.", sBroker), CLogUtils.enuLogFrequency.OneTime)
        CType(moOTUtility, IBrokerEventsNotify).QuotesOnConnect(sBroker)
    End Sub

    Private Sub IBrokerEventsNotify_QuotesOnDisconnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnDisconnect
        goProcess.ProcessMajor = TL("Disconnected from the '%1' Quote Server.", sBroker)
        CLogUtils.LogIt(String.Format("{0}: Disconnection to quotes server.", sBroker), CLogUtils.enuLogFrequency.OneTime)
        CType(moOTUtility, IBrokerEventsNotify).QuotesOnDisconnect(sBroker)
    End Sub

    ''' <summary>
    ''' All five notify interfaces report the same name, "CBrokerManager".
    ''' </summary>
    Private ReadOnly Property IBrokerEventsNotify_Name() As String Implements IBrokerEventsNotify.Name
        Get
            Return "CBrokerManager"
        End Get
    End Property

#End Region

#Region "Public eventhandlers IAccountEvents"

    ''' <summary>
    ''' Account events are only logged with the account's cash, equity, buying power and margin;
    ''' removal is the only one that also refreshes charts.
    ''' </summary>
    Private Sub IAccountEventsNotify_AccountAdded(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountAdded
        CLogUtils.LogIt(String.Format("Account has been added (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IAccountEventsNotify_AccountChanged(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountChanged
        CLogUtils.LogIt(String.Format("Account has been changed (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IAccountEventsNotify_AccountDefaultChanged(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountDefaultChanged
        CLogUtils.LogIt(String.Format("Default account has been changed (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IAccountEventsNotify_AccountRemoved(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountRemoved
        CLogUtils.LogIt(String.Format("Account has been removed (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.OneTime)
        moOTUtility.RefreshCharts()
    End Sub

    Private Sub IAccountEventsNotify_AccountUpdated(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountUpdated
        CLogUtils.LogIt(String.Format("Account has been updated (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private ReadOnly Property IAccountEventsNotify_Name() As String Implements IAccountEventsNotify.Name
        Get
            Return "CBrokerManager"
        End Get
    End Property

#End Region

#Region "Public Event Handlers IOrderEvents"

    Private ReadOnly Property IOrderEventsNotify_Name() As String Implements IOrderEventsNotify.Name
        Get
            Return "CBrokerManager"
        End Get
    End Property

    ''' <summary>
    ''' Order events are only logged, all with the same fields: symbol, exchange, account, order
    ''' number, quantity and the event, type and time-in-force names from COrderUtils.
    ''' </summary>
    Private Sub IOrderEventsNotify_OrderAcknowledged(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderAcknowledged
        CLogUtils.LogIt(String.Format("{0}, {1}: Order Acknowledged: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", _
                         oOrder.Symbol, oOrder.Exchange, oOrder.AccountName, oOrder.OrderNumber, oOrder.Quantity, COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                         COrderUtils.OrderTypeToString(oOrder.OrderType), COrderUtils.OrderTIFToString(oOrder.TimeInForce), oOrder.Token), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IOrderEventsNotify_OrderExecuted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderExecuted
        CLogUtils.LogIt(String.Format("{0}, {1}: Order Executed: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", _
                         oOrder.Symbol, oOrder.Exchange, oOrder.AccountName, oOrder.OrderNumber, oOrder.Quantity, COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                         COrderUtils.OrderTypeToString(oOrder.OrderType), COrderUtils.OrderTIFToString(oOrder.TimeInForce), oOrder.Token), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IOrderEventsNotify_OrderReplacePlaced(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplacePlaced
        CLogUtils.LogIt(String.Format("{0}, {1}: Order Replaced Placed: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", _
                         oOrder.Symbol, oOrder.Exchange, oOrder.AccountName, oOrder.OrderNumber, oOrder.Quantity, COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                         COrderUtils.OrderTypeToString(oOrder.OrderType), COrderUtils.OrderTIFToString(oOrder.TimeInForce), oOrder.Token), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IOrderEventsNotify_OrderReplaceRejected(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplaceRejected
        CLogUtils.LogIt(String.Format("{0}, {1}: Order Rejected: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", _
                         oOrder.Symbol, oOrder.Exchange, oOrder.AccountName, oOrder.OrderNumber, oOrder.Quantity, COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                         COrderUtils.OrderTypeToString(oOrder.OrderType), COrderUtils.OrderTIFToString(oOrder.TimeInForce), oOrder.Token), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IOrderEventsNotify_OrderRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderRemoved
        CLogUtils.LogIt(String.Format("{0}, {1}: Order Removed: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", _
                         oOrder.Symbol, oOrder.Exchange, oOrder.AccountName, oOrder.OrderNumber, oOrder.Quantity, COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                         COrderUtils.OrderTypeToString(oOrder.OrderType), COrderUtils.OrderTIFToString(oOrder.TimeInForce), oOrder.Token), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IOrderEventsNotify_OrderSubmitted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderSubmitted
        CLogUtils.LogIt(String.Format("{0}, {1}: Order Submitted (Account Name: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", _
                         oOrder.Symbol, oOrder.Exchange, oOrder.AccountName, oOrder.OrderNumber, oOrder.Quantity, COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                         COrderUtils.OrderTypeToString(oOrder.OrderType), COrderUtils.OrderTIFToString(oOrder.TimeInForce), oOrder.Token), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IOrderEventsNotify_OrderSubmissionError(ByVal oOrder As IOrder, _
                                                        ByVal sError As String) Implements IOrderEventsNotify.OrderSubmissionError

    End Sub

    Private Sub IOrderEventsNotify_OrderHistoryAdded(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryAdded
        CLogUtils.LogIt(String.Format("{0}, {1}: Order History Added (Account Name: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", _
                         oOrder.Symbol, oOrder.Exchange, oOrder.AccountName, oOrder.OrderNumber, oOrder.Quantity, COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                         COrderUtils.OrderTypeToString(oOrder.OrderType), COrderUtils.OrderTIFToString(oOrder.TimeInForce), oOrder.Token), CLogUtils.enuLogFrequency.OneTime)
    End Sub


    Private Sub IOrderEventsNotify_OrderHistoryRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryRemoved
        CLogUtils.LogIt(String.Format("{0}, {1}: Order History Removed (Account Name: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", _
                                 oOrder.Symbol, oOrder.Exchange, oOrder.AccountName, oOrder.OrderNumber, oOrder.Quantity, COrderUtils.OrderEventToString(oOrder.OrderEvent), _
                                 COrderUtils.OrderTypeToString(oOrder.OrderType), COrderUtils.OrderTIFToString(oOrder.TimeInForce), oOrder.Token), CLogUtils.enuLogFrequency.OneTime)
    End Sub

#End Region

#Region "Public EventHandlers - IPositionEvents"

    ''' <summary>
    ''' Position events are only logged, with quantities, entry and exit prices and dates, and
    ''' realized P/L.
    ''' </summary>
    Private Sub IPositionEventsNotify_PositionAdded(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionAdded
        CLogUtils.LogIt(String.Format("{0}, {1}: Position Added (Account Name: {2}, Closeable Quantity: {3}, Pending Buy Quantity: {4}, Pending Sell Quantity: {5}, Entry Price: {6}, Exit Price: {7}, Entry Date: {8}, Exit Date: {9}, Realized PL: {10}).", _
                         oPosition.Symbol, oPosition.Exchange, oPosition.AccountName, oPosition.CloseableQuantity, oPosition.PendingBuyQuantity, oPosition.PendingSellQuantity, oPosition.EntryPrice, oPosition.ExitPrice, oPosition.EntryDate, oPosition.ExitDate, oPosition.RealizedPL), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IPositionEventsNotify_PositionRemoved(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionRemoved
        CLogUtils.LogIt(String.Format("{0}, {1}: Position Removed (Account Name: {2}, Closeable Quantity: {3}, Pending Buy Quantity: {4}, Pending Sell Quantity: {5}, Entry Price: {6}, Exit Price: {7}, Entry Date: {8}, Exit Date: {9}, Realized PL: {10}).", _
                         oPosition.Symbol, oPosition.Exchange, oPosition.AccountName, oPosition.CloseableQuantity, oPosition.PendingBuyQuantity, oPosition.PendingSellQuantity, oPosition.EntryPrice, oPosition.ExitPrice, oPosition.EntryDate, oPosition.ExitDate, oPosition.RealizedPL), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IPositionEventsNotify_PositionUpdated(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionUpdated
        CLogUtils.LogIt(String.Format("{0}, {1}: Position Updated (Account Name: {2}, Closeable Quantity: {3}, Pending Buy Quantity: {4}, Pending Sell Quantity: {5}, Entry Price: {6}, Exit Price: {7}, Entry Date: {8}, Exit Date: {9}, Realized PL: {10}).", _
                         oPosition.Symbol, oPosition.Exchange, oPosition.AccountName, oPosition.CloseableQuantity, oPosition.PendingBuyQuantity, oPosition.PendingSellQuantity, oPosition.EntryPrice, oPosition.ExitPrice, oPosition.EntryDate, oPosition.ExitDate, oPosition.RealizedPL), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IPositionEventsNotify_PositionHistoryAdded(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryAdded
        CLogUtils.LogIt(String.Format("{0}, {1}: Position History Added (Account Name: {2}, Closeable Quantity: {3}, Pending Buy Quantity: {4}, Pending Sell Quantity: {5}, Entry Price: {6}, Exit Price: {7}, Entry Date: {8}, Exit Date: {9}, Realized PL: {10}).", _
                         oPosition.Symbol, oPosition.Exchange, oPosition.AccountName, oPosition.CloseableQuantity, oPosition.PendingBuyQuantity, oPosition.PendingSellQuantity, oPosition.EntryPrice, oPosition.ExitPrice, oPosition.EntryDate, oPosition.ExitDate, oPosition.RealizedPL), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IPositionEventsNotify_PositionHistoryRemoved(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryRemoved
        CLogUtils.LogIt(String.Format("{0}, {1}: Position History Removed (Account Name: {2}, Closeable Quantity: {3}, Pending Buy Quantity: {4}, Pending Sell Quantity: {5}, Entry Price: {6}, Exit Price: {7}, Entry Date: {8}, Exit Date: {9}, Realized PL: {10}).", _
                         oPosition.Symbol, oPosition.Exchange, oPosition.AccountName, oPosition.CloseableQuantity, oPosition.PendingBuyQuantity, oPosition.PendingSellQuantity, oPosition.EntryPrice, oPosition.ExitPrice, oPosition.EntryDate, oPosition.ExitDate, oPosition.RealizedPL), CLogUtils.enuLogFrequency.OneTime)
    End Sub

    Private Sub IPositionEventsNotify_PositionHistoryUpdated(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryUpdated
        CLogUtils.LogIt(String.Format("{0}, {1}: Position History Updated (Account Name: {2}, Closeable Quantity: {3}, Pending Buy Quantity: {4}, Pending Sell Quantity: {5}, Entry Price: {6}, Exit Price: {7}, Entry Date: {8}, Exit Date: {9}, Realized PL: {10}).", _
                         oPosition.Symbol, oPosition.Exchange, oPosition.AccountName, oPosition.CloseableQuantity, oPosition.PendingBuyQuantity, oPosition.PendingSellQuantity, oPosition.EntryPrice, oPosition.ExitPrice, oPosition.EntryDate, oPosition.ExitDate, oPosition.RealizedPL), CLogUtils.enuLogFrequency.OneTime)
    End Sub
    Private ReadOnly Property IPositionEventsNotify_Name() As String Implements IPositionEventsNotify.Name
        Get
            Return "CBrokerManager"
        End Get
    End Property

#End Region

    '====================================================
    'Global Trade Plan Events
    '====================================================

    Private Sub IOTVBAScriptNotify_VBAScriptChanged(ByRef anType() As enumVBAScriptType, _
               ByRef asProgID() As String) Implements IOTVBAScriptNotify.VBAScriptChanged

		' Only the first TradePlan entry in the array matters: it refreshes the default client's
		' SDK collections when that client exists and is connected, then stops. A missing or
		' disconnected client ends the scan instead, and arrays without TradePlan entries do
		' nothing.
		Dim nType As enumVBAScriptType

		For Each nType In anType

			If nType = enumVBAScriptType.TradePlan Then

				If moDefaultClient Is Nothing Then Exit For

				If moDefaultClient.Connected = False Then Exit For

				If Not moDefaultClient.TradePlanManager Is Nothing Then
					moDefaultClient.TradePlanManager.UpdateSDKCollections()
				End If

				Exit Sub

			End If

		Next nType

	End Sub

	Private Sub IOTVBAScriptNotify_VBAScriptChangedFinalCall() Implements IOTVBAScriptNotify.VBAScriptChangedFinalCall


	End Sub

	''' <summary>
	''' Deleting a trade plan script refreshes the connected default client's SDK collections; other
	''' script types and a missing or disconnected client are ignored.
	''' </summary>
	Private Sub IOTVBAScriptNotify_VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgId As String) Implements IOTVBAScriptNotify.VBAScriptDeleted

		If nType <> enumVBAScriptType.TradePlan Then Exit Sub

		If moDefaultClient Is Nothing Then Exit Sub
		If moDefaultClient.Connected = False Then Exit Sub

		moDefaultClient.TradePlanManager.UpdateSDKCollections()

	End Sub

    Private ReadOnly Property IOTVBAScriptNotify_VBAScriptNotifyName() As String Implements IOTVBAScriptNotify.VBAScriptNotifyName

        Get
            Return "CBrokerManager"
        End Get

    End Property

    ''' <summary>
    ''' Plain storage for the ID assigned by the script notifier; the getter's handler logs only
    ''' exceptions accepted by FilterNativeException.
    ''' </summary>
    Public Property VBAScriptNotifyUniqueID() As Integer Implements IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Dim sNativeFilter As String = String.Empty
            Try
                Return mnVBAScriptUniqueID
            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeFilter, False)
            End Try
        End Get

        Set(ByVal nVBAScriptUniqueID As Integer)

            mnVBAScriptUniqueID = nVBAScriptUniqueID

        End Set

    End Property

    ''' <summary>
    ''' Reports trade plan priority to the script notifier.
    ''' </summary>
    Private ReadOnly Property IOTVBAScriptNotify_VBAScriptNotifyPriority() As enumNotifyPriority Implements IOTVBAScriptNotify.VBAScriptNotifyPriority

        Get

            IOTVBAScriptNotify_VBAScriptNotifyPriority = enumNotifyPriority.TradePlan

        End Get

    End Property

    Public Sub DelegatesUpdated(ByVal nType As enuVBACompileProject) Implements IOTVBAScriptNotify.DelegatesUpdated

        Dim sNativeFilter As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeFilter)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeFilter, False)
        End Try
    End Sub


#Region "Private Utilities"

	''' <summary>
	''' Switches the default client to the named broker type. The current default is always
	''' disconnected and cleared first, so any False return leaves no default client. MB Trading and
	''' Interactive Brokers also require the subscription check, brokerage authorization and the
	''' brokerage agreement check to pass. A False from the agreement check sets no error text.
	''' </summary>
	Private Function SetDefaultBrokerInternal(ByVal sBroker As String, ByVal sUserID As String, ByVal sPassword As String, ByVal sAccountName As String, ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, ByVal sForexSpotCode As String, ByVal sForexContributor As String, ByRef sError As String) As Boolean
        Dim oClient As IBrokerClient

        'Disconnect all clients before switching connections.
        If Not moDefaultClient Is Nothing Then

            moDefaultClient.Disconnect()
            moDefaultClient = Nothing

        End If

        If IsBrokerModule(sBroker) Then

			moOTUtility.PerformNirvanaSubCheck()

			If goSecurity.AuthorizedBrokerage = False Then
				sError = TL("You are not authorized to use '%1'.  Please contact Nirvana for assistance.", sBroker)
				Exit Function
			End If

			If Not moOTUtility.DoBrokerageAgreementCheck Then
				Exit Function
			End If
		End If

		' The broker type must name a client in the collection; for example, MB Trading is absent
		' when brokerage was never authorized, which gives the "does not exist" error.
		If mcolBrokers.ContainsClient(sBroker) Then

			oClient = mcolBrokers.Client(sBroker)

			If oClient.PaperBased = False Then
				goProcess.ProcessMajor = TL("Attempting connection to '%1'.", sAccountName)
			End If

			'Disconnect by broker.
			If oClient.Connected Then

				oClient.Disconnect()

			End If

			'Connect to the broker.
			If ConnectToBroker(oClient, sUserID, sPassword, sAccountName, sHost, nPort, nClientID, nTimeout, fMaxLeverage, sForexSpotCode, sForexContributor, sError) Then

				' Only a successful connection becomes the default; ConnectToBroker has already
				' filled sError on failure when the client gave a reason.
				moDefaultClient = oClient

				Return True

			End If

		Else

			sError = TL("Broker '%1' does not exist!", sBroker)

		End If

	End Function

    ''' <summary>
    ''' Connects one client and builds a user-facing error from the client's reason. A call made
    ''' while another is in progress returns False at once with no error text. The Finally block
    ''' clears the guard flag on every path, including exceptions from Connect.
    ''' </summary>
    Private Function ConnectToBroker(ByVal oClient As IBrokerClient, ByVal sUserID As String, ByVal sPassword As String, ByVal sAccountName As String, ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, _
                             ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, _
                             ByVal sForexSpotCode As String, ByVal sForexContributor As String, _
                             ByRef sError As String) As Boolean
        ' Try to connect a client. Don't allow any kind of reentrancy to solve these issues.
        ' Users waiting for a response can clicka  button twice without knowing it, or others can change tabs
        ' right after we initiate a connect and cause code to be incorrectly re-entered. This could lead to
        ' corruption of the client disconnect etc.
        Static ConnectToBrokerReentrant As Boolean
        Dim sMsg As String

        ' The Static flag belongs to this instance and persists across calls, so it blocks nested
        ' calls such as a second click during a slow connect.
        If ConnectToBrokerReentrant Then
            Return False
        End If
        Try
            If oClient Is Nothing Then
                Return False
            End If
            ConnectToBrokerReentrant = True

            ' Attempt to connect to the broker client.
            AlbeTix.modOTError.Log("Brokerage connection attempt to: {0}", oClient.Broker)
            If oClient.Connect(sUserID, sPassword, sAccountName, sHost, nPort, nClientID, nTimeout, fMaxLeverage, sForexSpotCode, sForexContributor, sMsg) = False Then
                ' An empty reason from the client leaves sError as it was, so callers can get
                ' False with no message.
                If (Not sMsg Is Nothing) AndAlso (sMsg.Length > 0) Then
                    sError = TL("A connection to '%1' could not be established for the following reason:", sAccountName) & vbCrLf & vbCrLf & sMsg
                End If
                Return False
            End If
            AlbeTix.modOTError.Log("Brokerage connection made to: {0}", oClient.Broker)

            ' Return success.
            Return True
        Finally
            ConnectToBrokerReentrant = False
        End Try
    End Function

    ''' <summary>
    ''' Picks the trade plan manager for the active mode. Game and lab mode return their client's
    ''' manager without checking the connection, and normal mode returns the connected default
    ''' client's manager. With no connected default client, True gives Nothing and False gives the
    ''' global manager. After Dispose it returns Nothing.
    ''' </summary>
    Private Function CurrentTradePlanManager(ByVal bUseDefault As Boolean) As ITradePlanManager
        ' Check manager status.
        If mbDisposed Then
            Return Nothing
        End If

        ' Get the mode.
        Select Case moOTUtility.Mode
            Case enuMode.GameMode
                Return moGameControl.Client.TradePlanManager

            Case enuMode.LabMode
                Return moLabControl.Client.TradePlanManager

            Case Else
                If Not moDefaultClient Is Nothing Then
                    If moDefaultClient.Connected Then
                        Return moDefaultClient.TradePlanManager
                    End If
                End If

                If bUseDefault Then
                    Return Nothing
                Else
                    Return moDefaultTradePlanMgr
                End If
        End Select
    End Function

    ''' <summary>
    ''' Only these two broker types, compared case-insensitively, go through the subscription,
    ''' authorization and agreement checks in SetDefaultBrokerInternal.
    ''' </summary>
    Private Function IsBrokerModule(ByVal sBroker As String) As Boolean
        Return (StrComp(sBroker, "MB Trading", CompareMethod.Text) = 0) Or (StrComp(sBroker, "Interactive Brokers", CompareMethod.Text) = 0)
    End Function

#End Region

End Class
