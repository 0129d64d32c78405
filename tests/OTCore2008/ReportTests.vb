Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>File > Print Reports on a TEST profile after the analysis of a symbol: its stored back-test trades and its votes.</summary>
Public Class ReportTests

    ''' <summary>The table a report window shows (its viewer's grid).</summary>
    Private Shared Function ShownTable(ByVal oControl As Control) As DataTable
        ' Searches depth-first: each child is checked as a grid before its own children are
        ' searched, so the first grid met in control order supplies the table. DirectCast throws
        ' if that grid's DataSource is not a DataTable.
        For Each oChild As Control In oControl.Controls
            If TypeOf oChild Is DataGridView Then Return DirectCast(DirectCast(oChild, DataGridView).DataSource, DataTable)
            Dim oTable As DataTable = ShownTable(oChild)
            If oTable IsNot Nothing Then Return oTable
        Next
        ' Nothing when no grid sits anywhere under the control, as in a message box. The caller
        ' stores that Nothing, and the last assertion reads it as the message shown in place of a
        ' report.
        Return Nothing
    End Function

    <Fact>
    Public Sub PrintReportsShowsTheStoredTradesAndVotesOfTheProfile()
        ' A fresh name per run ("t" and eight hex digits) keeps the profile, its ini, results and
        ' data folder apart from other runs. It also lets the Finally block delete them by name.
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The process-wide globals replaced below are kept here and put back at the end of the
        ' Finally block, so later tests see them unchanged.
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedServer As OTProcess2008.CAnalyzeServer = OTProcess2008.modMain.goAnalyzeServer
        Dim oSavedData As OTProcess2008.CDataServer = OTProcess2008.modMain.goDataServer
        Dim oSavedCallback As IOTProcessCallback = modMain.goOTProcessCallback
        ' The reports to view in turn (Nothing: the votes are cleared first); what each showed (Nothing: a message).
        Dim colReports As New Queue(Of String)({"Strategy Performance", "Symbol Performance", "Voteline Report", Nothing, "Voteline Report"})
        ' One entry per report window or message closed, in the order they were closed.
        Dim colShown As New List(Of DataTable)
        ' Answers keyed by form type: the setup dialog picks the next queued report, and the other
        ' windows are read and closed.
        Dim colAnswers As New Dictionary(Of Type, Action(Of Form))
        colAnswers.Add(GetType(OTReportingEngine2008.frmReportSetup),
                       Sub(f)
                           ' Traced over the queue: the first three setups run the three named
                           ' reports. The fourth takes the Nothing, clears the votes and takes the
                           ' second Voteline Report. The fifth finds the queue empty and is
                           ' cancelled, so four windows are recorded.
                           If colReports.Count = 0 Then
                               DirectCast(f.CancelButton, Button).PerformClick()
                               Exit Sub
                           End If
                           Dim sReport As String = colReports.Dequeue()
                           ' Clearing d_SIG on every FocusList row leaves the second Voteline
                           ' Report with no vote to list.
                           If sReport Is Nothing Then
                               modMain.goGlobals.gdbProfile.Execute("UPDATE [FocusList] SET [d_SIG] = Null")
                               sReport = colReports.Dequeue()
                           End If
                           ' The two lists are told apart by order only: the form's first direct
                           ' ComboBox is taken as the report list and the second as the strategy
                           ' list.
                           Dim cmbReport As ComboBox = f.Controls.OfType(Of ComboBox)().First()
                           ' First throws if no item's text equals the queued name, so a renamed
                           ' report fails here rather than running another one.
                           cmbReport.SelectedItem = cmbReport.Items.Cast(Of Object)().First(Function(o) o.ToString() = sReport)
                           Dim cmbStrategy As ComboBox = f.Controls.OfType(Of ComboBox)().ElementAt(1)
                           cmbStrategy.SelectedItem = "All Strategies"
                           ' The dialog's AcceptButton runs the chosen report; its CancelButton,
                           ' used above, is the other way out.
                           DirectCast(f.AcceptButton, Button).PerformClick()
                       End Sub)
        ' A report window, the symbol report viewer or a message box is read and closed.
        For Each oType As Type In {GetType(Form), GetType(OTReportingEngine2008.frmReportSetup).Assembly.GetType("OTReportingEngine2008.frmSymbolReport")}
            ' frmSymbolReport is looked up by name in the setup form's assembly; had that lookup
            ' returned Nothing, adding it as a key would throw. Both keys record what the window
            ' shows (Nothing for a message) and close it so the command can go on.
            colAnswers.Add(oType, Sub(f)
                                      colShown.Add(ShownTable(f))
                                      f.Close()
                                  End Sub)
        Next
        ' The returned timer keeps answering dialogs until it is stopped, first thing in Finally.
        Dim oTimer As Timer = PriceDataTests.AnswerDialogs(colAnswers)
        StrategyTests.StartObjects()
        ' The program ini goes to the temporary folder under the profile's name, away from the one
        ' the program normally uses.
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "ReportTests.log")
        ' Fresh analyze and data servers for this profile; the saved ones are restored at the end.
        OTProcess2008.modMain.goAnalyzeServer = New OTProcess2008.CAnalyzeServer
        OTProcess2008.modMain.goDataServer = New OTProcess2008.CDataServer
        Dim oCallback As New COTProcessCallback
        modMain.goOTProcessCallback = oCallback
        Try
            Assert.True(oCallback.CreateProfile(sProfile, "Stocks", "TEST"))
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            ' Results storage is made for the profile here and is closed, cleared and deleted in
            ' Finally.
            Call New CUtility().InitializeResults(sProfile)

            ' The analysis of AAA: its focus-list row with its daily vote, and the voted back-test trades of its bars.
            oCallback.CmdRequestAddSymbolToAnalyze("", "", "AAA", "US", "", enuSymbolType.Stock, enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies, enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass._None)
            ' Runs the queued analysis of AAA, which makes its FocusList row before the UPDATE
            ' below writes the vote into it.
            oCallback.ProcessCommands(False, True)
            ' These are the values the Voteline assertion reads back as text: signal 1, advisor
            ' 75, 4 bars, strategy S1.
            modMain.goGlobals.gdbProfile.Execute("UPDATE [FocusList] SET [d_SIG] = 1, [d_ADV] = 75, [d_BARS] = 4, [d_STRATEGY] = 'S1', [SigRunDate] = #12/10/2026# WHERE [Symbol] = 'AAA'")
            Dim oTP As INSTradePeriodPC = New OTExchangeMgr2008.CTradePeriodMgr().DefaultTP(enuPeriodicity.Dailys, 1)
            Dim oDP As New OTVotingEngine2008.CDP
            Dim dDate As Date = #12/1/2026#
            oDP.Initialize("AAA", "US", "", enuSymbolType.Stock, 0.01, enuPeriodicity.Dailys, 1, oTP, Nothing, Nothing, Nothing)
            oDP.ProfitData = New CProfitData
            ' Eight daily bars, records 0 to 7, each with high and low half a point around its
            ' close and volume 1000; the orders below refer to these record numbers.
            For Each fClose As Single In {10, 10, 11, 12, 12, 13, 12, 11}
                oDP.AddBar(dDate, oTP.ConvertDateToTBO(dDate), fClose, fClose + 0.5!, fClose - 0.5!, fClose, 1000, 0, False)
                dDate = oTP.NextTradeDate(dDate)
            Next
            Dim oOrders As New OTReportingEngine2008.COrders
            Dim tSettings As New TypeAnalyzeSettings
            oOrders.Initialize("", "AAA", "US", "", enuSymbolType.Stock, enuPeriodicity.Dailys, 1, tSettings)
            ' Against the closes, the long enters at record 1 (10) and exits at record 3 (12), a
            ' profit of 2. The short enters at record 4 (12) and exits at record 5 (13), a loss of
            ' 1. Hence 2 trades, 1 profitable, a hit rate of 50 and a highest profit of 2.
            oOrders.SaveOrders(oDP, {New COrderStrategy With {.nEntryRec = 1, .nExitRec = 3, .nEntryExecution = 1, .nExitExecution = 1, .bLong = True, .fEntryValue = 10, .fExitValue = 12, .fMargin = 1},
                                     New COrderStrategy With {.nEntryRec = 4, .nExitRec = 5, .nEntryExecution = 1, .nExitExecution = 1, .bLong = False, .fEntryValue = 12, .fExitValue = 13, .fMargin = 1}}, New TSTATS, tSettings)
            oOrders.Dispose()

            ' (Opening the profile told that its test period is longer than its bars.)
            colShown.Clear()
            ' The report command runs while the timer answers the setup dialog, the report windows
            ' and the message.
            oCallback.CmdRequest(enuCommandId.cmdReportPrint, Nothing, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)

            ' Three reports and one Nothing, as traced at the setup answer.
            Assert.Equal(4, colShown.Count)
            ' The back test of all strategies: two trades, the long won (10 to 12), the short lost (12 to 13).
            Dim oSummary As DataRow = colShown(0).Rows(0)
            ' Both counts go into one array comparison, so a failure shows them together.
            Assert.Equal({2, 1}, {CInt(oSummary("Trades")), CInt(oSummary("ProfitableTrades"))})
            Assert.Equal(50.0!, CSng(oSummary("HitRate")), 2)
            Assert.Equal(2.0!, CSng(oSummary("HighestProfit")), 2)
            ' The symbol report of AAA (the first symbol) in the viewer.
            Assert.Equal("AAA", CStr(colShown(1).Rows(0)("Symbol")))
            Assert.Equal(2, CInt(colShown(1).Rows(0)("Trades")))
            ' The vote of AAA on the daily bars.
            Dim oVote As DataRow = colShown(2).Rows.Cast(Of DataRow)().Single()
            ' Single throws unless exactly one row is listed; only AAA was given a vote.
            Assert.Equal({"AAA", "S1", "1", "75", "4"}, {CStr(oVote("Symbol")), CStr(oVote("Strategy")), CStr(oVote("VoteLine")), CStr(oVote("Advisor")), CStr(oVote("Bars"))})
            ' Without votes the report is not shown: the message says so.
            Assert.Null(colShown(3))
        Finally
            ' Stopped first so no answer fires while the profile is torn down.
            oTimer.Stop()
            If modUtility.goDBResults() IsNot Nothing Then modUtility.goDBResults().Close()
            Call New CUtility().SetDBResults(Nothing)
            Call New CUtility().DeleteResults(sProfile)
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goWorld = Nothing
            If modMain.goVote IsNot Nothing Then modMain.goVote.Reset()
            modMain.goVote = Nothing
            ' The profile's .otp file lives in the program folder's Profiles folder, not in the
            ' temporary folder, so it is deleted by its own path.
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            If IO.Directory.Exists(oCallback.ProfileDataFolder(sProfile)) Then IO.Directory.Delete(oCallback.ProfileDataFolder(sProfile), True)
            OTProcess2008.modMain.goAnalyzeServer = oSavedServer
            OTProcess2008.modMain.goDataServer = oSavedData
            modMain.goOTProcessCallback = oSavedCallback
            modMain.goGlobals.goIni = oSavedIni
        End Try
    End Sub

End Class
