Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>
''' The price data of a profile: File > Import > Data File on a TEST profile (CLSCSV into the data server's store,
''' as mdiMain does) keeps the bars in the profile, and they load back after the profile is opened again; Edit >
''' Data Settings and Edit > Data Periods keep what the user changes.
''' </summary>
Public Class PriceDataTests
    Private msProfile As String
    Private moSavedIni As CIni
    Private moSavedServer As OTProcess2008.CDataServer
    Private moCallback As COTProcessCallback
    ' The dialogs the commands open and how they are answered; a message box (the program's notices) is closed.
    Private ReadOnly mcolAnswers As New Dictionary(Of Type, Action(Of Form)) From {{GetType(Form), Sub(f) f.Close()}}
    Private moTimer As Timer

    Private Sub OpenNewProfile(ByVal sMode As String)
        moTimer = AnswerDialogs(mcolAnswers)
        msProfile = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        moSavedIni = modMain.goGlobals.goIni
        moSavedServer = OTProcess2008.modMain.goDataServer
        StrategyTests.StartObjects()
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), msProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "PriceDataTests.log")
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        moCallback = New COTProcessCallback
        Assert.True(moCallback.CreateProfile(msProfile, "Stocks", sMode))
        RunCommand(enuCommandId.enuSelectProfile, msProfile)
    End Sub

    Private Sub RunCommand(ByVal nCmd As enuCommandId, ByVal vtData As Object)
        moCallback.CmdRequest(nCmd, vtData, enuProcessRequire.None)
        moCallback.ProcessCommands(True, False)
    End Sub

    Private Sub CloseProfile()
        If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
        modMain.goGlobals.gdbProfile = Nothing
        If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
        modMain.goProfile = Nothing
        modMain.goProfileIni = Nothing
        modMain.goWorld = Nothing
        IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", msProfile & ".otp"))
        If IO.Directory.Exists(moCallback.ProfileDataFolder(msProfile)) Then IO.Directory.Delete(moCallback.ProfileDataFolder(msProfile), True)
        OTProcess2008.modMain.goDataServer = moSavedServer
        If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
        modMain.goVote = Nothing
        modMain.goGlobals.goIni = moSavedIni
        moTimer.Stop()
    End Sub

    ''' <summary>File > Import > Data File of sCsv, as mdiMain stores it: CLSCSV reads the file, its bars are saved under the symbol it gives, which is returned.</summary>
    Private Function ImportDataFile(ByVal sCsv As String) As String
        Dim adDate() As Date = Nothing, afO() As Single = Nothing, afH() As Single = Nothing, afL() As Single = Nothing
        Dim afC() As Single = Nothing, afV() As Single = Nothing, afOI() As Single = Nothing
        Dim oCSV As New OTLoadSave2008.CLSCSV
        oCSV.Initialize(modMain.goTradePeriodMgr, New OTProcess2008.CDPMgr, True)
        Dim nBars As Integer = oCSV.LoadData("", "", "", enuSymbolType.tySYMBOLTYPE_GENERIC, sCsv, modMain.goProfile.ProfileMode, 0, Now, enuPeriodicity.INFERRED, 0, adDate, afO, afH, afL, afC, afV, afOI, Date.MinValue)
        Dim sKey As String = Nothing, sSymbol As String = Nothing, sDesc As String = Nothing, nType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short
        oCSV.GetSymbolInfo(sKey, sSymbol, sDesc, nType, nPeriodicity, nCompression)
        OTProcess2008.modMain.goDataServer.goRTLoadSave.SaveData(sKey, sSymbol, sDesc, nType, sKey, "", modMain.goProfile.ProfileMode, nPeriodicity, nCompression, True, nBars, adDate, afO, afH, afL, afC, afV, afOI, nBars)
        Return sSymbol
    End Function

    <Fact>
    Public Sub ImportedBarsOfATestProfileLoadBackAfterReopening()
        Dim sCsv As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        Dim adDate() As Date = Nothing, afO() As Single = Nothing, afH() As Single = Nothing, afL() As Single = Nothing
        Dim afC() As Single = Nothing, afV() As Single = Nothing, afOI() As Single = Nothing, dUpdated As Date
        OpenNewProfile("TEST")
        Try
            Assert.True(modMain.goProfile.IsTestProfile)
            IO.File.WriteAllLines(sCsv, {"Date,Open,High,Low,Close,Volume", "2026-12-01,10,12,9,11,500", "2026-12-02,11,13,10,12,600", "2026-12-03,12,14,11,13,700"})
            Dim sSymbol As String = ImportDataFile(sCsv)

            ' A file without dates gives no bars, so nothing is saved.
            IO.File.WriteAllLines(sCsv, {"Open,High,Low,Close", "1,2,0.5,1.5"})
            Dim oCSV As New OTLoadSave2008.CLSCSV
            oCSV.Initialize(modMain.goTradePeriodMgr, Nothing, False)
            Assert.Equal(0, oCSV.LoadData("", "", "", enuSymbolType.tySYMBOLTYPE_GENERIC, sCsv, modMain.goProfile.ProfileMode, 0, Now, enuPeriodicity.INFERRED, 0, adDate, afO, afH, afL, afC, afV, afOI, dUpdated))

            RunCommand(enuCommandId.enuSelectProfile, msProfile)
            Dim oStore As INSLoadSave = moCallback.GetLoadSave("Nirvana", "")
            Assert.Same(oStore, OTProcess2008.modMain.goDataServer.goRTLoadSave)
            Assert.Equal(2, oStore.LoadData(sSymbol, "US", "", enuSymbolType.Stock, "", enuProfileMode.PROFMODE_TEST, -1, #12/2/2026#, enuPeriodicity.Dailys, 1, adDate, afO, afH, afL, afC, afV, afOI, dUpdated))
            Assert.Equal({#12/1/2026#, #12/2/2026#}, adDate)
            Assert.Equal({11.0F, 12.0F}, afC)
            ' A symbol with bars is in the profile's data: a chart may show it.
            Dim oSymbol As New OTProcess2008.CSymbol
            oSymbol.Symbol = sSymbol
            Assert.True(oSymbol.InDatabase)
        Finally
            CloseProfile()
            IO.File.Delete(sCsv)
        End Try
    End Sub

    ''' <summary>
    ''' Answers the dialogs that a command opens: each tick acts, outside the tick, on the newest open form of a type
    ''' it knows that is not still being answered (an answer may open a dialog of its own).
    ''' </summary>
    Friend Shared Function AnswerDialogs(ByVal colAnswers As Dictionary(Of Type, Action(Of Form))) As Timer
        Dim oTimer As New Timer With {.Interval = 100}
        Dim colBusy As New HashSet(Of Form)
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
                                        Dim oType As Type = If(oForm.GetType().Name = "MessageBoxForm", GetType(Form), oForm.GetType())
                                        If colAnswers.ContainsKey(oType) AndAlso oForm.Visible AndAlso colBusy.Add(oForm) Then
                                            oForm.BeginInvoke(Sub()
                                                                  colAnswers(oType)(oForm)
                                                                  colBusy.Remove(oForm)
                                                              End Sub)
                                            Exit For
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        Return oTimer
    End Function

    <Fact>
    Public Sub DataSettingsAndPeriodsEditedAreKeptWithTheProfile()
        Dim bAdded As Boolean
        mcolAnswers.Add(GetType(frmDataSettings), Sub(f)
                                                      f.Controls.OfType(Of TextBox)().ElementAt(1).Text = "123"
                                                      DirectCast(f.AcceptButton, Button).PerformClick()
                                                  End Sub)
        mcolAnswers.Add(GetType(frmDataPeriodsAdd), Sub(f)
                                                        f.Controls.Find("txtCompression", True)(0).Text = "15"
                                                        bAdded = True
                                                        DirectCast(f.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                                    End Sub)
        mcolAnswers.Add(GetType(frmDataPeriods), Sub(f)
                                                     If bAdded Then
                                                         DirectCast(f.AcceptButton, Button).PerformClick()
                                                     Else
                                                         f.Controls.OfType(Of Button)().First().PerformClick()
                                                     End If
                                                 End Sub)
        OpenNewProfile("EOD")
        Try
            RunCommand(enuCommandId.cmdEdDataSettings, Nothing)
            moCallback.ViewDataPeriod()

            RunCommand(enuCommandId.enuSelectProfile, msProfile)
            Assert.Equal(123, OTProcess2008.modMain.goDataServer.MaxBarsSaved)
            Dim rs As dao.Recordset = modMain.goGlobals.gdbProfile.OpenRecordset("SELECT * FROM PeriodSettings WHERE Compression = 15", dao.RecordsetTypeEnum.dbOpenDynaset)
            Assert.Equal(CInt(enuPeriodicity.Minute), CInt(rs.Fields("Periodicity").Value))
            Assert.Equal(500, CInt(rs.Fields("Bars").Value))
            rs.Close()
            ' The strategies' focus-list table, made before the period was added, gets its signal fields for the analysis.
            Assert.Contains(modMain.goGlobals.gdbProfile.TableDefs("FocusList_All Strategies").Fields.Cast(Of dao.Field)(), Function(f) f.Name = "m15_SIG")
        Finally
            CloseProfile()
        End Try
    End Sub

    <Fact>
    Public Sub AddedExchangeAndHolidayAreReadAgainAtStart()
        Dim sIni As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".otd")
        Dim oMgr As New OTExchangeMgr2008.CTradePeriodMgr
        oMgr.LoadSettings(New CIni(sIni, "INI"))
        Dim oTimer As Timer = AnswerDialogs(New Dictionary(Of Type, Action(Of Form)) From {
            {GetType(OTExchangeMgr2008.CTradePeriodMgr).Assembly.GetType("OTExchangeMgr2008.frmExchangeSettings"), Sub(f)
                Dim oButtons As List(Of Button) = f.Controls.OfType(Of Button)().ToList()
                If f.Text = "Exchange Info" Then
                    f.Controls.OfType(Of TextBox)().ElementAt(0).Text = "DE"
                    f.Controls.OfType(Of TextBox)().ElementAt(1).Text = "XETRA"
                    oButtons.First(Function(b) b.Text.StartsWith("Add")).PerformClick()
                Else
                    Dim lstExchanges As ListBox = f.Controls.OfType(Of ListBox)().First()
                    lstExchanges.SelectedIndex = lstExchanges.Items.IndexOf("DE / XETRA")
                    f.Controls.OfType(Of DateTimePicker)().First().Value = #12/24/2026#
                    oButtons.First(Function(b) b.Text = "Add").PerformClick()
                End If
                DirectCast(f.AcceptButton, Button).PerformClick()
            End Sub}})
        Try
            oMgr.DoExchangeSettings(False)
            oMgr.DoHolidaySettings()
            oTimer.Stop()

            Dim oRestarted As New OTExchangeMgr2008.CTradePeriodMgr
            oRestarted.LoadSettings(New CIni(sIni, "INI"))
            Dim oTP As INSTradePeriodPC = oRestarted.GetReference("SAP", "DE", "XETRA", enuPeriodicity.Dailys, 1, enuNSTimeZone.None, Nothing)
            Assert.Equal(#12/25/2026#, oTP.NextTradeDate(#12/23/2026#))
        Finally
            oTimer.Stop()
            IO.File.Delete(sIni)
        End Try
    End Sub

    <Fact>
    Public Sub RealTimeOfAnRTProfileStaysBehindItsLicence()
        Dim sTicks As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllLines(sTicks, {"2026-12-01 09:30:00,MSFT,100.5,200"})
        OpenNewProfile("RT")
        Try
            ' The last login names the tick-replay provider (stubs/RTProvider) on this machine.
            modMain.goGlobals.goIni.SaveData("Login", "Service", "Replay")
            modMain.goGlobals.goIni.SaveData("Login", "DatafeedName", "Replay")
            modMain.goGlobals.goIni.SaveData("Login", "ProgID", "OTRTReplay.Provider")
            modMain.goGlobals.goIni.SaveData("Login", "HostName", sTicks)
            moCallback.StartupRealtime(enuRTStartup.enuRTProfile)
            Assert.False(OTProcess2008.modMain.goDataServer.RTInitialized)
        Finally
            CloseProfile()
            IO.File.Delete(sTicks)
        End Try
    End Sub

    <Fact>
    Public Sub AnEODProfilesDataServerLoadsTheDailyBarsOfItsStore()
        Dim oSavedCallback As IOTProcessCallback = modMain.goOTProcessCallback
        Dim n As Integer = 60, d As Date = #9/1/2026#
        Dim ad(n - 1) As Date, o(n - 1) As Single, h(n - 1) As Single, l(n - 1) As Single, c(n - 1) As Single, v(n - 1) As Single, oi(n - 1) As Single
        For i As Integer = 0 To n - 1
            ' Trading days only: a weekend day is a bar of the Friday.
            Do While d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday
                d = d.AddDays(1)
            Loop
            ad(i) = d : o(i) = 10 + i : h(i) = 12 + i : l(i) = 9 + i : c(i) = 11 + i : v(i) = 1000
            d = d.AddDays(1)
        Next
        OpenNewProfile("EOD")
        modMain.goOTProcessCallback = moCallback
        Try
            moCallback.GetLoadSave("Nirvana", "").SaveData("IBM", "US", "", enuSymbolType.Stock, "IBM", "", enuProfileMode.PROFMODE_EOD, enuPeriodicity.Dailys, 1, False, n, ad, o, h, l, c, v, oi, 0)
            Dim oRT As OTProcess2008.CRTData = OTProcess2008.modMain.goDataServer.GetReference("IBM", "US", "", enuSymbolType.Stock, Nothing)
            OTProcess2008.modMain.goDataServer.AddPCToLoad(enuPeriodicity.Dailys, 1, 500, False)
            oRT.LoadData("", 0)
            Dim oDP As IOTDP = oRT.DPObject(enuPeriodicity.Dailys, 1)
            Assert.Equal(n, oDP.NumRec)
            Assert.Equal(c(n - 1), oDP.Close(n - 1))
        Finally
            CloseProfile()
            modMain.goOTProcessCallback = oSavedCallback
        End Try
    End Sub

    ''' <summary>Saves n daily bars of sSymbol into the open profile's store, one per calendar day (weekends too), the last dated today.</summary>
    Private Sub SaveCalendarDayBars(ByVal sSymbol As String, ByVal n As Integer)
        Dim ad(n - 1) As Date, o(n - 1) As Single, h(n - 1) As Single, l(n - 1) As Single, c(n - 1) As Single, v(n - 1) As Single, oi(n - 1) As Single
        For i As Integer = 0 To n - 1
            ad(i) = Today.AddDays(i - n + 1) : o(i) = 50 : h(i) = 51 : l(i) = 49 : c(i) = 50 + i / 100.0F : v(i) = 1000
        Next
        moCallback.GetLoadSave("Nirvana", "").SaveData(sSymbol, "US", "", enuSymbolType.Stock, sSymbol, "", modMain.goProfile.ProfileMode, enuPeriodicity.Dailys, 1, True, n, ad, o, h, l, c, v, oi, n)
    End Sub

    <Fact>
    Public Sub ATestProfileLoadsMoreCalendarDayBarsThanItsTimeframeKeepsUpToToday()
        OpenNewProfile("TEST")
        Try
            SaveCalendarDayBars("CCC", 700)
            Dim oRT As OTProcess2008.CRTData = OTProcess2008.modMain.goDataServer.GetReference("CCC", "US", "", enuSymbolType.Stock, Nothing)
            OTProcess2008.modMain.goDataServer.AddPCToLoad(enuPeriodicity.Dailys, 1, 500, False)
            oRT.LoadData("", 0)
            Dim oDP As IOTDP = oRT.DPObject(enuPeriodicity.Dailys, 1)
            Assert.InRange(oDP.NumRec, 1, 500)
            Assert.Equal(Today, oDP.Date(oDP.NumRec - 1).Date)
        Finally
            CloseProfile()
        End Try
    End Sub

    <Fact>
    Public Sub AChartKeepsItsBarsWhenItIsReloadedAfterItsData()
        Dim oTemplates As Reflection.FieldInfo = GetType(COTProcessCallback).Assembly.GetType("OTCore2008.modMain").GetField("goChartTemplateMgr")
        Dim oSavedTemplates As Object = oTemplates.GetValue(Nothing)
        Dim oSavedAnalyze As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        Dim oSavedIDE As OTVBA2008.CIDE = OTVBA2008.modGlobals.goIDE
        Dim oSavedBroker As IBrokerManager = modMain.goBrokerManager
        Dim oSavedCallback As IOTProcessCallback = modMain.goOTProcessCallback
        Dim sScripts As String = IO.Path.Combine(modAppUtils.AppPath(), "VBA"), bScripts As Boolean = IO.Directory.Exists(sScripts)
        ' What the program's start makes for a chart: the chart templates, the script IDE, the brokerage (its chart plots), the analysis.
        IO.Directory.CreateDirectory(sScripts)
        If oSavedIDE Is Nothing Then OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
        If oSavedBroker Is Nothing Then modMain.goBrokerManager = CFake.Make(Of IBrokerManager)(Function(s, a) Nothing)
        OpenNewProfile("TEST")
        Try
            modMain.goOTProcessCallback = moCallback
            oTemplates.SetValue(Nothing, New CChartTemplateMgr)
            OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
            SaveCalendarDayBars("AAA", 300)
            OTProcess2008.modMain.goDataServer.AddPCToLoad(enuPeriodicity.Dailys, 1, 0, False)
            Using oChart As New ctlChart
                oChart.PeriodicityCompression(enuPeriodicity.Dailys, 1)
                Dim oSymbol As New OTProcess2008.CSymbol
                oSymbol.Symbol = "AAA"
                oChart.SymbolObject = oSymbol
                Dim nBars As Integer = oChart.NumBars
                Assert.NotEqual(0, nBars)

                ' What File > Import > Data File does after storing a file's bars.
                OTProcess2008.modMain.goDataServer.ReloadAllData(False, False)
                oChart.ReLoad()
                Assert.Equal(nBars, oChart.NumBars)
            End Using
        Finally
            oTemplates.SetValue(Nothing, oSavedTemplates)
            OTProcess2008.modMain.goAnalyzeServer = oSavedAnalyze
            OTVBA2008.modGlobals.goIDE = oSavedIDE
            modMain.goBrokerManager = oSavedBroker
            modMain.goOTProcessCallback = oSavedCallback
            If Not bScripts Then IO.Directory.Delete(sScripts, True)
            CloseProfile()
        End Try
    End Sub

    ''' <summary>
    ''' The chart of a symbol with a trade plan shows the plan's chevrons: the chart template's trade-plan plot hands the chart to the
    ''' brokerage, whose paper broker's plan manager marks the entry limit (0.5 under the last close) and its stop in the strip beside
    ''' the prices.
    ''' </summary>
    <Fact>
    Public Sub AChartShowsTheChevronsOfItsSymbolsTradePlan()
        WithAChartOfASymbolWithATradePlan(
            Sub(oChart, oGDI, oDP)
                ' In the strip beside the price scale, the plan's levels (the entry limit and the stop 2 under it) are marked;
                ' a level between them is not.
                Dim fClose As Single = oDP.Close(oDP.NumRec - 1)
                Dim fnStrip As Func(Of Single, Integer) = Function(fPrice)
                                                             Dim fX, fY As Single
                                                             oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaChevron, True, 0, fPrice, fX, fY)
                                                             Return oGDI.Frame.GetPixel(CInt(fX) + 8, CInt(fY)).ToArgb()
                                                         End Function
                Assert.NotEqual(fnStrip(fClose - 1.5F), fnStrip(fClose - 0.5F))
                Assert.NotEqual(fnStrip(fClose - 1.5F), fnStrip(fClose - 2.5F))
            End Sub)
    End Sub

    ''' <summary>
    ''' The plan's step is marked at its start bar among the bars (a line from the price pane's edge to the bar), not in the
    ''' strip beside the price scale, where the chevrons are.
    ''' </summary>
    <Fact>
    Public Sub AChartMarksItsTradePlansStepAtTheStepsBar()
        WithAChartOfASymbolWithATradePlan(
            Sub(oChart, oGDI, oDP)
                Dim fnAboveBar As Func(Of Integer, Integer) = Function(nRec)
                                                                  Dim fX, fY, fTop As Single
                                                                  oChart.ConvertCoordinates(CChart.enuChartArea.enuChartAreaPrice, True, oDP.TBO(nRec), oDP.High(nRec), fX, fY)
                                                                  fTop = oChart.IOTPicture_UserScales(CChart.enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + oChart.IOTPicture_UserScales(CChart.enuChartArea.enuChartAreaPrice).tDevScale.fHeight
                                                                  Return oGDI.Frame.GetPixel(CInt(fX), CInt((fY + fTop) / 2)).ToArgb()
                                                              End Function
                Assert.NotEqual(fnAboveBar(oDP.NumRec - 2), fnAboveBar(oDP.NumRec - 1))
            End Sub)
    End Sub

    ''' <summary>
    ''' The chart of a symbol with a plan from a two-step template made on its last bar, drawn once: the chart template's trade-plan
    ''' plot hands the chart to the brokerage, whose paper broker's plan manager draws the plan.
    ''' </summary>
    Private Sub WithAChartOfASymbolWithATradePlan(ByVal oTest As Action(Of CChart, CGDIPlus, CNSDPBase))
        Dim oSavedAnalyze As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        Dim oSavedBroker As IBrokerManager = modMain.goBrokerManager
        Dim oSavedCallback As IOTProcessCallback = modMain.goOTProcessCallback
        Dim oPatterns As Reflection.FieldInfo = GetType(CChart).Assembly.GetType("OTCore2008.modMain").GetField("goPatternMgr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim oSavedPatterns As Object = oPatterns.GetValue(Nothing)
        Dim oSignalWatch As New PelriTia.CCTRLSignalWatch
        Dim oBrokers As IBrokerManager = New OTBrokerageEngine2008.CBrokerManager
        IO.File.Delete(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath)
        OpenNewProfile("TEST")
        Try
            ' The program's start: the analysis, the brokerage with its paper broker; then a paper account.
            modMain.goOTProcessCallback = moCallback
            OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
            modMain.goBrokerManager = oBrokers
            oBrokers.Initialize(oSignalWatch, New OTProcess2008.CDPMgr, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, 0)
            Dim oPaper As IBrokerClient = oBrokers.DefaultBroker
            Dim sError As String = ""
            Assert.True(oPaper.AddAccount("Acct", "A1", 10000, Nothing, 0.5, True, sError), sError)
            SaveCalendarDayBars("AAA", 300)
            OTProcess2008.modMain.goDataServer.AddPCToLoad(enuPeriodicity.Dailys, 1, 0, False)

            ' A plan from a template, on the symbol's last bar.
            Dim oTemplate As ITradePlanTemplate = oPaper.TradePlanManager.EmptyTemplate
            oTemplate.TemplateName = "Chevrons" & Guid.NewGuid().ToString("N")
            oTemplate.LongPlan = TradePlanTemplateTests.TwoStepPlan()
            oTemplate.ShortPlan = TradePlanTemplateTests.TwoStepPlan()
            Assert.True(oPaper.TradePlanManager.SaveTemplate(oTemplate, sError), sError)
            Dim oRTData As IOTRTData = Nothing
            Dim oDPMgr As IOTDPMgr = New OTProcess2008.CDPMgr
            Dim oDP As CNSDPBase = oDPMgr.GetDataReference("AAA", "US", "", enuSymbolType.Stock, New tSymbol, enuPeriodicity.Dailys, 1, False, oRTData)
            Assert.True(oPaper.TradePlanManager.CreateTradePlanAuto(oDP, oDP.NumRec - 1, oDP.Close(oDP.NumRec - 1), modMain.goProfile.Name, oTemplate.TemplateName, "Acct", IOrder.enuOrderAction.enuOAAutoBuy, 100, False, sError), sError)

            ' The symbol's chart, as its chart control joins it, with the profile's analysis of the symbol.
            oPatterns.SetValue(Nothing, New OTPatternEngine2008.CPatternManager)
            Using oBox As New PictureBox With {.Size = New Drawing.Size(600, 400)}
                Dim oGDI As New CGDIPlus
                oGDI.Initialize(oBox)
                Dim oChart As New CChart
                Dim tSymbol As tSymbol
                tSymbol.sSymbol = "AAA" : tSymbol.sCountry = "US" : tSymbol.sExchange = "" : tSymbol.nSymbolType = enuSymbolType.Stock
                oChart.Template = New CChartTemplate
                oChart.Initialize(Nothing, oDP, OTProcess2008.modMain.goAnalyzeServer.GetReference("AAA", "US", "", enuSymbolType.Stock, oChart), tSymbol, tSymbol, enuPeriodicity.Dailys, 1)
                oChart.ApplyTemplate(False, True, CChartTemplate.enuTemplateUpdate.enuAllPlots)
                oChart.RightDate = oDP.Date(oDP.NumRec - 1)
                oChart.NumRec = 60
                CType(oGDI, IOTGraphManager).AddGraph(oChart, enuPCDChartZone.enuChartZone_Unknown)
                oGDI.Render()
                oTest(oChart, oGDI, oDP)
            End Using
            oDPMgr.FreeDataReference(oRTData)
        Finally
            oBrokers.Shutdown()
            oPatterns.SetValue(Nothing, oSavedPatterns)
            OTProcess2008.modMain.goAnalyzeServer = oSavedAnalyze
            modMain.goBrokerManager = oSavedBroker
            modMain.goOTProcessCallback = oSavedCallback
            CloseProfile()
        End Try
    End Sub

    <Fact>
    Public Sub TheOpenProfileAsTheWorldFindsSymbolsAndGroupsThroughTheProgram()
        Dim sBase As String = Nothing, sName As String = Nothing, sCountry As String = Nothing, sExchange As String = Nothing, sGroup As String = Nothing
        Dim nType As enuSymbolType
        Dim oSavedCallback As IOTProcessCallback = modMain.goOTProcessCallback
        OpenNewProfile("TEST")
        Try
            modMain.goOTProcessCallback = moCallback
            Dim oWorld As IWorld = modMain.goWorld
            Assert.True(oWorld.FindSymbolEx(" IBM ", sBase, sName, sCountry, sExchange, sGroup, nType))
            Assert.Equal("IBM", sBase)
            Assert.Equal(modMain.goProfile.SymbolTypeEnum, nType)
            Assert.False(oWorld.FindSymbolEx("  ", sBase, sName, sCountry, sExchange, sGroup, nType))
            Assert.False(oWorld.GroupExists("IBM"))
            modMain.goProfileIni.LoadData("Analysis", "AnalyzeFormingBars", False)
            Assert.NotEqual(0L, CIni.mnLoadCount)
            oWorld.ResetDataLoadStatistics()
            Assert.Equal(0L, CIni.mnLoadCount)
            Assert.Equal(0L, CIni.mnSaveCount)
        Finally
            modMain.goOTProcessCallback = oSavedCallback
            CloseProfile()
        End Try
    End Sub

    <Fact>
    Public Sub TheToDoListsDownloadStaysBehindTheDownloadServersLogin()
        OpenNewProfile("TEST")
        Try
            ' The download server's login is refused here (no credentials, no entitlement granted), so nothing is downloaded.
            Assert.False(moCallback.DownloadAllData())
        Finally
            CloseProfile()
        End Try
    End Sub

    ''' <summary>
    ''' A symbol of an imported data file, its chart opened from the focus list (which gives it US and Stock) as the active chart, and the
    ''' program's brokerage with its paper broker, a paper account and a default template; oTest gets the paper broker, the chart and the toolbar.
    ''' </summary>
    Private Sub WithTheToolbarOnAChartOfAnImportedSymbol(ByVal oTest As Action(Of IBrokerClient, frmChart, OTToolbars2008.INSToolbarExecute))
        Dim oCore As Reflection.Assembly = GetType(COTProcessCallback).Assembly
        Dim fiTemplates As Reflection.FieldInfo = oCore.GetType("OTCore2008.modMain").GetField("goChartTemplateMgr")
        Dim fiActive As Reflection.FieldInfo = oCore.GetType("OTCore2008.modMain").GetField("gfrmActiveChart", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim oSavedTemplates As Object = fiTemplates.GetValue(Nothing)
        Dim oSavedAnalyze As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        Dim oSavedIDE As OTVBA2008.CIDE = OTVBA2008.modGlobals.goIDE
        Dim oSavedBroker As IBrokerManager = modMain.goBrokerManager
        Dim oSavedCallback As IOTProcessCallback = modMain.goOTProcessCallback
        Dim sScripts As String = IO.Path.Combine(modAppUtils.AppPath(), "VBA"), bScripts As Boolean = IO.Directory.Exists(sScripts)
        Dim sCsv As String = IO.Path.Combine(IO.Path.GetTempPath(), "KLMN.csv")
        Dim oSignalWatch As New PelriTia.CCTRLSignalWatch
        Dim oBrokers As IBrokerManager = New OTBrokerageEngine2008.CBrokerManager
        IO.Directory.CreateDirectory(sScripts)
        If oSavedIDE Is Nothing Then OTVBA2008.modGlobals.goIDE = New OTVBA2008.CIDE
        IO.File.Delete(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath)
        OpenNewProfile("TEST")
        Try
            ' File > Import > Data File of KLMN.csv, stored as mdiMain stores it.
            Dim asLines As New List(Of String) From {"Date,Open,High,Low,Close,Volume"}
            For i As Integer = 0 To 59
                asLines.Add(Format(Today.AddDays(i - 59), "yyyy-MM-dd") & ",50,51,49,50,1000")
            Next
            IO.File.WriteAllLines(sCsv, asLines)
            Dim sSymbol As String = ImportDataFile(sCsv)
            OTProcess2008.modMain.goDataServer.AddPCToLoad(enuPeriodicity.Dailys, 1, 0, False)
            modMain.goGlobals.MainPeriodicity = enuPeriodicity.Dailys : modMain.goGlobals.MainCompression = 1

            ' The program's start: the chart templates, the analysis, the brokerage with its paper broker; a paper account and a default template.
            modMain.goOTProcessCallback = moCallback
            fiTemplates.SetValue(Nothing, New CChartTemplateMgr)
            OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
            modMain.goBrokerManager = oBrokers
            oBrokers.Initialize(oSignalWatch, New OTProcess2008.CDPMgr, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, oSignalWatch, 0)
            Dim oPaper As IBrokerClient = oBrokers.DefaultBroker
            Dim sError As String = ""
            Assert.True(oPaper.AddAccount("Acct", "A1", 100000, Nothing, 0.5, True, sError), sError)
            Dim oTemplate As ITradePlanTemplate = oPaper.TradePlanManager.EmptyTemplate
            oTemplate.TemplateName = "Toolbar" & Guid.NewGuid().ToString("N")
            oTemplate.LongPlan = TradePlanTemplateTests.TwoStepPlan()
            oTemplate.ShortPlan = TradePlanTemplateTests.TwoStepPlan()
            Assert.True(oPaper.TradePlanManager.SaveTemplate(oTemplate, sError), sError)
            oPaper.TradePlanManager.GetType().GetField("msDefaultTemplate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(oPaper.TradePlanManager, oTemplate.TemplateName)

            ' Its chart, opened from the focus list (My Symbols gives a symbol the symbols database lacks US and Stock), is the active chart.
            Using fChart As New frmChart
                Dim oSymbol As New OTProcess2008.CSymbol
                oSymbol.Initialize(sSymbol, "US", "", enuSymbolType.Stock)
                fChart.ctlChart.PeriodicityCompression(enuPeriodicity.Dailys, 1)
                fChart.ctlChart.SymbolObject = oSymbol
                fiActive.SetValue(Nothing, fChart)
                oTest(oPaper, fChart, CType(Activator.CreateInstance(oCore.GetType("OTCore2008.CToolbarExecute"), True), OTToolbars2008.INSToolbarExecute))
            End Using
        Finally
            fiActive.SetValue(Nothing, Nothing)
            oBrokers.Shutdown()
            fiTemplates.SetValue(Nothing, oSavedTemplates)
            OTProcess2008.modMain.goAnalyzeServer = oSavedAnalyze
            OTVBA2008.modGlobals.goIDE = oSavedIDE
            modMain.goBrokerManager = oSavedBroker
            modMain.goOTProcessCallback = oSavedCallback
            If Not bScripts Then IO.Directory.Delete(sScripts, True)
            IO.File.Delete(sCsv)
            CloseProfile()
        End Try
    End Sub

    ''' <summary>The brokerage toolbar's Close ends the plan its Long started on the active chart of a symbol of an imported data file.</summary>
    <Fact>
    Public Sub TheToolbarsCloseEndsThePlanItsLongStartedOnAChartOfAnImportedSymbol()
        WithTheToolbarOnAChartOfAnImportedSymbol(
            Sub(oPaper As IBrokerClient, fChart As frmChart, oExecute As OTToolbars2008.INSToolbarExecute)
                ' Long starts the plan with its entry order; Close ends the plan, whose entry order is cancelled.
                oExecute.BrokerageEnterLong()
                Assert.Equal(1, oPaper.OpenOrderCollection.NumOrders)
                oExecute.BrokerageClosePosition()
                Assert.Equal(0, oPaper.OpenOrderCollection.NumOrders)
            End Sub)
    End Sub

    ''' <summary>The plan the toolbar's Long starts on the chart of an imported symbol is the chart's: the plan manager holds it under the chart's symbol (country, exchange and type), where the chart looks for the plan it draws.</summary>
    <Fact>
    Public Sub TheChartOfAnImportedSymbolHasThePlanTheToolbarsLongStartedOnIt()
        WithTheToolbarOnAChartOfAnImportedSymbol(
            Sub(oPaper As IBrokerClient, fChart As frmChart, oExecute As OTToolbars2008.INSToolbarExecute)
                oExecute.BrokerageEnterLong()
                Assert.True(oPaper.TradePlanManager.HasActiveTradePlan(fChart.Symbol, fChart.Country, fChart.Exchange, fChart.SymbolType))
            End Sub)
    End Sub

End Class
