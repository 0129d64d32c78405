Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports DordaZa
Imports modMain = OTUtility2008.modMain

''' <summary>
''' Tools > Strategy Finder on a profile with bars of two symbols and a strategy whose Systems block runs a plug-in system
''' (the profile has no systems library): the search varies the system's parameter, runs each candidate through the
''' walk-forward control (analysis, portfolio simulation) and ranks them; Create Strategy adds the chosen one to the profile.
''' </summary>
<Collection("OmniData globals")>
Public Class StrategyFinderSearchTests

    <Fact>
    Public Sub SearchOnTwoSymbolsRanksItsCandidatesFromTheBarsAndAddsTheChosenStrategy()
        ' "t" plus 8 hex digits of a new GUID gives each run its own profile name. That name also
        ' names the strategy file, the .otd settings file, the output csv and the temp folder, so
        ' runs do not collide.
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sStrategies As String = IO.Path.Combine(modAppUtils.AppPath(), "Strategies")
        Dim sStrategy As String = IO.Path.Combine(sStrategies, sProfile & ".ots")
        ' Each global replaced below is saved first so that the Finally block can put it back.
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedProcess As IOTProcessStatus = AlbeTix.modMain.goProcess
        Dim oSavedBroker As IBrokerManager = modMain.goBrokerManager
        Dim oSavedData As OTProcess2008.CDataServer = OTProcess2008.modMain.goDataServer
        Dim oSavedAnalyze As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        Dim oCallback As New COTProcessCallback
        Dim sScripts As String = IO.Path.Combine(modAppUtils.AppPath(), "VBA")
        ' Records whether the VBA folder existed before the test, so that Finally deletes it only
        ' when this run created it.
        Dim bScripts As Boolean = IO.Directory.Exists(sScripts)
        Dim asShown As New List(Of String)
        StrategyTests.StartObjects()
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "StrategyFinderSearchTests.log")
        Dim frmMain As New mdiMain
        AlbeTix.modMain.goProcess = frmMain
        ' A fake broker manager, whose calls all answer Nothing, is installed only when no manager
        ' exists yet.
        If oSavedBroker Is Nothing Then modMain.goBrokerManager = CFake.Make(Of IBrokerManager)(Function(s, a) Nothing)
        ' gmdiMain is a non-public static field, so it is set by reflection; Finally resets it to
        ' Nothing before the form is disposed.
        Dim oMainWindow As Reflection.FieldInfo = GetType(COTProcessCallback).Assembly.GetType("OTCore2008.modGlobals").GetField("gmdiMain", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        oMainWindow.SetValue(Nothing, frmMain)
        GetType(COTProcessCallback).Assembly.GetType("OTCore2008.modMain").GetField("goChartTemplateMgr").SetValue(Nothing, New CChartTemplateMgr)
        ' What the program's start makes (CreateLibraries): the script IDE, the toolbars, the indicator library and the
        ' pattern manager (here with the pattern analysis off), the data and analyze servers.
        Dim oSavedIDE As OTVBA2008.CIDE = OTVBA2008.modGlobals.goIDE
        ' Each of the IDE, toolbars and indicator library is created only when none exists yet;
        ' Finally restores the saved value, which may be Nothing.
        If oSavedIDE Is Nothing Then OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
        Dim oSavedPatterns As OTPatternEngine2008.CPatternManager = OTProcess2008.modMain.goPatternMgr
        Dim oSavedTool As Object = modMain.goPatternTool
        Dim oSavedToolBars As OTToolbars2008.CToolBars = OTToolbars2008.modMain.goToolBars
        If oSavedToolBars Is Nothing Then OTToolbars2008.modMain.goToolBars = New OTToolbars2008.CToolBars
        ' One pattern manager, with patterns off, serves as both goPatternMgr and goPatternTool.
        OTProcess2008.modMain.goPatternMgr = New OTPatternEngine2008.CPatternManager With {.PatternsEnabled = False}
        modMain.goPatternTool = OTProcess2008.modMain.goPatternMgr
        Dim oSavedIndi As CIndicatorLibBase = DordaZa.modMain.goIndiLib
        If oSavedIndi Is Nothing Then DordaZa.modMain.goIndiLib = New OTIndi2008.CIndicatorLib
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
        ' The notices are noted and closed; the new strategy's name is asked in an input box, whose proposal is taken.
        Dim oTimer As New Timer With {.Interval = 200}
        ' Every 200 ms, each message box or modal form is recorded in asShown with its type,
        ' caption and control texts, then accepted through its AcceptButton or closed. asShown is
        ' joined into the assertion messages, so a failure shows which dialogs appeared. ToList
        ' copies OpenForms first because closing a form changes the collection during the loop.
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If oForm.GetType().Name = "MessageBoxForm" OrElse oForm.Modal Then
                                            asShown.Add(oForm.GetType().Name & ": " & oForm.Text & " " & String.Join(" ", oForm.Controls.Cast(Of Control)().Select(Function(x) x.Text)))
                                            If oForm.AcceptButton IsNot Nothing Then oForm.AcceptButton.PerformClick() Else oForm.Close()
                                        End If
                                    Next
                                End Sub
        ' A Windows Forms timer ticks only while a message loop runs, for example the loop a modal
        ' dialog starts, which is when it has something to close.
        oTimer.Start()
        modMain.goOTProcessCallback = oCallback
        ' The symbol lists as the program's start opens them (its OmniData folder: this test's), for the focus list's My Symbols.
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "sf" & sProfile)
        IO.Directory.CreateDirectory(sRoot)
        ' The US stock symbols database is created in the test's own root before the data globals
        ' are initialised over that root.
        CSymbolListManager.CreateSystemListsDatabase(CFileDatabase.GetSymbolsDatabaseName(sRoot, "US", enuSymbolType.enuStock, False))
        DordaZa.modMain.gsRootPath = sRoot
        ' The base directory with its trailing separator removed.
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        modDataGlobal.gsCountry = "US"
        ' InitializeDataGlobals and InitializeOmniScans are matched by TerminateOmniScans and
        ' TerminateDataGlobals in Finally, called in reverse order.
        modDataGlobal.InitializeDataGlobals(False)
        modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False)
        Try
            ' The program's folders, as its start makes them.
            IO.Directory.CreateDirectory(IO.Path.Combine(modAppUtils.AppPath(), "Profiles"))
            IO.Directory.CreateDirectory(sScripts)
            Assert.True(oCallback.CreateProfile(sProfile, "Stocks", "TEST"), String.Join(" | ", asShown))
            ' The select command is only queued here; ProcessCommands on the next line executes
            ' it, after which goProfile is checked.
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Assert.True(modMain.goProfile IsNot Nothing AndAlso modMain.goProfile.IsTestProfile, String.Join(" | ", asShown))
            ' goRTLoadSave must exist because SaveData below writes the bars through it.
            Assert.True(OTProcess2008.modMain.goDataServer.goRTLoadSave IsNot Nothing, String.Join(" | ", asShown))
            ' Two symbols' daily bars, as File > Import > Data File keeps them: the close swings around a rising line.
            For Each sSymbol As String In {"AAA", "BBB"}
                ' 200 weekday bars starting 290 calendar days back; with weekends skipped they
                ' span about 280 days and end roughly ten days before today.
                Dim n As Integer = 200, d As Date = Today.AddDays(-290)
                Dim ad(n - 1) As Date, o(n - 1) As Single, h(n - 1) As Single, l(n - 1) As Single, c(n - 1) As Single, v(n - 1) As Single, oi(n - 1) As Single
                For i As Integer = 0 To n - 1
                    Do While d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday
                        d = d.AddDays(1)
                    Loop
                    ' Close = 50 + 0.03·i, plus a slow sine (amplitude 8 for AAA, 5 for BBB,
                    ' period 2π·9 ≈ 56.5 bars, BBB shifted by 1.3), plus a fast sine (amplitude
                    ' 1.5, period 2π·2.3 ≈ 14.5 bars). At i = 0 AAA closes at 50 and BBB at 50 +
                    ' 5·sin 1.3 ≈ 54.82. Both swing often enough across 5-, 10- and 15-bar
                    ' averages to trade.
                    c(i) = CSng(50 + 0.03 * i + If(sSymbol = "AAA", 8, 5) * Math.Sin(i / 9.0 + If(sSymbol = "AAA", 0, 1.3)) + 1.5 * Math.Sin(i / 2.3))
                    ' Open 0.3 below the close, high 0.6 above, low 0.9 below, so low < open <
                    ' close < high on every bar. Volume is fixed at 10000 and open interest stays
                    ' 0.
                    ad(i) = d : o(i) = c(i) - 0.3! : h(i) = c(i) + 0.6! : l(i) = c(i) - 0.9! : v(i) = 10000
                    d = d.AddDays(1)
                Next
                OTProcess2008.modMain.goDataServer.goRTLoadSave.SaveData(sSymbol, "US", "", enuSymbolType.Stock, sSymbol, "", enuProfileMode.PROFMODE_TEST, enuPeriodicity.Dailys, 1, True, n, ad, o, h, l, c, v, oi, n)
                oCallback.frmFocusListSymbolExists(sSymbol, True, "")
            Next
            ' The strategy: Systems (the plug-in system, 10 periods) voted, into orders.
            IO.Directory.CreateDirectory(sStrategies)
            ' The strategy file starts as an empty database; the CIni objects below write its Ini
            ' and Systems tables.
            goDBEngine.CreateDatabase(sStrategy, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
            Dim oIni1 As New CIni(sStrategy, "Ini")
            ' Three blocks chained by Link_0: Orders reads Vote, Vote reads Systems, and Systems
            ' has no input (NumConnections 0, no link). Each ProgID names the block class in
            ' OTVotingEngine2008.
            For Each asBlock As String() In {({"Orders", "CBlockStops", "Vote"}), ({"Vote", "CBlockVoting", "Systems"}), ({"Systems", "CBlockSystemTesting", ""})}
                oIni1.SaveData(asBlock(0), "ProgID", "OTVotingEngine2008." & asBlock(1))
                oIni1.SaveData(asBlock(0), "NumConnections", If(asBlock(2) = "", 0, 1))
                If asBlock(2) <> "" Then oIni1.SaveData(asBlock(0), "Link_0", asBlock(2))
            Next
            ' The chain's start section is Orders, its last block.
            oIni1.SaveData("Start", "Section", "Orders")
            oIni1.Dispose()
            Dim oIni2 As New CIni(sStrategy, "Systems")
            oIni2.SaveData("Systems", "Count", 1)
            ' The system is named by CMACross's full type name, with "10" as its single parameter,
            ' Periods.
            oIni2.SaveData("Systems", "ProgID_0", GetType(CMACross).FullName)
            oIni2.SaveData("Systems", "Params_0", "10")
            oIni2.Dispose()
            ' The strategy is enabled by name, then its file is added to the strategy manager and
            ' the strategy tables are refreshed.
            modMain.goVote.EnableStrategy(sProfile)
            DirectCast(modMain.goVote, OTVotingEngine2008.CStrategyManager).AddStrategy(modAppUtils.AppPath() & "\Strategies\" & sProfile & ".ots")
            oCallback.UpdateAllStrategyTables()
            ' The search kept in the profile from an earlier session: the strategy, daily bars, Periods 5 to 15 by 5.
            Dim oIni3 As New CIni(modMain.goGlobals.gdbProfile.Name, "Ini")
            ' Periods from 5 to 15 by 5 gives three candidates, 5, 10 and 15; the row count and
            ' parameter set asserted below follow from this.
            Dim oParam As New OTStrategyWizard2008.CParam With {.asParam = {sProfile, "Systems", "System 1", "Periods"}, .nType = enuFieldType.NumericField, .fMin = 5, .fMax = 15, .fIncrement = 5, .fValue = 5}
            oIni3.SaveData("StrategyFinder", "Strategy", sProfile)
            oIni3.SaveData("StrategyFinder", "Periodicity", CInt(enuPeriodicity.Dailys))
            ' The output csv is deleted from the StrategyFinder folder in Finally.
            oIni3.SaveData("StrategyFinder", "OutputFile", sProfile & ".csv")
            oIni3.SaveData("StrategyFinder", "NumParams", 1)
            ' The simulation (Mode > Simulation's settings) trades the orders of the list's symbols.
            oIni3.SaveData("EquityParameters", "TradeSource", CInt(enuSymbolSource.enuSymbolList))
            ' Stored under Param0, the single parameter NumParams declares.
            oParam.Save(oIni3, "StrategyFinder", "Param0")
            oIni3.Dispose()

            Using frm As New OTStrategyWizard2008.frmStrategyFinder
                frm.Initialize()
                frm.Show()
                ' The checks that follow expect the results to be in place as soon as Run returns.
                frm.Run()
                ' One row per candidate, computed from its trades on the two symbols; the best fitness first.
                Assert.True(frm.Statistics.Count = 3, String.Join(" | ", asShown))
                Dim afFitness() As Single = Enumerable.Range(0, 3).Select(Function(i) CSng(frm.Statistics(i)("Fitness"))).ToArray()
                ' The fitness column is compared with a descending-sorted copy of itself, so equal
                ' fitnesses still pass.
                Assert.Equal(afFitness.OrderByDescending(Function(f) f).ToArray(), afFitness)
                ' Every candidate must have at least one backtest trade, so every row comes from
                ' actual trades.
                Assert.True(Enumerable.Range(0, 3).All(Function(i) CSng(frm.Statistics(i)("BT NT")) > 0), String.Join(" | ", asShown))
                ' The parameter strings are compared as a set; sorted as text, "5" comes after
                ' "10" and "15".
                Assert.Equal({"10", "15", "5"}, Enumerable.Range(0, 3).Select(Function(i) CStr(frm.Statistics(i)("Parameters"))).OrderBy(Function(s) s).ToArray())
                ' Create Strategy on the best row: a new strategy of the profile with that row's parameter value.
                Dim sBest As String = CStr(frm.Statistics(0)("Parameters"))
                frm.tdbStatistics.SelectedRows.Add(0)
                ' OnClick is protected, so it is invoked by reflection to raise the button's Click
                ' as a user's click would.
                GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.cmdCreateStrategy, {EventArgs.Empty})
                ' The new strategy's name is the source name followed by the chosen parameter
                ' value in parentheses.
                Dim sNew As String = IO.Path.Combine(sStrategies, sProfile & "(" & sBest & ").ots")
                Assert.True(IO.File.Exists(sNew), String.Join(" | ", asShown))
                ' Creating the new strategy must leave both it and the source strategy enabled.
                Assert.True(modMain.goVote.IsStrategyEnabled(sProfile & "(" & sBest & ")") And modMain.goVote.IsStrategyEnabled(sProfile))
                Dim oIni4 As New CIni(sNew, "Systems")
                ' The copied strategy carries the best row's value as its single system parameter.
                Assert.Equal(sBest, oIni4.LoadData("Systems", "Params_0", ""))
                oIni4.Dispose()
                IO.File.Delete(sNew)
            End Using
        Finally
            ' The timer stops first so that no tick touches forms while they are torn down.
            oTimer.Stop()
            modDataGlobal.TerminateOmniScans()
            modDataGlobal.TerminateDataGlobals()
            goSymbolListManager = Nothing
            IO.Directory.Delete(sRoot, True)
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "StrategyFinder", sProfile & ".csv"))
            oMainWindow.SetValue(Nothing, Nothing)
            frmMain.Dispose()
            AlbeTix.modMain.goProcess = oSavedProcess
            OTVBA2008.modGlobals.goIDE = oSavedIDE
            If Not bScripts AndAlso IO.Directory.Exists(sScripts) Then IO.Directory.Delete(sScripts, True)
            modMain.goBrokerManager = oSavedBroker
            OTProcess2008.modMain.goDataServer = oSavedData
            OTProcess2008.modMain.goPatternMgr = oSavedPatterns
            modMain.goPatternTool = oSavedTool
            OTToolbars2008.modMain.goToolBars = oSavedToolBars
            DordaZa.modMain.goIndiLib = oSavedIndi
            OTProcess2008.modMain.goAnalyzeServer = oSavedAnalyze
            Call New CUtility().SetDBResults(Nothing)
            ' The profile database is closed before its reference is cleared.
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
            modMain.goVote = Nothing
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goGlobals.goIni = oSavedIni
            modMain.goOTProcessCallback = Nothing
            ' The profile's data folder, its .otp file, its results file and the strategy file are
            ' removed only when present, so a test that failed early still cleans up.
            If IO.Directory.Exists(oCallback.ProfileDataFolder(sProfile)) Then IO.Directory.Delete(oCallback.ProfileDataFolder(sProfile), True)
            For Each sFile As String In {IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"), IO.Path.Combine(modAppUtils.AppPath(), "Results", sProfile & RESULTS_EXT), sStrategy}
                If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
            Next
        End Try
    End Sub

End Class
