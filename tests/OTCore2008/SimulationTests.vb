Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>
''' Mode > Simulation over a profile's strategy: the analysis of two symbols' bars stores the strategy's back-test
''' orders, and the portfolio simulation's run replays them into each method's statistics and equity curve.
''' </summary>
Public Class SimulationTests

    ''' <summary>
    ''' A plug-in system as a user's Plugins\*.nsl holds one (no library: LibraryID 0): long on a bar that closes
    ''' higher than the bar before, short on one that closes lower.
    ''' </summary>
    Public Class RisingCloseSystem
        Inherits CSystemBase
        ''' <summary>
        ''' Apart from CreateSignals, every member returns a fixed value or does nothing: no
        ''' parameters, lines or measurements, as the zero counts say.
        ''' </summary>
        Public Overrides ReadOnly Property [Class] As enuSystemClass = enuSystemClass.enuSystemClassTrend
        Public Overrides ReadOnly Property AdvisorText As String = ""
        Public Overrides ReadOnly Property NumMeasurements As Integer = 0
        ''' <summary>
        ''' Compares each record's close with the one before and adds a signal only when the
        ''' direction changes.
        ''' </summary>
        Public Overrides Sub CreateSignals(lStartRec As Integer, lEndRec As Integer, oDP As INSDP, oSignals As IOTSignals, oIndicators As INSIndicatorLib)
            ' Starting at record 1 at the earliest keeps nRec - 1 from falling below record 0,
            ' whatever start record is asked for.
            For nRec As Integer = Math.Max(lStartRec, 1) To lEndRec
                ' Example: closes 20, 21, 21, 20 give Long at record 1, None at record 2 (equal
                ' closes) and Short at record 3.
                Dim nSignal As enuSignals = If(oDP.Close(nRec) > oDP.Close(nRec - 1), enuSignals.enuSignalsLong, If(oDP.Close(nRec) < oDP.Close(nRec - 1), enuSignals.enuSignalsShort, enuSignals.enuSignalsNone))
                ' A repeat of the last signal adds nothing either: closes 20, 21, 22 add one Long
                ' at record 1, not two, so the stored signals alternate Long and Short.
                If nSignal <> enuSignals.enuSignalsNone AndAlso nSignal <> oSignals.LastSignal Then oSignals.AddSignal(nSignal, nRec)
            Next
        End Sub
        ''' <summary>
        ''' No plot of its own; the system only gives signals.
        ''' </summary>
        Public Overrides Sub CreatePlot(oDP As INSDP, osignals As IOTSignals, oIndicators As INSIndicatorLib, oPlot As IOTSystemPlot)
        End Sub
        Public Overrides Sub CalculateSystemMeasurements(lStartRec As Integer, lEndRec As Integer, oDP As INSDP, oSignals As IOTSignals, oIndicators As INSIndicatorLib, nIndex As Integer, ByRef afMeasurement() As Single)
        End Sub
        Public Overrides ReadOnly Property MenuCategory As String = "Test"
        ''' <summary>
        ''' 0 marks a system outside any library, as a user's plug-in file holds it.
        ''' </summary>
        Public Overrides ReadOnly Property LibraryID As Integer = 0
        Public Overrides ReadOnly Property Name As String = "Rising Close"
        Public Overrides ReadOnly Property ParameterName(nIndex As Integer) As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides Property LineColor(nIndex As Integer) As Integer
            Get
                Return Nothing
            End Get
            Set(value As Integer)
            End Set
        End Property
        Public Overrides ReadOnly Property LineColorDefault(nIndex As Integer) As Integer
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property Proprietary As Boolean = False
        Public Overrides Property Enabled As Boolean = True
        Public Overrides ReadOnly Property ShortName As String = "RisingClose"
        Public Overrides ReadOnly Property Abbreviation As String = "RC"
        Public Overrides ReadOnly Property Description As String = ""
        Public Overrides ReadOnly Property Summary As String = ""
        Public Overrides ReadOnly Property SignalsBased As Boolean = True
        Public Overrides Property NumParameters As Integer = 0
        Public Overrides ReadOnly Property ParameterType(nIndex As Integer) As enuParamType
            Get
                Return enuParamType.enuParamTypeFloat
            End Get
        End Property
        Public Overrides Property ParameterValue(nIndex As Integer) As Single
            Get
                Return Nothing
            End Get
            Set(value As Single)
            End Set
        End Property
        Public Overrides Property ParameterValueString(nIndex As Integer) As String
            Get
                Return Nothing
            End Get
            Set(value As String)
            End Set
        End Property
        Public Overrides ReadOnly Property ParameterFixedValueString(nIndex As Integer) As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property ParameterOptimized(nIndex As Integer) As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property ParameterMinValue(nIndex As Integer) As Single
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property ParameterMaxValue(nIndex As Integer) As Single
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property ParameterIncrementValue(nIndex As Integer) As Single
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property ParameterFixedValue(nIndex As Integer) As Single
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property ParameterDisplayMin(nIndex As Integer) As Single
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property ParameterDisplayMax(nIndex As Integer) As Single
            Get
                Return 0
            End Get
        End Property
        Public Overrides Function ParameterDisplayEnum(nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer
            Return 0
        End Function
        Public Overrides ReadOnly Property ParameterUsesUnit(nIndex As Integer) As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' One bar of warm-up matches CreateSignals' need for the previous close.
        ''' </summary>
        Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
            Return 1
        End Function
        Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
            Return True
        End Function
        Public Overrides ReadOnly Property NumLines As Integer = 0
        Public Overrides ReadOnly Property LineName(nIndex As Integer) As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property LineStyleDefault(nIndex As Integer) As enuLineStyle
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property LineWidthDefault(nIndex As Integer) As Short
            Get
                Return 1
            End Get
        End Property
        Public Overrides Property LineStyle(nIndex As Integer) As enuLineStyle
            Get
                Return Nothing
            End Get
            Set(value As enuLineStyle)
            End Set
        End Property
        Public Overrides Property LineWidth(nIndex As Integer) As Short
            Get
                Return Nothing
            End Get
            Set(value As Short)
            End Set
        End Property
        Public Overrides ReadOnly Property PlotType As enuPlotType = enuPlotType.enuPlotTypeSystem
        Public Overrides Sub SetSymbol(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType)
        End Sub
        Public Overrides ReadOnly Property Symbol As String = ""
        Public Overrides ReadOnly Property Country As String = ""
        Public Overrides ReadOnly Property Exchange As String = ""
        Public Overrides ReadOnly Property SymbolType As enuSymbolType
        ''' <summary>
        ''' Every instance compares equal to any plottable.
        ''' </summary>
        Public Overrides Function CompareTo(oPlottable As INSPlottable) As Integer
            Return 0
        End Function
        Public Overrides ReadOnly Property ShortNameParam As String = "RisingClose"
        Public Overrides Sub Dispose()
        End Sub
    End Class

    ''' <summary>A strategy file: Orders (with a stop), fed by a Voting block over a Systems block running the plug-in system.</summary>
    Private Shared Sub WriteStrategy(ByVal sPath As String)
        ' The Strategies folder in the program folder may not exist yet.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath))
        ' An empty database file is made and closed first; the CIni objects below write their
        ' sections into it.
        goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
        ' The second argument picks the table written to: "Ini" holds the block layout, and each
        ' block's own settings go under the block's name further down.
        Dim oIni As New CIni(sPath, "Ini")
        ' The strategy starts at Orders1 and runs down the links.
        oIni.SaveData("Start", "Section", "Orders1")
        ' Each entry is name, class and linked block. Orders1 links to Voting1, and Voting1 links
        ' to Systems1. Systems1, with an empty link, gets NumConnections 0 and no Link_0.
        For Each asBlock As String() In {New String() {"Orders1", "CBlockStops", "Voting1"}, New String() {"Voting1", "CBlockVoting", "Systems1"}, New String() {"Systems1", "CBlockSystemTesting", ""}}
            oIni.SaveData(asBlock(0), "ProgID", "OTVotingEngine2008." & asBlock(1))
            oIni.SaveData(asBlock(0), "NumConnections", If(asBlock(2) = "", 0, 1))
            If asBlock(2) <> "" Then oIni.SaveData(asBlock(0), "Link_0", asBlock(2))
        Next
        ' Each CIni is disposed before the next one over the same file is made.
        oIni.Dispose()
        oIni = New CIni(sPath, "Systems1")
        oIni.SaveData("Systems", "Count", 1)
        ' The system is named by its CLR FullName, which for a nested class joins the outer and
        ' inner names with "+".
        oIni.SaveData("Systems", "ProgID_0", GetType(RisingCloseSystem).FullName)
        oIni.Dispose()
        ' The Orders block's exits, as its editor saves them: no reversing signals, the next pivot point's stop.
        oIni = New CIni(sPath, "Orders1")
        ' ReversingSignals is off and there is one stop, named by ProgID_0 under a Count of 1, the
        ' same Count/ProgID_n layout as the Systems list above.
        oIni.SaveData("Exits", "ReversingSignals", False)
        oIni.SaveData("Stops", "Count", 1)
        oIni.SaveData("Stops", "ProgID_0", "OTStops2008.CStops_NextPivotPoint")
        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Depth-first, each control followed by all its descendants, so the Single and First calls
    ''' that use it search the whole form, not just its top level.
    ''' </summary>
    Private Shared Function AllControls(ByVal oParent As Control) As IEnumerable(Of Control)
        Return oParent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' oTest runs with a TEST profile whose strategy (WriteStrategy) the analysis ran over two symbols' daily bars up to the
    ''' last market day (AAA zigzags upwards, BBB downwards), under the main window, with modal boxes closed into asShown.
    ''' </summary>
    Private Shared Sub WithAnalyzedStrategy(ByVal oTest As Action(Of mdiMain, COTProcessCallback, List(Of String)))
        ' A fresh profile name per run, shared by the strategy file, so the settings dialog can
        ' pick the strategy by that name and Finally can delete both.
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sStrategy As String = IO.Path.Combine(modAppUtils.AppPath(), "Strategies", sProfile & ".ots")
        ' Process-wide objects saved here are restored in Finally; those made only when missing
        ' are put back to the saved value, which may be Nothing.
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedServer As OTProcess2008.CDataServer = OTProcess2008.modMain.goDataServer
        Dim oSavedAnalyze As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        Dim oSavedProcess As IOTProcessStatus = AlbeTix.modMain.goProcess
        Dim oSavedBroker As IBrokerManager = modMain.goBrokerManager
        Dim oCallback As New COTProcessCallback
        Dim asShown As New List(Of String)
        ' A temporary root of its own holds the program ini and the symbol data, and is deleted as
        ' a whole at the end.
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "sim" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sRoot)
        StrategyTests.StartObjects()
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(sRoot, "OT.otd"), "INI")
        ' (in the temporary folder, which outlives this test's: a first log named stays the log of the assemblies that name none)
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "SimulationTests.log")
        ' The focus list's symbol lists as the program's start opens them, over this test's OmniData folder.
        DordaZa.CSymbolListManager.CreateSystemListsDatabase(DordaZa.CFileDatabase.GetSymbolsDatabaseName(sRoot, "US", enuSymbolType.enuStock, False))
        ' The data module gets the temporary root, the test's output folder as its program path
        ' and the US country before its globals and scans start. The assertion stops the test
        ' early if the scans fail to start.
        DordaZa.modMain.gsRootPath = sRoot
        DordaZa.modMain.gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        DordaZa.modDataGlobal.gsCountry = "US"
        DordaZa.modDataGlobal.InitializeDataGlobals(False)
        Assert.True(DordaZa.modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
        ' The indicator library and pattern manager the analysis asks, as the program's start makes them.
        Dim oSavedIndicators As CIndicatorLibBase = DordaZa.modMain.goIndiLib
        ' Made only when none exists; Finally puts back the saved value even when it was Nothing.
        If oSavedIndicators Is Nothing Then DordaZa.modMain.goIndiLib = New OTIndi2008.CIndicatorLib
        Dim oSavedPatterns As OTPatternEngine2008.CPatternManager = OTProcess2008.modMain.goPatternMgr
        ' (with patterns off: their statistics are the patterns job's)
        OTProcess2008.modMain.goPatternMgr = New OTPatternEngine2008.CPatternManager With {.PatternsEnabled = False}
        modMain.goPatternTool = OTProcess2008.modMain.goPatternMgr
        Dim oSavedToolBars As OTToolbars2008.CToolBars = OTToolbars2008.modMain.goToolBars
        If oSavedToolBars Is Nothing Then OTToolbars2008.modMain.goToolBars = New OTToolbars2008.CToolBars
        Dim oSavedIDE As OTVBA2008.CIDE = OTVBA2008.modGlobals.goIDE
        ' (an IDE of its own: the templates of an earlier test's charts, closed with its window, hear none of this test's compiles)
        OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
        Dim sScripts As String = IO.Path.Combine(modAppUtils.AppPath(), "VBA")
        ' Whether the VBA folder already existed decides in Finally whether it is deleted, so a
        ' folder that was there before is kept.
        Dim bScripts As Boolean = IO.Directory.Exists(sScripts)
        IO.Directory.CreateDirectory(sScripts)
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
        ' The main window doubles as the process status object, and the test bodies look up its
        ' MDI children.
        Dim frmMain As New mdiMain
        AlbeTix.modMain.goProcess = frmMain
        ' A fake broker manager whose every call returns Nothing, set only when none is present.
        If oSavedBroker Is Nothing Then modMain.goBrokerManager = CFake.Make(Of IBrokerManager)(Function(s, a) Nothing)
        Dim oStart As Type = GetType(COTProcessCallback).Assembly.GetType("OTCore2008.modMain")
        ' gmdiMain is a non-public static field, set by reflection here and cleared in Finally;
        ' the chart template manager is a public field of the same module.
        Dim oMainWindow As Reflection.FieldInfo = GetType(COTProcessCallback).Assembly.GetType("OTCore2008.modGlobals").GetField("gmdiMain", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        oMainWindow.SetValue(Nothing, frmMain)
        oStart.GetField("goChartTemplateMgr").SetValue(Nothing, New CChartTemplateMgr)
        ' The program's licence flags (all off), as its start makes them.
        Dim oSecurity As Reflection.FieldInfo = oStart.GetField("goSecurity", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim oSavedSecurity As Object = oSecurity.GetValue(Nothing)
        ' The licence object is made only when absent. The True argument lets Activator use a
        ' non-public constructor, and Initialize is searched among public and non-public instance
        ' methods. Finally restores the saved value, possibly Nothing.
        If oSavedSecurity Is Nothing Then
            oSecurity.SetValue(Nothing, Activator.CreateInstance(oSecurity.FieldType, True))
            oSecurity.FieldType.GetMethod("Initialize", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).Invoke(oSecurity.GetValue(Nothing), Nothing)
        End If
        ' Every 200 ms the timer fills and confirms the simulation settings dialog and closes any
        ' message box or other modal form. Each closed form is recorded in asShown as its title, a
        ' colon and every control's text joined by "/".
        Dim oTimer As New Timer With {.Interval = 200}
        AddHandler oTimer.Tick, Sub()
                                    ' ToList takes a copy, because closing a form removes it from
                                    ' OpenForms while the loop is still running.
                                    For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If oForm.GetType().Name = "frmPortfolioSimulationSettings" Then
                                            ' The settings: the strategy's orders over the focus list, on the weekly period.
                                            DirectCast(oForm.Controls.Find("optFocusList", True)(0), RadioButton).Checked = True
                                            oForm.Controls.Find("cmbStrategy", True)(0).Text = sProfile
                                            ' IndexOf returns -1 if WEEKLY is not listed, which
                                            ' leaves no period selected.
                                            With AllControls(oForm).OfType(Of ctlCmbPC)().Single().cmbPC : .SelectedIndex = .Items.IndexOf("WEEKLY") : End With
                                            DirectCast(oForm.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                        ElseIf oForm.GetType().Name = "MessageBoxForm" OrElse oForm.Modal Then
                                            asShown.Add(oForm.Text & ":" & String.Join("/", AllControls(oForm).Select(Function(c) c.Text))) : oForm.Close()
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        modMain.goOTProcessCallback = oCallback
        Try
            ' The failure message carries the boxes closed so far, which tell why the profile was
            ' not made.
            Assert.True(oCallback.CreateProfile(sProfile, "Stocks", "TEST"), String.Join(" | ", asShown))
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            ' Daily bars of two symbols up to the last market day: AAA zigzags upwards, BBB downwards.
            Dim dDay As Date = Today.AddDays(-1)
            For Each sSymbol As String In {"AAA", "BBB"}
                ' The same 120 bars are built for each symbol; only the trend below differs.
                Dim nBars As Integer = 120
                Dim adDate(nBars - 1) As Date, afO(nBars - 1) As Single, afH(nBars - 1) As Single, afL(nBars - 1) As Single, afC(nBars - 1) As Single, afV(nBars - 1) As Single, afOI(nBars - 1) As Single
                Dim d As Date = dDay
                ' Dates are filled from the last index backwards, skipping Saturdays and Sundays,
                ' so the 120 dates ascend over weekdays only. If yesterday was a Sunday, the last
                ' bar falls on the Friday before.
                For i As Integer = nBars - 1 To 0 Step -1
                    While d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday
                        d = d.AddDays(-1)
                    End While
                    adDate(i) = d
                    d = d.AddDays(-1)
                Next
                For i As Integer = 0 To nBars - 1
                    ' A trend of 0.1 a bar (up from 20 for AAA, down from 40 for BBB) plus 1 on
                    ' bars 0 to 2, minus 1 on bars 3 to 5, and so on. For AAA, bar 2 closes 21.2
                    ' and bar 3 closes 19.3, a fall, while bar 6 closes 21.6, a rise. Within a
                    ' block of three, the close moves by the trend alone.
                    afC(i) = CSng(If(sSymbol = "AAA", 20 + i * 0.1, 40 - i * 0.1) + If((i \ 3) Mod 2 = 0, 1, -1))
                    afO(i) = afC(i) : afH(i) = afC(i) + 0.5F : afL(i) = afC(i) - 0.5F : afV(i) = 1000
                Next
                ' Saved through the data server's load/save object under the profile's mode, with
                ' nBars passed in both count positions.
                OTProcess2008.modMain.goDataServer.goRTLoadSave.SaveData(sSymbol, sSymbol, sSymbol, enuSymbolType.Stock, sSymbol, "", modMain.goProfile.ProfileMode, enuPeriodicity.Dailys, 1, True, nBars, adDate, afO, afH, afL, afC, afV, afOI, nBars)
            Next
            ' The strategy file is written after the bars and before the strategy manager loads
            ' it.
            WriteStrategy(sStrategy)
            ' The strategy is enabled under the profile's name and then loaded from its path; the
            ' strategy tables are updated once it is known.
            modMain.goVote.EnableStrategy(sProfile)
            DirectCast(modMain.goVote, OTVotingEngine2008.CStrategyManager).AddStrategy(sStrategy)
            oCallback.UpdateAllStrategyTables()

            For Each sSymbol As String In {"AAA", "BBB"}
                ' Each symbol must be on the focus list before it is queued for analysis with its
                ' strategies.
                Assert.True(oCallback.frmFocusListSymbolExists(sSymbol, True, ""))
                oCallback.CmdRequestAddSymbolToAnalyze("", "", sSymbol, "US", "", enuSymbolType.Stock, enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies, enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass._None)
            Next
            oCallback.ProcessCommands(False, True)
            oCallback.ProcessCommands(False, True)
            ' The body runs only after the queued analyses were processed, with the timer still
            ' answering dialogs.
            oTest(frmMain, oCallback, asShown)
        Finally
            ' Stopped first so no dialog is answered during teardown.
            oTimer.Stop()
            DordaZa.modDataGlobal.TerminateOmniScans()
            DordaZa.modDataGlobal.TerminateDataGlobals()
            DordaZa.modMain.goSymbolListManager = Nothing
            OTVBA2008.modGlobals.goIDE = oSavedIDE
            If Not bScripts Then IO.Directory.Delete(sScripts, True)
            OTProcess2008.modMain.goPatternMgr = oSavedPatterns
            DordaZa.modMain.goIndiLib = oSavedIndicators
            OTToolbars2008.modMain.goToolBars = oSavedToolBars
            modMain.goPatternTool = oSavedPatterns
            ' Back to real mode before the main window is unhooked and disposed.
            oCallback.CmdRequest(enuCommandId.enuModeChange, enuMode.REAL_MODE, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            oMainWindow.SetValue(Nothing, Nothing)
            oSecurity.SetValue(Nothing, oSavedSecurity)
            frmMain.Dispose()
            AlbeTix.modMain.goProcess = oSavedProcess
            modMain.goBrokerManager = oSavedBroker
            OTProcess2008.modMain.goDataServer = oSavedServer
            OTProcess2008.modMain.goAnalyzeServer = oSavedAnalyze
            Call New CUtility().SetDBResults(Nothing)
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
            modMain.goVote = Nothing
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goGlobals.goIni = oSavedIni
            ' The mode is set to startup and the callback cleared, rather than restored to saved
            ' values.
            modMain.goGlobals.Mode = enuMode.STARTUP_MODE
            modMain.goOTProcessCallback = Nothing
            ' Profile, results and strategy files are deleted only when present, so a run that
            ' failed early does not throw here.
            For Each sFile As String In {IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"), IO.Path.Combine(modAppUtils.AppPath(), "Results", sProfile & RESULTS_EXT), sStrategy}
                If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
            Next
            If IO.Directory.Exists(oCallback.ProfileDataFolder(sProfile)) Then IO.Directory.Delete(oCallback.ProfileDataFolder(sProfile), True)
            IO.Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub SimulationReplaysTheStrategyOrdersOfTwoSymbolsAnalyzedFromTheirBarsOnTheWeeklyPeriodChosen()
        WithAnalyzedStrategy(
            Sub(frmMain As mdiMain, oCallback As COTProcessCallback, asShown As List(Of String))
                ' The assertion below needs simulation mode to have opened exactly one portfolio
                ' simulation window among the main window's MDI children.
                oCallback.CmdRequest(enuCommandId.enuModeChange, enuMode.SIMULATION_MODE, enuProcessRequire.None)
                oCallback.ProcessCommands(True, False)
                Assert.True(modMain.goGlobals.Mode = enuMode.SIMULATION_MODE, "mode " & String.Join(" | ", asShown))
                Dim oSimulation As Form = frmMain.MdiChildren.Single(Function(f) f.GetType().Name = "frmPortfolioSimulation")
                ' The protected OnClick raises Click directly, whereas PerformClick does nothing
                ' on a button that cannot be selected, as on a window never shown.
                Dim oClick As Reflection.MethodInfo = GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                ' Edit Settings opens the settings dialog, which the timer sets to the focus list,
                ' the profile's strategy and the weekly period before confirming it.
                oClick.Invoke(oSimulation.Controls.Find("cmdEditSettings", True)(0), {EventArgs.Empty})
                oClick.Invoke(oSimulation.Controls.Find("cmdRunAnalysis", True)(0), {EventArgs.Empty})
                Application.DoEvents()
                ' The timer records a box by its title first, so StartsWith matches a box titled
                ' "No Orders!" whatever else it holds.
                Assert.DoesNotContain(asShown, Function(sShown) sShown.StartsWith("No Orders!"))
                ' Each method's statistics and trades: "Fixed Trade Size" (100 shares a trade) traded both symbols' orders.
                Dim oField As Func(Of String, Object) = Function(sName) oSimulation.GetType().GetField(sName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oSimulation)
                Dim oEquity As OTReportingEngine2008.CEquity = DirectCast(oField("moEquity"), OTReportingEngine2008.CEquity)
                ' FindIndex returns -1 if no method has that name, and the array index below then
                ' throws.
                Dim nMethod As Integer = oEquity.SimulationMethods.FindIndex(Function(m) m.Name = "Fixed Trade Size")
                Dim oStats As CEquityStatistics = DirectCast(oField("maoStats"), CEquityStatistics())(nMethod)
                Dim oTrades As DataSet = Nothing
                ' The trade report comes back through the last ByRef argument, with a table named
                ' after the method.
                oEquity.ViewTradeReport(nMethod, oEquity.EquityParameters, True, oTrades)
                ' A SortedSet drops repeats and orders the names, so the comparison holds however
                ' many trades each symbol has.
                Dim colSymbols As New SortedSet(Of String)(oTrades.Tables("Fixed Trade Size").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Symbol"))))
                Assert.Equal({"AAA", "BBB"}, colSymbols.ToArray())
                Assert.Equal(oTrades.Tables("Fixed Trade Size").Rows.Count, oStats.nNumberOfTrades)
                ' The run's period is the weekly one chosen: its trades fall on weekly bars' dates (the weeks' Fridays).
                Assert.Equal(enuPeriodicity.weeklys, oEquity.EquityParameters.nPeriodicity)
                ' Both entry and exit must fall on a Friday, the date the weekly bars carry.
                Assert.All(oTrades.Tables("Fixed Trade Size").Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal({DayOfWeek.Friday, DayOfWeek.Friday}, {CDate(r("EntryDate")).DayOfWeek, CDate(r("ExitDate")).DayOfWeek}))
                Dim dProfit As Double = oTrades.Tables("Fixed Trade Size").Rows.Cast(Of DataRow)().Sum(Function(r) CDbl(r("Profit")))
                ' Ending equity is checked against a start of 100000 plus the sum of the trade
                ' profits, to three decimal places.
                Assert.Equal(100000 + dProfit, oStats.dblEndingEquity, 3)
                ' The statistics box shows the method's statistics.
                oSimulation.GetType().GetMethod("DisplayStatistics", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oSimulation, {nMethod})
                ' The statistics text must hold the trade count between a tab and a line break.
                Assert.Contains(vbTab & oStats.nNumberOfTrades & vbCrLf, oField("_ctlStatistics").ToString())
                ' Its equity curve, on the dates of the orders: the last point is the ending equity on the last exit's date.
                Dim oChart As INSChart = DirectCast(DirectCast(oField("maoChart"), IOTGraph())(oEquity.SimulationMethods.Count), INSChart)
                Dim oCurve As CCalculationsBase = DirectCast(oChart.DPEx(enuPeriodicity.weeklys, 1), OTVotingEngine2008.CDP).GetDPCalculation(enuDPCalculationType.eCalcEquityVS, -1, New Single() {nMethod})
                ' The curve's last value must be the ending equity, and its last date the latest
                ' exit date of the trades.
                Assert.Equal(CSng(oStats.dblEndingEquity), oCurve.ArraySingleData(1).Last())
                Assert.Equal(oTrades.Tables("Fixed Trade Size").Rows.Cast(Of DataRow)().Max(Function(r) CDate(r("ExitDate"))), oCurve.ArrayDateData(0).Last())
            End Sub)
    End Sub

    ''' <summary>
    ''' Chart Options' Stops tab: while the chart's template shows stops, the chart of an analyzed symbol draws the stop of
    ''' the strategy's Orders block on its orders; without, it has no stops plot.
    ''' </summary>
    <Fact>
    Public Sub AChartShowsTheStopsOfTheAnalyzedStrategyWhileItsTemplateShowsStops()
        WithAnalyzedStrategy(
            Sub(frmMain As mdiMain, oCallback As COTProcessCallback, asShown As List(Of String))
                ' Graphical objects are made only when none exist; the saved value goes back in
                ' the inner Finally.
                Dim oSavedObjects As OTProcess2008.CGraphicalObjects = OTProcess2008.modMain.goGraphicalObjects
                If oSavedObjects Is Nothing Then OTProcess2008.modMain.goGraphicalObjects = New OTProcess2008.CGraphicalObjects
                Dim oRTData As IOTRTData = Nothing
                Dim oDPMgr As IOTDPMgr = New OTProcess2008.CDPMgr
                ' GetDataReference hands back the real-time data object through oRTData, which the
                ' inner Finally frees.
                Dim oDP As CNSDPBase = oDPMgr.GetDataReference("AAA", "US", "", enuSymbolType.Stock, New tSymbol, enuPeriodicity.Dailys, 1, False, oRTData)
                Dim tSymbol As tSymbol
                tSymbol.sSymbol = "AAA" : tSymbol.sCountry = "US" : tSymbol.sExchange = "" : tSymbol.nSymbolType = enuSymbolType.Stock
                Dim oChart As New CChart
                Try
                    ' The chart takes the analysis reference the analyze server keeps for AAA, so
                    ' the reanalysis below reaches that same reference.
                    oChart.Initialize(DirectCast(oRTData, OTProcess2008.CRTData), oDP, OTProcess2008.modMain.goAnalyzeServer.GetReference("AAA", "US", "", enuSymbolType.Stock, oChart), tSymbol, tSymbol, enuPeriodicity.Dailys, 1)
                    ' The symbol analyzed again while its chart is open (the chart keeps the analysis).
                    oCallback.CmdRequestAddSymbolToAnalyze("", "", "AAA", "US", "", enuSymbolType.Stock, enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies, enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass._None)
                    oCallback.ProcessCommands(False, True)
                    ' The figures of the chart's stops plots.
                    Dim fnStops As Func(Of Integer()) = Function() DirectCast(GetType(CChart).GetField("mcolPlots", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oChart), List(Of IOTSystemPlotEx)) _
                        .Where(Function(p) p.PlotType = enuPlotType.enuPlotStops).Select(Function(p) DirectCast(p.GetType().GetField("moGraphs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(p), ICollection).Count).ToArray()
                    ' Assigning a template that shows stops must add exactly one stops plot with
                    ' at least one graph.
                    oChart.Template = New CChartTemplate With {.ShowStops = True}
                    Assert.Single(fnStops())
                    Assert.True(fnStops()(0) > 0)
                    oChart.Template.ShowStops = False
                    ' (with the stops plot selected, as the chart's plot selection marks it: it has no plottable)
                    DirectCast(GetType(CChart).GetField("mcolPlots", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oChart), List(Of IOTSystemPlotEx)).Single(Function(p) p.PlotType = enuPlotType.enuPlotStops).Selected = True
                    oChart.ApplyTemplate(False, True, CChartTemplate.enuTemplateUpdate.enuAllPlots)
                    Assert.Empty(fnStops())
                Finally
                    oDPMgr.FreeDataReference(oRTData)
                    OTProcess2008.modMain.goGraphicalObjects = oSavedObjects
                End Try
            End Sub)
    End Sub

    ''' <summary>Edit Settings' Trade Source > TimeFrame: the periods handed in, the parameters' period shown, the chosen one handed back on OK.</summary>
    <Fact>
    Public Sub TheSettingsTimeFrameListsThePeriodsAndHandsBackTheChosenOne()
        ' The parameters handed in: daily, compression 1 and a symbol-list trade source.
        Dim oParameters As New CEquityParameters With {.nPeriodicity = enuPeriodicity.Dailys, .nCompression = 1, .nLeverage = 1, .nTradeSource = enuSymbolSource.enuSymbolList}
        Using oForm As New frmPortfolioSimulationSettings
            ' The last argument lists the periods offered, daily and weekly, in that order.
            oForm.Initialize(oParameters, 0, Nothing, Nothing, Nothing, Nothing, {New CPeriod(enuPeriodicity.Dailys, 1), New CPeriod(enuPeriodicity.weeklys, 1)})
            oForm.Show()
            Dim oList As ComboBox = AllControls(oForm).OfType(Of ctlCmbPC)().Single().cmbPC
            ' The list shows them in the given order, with the parameters' daily period chosen.
            Assert.Equal({"DAILY", "WEEKLY"}, oList.Items.Cast(Of String)().ToArray())
            Assert.Equal("DAILY", oList.Text)
            oList.SelectedIndex = 1
            DirectCast(oForm.Controls.Find("cmdOK", True)(0), Button).PerformClick()
            ' GetParameters writes the chosen period back into the same parameters object, so
            ' weekly replaces daily while compression stays 1.
            oForm.GetParameters(oParameters, 0)
        End Using
        Assert.Equal(enuPeriodicity.weeklys, oParameters.nPeriodicity)
        Assert.Equal(1S, oParameters.nCompression)
    End Sub

    ''' <summary>A chart asked for from the focus list by its symbol's text has the symbol as the analysis keeps it: its FocusList row's country, exchange and type, which signal updates and the simulation's orders match.</summary>
    <Fact>
    Public Sub AChartOpenedFromTheFocusListHasItsSymbolsCountryExchangeAndType()
        WithAnalyzedStrategy(
            Sub(frmMain As mdiMain, oCallback As COTProcessCallback, asShown As List(Of String))
                ' The quick chart is asked for by the symbol's text only, so country, exchange and
                ' type must come from the FocusList row.
                oCallback.CmdRequest(enuCommandId.enuFL_SetQuickChart, "AAA", enuProcessRequire.PROCESS_APPMESSAGE)
                oCallback.ProcessCommands(True, False)
                Dim oSymbol As OTProcess2008.CSymbol = frmMain.MdiChildren.OfType(Of frmChart)().Single().SymbolObject
                Dim rs As dao.Recordset = modMain.goGlobals.gdbProfile.OpenRecordset("SELECT [Country], [ExchangeName], [Type] FROM [FocusList] WHERE [Symbol] = 'AAA'", dao.RecordsetTypeEnum.dbOpenSnapshot)
                ' The type is compared as the text of the enum's integer value, against the Type
                ' column read as text.
                Assert.Equal({CStr(rs.Fields("Country").Value), CStr(rs.Fields("ExchangeName").Value), CStr(rs.Fields("Type").Value)}, {oSymbol.Country, oSymbol.Exchange, CStr(CInt(oSymbol.SymType))})
                rs.Close()
            End Sub)
    End Sub

    ''' <summary>
    ''' A chart opened from the focus list after the analysis, at the chart speed Tools > Options installs ("Show vote line
    ''' only", OK'd), shows its symbol's signals: with no vote line saved, the chart analyses its symbol.
    ''' </summary>
    <Fact>
    Public Sub AChartOpenedAfterTheAnalysisShowsItsSignalsAtTheChartSpeedOfTheOptions()
        WithAnalyzedStrategy(
            Sub(frmMain As mdiMain, oCallback As COTProcessCallback, asShown As List(Of String))
                ' The chart speed the options dialog changes is saved here and restored in
                ' Finally.
                Dim nSavedSpeed As enuChartSpeed = modMain.goGlobals.ChartSpeed
                ' (the daily period and the chart's pattern manager as the program's start makes them)
                modMain.goGlobals.MainPeriodicity = enuPeriodicity.DAILY : modMain.goGlobals.MainCompression = 1
                ' The main module's non-public pattern manager field is pointed at the process's
                ' pattern manager and restored afterwards.
                Dim oPatterns As Reflection.FieldInfo = GetType(COTProcessCallback).Assembly.GetType("OTCore2008.modMain").GetField("goPatternMgr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
                Dim oSavedPatterns As Object = oPatterns.GetValue(Nothing)
                oPatterns.SetValue(Nothing, OTProcess2008.modMain.goPatternMgr)
                IO.Directory.CreateDirectory(IO.Path.Combine(modAppUtils.AppPath(), "Brokerage"))
                ' The main window is shown in this test only.
                frmMain.Show()
                Try
                    Using oOptions As New frmOptions
                        oOptions.Show()
                        ' "Show vote line only" is checked and OK'd as a user would, so the
                        ' options dialog itself installs the chart speed.
                        oOptions.optChartSpeedVoteLineOnly.Checked = True
                        oOptions.cmdOK.PerformClick()
                    End Using
                    oCallback.CmdRequest(enuCommandId.enuFL_SetQuickChart, "AAA", enuProcessRequire.PROCESS_APPMESSAGE)
                    ' The chart command is processed first and then the queued analysis, after
                    ' which the chart's analysis object must hold signals.
                    oCallback.ProcessCommands(True, False)
                    oCallback.ProcessCommands(False, True)
                    Assert.True(frmMain.MdiChildren.OfType(Of frmChart)().Single().ctlChart.AnalysisObject.SignalsExists())
                Finally
                    modMain.goGlobals.ChartSpeed = nSavedSpeed
                    oPatterns.SetValue(Nothing, oSavedPatterns)
                End Try
            End Sub)
    End Sub

    ''' <summary>The focus list's Signals column names the analyzed symbols' signals (modSignals' names), not their stored codes.</summary>
    <Fact>
    Public Sub TheFocusListNamesTheSignalsOfTheAnalyzedSymbols()
        WithAnalyzedStrategy(
            Sub(frmMain As mdiMain, oCallback As COTProcessCallback, asShown As List(Of String))
                ' (the daily period, the main window's at the program's start)
                modMain.goGlobals.MainPeriodicity = enuPeriodicity.DAILY : modMain.goGlobals.MainCompression = 1
                ' Showing the focus list fills its window; it is hidden again before the
                ' assertion, so it is hidden whether or not the test passes.
                oCallback.FLVisible = True
                ' The list is found as the one with five columns whose fourth is headed Signals.
                Dim oList As ListView = AllControls(Application.OpenForms.OfType(Of frmFocusList)().Single()).OfType(Of ListView)().First(Function(o) o.Columns.Count = 5 AndAlso o.Columns(3).Text = "Signals")
                Dim asSignals As String() = oList.Items.Cast(Of ListViewItem)().Select(Function(oItem) oItem.Text & ":" & oItem.SubItems(3).Text).ToArray()
                oCallback.FLVisible = False
                ' Traced from the closes: bar 119 sits in a minus block, where AAA rises by 0.1
                ' from bar 118 (Long) and BBB falls by 0.1 (Short). The list must show those names
                ' rather than codes.
                Assert.Equal({"AAA:In Long", "BBB:In Short"}, asSignals)
            End Sub)
    End Sub

End Class
