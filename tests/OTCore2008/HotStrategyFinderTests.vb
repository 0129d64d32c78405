Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>
''' The hot strategy finder, a mode of the program: the mode-change command answers its licence refusal (the licence is
''' off here); behind the licence, on a profile with a strategy, its Run ranks the strategy.
''' </summary>
Public Class HotStrategyFinderTests

    <Fact>
    Public Sub HotStrategyFinderModeRunsAndShowsTheRankedStrategy()
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sStrategy As String = IO.Path.Combine(modAppUtils.AppPath(), "Strategies", sProfile & ".ots")
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedSecurity As OTCore2008.CSecurity = OTCore2008.modMain.goSecurity
        OTCore2008.modMain.goSecurity = New OTCore2008.CSecurity
        Dim oCallback As New COTProcessCallback
        Dim asShown As New List(Of String)
        StrategyTests.StartObjects()
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "HotStrategyFinderTests.log")
        Dim frmMain As New mdiMain
        Dim oSavedProcess As IOTProcessStatus = AlbeTix.modMain.goProcess
        AlbeTix.modMain.goProcess = frmMain
        ' What the program's start makes (CreateLibraries): the chart templates and the voting engine's library (without its check of the plug-in folder, which has none here)
        Dim oSavedBroker As IBrokerManager = modMain.goBrokerManager
        If oSavedBroker Is Nothing Then modMain.goBrokerManager = CFake.Make(Of IBrokerManager)(Function(s, a) Nothing)
        Dim oSavedIDE As OTVBA2008.CIDE = OTVBA2008.modGlobals.goIDE
        ' A script IDE of its own: the chart templates that earlier tests left listening to theirs would redraw their charts.
        OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
        Dim sScripts As String = IO.Path.Combine(modAppUtils.AppPath(), "VBA")
        Dim bScripts As Boolean = IO.Directory.Exists(sScripts)
        IO.Directory.CreateDirectory(sScripts)
        Dim oStart As Type = GetType(COTProcessCallback).Assembly.GetType("OTCore2008.modMain")
        Dim oMainWindow As Reflection.FieldInfo = GetType(COTProcessCallback).Assembly.GetType("OTCore2008.modGlobals").GetField("gmdiMain", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        oMainWindow.SetValue(Nothing, frmMain)
        oStart.GetField("goChartTemplateMgr").SetValue(Nothing, New CChartTemplateMgr)
        oStart.GetField("goVotingEngineLib", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(OTVotingEngine2008.CVotingEngineLib)))
        ' The program's notices (the progress window's end, message boxes) are noted and closed.
        Dim oTimer As New Timer With {.Interval = 200}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If oForm.GetType().Name = "MessageBoxForm" OrElse oForm.Modal Then asShown.Add(oForm.Text) : oForm.Close()
                                    Next
                                End Sub
        oTimer.Start()
        modMain.goOTProcessCallback = oCallback
        Try
            Assert.True(oCallback.CreateProfile(sProfile), String.Join(" | ", asShown))
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            ' A strategy enabled in the profile (as Edit > Strategy makes one)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sStrategy))
            goDBEngine.CreateDatabase(sStrategy, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
            modMain.goVote.EnableStrategy(sProfile)
            DirectCast(modMain.goVote, OTVotingEngine2008.CStrategyManager).AddStrategy(sStrategy)

            ' Behind the licence: the mode's own start.
            modMain.goGlobals.Mode = enuMode.HOT_STRATEGY_FINDER_MODE
            GetType(COTProcessCallback).GetMethod("EnterMode", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oCallback, {enuMode.HOT_STRATEGY_FINDER_MODE})
            Assert.True(modMain.goGlobals.Mode = enuMode.HOT_STRATEGY_FINDER_MODE, String.Join(" | ", asShown))
            Dim oFinder As Form = frmMain.MdiChildren.OfType(Of frmHotStrategyFinder)().Single()
            ' Its Run button (clicked as the user does; the window stands in the main window's client area)
            Dim oRun As Button = oFinder.Controls.OfType(Of Button)().First(Function(b) b.Text = "&Run")
            GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oRun, {EventArgs.Empty})
            Application.DoEvents()
            Dim oRows As ListView = oFinder.Controls.OfType(Of ListView)().Single()
            Assert.True(oRows.Items.Count = 1, String.Join(" | ", asShown))
            Assert.Equal("1", oRows.Items(0).SubItems(0).Text)
            Assert.Equal(sProfile, oRows.Items(0).SubItems(1).Text)

            ' Leaving the mode closes the hot strategy finder.
            oCallback.CmdRequest(enuCommandId.enuModeChange, enuMode.REAL_MODE, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Assert.Empty(frmMain.MdiChildren.OfType(Of frmHotStrategyFinder)())

            ' The mode change answers the licence refusal and stays in the current mode.
            oCallback.CmdRequest(enuCommandId.enuModeChange, enuMode.HOT_STRATEGY_FINDER_MODE, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Assert.True(modMain.goGlobals.Mode <> enuMode.HOT_STRATEGY_FINDER_MODE AndAlso asShown.Contains("Mode"), modMain.goGlobals.Mode & ": " & String.Join(" | ", asShown))
            Assert.Empty(frmMain.MdiChildren.OfType(Of frmHotStrategyFinder)())
        Finally
            oTimer.Stop()
            oMainWindow.SetValue(Nothing, Nothing)
            frmMain.Dispose()
            AlbeTix.modMain.goProcess = oSavedProcess
            OTVBA2008.modGlobals.goIDE = oSavedIDE
            If Not bScripts Then IO.Directory.Delete(sScripts, True)
            modMain.goBrokerManager = oSavedBroker
            Call New CUtility().SetDBResults(Nothing)
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
            modMain.goVote = Nothing
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goGlobals.goIni = oSavedIni
            OTCore2008.modMain.goSecurity = oSavedSecurity
            modMain.goGlobals.Mode = enuMode.STARTUP_MODE
            modMain.goOTProcessCallback = Nothing
            For Each sFile As String In {IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"), IO.Path.Combine(modAppUtils.AppPath(), "Profiles", "StrategyFinder.otp"), IO.Path.Combine(modAppUtils.AppPath(), "Results", "StrategyFinder" & RESULTS_EXT), sStrategy}
                If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
            Next
        End Try
    End Sub

End Class
