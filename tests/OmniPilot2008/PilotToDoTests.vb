Imports Xunit
Imports AlbeTix
Imports DordaZa
Imports modMain = OTUtility2008.modMain

''' <summary>
''' A pilot script run in the IDE against the main program: it opens a TEST profile, adds two symbols to the focus
''' list's list, reads their bars, runs the To Do list's analysis and buys one of them through a trade plan of the
''' paper broker; what it read is printed to the IDE's log.
''' </summary>
<Collection("OmniData globals")>
Public Class PilotToDoTests

    ''' <summary>
    ''' Saves 20 daily bars for one symbol in TEST mode. Closes rise by 1 from fFirstClose, the open
    ''' is 0.5 below each close, and the high and low are 1 above and below it.
    ''' </summary>
    Private Shared Sub SaveBars(ByVal sSymbol As String, ByVal fFirstClose As Single)
        Dim adDate(19) As Date, afO(19) As Single, afH(19) As Single, afL(19) As Single, afC(19) As Single, afV(19) As Single, afOI(19) As Single
        For i As Integer = 0 To 19
            ' Two days are skipped after every five bars, giving five-day weeks. For example, bar
            ' 5 is 5 + 2 = 7 days after bar 0, and bar 19 is 19 + 6 = 25 days after it.
            adDate(i) = #11/16/2026#.AddDays(i + 2 * (i \ 5))
            afC(i) = fFirstClose + i
            afO(i) = afC(i) - 0.5F : afH(i) = afC(i) + 1 : afL(i) = afC(i) - 1 : afV(i) = 1000 + i
        Next
        OTProcess2008.modMain.goDataServer.goRTLoadSave.SaveData(sSymbol, sSymbol, sSymbol, enuSymbolType.Stock, sSymbol, "", enuProfileMode.PROFMODE_TEST, enuPeriodicity.Dailys, 1, True, 20, adDate, afO, afH, afL, afC, afV, afOI, 20)
    End Sub

    <Fact>
    Public Sub ScriptOpensAProfileReadsBarsOfAddedSymbolsAnalyzesAndBuys()
        ' A unique temp root and a short unique profile name keep runs apart; Finally deletes the
        ' profile file.
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "pilot" & Guid.NewGuid().ToString("N"))
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim sScript As String = OTUtility2008.modAppUtils.AppPath() & "\VBA\OmniPilot\PilotToDo.txt"
        ' Each replaced global is saved first and restored in Finally. The collection attribute
        ' keeps the tests that share these globals from running in parallel.
        Dim oSavedIni As OTUtility2008.CIni = modMain.goGlobals.goIni
        Dim oSavedServer As OTProcess2008.CDataServer = OTProcess2008.modMain.goDataServer
        IO.Directory.CreateDirectory(sRoot)
        modMain.goGlobals.goIni = New OTUtility2008.CIni(IO.Path.Combine(sRoot, "OT.otd"), "INI")
        AlbeTix.modMain.goProcess = CFake.Make(Of IOTProcessStatus)(Function(s, a) Nothing)
        AlbeTix.modOTError.InitError(sRoot, "PilotToDoTests.log")
        StrategyTests.StartObjects()
        ' The program's notices (message boxes) are closed as they come.
        Dim oTimer As New System.Windows.Forms.Timer With {.Interval = 200}
        ' Each tick closes every open message box so that no modal notice stops the script;
        ' Finally stops the timer.
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                                        If oForm.GetType().Name = "MessageBoxForm" Then
                                            oForm.Close()
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        ' The program's start: the symbol lists over its OmniData folder, the data server, the callback and the brokerage.
        CSymbolListManager.CreateSystemListsDatabase(CFileDatabase.GetSymbolsDatabaseName(sRoot, "US", enuSymbolType.enuStock, False))
        DordaZa.modMain.gsRootPath = sRoot
        gsPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        modDataGlobal.gsCountry = "US"
        ' Finally undoes these two initializations in reverse order, with TerminateOmniScans and
        ' then TerminateDataGlobals.
        modDataGlobal.InitializeDataGlobals(False)
        modDataGlobal.InitializeOmniScans(enuSymbolType.enuStock, True, True, False)
        Dim oSavedAnalyzer As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        ' New data and analyze servers replace the globals, whose previous values are kept for
        ' Finally.
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
        ' The pattern manager of the program's start, its pattern finding switched off.
        Dim oSavedPatterns As OTPatternEngine2008.CPatternManager = OTProcess2008.modMain.goPatternMgr
        OTProcess2008.modMain.goPatternMgr = New OTPatternEngine2008.CPatternManager With {.PatternsEnabled = False}
        Dim oCallback As New OTCore2008.COTProcessCallback
        modMain.goOTProcessCallback = oCallback
        Dim oSignalWatch As New PelriTia.CCTRLSignalWatch
        ' The brokerage database is removed so that the paper account and the trade plan start
        ' from an empty one.
        IO.File.Delete(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath)
        Dim oManager As IBrokerManager = New OTBrokerageEngine2008.CBrokerManager
        Dim oSavedManager As IBrokerManager = modMain.goBrokerManager
        modMain.goBrokerManager = oManager
        oManager.Initialize(oSignalWatch, New OTProcess2008.CDPMgr, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, 0)
        modMain.goGlobals.Mode = enuMode.WELCOME_MODE
        ' The main window's time frame at its start.
        Dim nSavedPeriodicity As enuPeriodicity = modMain.goGlobals.MainPeriodicity, nSavedCompression As Short = modMain.goGlobals.MainCompression
        modMain.goGlobals.MainPeriodicity = enuPeriodicity.DAILY
        modMain.goGlobals.MainCompression = 1
        ' The user's TEST profile with the bars of two symbols, and a trade plan template of the paper broker.
        Assert.True(oCallback.CreateProfile(sProfile, "Stocks", "TEST"))
        oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
        oCallback.ProcessCommands(True, False)
        SaveBars("AAA", 10)
        SaveBars("BBB", 50)
        oCallback.CmdRequest(enuCommandId.enuCloseProfile, Nothing, enuProcessRequire.None)
        oCallback.ProcessCommands(True, False)
        ' The template starts from the manager's empty template. Adding the profile name makes its
        ' name unique per run, and the script buys under that name.
        Dim oTemplate As ITradePlanTemplate = oManager.DefaultBroker.TradePlanManager.EmptyTemplate
        oTemplate.TemplateName = "Pilot" & sProfile
        oTemplate.LongPlan = TradePlanTemplateTests.TwoStepPlan()
        oTemplate.ShortPlan = TradePlanTemplateTests.TwoStepPlan()
        Assert.True(oManager.DefaultBroker.TradePlanManager.SaveTemplate(oTemplate, ""))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sScript))
        ' For each symbol, the script logs its name, the focus-list name, InList, the bar count,
        ' the first close, the last close and the last date. It then analyzes, logs both symbols'
        ' Symbol fields, sets and reads a Tag, adds a 10000 paper account and buys AAA through the
        ' template.
        IO.File.WriteAllText(sScript, OTVBA2008.CIDE.GetScriptDirective(enumVBAScriptType.enuOmniPilot) & vbCrLf &
            "Sub Main()" & vbCrLf &
            "    If Not OpenProfile(""" & sProfile & """) Then Exit Sub" & vbCrLf &
            "    For Each sSymbol As String In New String() {""AAA"", ""BBB""}" & vbCrLf &
            "        goSignalWatch.AddSymbol(sSymbol, ""US"", """", enuSymbolType.Stock)" & vbCrLf &
            "        Dim oDP As IOTDP = goWalkForward.GetDP(sSymbol, ""US"", """", enuSymbolType.Stock)" & vbCrLf &
            "        _LogActionOP(""Read "" & sSymbol & "" "" & goSignalWatch.FLList & "" "" & goSignalWatch.InList(""My Symbols"", sSymbol, ""US"", """", enuSymbolType.Stock) & "" "" & oDP.NumRec & "" "" & oDP.Close(0) & "" "" & goSignalWatch(sSymbol, ""Close"") & "" "" & CDate(goSignalWatch(sSymbol, ""Date"")).ToString(""yyyy-MM-dd""), _CMisc.enuLogImportance.enuInformation)" & vbCrLf &
            "    Next" & vbCrLf &
            "    ToDoList.Analyze()" & vbCrLf &
            "    _LogActionOP(""Analyzed "" & goWalkForward.GetFLField(""AAA"", ""US"", """", enuSymbolType.Stock, """", ""Symbol"", False) & "" "" & goWalkForward.GetFLField(""BBB"", ""US"", """", enuSymbolType.Stock, """", ""Symbol"", False), _CMisc.enuLogImportance.enuInformation)" & vbCrLf &
            "    _LogActionOP(""Tag "" & goSignalWatch.SetFieldLong(""AAA"", ""US"", ""Tag"", 7) & "" "" & goSignalWatch(""AAA"", ""Tag"") & "" "" & goSignalWatch.SetFieldLong(""ZZZ"", ""US"", ""Tag"", 7), _CMisc.enuLogImportance.enuInformation)" & vbCrLf &
            "    Broker.AddAccount(""Pilot"", 10000)" & vbCrLf &
            "    _LogActionOP(""Bought "" & Broker.Buy(""AAA"", ""US"", """ & oTemplate.TemplateName & """, 10), _CMisc.enuLogImportance.enuInformation)" & vbCrLf &
            "End Sub" & vbCrLf)
        Dim frmIDE As New OmniPilot2008.frmMain
        Try
            frmIDE.Show()
            Assert.True(OmniPilot2008.modMain.goIDE.RunScript(sScript, "Main"))
            ' What the script printed, as the IDE's Runtime page shows it.
            Dim sPrinted As String = frmIDE.Controls.OfType(Of System.Windows.Forms.TabControl)().First().TabPages(1).Controls(0).Text
            ' 20 daily bars from 16 Nov to 11 Dec 2026, closes rising by 1 from 10 (AAA) and 50 (BBB). InList asks the
            ' OmniScan lists, which are not installed here (no database upgrade has written their version): False.
            Assert.Contains("Read AAA My Symbols False 20 10 29 2026-12-11", sPrinted)
            ' Worked closes: AAA runs from 10 to 10 + 19 = 29, and BBB from 50 to 69.
            Assert.Contains("Read BBB My Symbols False 20 50 69 2026-12-11", sPrinted)
            ' AddSymbol stored both symbols, in that order, as static members of the My Symbols
            ' list.
            Assert.Equal(New String() {"AAA", "BBB"}, goSymbolListManager.FindListByID(CSymbolListManager.MYSYMBOLS_LIST_ID).StaticSymbols.Cast(Of String)().ToArray())
            Assert.Contains("Analyzed AAA BBB", sPrinted)
            ' A column of a symbol's focus-list row is set and read back; a symbol without a row is refused.
            Assert.Contains("Tag True 7 False", sPrinted)
            Assert.Contains("Bought True", sPrinted)
            Dim asSymbols() As String = Nothing, asCountries() As String = Nothing, asExchanges() As String = Nothing, anTypes() As enuSymbolType = Nothing
            ' The Pilot paper account has exactly one active trade-plan symbol, AAA, so the buy
            ' went through a trade plan.
            Assert.Equal(1, DirectCast(oManager, INSBrokerage).ActiveTradeplanSymbols("Paper", "Pilot", asSymbols, asCountries, asExchanges, anTypes))
            Assert.Equal("AAA", asSymbols(0))
        Finally
            ' Teardown restores every replaced global and closes the profile objects, since the
            ' other tests of the collection share them.
            oTimer.Stop()
            frmIDE.Close()
            IO.File.Delete(sScript)
            oManager.Shutdown()
            modMain.goBrokerManager = oSavedManager
            modMain.goOTProcessCallback = Nothing
            modMain.goGlobals.Mode = enuMode.STARTUP_MODE
            modMain.goGlobals.MainPeriodicity = nSavedPeriodicity
            modMain.goGlobals.MainCompression = nSavedCompression
            ' Terminates in the reverse order of initialization.
            modDataGlobal.TerminateOmniScans()
            modDataGlobal.TerminateDataGlobals()
            goSymbolListManager = Nothing
            ' The profile database, the profile and the vote are closed, disposed or reset before
            ' their globals are cleared.
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
            modMain.goVote = Nothing
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goWorld = Nothing
            ' CreateProfile put the profile file under the application's Profiles folder, not
            ' under the temp root, so it is deleted by name.
            IO.File.Delete(IO.Path.Combine(OTUtility2008.modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            OTProcess2008.modMain.goDataServer = oSavedServer
            OTProcess2008.modMain.goAnalyzeServer = oSavedAnalyzer
            OTProcess2008.modMain.goPatternMgr = oSavedPatterns
            modMain.goGlobals.goIni = oSavedIni
        End Try
    End Sub

End Class
