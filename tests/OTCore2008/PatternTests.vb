Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports DordaZa
Imports modMain = OTUtility2008.modMain

''' <summary>
''' Edit > Patterns: a pattern switched off and the power chosen are kept and read again at the start; the analysis keeps the
''' patterns it finds in the profile's pattern tables and focus list; the examples window steps through a pattern's occurrences.
''' </summary>
<Collection("OmniData globals")>
Public Class PatternTests

    ''' <summary>
    ''' Reads a static field of OTCore2008.modMain, public or not, by reflection, because the
    ''' modMain alias here names OTUtility2008's module; an unknown name gives Nothing and the
    ''' caller's GetValue then throws.
    ''' </summary>
    Private Shared Function CoreField(ByVal sName As String) As Reflection.FieldInfo
        Return GetType(CChart).Assembly.GetType("OTCore2008.modMain").GetField(sName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
    End Function

    ''' <summary>Thirty weekdays: up to 100, down to 85, up to 100 again, then closes below 85 (a double top).</summary>
    Private Shared Function DoubleTopBars() As OTVotingEngine2008.CDP
        ' A fresh trade period manager supplies the daily trade period that turns each date into
        ' the time offset AddBar needs.
        Dim oMgr As New OTExchangeMgr2008.CTradePeriodMgr
        Dim oTP As INSTradePeriodPC = oMgr.GetReference("DT", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1, CType(0, enuNSTimeZone), Nothing)
        Dim oDP As New OTVotingEngine2008.CDP
        ' Twenty closes: up to 100, down to 85, back to 100, then down to 76, below the 85 low
        ' between the tops.
        Dim afClose() As Single = {80, 85, 90, 95, 100, 96, 92, 88, 85, 88, 92, 96, 100, 96, 92, 88, 84, 80, 78, 76}
        oDP.Initialize("DT", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, 0.01, enuPeriodicity.enuPeriodDaily, 1, oTP, Nothing, Nothing, Nothing)
        For i As Integer = 0 To afClose.Length - 1
            ' i \ 5 counts full five-bar weeks and each adds two days: i = 4 gives start + 4, i =
            ' 5 gives start + 7, so when the start is a Monday, five bars fall Monday to Friday in
            ' each week.
            Dim dDate As Date = #6/1/2026#.AddDays(i + 2 * (i \ 5))
            ' Open, high, low and close all equal the close, so the pattern depends only on the
            ' closes.
            oDP.AddBar(dDate, oTP.ConvertDateToTBO(dDate), afClose(i), afClose(i), afClose(i), afClose(i), 1000, 0, False)
        Next
        Return oDP
    End Function

    <Fact>
    Public Sub APatternSwitchedOffAndThePowerAreKeptAndReadAtTheStart()
        ' Each global the test swaps is saved first and put back in Finally, because other tests
        ' read the same module fields.
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedMgr As Object = CoreField("goPatternMgr").GetValue(Nothing)
        Dim oSavedTemplates As Object = CoreField("goChartTemplateMgr").GetValue(Nothing)
        Dim oSavedExecute As OTToolbars2008.INSToolbarExecute = OTToolbars2008.modMain.goToolbarExecute
        Dim oSavedToolBars As OTToolbars2008.CToolBars = OTToolbars2008.modMain.goToolBars
        Dim oTimer As New Timer With {.Interval = 100}
        ' True lets Activator use a constructor that is not public.
        Dim oExecute As OTToolbars2008.INSToolbarExecute = Activator.CreateInstance(GetType(CChart).Assembly.GetType("OTCore2008.CToolbarExecute"), True)
        Dim oMgr As New OTPatternEngine2008.CPatternManager
        Dim oDP As OTVotingEngine2008.CDP = DoubleTopBars()
        Try
            ' A uniquely named INI in the temp folder means no pattern settings are stored yet and
            ' none are left for other tests.
            modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".otd"), "INI")
            CoreField("goPatternMgr").SetValue(Nothing, oMgr)
            CoreField("goChartTemplateMgr").SetValue(Nothing, Nothing)
            OTToolbars2008.modMain.goToolbarExecute = oExecute
            OTToolbars2008.modMain.goToolBars = Nothing
            ' Precondition: with the default settings Double Top is found, otherwise the Empty
            ' check after the dialog would prove nothing.
            Assert.Contains(OTPatternEngine2008.CPatternEngineLib.DOUBLE_TOP, oMgr.FindPatterns(oDP, New OTIndi2008.CIndicatorLib, oDP.NumRec - 1).Select(Function(o) o.Name))

            ' The user switches Double Top off and chooses power 3.
            AddHandler oTimer.Tick, Sub()
                                        ' The answers come from a timer because the call further
                                        ' down only returns after the dialog is closed; each tick
                                        ' waits for a visible frmPatterns.
                                        Dim oForm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "frmPatterns" AndAlso f.Visible)
                                        If oForm Is Nothing Then Exit Sub
                                        ' Stopped first, so a later tick cannot answer the same
                                        ' form a second time.
                                        oTimer.Stop()
                                        Dim oList As CheckedListBox = oForm.Controls.OfType(Of CheckedListBox)().First()
                                        oList.SetItemChecked(oList.Items.IndexOf(OTPatternEngine2008.CPatternEngineLib.DOUBLE_TOP), False)
                                        ' Index 3 of the power list is expected to be stored as
                                        ' Power 3, as the check at the end reads it back.
                                        oForm.Controls.OfType(Of ComboBox)().First().SelectedIndex = 3
                                        oForm.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                                    End Sub
            oTimer.Start()
            oExecute.PatternsEdit()
            Assert.False(oMgr.PatternEnabled(OTPatternEngine2008.CPatternEngineLib.DOUBLE_TOP))
            ' Nothing is found on the same bars once Double Top is off, so Double Top was the only
            ' pattern found there.
            Assert.Empty(oMgr.FindPatterns(oDP, New OTIndi2008.CIndicatorLib, oDP.NumRec - 1))

            ' A new start reads them again.
            oMgr = New OTPatternEngine2008.CPatternManager
            ' A fresh manager has only defaults, so whatever is off after the load came from the
            ' INI.
            CoreField("goPatternMgr").SetValue(Nothing, oMgr)
            ' LoadPatternSettings is a private static method, invoked by reflection the way the
            ' program's start calls it.
            GetType(CChart).Assembly.GetType("OTCore2008.CToolbarExecute").GetMethod("LoadPatternSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
            Assert.False(oMgr.PatternEnabled(OTPatternEngine2008.CPatternEngineLib.DOUBLE_TOP))
            ' Double Bottom stays on: only the pattern switched off is stored off.
            Assert.True(oMgr.PatternEnabled(OTPatternEngine2008.CPatternEngineLib.DOUBLE_BOTTOM))
            ' Read straight from the INI's Patterns section; 0 is the default when the key is
            ' missing.
            Assert.Equal(3, CInt(modMain.goGlobals.goIni.LoadData("Patterns", "Power", 0)))
        Finally
            ' Also stopped here, for the case where the dialog never appeared and the tick never
            ' stopped it.
            oTimer.Stop()
            modMain.goGlobals.goIni = oSavedIni
            CoreField("goPatternMgr").SetValue(Nothing, oSavedMgr)
            CoreField("goChartTemplateMgr").SetValue(Nothing, oSavedTemplates)
            OTToolbars2008.modMain.goToolbarExecute = oSavedExecute
            OTToolbars2008.modMain.goToolBars = oSavedToolBars
        End Try
    End Sub

    ''' <summary>Closes of two double tops (2% swings): 100, 85, 100 then a close below 85; 120, 105, 120 then a close below 105.</summary>
    Private Shared ReadOnly mafTwoDoubleTops() As Single = {80, 85, 90, 95, 100, 96, 92, 88, 85, 88, 92, 96, 100, 96, 92, 88, 84, 80, 78, 76, _
        80, 85, 90, 95, 100, 105, 110, 115, 120, 116, 112, 108, 105, 108, 112, 116, 120, 116, 112, 108, 104, 100, 96}

    ''' <summary>A new profile open with the daily bars of two double tops for DTT in its store (ending on the last weekday), the start's pattern manager and toolbars at power 1.</summary>
    Private Shared Sub WithTwoDoubleTops(ByVal oTest As Action(Of COTProcessCallback))
        ' A unique profile name, "t" and eight hex digits, so profiles from earlier runs cannot
        ' clash.
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedServer As OTProcess2008.CDataServer = OTProcess2008.modMain.goDataServer
        Dim oSavedAnalyze As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        Dim oSavedMgr As Object = CoreField("goPatternMgr").GetValue(Nothing)
        Dim oSavedProcessMgr As OTPatternEngine2008.CPatternManager = OTProcess2008.modMain.goPatternMgr
        Dim oSavedToolBars As OTToolbars2008.CToolBars = OTToolbars2008.modMain.goToolBars
        Dim oSavedIndiLib As CIndicatorLibBase = DordaZa.modMain.goIndiLib
        Dim oSavedTool As Object = modMain.goPatternTool
        Dim oCallback As New COTProcessCallback
        ' n is 43, the closes of both double tops.
        Dim n As Integer = mafTwoDoubleTops.Length
        Dim ad(n - 1) As Date, d As Date = Today.AddDays(-1)
        ' Dates are filled from the last bar backwards, starting yesterday and skipping weekends:
        ' on a Monday, d starts on Sunday and the last bar lands on the Friday before.
        For i As Integer = n - 1 To 0 Step -1
            Do While d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday
                d = d.AddDays(-1)
            Loop
            ad(i) = d
            d = d.AddDays(-1)
        Next
        ' A unique root folder holds the INI, the log, the symbol lists and the data, and is
        ' deleted at the end.
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "pt" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sRoot)
        StrategyTests.StartObjects()
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(sRoot, "OT.otd"), "INI")
        AlbeTix.modOTError.InitError(sRoot, "PatternTests.log")
        ' The symbol lists as the program's start opens them: the analysis runs on the focus list's symbols.
        CSymbolListManager.CreateSystemListsDatabase(CFileDatabase.GetSymbolsDatabaseName(sRoot, "US", enuSymbolType.enuStock, False))
        DordaZa.modMain.gsRootPath = sRoot
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        modDataGlobal.gsCountry = "US"
        modDataGlobal.InitializeDataGlobals(False)
        ' The omni scans for stocks must start, or the symbol lists the analysis works on are
        ' absent.
        Assert.True(modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False))
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
        ' One pattern manager is placed in the process module, in the core module's field and in
        ' goPatternTool, so the analysis and the windows share its settings.
        OTProcess2008.modMain.goPatternMgr = New OTPatternEngine2008.CPatternManager
        CoreField("goPatternMgr").SetValue(Nothing, OTProcess2008.modMain.goPatternMgr)
        modMain.goPatternTool = OTProcess2008.modMain.goPatternMgr
        modMain.goOTProcessCallback = oCallback
        ' The data library's indicator library, which the analysis runs the pattern rules with.
        DordaZa.modMain.goIndiLib = New OTIndi2008.CIndicatorLib
        Try
            ' CreateProfile returns True once the profile exists; selecting it goes through the
            ' command queue like any other command.
            Assert.True(oCallback.CreateProfile(sProfile))
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            ' The data server loads up to 500 daily bars of compression 1 for each symbol.
            OTProcess2008.modMain.goDataServer.AddPCToLoad(enuPeriodicity.Dailys, 1, 500, False)
            OTToolbars2008.modMain.goToolBars = New OTToolbars2008.CToolBars
            ' Power 1 on the toolbar: the analysis test expects 1 in the focus list, and the
            ' examples test picks patterns of power 1.
            OTToolbars2008.modMain.goToolBars.PatternPower = enuPatternPower.enuPatternPower1
            ' The 43 bars are stored under DTT in the profile's own store, with the same series
            ' for open, high, low and close.
            oCallback.GetLoadSave("Nirvana", "").SaveData("DTT", "US", "", enuSymbolType.Stock, "DTT", "", modMain.goProfile.ProfileMode, enuPeriodicity.Dailys, 1, False, n, ad, _
                                                          mafTwoDoubleTops, mafTwoDoubleTops, mafTwoDoubleTops, mafTwoDoubleTops, Enumerable.Repeat(1000.0F, n).ToArray(), New Single(n - 1) {}, 0)
            oTest(oCallback)
        Finally
            ' The scans and data globals end before the profile database closes; the root folder
            ' goes last, since the log and databases live in it.
            modDataGlobal.TerminateOmniScans()
            modDataGlobal.TerminateDataGlobals()
            goSymbolListManager = Nothing
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
            modMain.goVote = Nothing
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goOTProcessCallback = Nothing
            modMain.goGlobals.goIni = oSavedIni
            ' The profile file and its data folder are removed so the unique profile leaves
            ' nothing behind.
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            If IO.Directory.Exists(oCallback.ProfileDataFolder(sProfile)) Then IO.Directory.Delete(oCallback.ProfileDataFolder(sProfile), True)
            OTProcess2008.modMain.goDataServer = oSavedServer
            OTProcess2008.modMain.goAnalyzeServer = oSavedAnalyze
            OTProcess2008.modMain.goPatternMgr = oSavedProcessMgr
            CoreField("goPatternMgr").SetValue(Nothing, oSavedMgr)
            OTToolbars2008.modMain.goToolBars = oSavedToolBars
            DordaZa.modMain.goIndiLib = oSavedIndiLib
            modMain.goPatternTool = oSavedTool
            IO.Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub AnAnalysisKeepsThePatternsItFindsInThePatternTablesAndTheFocusList()
        WithTwoDoubleTops(Sub(oCallback)
                              ' Precondition: the analysis runs on the focus list's symbols, so
                              ' DTT must already be in it.
                              Assert.True(oCallback.frmFocusListSymbolExists("DTT", True, ""))
                              Dim oRT As OTProcess2008.CRTData = OTProcess2008.modMain.goDataServer.GetReference("DTT", "US", "", enuSymbolType.Stock, Nothing)
                              ' The symbol's bars are loaded before the analysis is requested.
                              oRT.LoadData("", 0)
                              oCallback.CmdRequestAddSymbolToAnalyze("", "", "DTT", "US", "", enuSymbolType.Stock, enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies, enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass._None)
                              ' The symbol's data loads, then its analysis runs (the queue as the program's timer works it).
                              For i As Integer = 1 To 10
                                  oCallback.ProcessCommands(False, True)
                              Next
                              ' The focus list's column names start with this prefix for the daily
                              ' period of compression 1.
                              Dim sPrefix As String = CPeriod.FieldPrefix(enuPeriodicity.Dailys, 1)
                              Dim rs As dao.Recordset = modMain.goGlobals.gdbProfile.OpenRecordset("SELECT * FROM PatternStats1 WHERE Symbol = 'DTT' AND Periodicity = " & CInt(enuPeriodicity.Dailys), dao.RecordsetTypeEnum.dbOpenSnapshot)
                              Assert.Equal("Double Top", CStr(rs.Fields("PName").Value))
                              ' The second top is followed by a close below its low, which is
                              ' recorded as a recent short.
                              Assert.Equal(CInt(enuPatternDirection.enuShortRecent), CInt(rs.Fields("PD").Value))
                              rs.Close()
                              ' The toolbar's power reaches the focus list.
                              rs = modMain.goGlobals.gdbProfile.OpenRecordset("SELECT * FROM FocusList WHERE Symbol = 'DTT'", dao.RecordsetTypeEnum.dbOpenSnapshot)
                              Assert.Equal("DT", CStr(rs.Fields(sPrefix & "PAT").Value))
                              ' 1 is the toolbar's power set in WithTwoDoubleTops.
                              Assert.Equal(1, CInt(rs.Fields(sPrefix & "STR").Value))
                              rs.Close()
                          End Sub)
    End Sub

    <Fact>
    Public Sub TheExamplesWindowStepsThroughThePatternsOccurrences()
        WithTwoDoubleTops(Sub(oCallback)
                              Dim oDPMgr As IOTDPMgr = New OTProcess2008.CDPMgr
                              Dim oRTData As IOTRTData = Nothing
                              ' oRTData is filled by the call and must be handed back to
                              ' FreeDataReference once the patterns are found.
                              Dim oDP As INSDP = oDPMgr.GetDataReference("DTT", "US", "", enuSymbolType.Stock, New tSymbol, enuPeriodicity.Dailys, 1, False, oRTData)
                              ' The last power-1 pattern found is the later of the two double
                              ' tops.
                              Dim oLast As OTPatternEngine2008.CActivePattern = OTProcess2008.modMain.goPatternMgr.FindPatterns(oDP, New OTIndi2008.CIndicatorLib, oDP.NumRec - 1).Last(Function(o) CInt(o.Power) = 1)
                              oDPMgr.FreeDataReference(oRTData)
                              Using oForm As New frmPatternExamples
                                  ' Handing the form oLast makes the chart's own occurrence its
                                  ' starting example.
                                  oForm.Initialize("DTT", "US", "", enuSymbolType.Stock, enuPeriodicity.Dailys, 1, 0, Nothing, oLast)
                                  oForm.Show()
                                  Dim oList As Windows.Forms.ListBox = oForm.Controls.OfType(Of Windows.Forms.ListBox)().First()
                                  Dim oLabel As Windows.Forms.Label = oForm.Controls.OfType(Of Windows.Forms.Label)().First()
                                  ' The chart's own occurrence first: the later of the two.
                                  Assert.Equal(2, oList.Items.Count)
                                  Assert.StartsWith("Example 2 of 2", oLabel.Text)
                                  ' Jumps straight to the first occurrence, the earlier double
                                  ' top.
                                  oForm.ShowCurrentExample(0)
                                  Assert.StartsWith("Example 1 of 2", oLabel.Text)
                                  oForm.Controls.OfType(Of Windows.Forms.Button)().First(Function(b) b.Text.StartsWith("Next")).PerformClick()
                                  ' Next moves one step from the first occurrence to the second.
                                  Assert.Equal(1, oList.SelectedIndex)
                                  ' 105 is the low between the second pair of tops, so the label
                                  ' now describes the later occurrence.
                                  Assert.Contains("105", oLabel.Text)
                              End Using
                          End Sub)
    End Sub

    <Fact>
    Public Sub AChartTemplatesPatternPlotIsSavedAndLoadedBack()
        ' A unique temp file keeps the saved template apart from any other run.
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "PatternTests" & Guid.NewGuid().ToString("N") & ".otd")
        Dim oTemplate As CChartTemplate = New CChartTemplate
        ' The toolbar's power gives the template its pattern plot, which has no plottable of its own (as its stop and trade-plan plots).
        oTemplate.PatternPowerToolbar = enuPatternPower.enuPatternPower2
        oTemplate.SaveAs(sPath, "INI")
        Dim oLoaded As New CChartTemplate(New CIni(sPath, "INI"))
        ' The private Load is invoked by reflection with a fresh INI on the same file, so every
        ' value comes back from disk.
        GetType(CChartTemplate).GetMethod("Load", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oLoaded, New Object() {New CIni(sPath, "INI")})
        Dim colPlots As New CPlotTemplateCollectionCore
        oLoaded.GetPlots(colPlots)
        ' The pattern plot comes first, ahead of the stop and trade-plan plots that every template
        ' gives.
        Assert.Equal({enuPlotType.Pattern, enuPlotType.Stop, enuPlotType.TradePlan}, Enumerable.Range(0, colPlots.Count).Select(Function(i) colPlots.Item(i).Type).ToArray())
        Assert.Equal(enuPatternPower.enuPatternPower2, oLoaded.PatternPowerToolbar)
        IO.File.Delete(sPath)
    End Sub

End Class
