Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils
Imports OTProcess2008.modMain

''' <summary>The strategies and the analysis: the open profile's strategy manager (goVote), Edit > Strategy and the analysis queue.</summary>
Partial Public Class COTProcessCallback

    ''' <summary>Makes the profile's strategy manager, loads its data periods and strategies, and hands it on as goVote.</summary>
    Private Sub LoadStrategyManager(ByVal sProfile As String)
        Dim sStack As String = String.Empty
        Dim oVote As New OTVotingEngine2008.CStrategyManager
        Try
            If Not goVote Is Nothing Then goVote.Reset()
            oVote.ProfilePath = ProfilePath(sProfile)
            goVote = oVote
            ' The data periods of the profile's PeriodSettings table (LoadPeriods seeds an empty one with daily and weekly).
            If Not goProfileIni.TableExists(PERIODSETTINGS_TABLE) Then
                goGlobals.gdbProfile.Execute("CREATE TABLE " & PERIODSETTINGS_TABLE & " (Periodicity INTEGER, Compression SMALLINT, AdvisorThresholdPct SINGLE, votingTolerance INTEGER, " &
                                             "enableGoodSys INTEGER, maxGoodSys INTEGER, MinSigForGoodSys INTEGER, [Use] INTEGER, Bars INTEGER, LastBars INTEGER, Description TEXT(50))")
            End If
            ' The profile's focus-list columns (CProfile.GetIndicatorColumns, which the analysis reads): one visibility and
            ' position column per profile type.
            If Not goProfileIni.TableExists("Columns") Then
                goGlobals.gdbProfile.Execute("CREATE TABLE [Columns] ([Class] TEXT(1), [ProfileMode] TEXT(1), [Period] TEXT(1), [Field] TEXT(50), [Description] TEXT(255), [Column] TEXT(50), " &
                                             "[Memo] MEMO, [Width] INTEGER, [DataType] INTEGER, [DataWidth] INTEGER, [Stocks] INTEGER, [StocksFL] INTEGER, [Futures] INTEGER, " &
                                             "[FuturesFL] INTEGER, [Funds] INTEGER, [FundsFL] INTEGER, [RequiredFL] INTEGER, [FenveLio] INTEGER)")
            End If
            goProfile.LoadPeriods()
            ' The profile's results database (Results\<profile>.otr): the strategies' back-test orders and the simulation's results.
            Call New CUtility().InitializeResults(sProfile)
            oVote.LoadStrategies(ProfilePath(sProfile), goProfile.ProfileMode, Nothing, False)
            ' The data server loads the analyzed data periods for every symbol it serves.
            For nPeriod As Integer = 0 To oVote.NumPeriods - 1
                If oVote.Period(nPeriod).Analyze AndAlso Not goDataServer Is Nothing Then goDataServer.AddPCToLoad(oVote.Period(nPeriod).Periodicity, oVote.Period(nPeriod).Compression, oVote.Period(nPeriod).MinRecs, False)
            Next nPeriod
            Call UpdateAllStrategyTables()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Edit > Strategy (bStrategy True): the strategy manager's settings (ranking, voting, exits), then the flowchart
    ''' of the strategy the charts show. View > To Do List (False): the strategy manager, then the To Do list's default steps
    ''' (as RunToDoDefault): the portfolio updated (the paper broker fills its orders on the bars), the focus list analyzed.
    ''' </summary>
    Private Sub EditStrategy(ByVal bStrategy As Boolean)
        Dim oVote As OTVotingEngine2008.CStrategyManager = TryCast(goVote, OTVotingEngine2008.CStrategyManager)
        If oVote Is Nothing OrElse goProfile Is Nothing Then Exit Sub
        If oVote.EditSettings(goProfile.Name, "") Then Call StrategiesChanged()
        If bStrategy Then
            Call EditStrategyFlowchart(goVote.BestStrategy)
        ElseIf MsgBox(TL("Update the portfolio and analyze the symbols of the focus list now?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, TL("To Do List")) = MsgBoxResult.Yes Then
            Call CmdRequest(enuCommandId.enuUpdatePortfolio, Nothing, enuProcessRequire.AllowOnlyOnce)
            Call QueueFocusListAnalysis()
        End If
    End Sub

    ''' <summary>Every symbol of the focus list goes into the analysis queue.</summary>
    Private Sub QueueFocusListAnalysis()
        For Each tSym As tSymbol In FocusListSymbols()
            CmdRequestAddSymbolToAnalyze("", "", tSym.sSymbol, tSym.sCountry, tSym.sExchange, tSym.nSymbolType, enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies, enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass._None)
        Next tSym
    End Sub

    ''' <summary>
    ''' The flowchart editor on a strategy of Strategies\ (named, else the first loaded one). A profile without strategies
    ''' gets a new, empty strategy named after it, enabled in the profile.
    ''' </summary>
    Friend Sub EditStrategyFlowchart(ByVal sStrategy As String)
        Dim oVote As OTVotingEngine2008.CStrategyManager = TryCast(goVote, OTVotingEngine2008.CStrategyManager)
        Dim sPath As String
        If oVote Is Nothing OrElse goProfile Is Nothing Then Exit Sub
        If Len(sStrategy) = 0 Then sStrategy = If(oVote.NumStrategies > 0, oVote.Strategy(0), goProfile.Name)
        sPath = AppPath() & "\Strategies\" & sStrategy & ".ots"
        If Not oVote.StrategyLoaded(sStrategy) Then
            If Not System.IO.File.Exists(sPath) Then
                System.IO.Directory.CreateDirectory(AppPath() & "\Strategies")
                goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
            End If
            oVote.EnableStrategy(sStrategy)
            oVote.AddStrategy(sPath)
            Call UpdateAllStrategyTables()
        End If
        If oVote.EditSettings(goProfile.Name, sPath) Then Call StrategiesChanged()
    End Sub

    ''' <summary>After a strategy changed: its tables, then every analyzed symbol again.</summary>
    Private Sub StrategiesChanged()
        Call UpdateAllStrategyTables()
        If Not goAnalyzeServer Is Nothing Then goAnalyzeServer.RunAllAnalysisQueued(enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies)
    End Sub

#Region "Analysis"

    ''' <summary>The commands of a symbol item that run its strategies.</summary>
    Private Const ANALYZE_COMMANDS As enuSymbolCommand = enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies Or enuSymbolCommand.enuSymbolAnalyzeForceBT Or enuSymbolCommand.enuSymbolAnalyzeAsNeeded

    ''' <summary>
    ''' A queued analysis: a chart's timeframe (QueueAnalysis) runs as needed; a symbol (CmdRequestAddSymbolToAnalyze) runs
    ''' its strategies. When the last one of the queue is done the focus list shows the new signals.
    ''' </summary>
    Private Sub AnalyzeSymbolItem(ByVal oItem As TypeSymbolItem)
        If Not oItem.oAnalyze Is Nothing Then
            oItem.oAnalyze.RunAnalysisAsNeeded(oItem.nPeriodicity, oItem.nCompression)
        ElseIf Len(oItem.sSymbol) > 0 Then
            Call AnalyzeSymbol(oItem.sSymbol, oItem.sCountry, oItem.sExchange, oItem.nSymbolType, oItem.nCommand, oItem.nTrainingPass)
        End If
        If Not mcolSymbols.Exists(Function(oQueued As TypeSymbolItem) oQueued.nDataCommand = enuCommandId.enuNone) Then Call frmFocusListDataChanged()
    End Sub

    ''' <summary>
    ''' One symbol through the analyze server: its data, then the profile's strategies over every analyzed timeframe (systems,
    ''' votes, stops, signals and their statistics, saved in the focus list); its charts and its focus-list row are told.
    ''' </summary>
    Private Sub AnalyzeSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nCommand As enuSymbolCommand, ByVal nTrainingPass As enuNeuralNetworkPass)
        Dim oAnalysis As OTProcess2008.CAnalyze
        If goAnalyzeServer Is Nothing OrElse goProfile Is Nothing OrElse goVote Is Nothing Then Exit Sub
        If (nCommand And enuSymbolCommand.enuSymbolOnlyProcessIfExistingAsChart) <> 0 AndAlso Not IsCharted(sSymbol) Then Exit Sub
        oAnalysis = goAnalyzeServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)
        If oAnalysis Is Nothing Then Exit Sub
        Call AddFocusListRow(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType)
        Try
            If Not oAnalysis.DataObjectExists() Then oAnalysis.GetDataObject()
            ' Its bars of the analyzed periods, as a chart of the symbol loads them.
            Dim oData As OTProcess2008.CRTData = goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)
            If goProfile.ProfileMode = enuProfileMode.enuEOD Then
                Dim oSymbol As New OTProcess2008.CSymbol
                oSymbol.Initialize(sSymbol, sCountry, sExchange, nSymbolType)
                oData.LoadData(oSymbol.PathName, oSymbol.PathIndex)
            Else
                oData.LoadData("", 0)
            End If
            goDataServer.FreeReference(oData, Nothing)
            If (nCommand And ANALYZE_COMMANDS) <> 0 Then
                oAnalysis.RunAnalysis((nCommand And enuSymbolCommand.enuSymbolAnalyzeAsNeeded) = 0, (nCommand And enuSymbolCommand.enuSymbolAnalyzeForceBT) <> 0, nTrainingPass, goGlobals.GroupTrader)
                oAnalysis.NotifyClients()
            End If
            Call frmFocusListRefreshRow(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType)
        Finally
            goAnalyzeServer.FreeReference(oAnalysis, Nothing)
        End Try
    End Sub

    Private Function IsCharted(ByVal sSymbol As String) As Boolean
        If gmdiMain Is Nothing Then Return False
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            If TypeOf oChild Is frmChart AndAlso StrComp(DirectCast(oChild, frmChart).Symbol, sSymbol, CompareMethod.Text) = 0 Then Return True
        Next oChild
        Return False
    End Function

    ''' <summary>The symbols of the list the focus list shows (else My Symbols), in its order.</summary>
    Friend Function FocusListSymbols() As List(Of tSymbol)
        Dim oList As DordaZa.CSymbolList = If(FocusListMade() AndAlso Not mfrmFocusList.SelectedList Is Nothing, mfrmFocusList.SelectedList, StaticList(""))
        Dim atSymbols() As tSymbol = Nothing
        Dim nNumSymbols As Integer
        If oList Is Nothing OrElse Not oList.GetSymbolsUsedInVb60(atSymbols, nNumSymbols) Then Return New List(Of tSymbol)
        Return atSymbols.Take(nNumSymbols).ToList()
    End Function

    ''' <summary>The signal fields the analysis writes for each analyzed timeframe (the field name is the period's prefix and these).</summary>
    Private Shared ReadOnly masSignalFields() As String = {"SIG INTEGER", "ADV INTEGER", "BARS INTEGER", "SIGTYPE INTEGER", "STRATEGY TEXT(50)"}

    ''' <summary>
    ''' The profile's FocusList table, where the analysis keeps each symbol's signals: the symbol's key, its static lists,
    ''' the date of its signals and the signal fields of every timeframe (added when a timeframe is new, also to the
    ''' strategies' FocusList_ tables made from it).
    ''' </summary>
    Private Sub EnsureFocusListTable()
        Dim oDB As dao.Database = goGlobals.gdbProfile
        If oDB Is Nothing OrElse goVote Is Nothing Then Exit Sub
        If Not DAOTableExists(oDB, "FocusList") Then
            oDB.Execute("CREATE TABLE [FocusList] ([Symbol] TEXT(20), [Country] TEXT(10), [ExchangeName] TEXT(50), [Type] INTEGER, [StaticLists] MEMO, [Tag] INTEGER, [SigRunDate] DATETIME)")
            ' The chart book's pages find a chart's symbol by this index (CPage.Show).
            oDB.Execute("CREATE INDEX [SymbolKey] ON [FocusList] ([Symbol])")
            oDB.TableDefs.Refresh()
        End If
        Call AddFocusListFields(oDB, masSignalFields)
    End Sub

    ''' <summary>The fields asFields (name and type) of every timeframe, added where missing to the FocusList table and the strategies' FocusList_ tables.</summary>
    Private Sub AddFocusListFields(ByVal oDB As dao.Database, ByVal asFields() As String)
        Dim sField As String
        Dim asTables As New List(Of String)
        For nIndex As Integer = 0 To oDB.TableDefs.Count - 1
            If StrComp(oDB.TableDefs(nIndex).Name, "FocusList", CompareMethod.Text) = 0 OrElse oDB.TableDefs(nIndex).Name.StartsWith("FocusList_", StringComparison.OrdinalIgnoreCase) Then asTables.Add(oDB.TableDefs(nIndex).Name)
        Next nIndex
        For Each sTable As String In asTables
            For nPeriod As Integer = 0 To goVote.NumPeriods - 1
                For Each sFieldDef As String In asFields
                    sField = goVote.Period(nPeriod).FieldPrefix() & sFieldDef
                    If Not DAOFieldExists(oDB.TableDefs(sTable), sField.Substring(0, sField.IndexOf(" "c))) Then
                        oDB.Execute("ALTER TABLE [" & sTable & "] ADD COLUMN [" & sField.Replace(" ", "] "))
                        oDB.TableDefs.Refresh()
                    End If
                Next sFieldDef
            Next nPeriod
        Next sTable
    End Sub

    ''' <summary>The symbol's row of the FocusList table, added when it has none.</summary>
    Private Sub AddFocusListRow(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim oQuery As dao.QueryDef
        Dim oRS As dao.Recordset
        Dim bExists As Boolean
        Call EnsureFocusListTable()
        If goGlobals.gdbProfile Is Nothing Then Exit Sub
        oQuery = goGlobals.gdbProfile.CreateQueryDef("", "PARAMETERS [parSymbol] Text; SELECT [Symbol] FROM [FocusList] WHERE [Symbol] = [parSymbol]")
        oQuery.Parameters("parSymbol").Value = sSymbol
        oRS = oQuery.OpenRecordset(dao.RecordsetTypeEnum.dbOpenSnapshot)
        bExists = Not oRS.EOF
        oRS.Close()
        If bExists Then Exit Sub
        oQuery = goGlobals.gdbProfile.CreateQueryDef("", "PARAMETERS [parSymbol] Text, [parCountry] Text, [parExchange] Text, [parType] Long; " &
                                                     "INSERT INTO [FocusList] ([Symbol], [Country], [ExchangeName], [Type], [StaticLists], [Tag]) VALUES ([parSymbol], [parCountry], [parExchange], [parType], '', 0)")
        oQuery.Parameters("parSymbol").Value = sSymbol
        oQuery.Parameters("parCountry").Value = sCountry
        oQuery.Parameters("parExchange").Value = sExchange
        oQuery.Parameters("parType").Value = CInt(nSymbolType)
        oQuery.Execute()
    End Sub

    ''' <summary>Where a symbol's analysis stands in the queue: charted symbols and new signals first, open trades next.</summary>
    Public Function DetermineAnalysisPriority(ByVal oAnalyze As IAnalyze) As enuSymbolTestPriority Implements IOTProcessCallback.DetermineAnalysisPriority
        Dim nSignal As Integer, nPrevSignal As Integer, nSignalUnMasked As Integer, nPrevUnMasked As Integer
        Dim nAdv As Short, nPrevAdv As Short
        Dim sStrategy As String = ""
        Dim bCharted As Boolean = oAnalyze.ReferenceCount > 0
        oAnalyze.GetSignalInfo(goGlobals.MainPeriodicity, goGlobals.MainCompression, nSignal, nAdv, nPrevSignal, nPrevAdv, nSignalUnMasked, nPrevUnMasked, sStrategy)
        If (nSignal And (SIG_LONG Or SIG_SHORT)) <> 0 Then
            Return If(bCharted, enuSymbolTestPriority.enuPriorityBulkChartPendingSignal, enuSymbolTestPriority.enuPriorityBulkPendingSignal)
        ElseIf (nSignal And (SIG_TRADING_LONG Or SIG_TRADING_SHORT)) <> 0 Then
            Return If(bCharted, enuSymbolTestPriority.enuPriorityBulkChartOpenTrade, enuSymbolTestPriority.enuPriorityBulkOpenTrade)
        End If
        Return If(bCharted, enuSymbolTestPriority.enuPriorityBulkChartNoPendingSignal, enuSymbolTestPriority.enuPriorityBulk)
    End Function

    ''' <summary>
    ''' Runs at once, over every focus-list symbol, the back tests (bDoTests: optimized again) and the signals; the focus list
    ''' then shows the signals of dDateSignals.
    ''' </summary>
    Public Sub RunTestsAndSignals(ByVal bDoTests As Boolean, ByVal bDoSignals As Boolean, ByVal dDateMarket As Date, ByVal dDateSignals As Date, ByVal nSubSet As Short, ByVal bLabMode As Boolean, ByVal nTrainingPass As enuNeuralNetworkPass, ByVal bGroupComponents As Boolean, ByVal bRunPortfolioSimulation As Boolean, ByVal bCacheData As Boolean) Implements IOTProcessCallback.RunTestsAndSignals
        Dim nCommand As enuSymbolCommand = enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies
        If Not (bDoTests OrElse bDoSignals) Then Exit Sub
        If bDoTests Then nCommand = nCommand Or enuSymbolCommand.enuSymbolAnalyzeForceBT
        For Each tSym As tSymbol In FocusListSymbols()
            Call AnalyzeSymbol(tSym.sSymbol, tSym.sCountry, tSym.sExchange, tSym.nSymbolType, nCommand, nTrainingPass)
        Next tSym
        Call frmFocusListDataChanged()
        Call frmFocusListDateOfSignals(dDateSignals)
    End Sub

    ''' <summary>
    ''' Each loaded strategy (and all of them together) keeps its signals in the profile's table FocusList_(strategy), made
    ''' from the FocusList table; the tables of strategies no longer loaded go. The strategy toolbar lists the strategies.
    ''' </summary>
    Public Sub UpdateAllStrategyTables() Implements IOTProcessCallback.UpdateAllStrategyTables
        Dim asStrategies() As String = Nothing
        Dim asTables As New List(Of String)
        Dim nStrategies As Integer
        Dim oDB As dao.Database = goGlobals.gdbProfile
        If goVote Is Nothing OrElse oDB Is Nothing Then Exit Sub
        nStrategies = goVote.GetStrategyNames(asStrategies)
        Call EnsureFocusListTable()
        If DAOTableExists(oDB, "FocusList") Then
            oDB.TableDefs.Refresh()
            For nIndex As Integer = 0 To oDB.TableDefs.Count - 1
                If oDB.TableDefs(nIndex).Name.StartsWith("FocusList_", StringComparison.OrdinalIgnoreCase) Then asTables.Add(oDB.TableDefs(nIndex).Name)
            Next nIndex
            For Each sTable As String In asTables
                If Not goVote.StrategyLoaded(sTable.Substring(Len("FocusList_"))) AndAlso StrComp(sTable, "FocusList_" & ALLSTRATEGIES, CompareMethod.Text) <> 0 Then oDB.Execute("DROP TABLE [" & sTable & "]")
            Next sTable
            For Each sStrategy As String In asStrategies.Take(nStrategies).Concat({ALLSTRATEGIES})
                If Not DAOTableExists(oDB, "FocusList_" & sStrategy) Then oDB.Execute("SELECT * INTO [FocusList_" & sStrategy & "] FROM [FocusList]")
            Next sStrategy
        End If
        Call EnsurePatternTables()
        If Not OTToolbars2008.modMain.goToolBars Is Nothing Then OTToolbars2008.modMain.goToolBars.StrategiesInitialize(asStrategies, goVote.BestStrategy, True)
    End Sub

    ''' <summary>The open profile changed on disk (sProfilePath): its settings, data periods and strategies are read again.</summary>
    Public Sub UpdateProfile(ByVal sProfilePath As String) Implements IOTProcessCallback.UpdateProfile
        If goProfile Is Nothing OrElse StrComp(System.IO.Path.GetFileNameWithoutExtension(Replace(sProfilePath, "\", "/")), goProfile.Name, CompareMethod.Text) <> 0 Then Exit Sub
        goProfileIni.Reload()
        Call LoadStrategyManager(goProfile.Name)
        Call UpdateAllStrategyTables()
    End Sub

    ''' <summary>
    ''' A group symbol's statistics for sStrategy: its focus-list members (the symbols whose index, sector, group or sub-group
    ''' it is) vote with their current signals by the group trader's method; stats.sig is the group's signal.
    ''' </summary>
    Public Sub CalculateGroupStatisticsPC(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nSymbolClass As enuSymbolClass, ByVal sCorrSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sStrategy As String, ByVal bUpdateFL As Boolean, ByRef tSettings As TypeGroupTraderSettings, ByRef stats As TSTATS) Implements IOTProcessCallback.CalculateGroupStatisticsPC
        Dim nMembers As Integer, nLong As Integer, nShort As Integer
        Dim oMember As New OTProcess2008.CSymbol
        Dim oAnalysis As OTProcess2008.CAnalyze
        Dim oSignals As INSVotingSignals
        Dim tMember As TSTATS
        Dim fNeeded As Single
        If StrComp(sStrategy, ALLSTRATEGIES, CompareMethod.Text) = 0 Then sStrategy = ""
        For Each tSym As tSymbol In FocusListSymbols()
            oMember.Initialize(tSym.sSymbol, tSym.sCountry, tSym.sExchange, tSym.nSymbolType)
            If IsGroupMember(oMember, sSymbol) AndAlso Not goAnalyzeServer Is Nothing Then
                nMembers += 1
                oAnalysis = goAnalyzeServer.GetReference(tSym.sSymbol, tSym.sCountry, tSym.sExchange, tSym.nSymbolType, Nothing)
                oSignals = oAnalysis.SignalsPC(sStrategy, nPeriodicity, nCompression)
                If Not oSignals Is Nothing Then
                    oSignals.VotedStatistics(nPeriodicity, nCompression, tMember)
                    If (tMember.sig And (SIG_LONG Or SIG_TRADING_LONG)) <> 0 Then nLong += 1
                    If (tMember.sig And (SIG_SHORT Or SIG_TRADING_SHORT)) <> 0 Then nShort += 1
                End If
                goAnalyzeServer.FreeReference(oAnalysis, Nothing)
            End If
        Next tSym
        Select Case tSettings.nVotingMethod
            Case enuGroupVotingMethod.enuAll : fNeeded = nMembers
            Case enuGroupVotingMethod.enuPercentage : fNeeded = nMembers * tSettings.fPercentage / 100.0!
            Case Else : fNeeded = CSng(Math.Floor(nMembers / 2.0!) + 1)
        End Select
        stats.sStrategy = sStrategy
        stats.lGSig = 0
        If nMembers > 0 AndAlso nLong >= fNeeded AndAlso nLong > nShort Then
            stats.lGSig = SIG_LONG
        ElseIf nMembers > 0 AndAlso nShort >= fNeeded AndAlso nShort > nLong Then
            stats.lGSig = SIG_SHORT
        End If
        stats.sig = stats.lGSig
        stats.fGSigCount = If(stats.lGSig = SIG_LONG, nLong, If(stats.lGSig = SIG_SHORT, nShort, 0))
        stats.adv = CShort(If(nMembers = 0, 0, 100 * stats.fGSigCount / nMembers))
        If bUpdateFL Then Call frmFocusListRefreshRow(sSymbol, sCountry, sExchange, nSymbolType)
    End Sub

    Private Shared Function IsGroupMember(ByVal oMember As OTProcess2008.CSymbol, ByVal sGroup As String) As Boolean
        For Each sField As String In New String() {"IndexSymbol", "Sector", "Group", "SubGroup"}
            If StrComp(oMember.GetString(sField), sGroup, CompareMethod.Text) = 0 Then Return True
        Next sField
        Return False
    End Function

#End Region

End Class
