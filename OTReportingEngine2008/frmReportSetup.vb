Option Strict Off
Option Explicit On

''' <summary>
''' Picks a report and what it shows: the back-test performance of a strategy or of all strategies (all their
''' symbols) or of each symbol (frmSymbolReport) over the stored orders (COrders), for a timeframe, the trades (long,
''' short or both) and summary or detail; the vote-line reports of the open profile (CVoteline); the default broker's portfolio
''' reports (IBrokerManager.GenerateReport) of an account and dates. View shows the report, Print prints it.
''' File > Print Reports and OTVotingEngine2008 frmStrategyMain's Reports button open it.
''' </summary>
Public Class frmReportSetup
    Inherits frmBase

    ''' <summary>One report offered: its kind and, for Schedule D, the term.</summary>
    Private Class ReportItem
        ''' <summary>
        ''' This is the report kind that RunReport switches on and passes on to CVoteline or the
        ''' broker manager.
        ''' </summary>
        Public ReadOnly nType As enuReportTypes
        ''' <summary>
        ''' Only the two Schedule D items differ here. They share one report type, and this flag is
        ''' passed to GenerateReport as the term.
        ''' </summary>
        Public ReadOnly bShortTerm As Boolean
        Private ReadOnly msName As String
        Public Sub New(ByVal sName As String, ByVal nType As enuReportTypes, Optional ByVal bShortTerm As Boolean = False)
            ' The name is translated once, when the item is built. The combo box shows it through
            ' ToString.
            msName = TL(sName)
            Me.nType = nType
            Me.bShortTerm = bShortTerm
        End Sub
        Public Overrides Function ToString() As String
            Return msName
        End Function
    End Class

    ''' <summary>
    ''' The controls are built in field initializers and positioned in the constructor, with no
    ''' designer file.
    ''' </summary>
    Friend WithEvents cmbReport As New ComboBox
    Friend WithEvents cmbStrategy As New ComboBox
    Friend WithEvents cmbTimeFrame As New ComboBox
    Friend WithEvents cmbTrades As New ComboBox
    Friend WithEvents optSummary As New RadioButton
    Friend WithEvents optDetail As New RadioButton
    Friend WithEvents cmbAccount As New ComboBox
    Friend WithEvents dtpFrom As New DateTimePicker
    Friend WithEvents dtpTo As New DateTimePicker
    Friend WithEvents cmdView As New Button
    Friend WithEvents cmdPrint As New Button
    Friend WithEvents cmdClose As New Button

    ''' <summary>
    ''' The order matches the cmbTrades entries: index 0 is both, 1 is long and 2 is short.
    ''' PerformanceReport indexes this array with the selected index.
    ''' </summary>
    Private ReadOnly manTradeTypes() As enuTradeTypes = {enuTradeTypes.enuBoth, enuTradeTypes.enuLongs, enuTradeTypes.enuShorts}

    Private msProfilePath As String
    Private msProfileName As String
    ''' <summary>
    ''' This is parallel to manCompression: the i-th time frame entry is (manPeriodicity(i),
    ''' manCompression(i)).
    ''' </summary>
    Private manPeriodicity() As enuPeriodicity
    Private manCompression() As Short
    ''' <summary>
    ''' These settings are handed to COrders.Initialize for each performance report.
    ''' </summary>
    Private mtSettings As TypeAnalyzeSettings

    Public Sub New()
        MyBase.New()
        ' nTop is the running y position. AddRow advances it 30 pixels a row, giving Report at 12,
        ' Trades at 102, the radio buttons at 132, To at 222, buttons at 262 and a client height
        ' of 300.
        Dim nTop As Integer = 12
        Text = TL("Reports")
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        AddRow(TL("Report:"), cmbReport, nTop)
        AddRow(TL("Strategy:"), cmbStrategy, nTop)
        AddRow(TL("Time Frame:"), cmbTimeFrame, nTop)
        AddRow(TL("Trades:"), cmbTrades, nTop)
        ' DropDownList lets the user pick only listed items, so SelectedItem is always one of them
        ' or Nothing.
        For Each cmb As ComboBox In New ComboBox() {cmbReport, cmbStrategy, cmbTimeFrame, cmbTrades, cmbAccount}
            cmb.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        cmbReport.Items.AddRange(New Object() {New ReportItem("Strategy Performance", enuReportTypes.enuStrategyPerformanceSummary),
                                               New ReportItem("Symbol Performance", enuReportTypes.enuSymbolPerformanceSummary),
                                               New ReportItem("Voteline Report", enuReportTypes.REPORT_VOTELINE_REPORT),
                                               New ReportItem("Voteline Summary Report", enuReportTypes.REPORT_VOTELINE_SUMMARY),
                                               New ReportItem("Account Summary", enuReportTypes.AccountReport),
                                               New ReportItem("Open Orders Summary", enuReportTypes.OpenOrdersReport),
                                               New ReportItem("Open Position Summary", enuReportTypes.OpenPositionsReport),
                                               New ReportItem("Closed Position Summary", enuReportTypes.ClosedPositionsReport),
                                               New ReportItem("Transaction Summary", enuReportTypes.TransactionReport),
                                               New ReportItem("Schedule D (Short Term Positions)", enuReportTypes.ClosedPositionsReportScheduleD, True),
                                               New ReportItem("Schedule D (Long Term Positions)", enuReportTypes.ClosedPositionsReportScheduleD, False)})
        ' The first report is preselected, so RunReport has an item unless the selection is
        ' cleared.
        cmbReport.SelectedIndex = 0
        cmbTrades.Items.AddRange(New Object() {TL("Long and Short"), TL("Long"), TL("Short")})
        cmbTrades.SelectedIndex = 0
        optSummary.Text = TL("Summary") : optSummary.SetBounds(118, nTop, 90, 22) : optSummary.Checked = True
        optDetail.Text = TL("Detail") : optDetail.SetBounds(210, nTop, 90, 22)
        Controls.AddRange(New Control() {optSummary, optDetail})
        nTop += 30
        AddRow(TL("Account:"), cmbAccount, nTop)
        AddRow(TL("From:"), dtpFrom, nTop)
        AddRow(TL("To:"), dtpTo, nTop)
        ' The broker date range defaults to the last year up to today.
        dtpFrom.Format = DateTimePickerFormat.Short : dtpFrom.Value = Today.AddYears(-1)
        dtpTo.Format = DateTimePickerFormat.Short : dtpTo.Value = Today
        cmdView.Text = TL("View") : cmdView.SetBounds(62, nTop + 10, 80, 26)
        cmdPrint.Text = TL("Print") : cmdPrint.SetBounds(150, nTop + 10, 80, 26)
        cmdClose.Text = TL("Close") : cmdClose.SetBounds(238, nTop + 10, 80, 26)
        ' Close sets DialogResult to Cancel, which closes the modal dialog without a handler.
        ' CancelButton gives Esc the same effect.
        cmdClose.DialogResult = Windows.Forms.DialogResult.Cancel
        Controls.AddRange(New Control() {cmdView, cmdPrint, cmdClose})
        ' Enter runs View.
        AcceptButton = cmdView : CancelButton = cmdClose
        ClientSize = New Drawing.Size(330, nTop + 48)
    End Sub

    ''' <summary>
    ''' Labels sit at x 12 and controls at x 118 with width 200. nTop is ByRef so that each call
    ''' moves the next row down.
    ''' </summary>
    Private Sub AddRow(ByVal sLabel As String, ByVal oControl As Control, ByRef nTop As Integer)
        Dim lbl As New Label With {.Text = sLabel, .AutoSize = False}
        lbl.SetBounds(12, nTop + 3, 100, 20)
        oControl.SetBounds(118, nTop, 200, 22)
        Controls.Add(lbl) : Controls.Add(oControl)
        nTop += 30
    End Sub

    ''' <summary>The strategies and the timeframes (periodicity and compression by index) to offer, and the accounts
    ''' of the default broker.</summary>
    Public Sub Initialize(ByVal sProfilePath As String, ByVal sProfileName As String, ByVal asStrategies() As String, ByVal anPeriodicity() As enuPeriodicity, ByVal anCompression() As Short, ByVal tSettings As TypeAnalyzeSettings)
        msProfilePath = sProfilePath
        msProfileName = sProfileName
        manPeriodicity = anPeriodicity
        manCompression = anCompression
        mtSettings = tSettings
        cmbStrategy.Items.Clear()
        ' The list always ends with the all-strategies entry, even when asStrategies is Nothing,
        ' so the check below always finds an item to select.
        If Not asStrategies Is Nothing Then cmbStrategy.Items.AddRange(asStrategies)
        ' The voted orders of all the strategies are stored under this name (COrders).
        cmbStrategy.Items.Add(ALLSTRATEGIES)
        If cmbStrategy.Items.Count > 0 Then cmbStrategy.SelectedIndex = 0
        cmbTimeFrame.Items.Clear()
        If Not anPeriodicity Is Nothing Then
            For i As Integer = 0 To anPeriodicity.Length - 1
                ' anCompression is read with the same index, so it must be at least as long as
                ' anPeriodicity.
                cmbTimeFrame.Items.Add(New CPeriod(anPeriodicity(i), anCompression(i)).ToString)
            Next
        End If
        If cmbTimeFrame.Items.Count > 0 Then cmbTimeFrame.SelectedIndex = 0
        Dim asAccounts() As String = Nothing
        ' AndAlso stops before the broker is touched when there is no manager or default broker.
        ' GetAccountNames fills asAccounts ByRef, and only a positive count adds names.
        If Not goBrokerManager Is Nothing AndAlso Not goBrokerManager.DefaultBroker Is Nothing AndAlso
            goBrokerManager.DefaultBroker.AccountCollection.GetAccountNames(asAccounts) > 0 Then cmbAccount.Items.AddRange(asAccounts)
        If cmbAccount.Items.Count > 0 Then cmbAccount.SelectedIndex = 0
    End Sub

    Private Sub cmdView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdView.Click
        RunReport(False)
    End Sub

    Private Sub cmdPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPrint.Click
        RunReport(True)
    End Sub

    ''' <summary>Shows (or with bPrint prints) the chosen report; with nothing to report it says so.</summary>
    Private Sub RunReport(ByVal bPrint As Boolean)
        Dim sHiddenError As String = String.Empty
        Dim oItem As ReportItem = TryCast(cmbReport.SelectedItem, ReportItem)
        Dim sNone As String

        ' With no report chosen, neither View nor Print does anything.
        If oItem Is Nothing Then Exit Sub
        Try
            Select Case oItem.nType
                Case enuReportTypes.enuStrategyPerformanceSummary, enuReportTypes.enuSymbolPerformanceSummary
                    ' Each branch exits when a report was produced. Falling through leaves sNone
                    ' as the message that explains why nothing was shown.
                    If PerformanceReport(oItem.nType = enuReportTypes.enuSymbolPerformanceSummary, bPrint) Then Exit Sub
                    sNone = TL("There are no stored trades of this strategy and time frame. Run the analysis first.")
                Case enuReportTypes.REPORT_VOTELINE_REPORT, enuReportTypes.REPORT_VOTELINE_SUMMARY
                    If New CVoteline().GenerateReport(oItem.nType, bPrint) Then Exit Sub
                    sNone = TL("There are no votes in this profile. Run the analysis first.")
                Case Else
                    ' The dates are whole days: the To day up to its last moment.
                    If Not goBrokerManager Is Nothing AndAlso Not goBrokerManager.DefaultBroker Is Nothing AndAlso
                        goBrokerManager.GenerateReport(Nothing, oItem.nType, CStr(cmbAccount.SelectedItem), dtpFrom.Value.Date, dtpTo.Value.Date.AddDays(1).AddTicks(-1), oItem.bShortTerm, bPrint) Then Exit Sub
                    ' This is reached when there is no broker or GenerateReport returns False. The
                    ' To date passed above is the next midnight minus one tick, so 1 March covers
                    ' 1 March 00:00 up to 23:59:59.9999999.
                    sNone = TL("The broker has nothing to report for this account and these dates.")
            End Select
            ' One message box serves all three report groups, titled with the form's caption.
            MsgBox(sNone, MsgBoxStyle.Information, Text)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sHiddenError) = True
            ' Done restores the cursor, which PerformanceReport may have left busy when it threw.
            goMouse.Done()
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenError, True)
        End Try
    End Sub

    ''' <summary>The back-test performance report of the strategy's stored orders: of all its symbols as one report,
    ''' or (bSymbols) of each symbol, in the symbol report viewer or printed one by one. False without stored trades.</summary>
    Private Function PerformanceReport(ByVal bSymbols As Boolean, ByVal bPrint As Boolean) As Boolean
        ' A fresh COrders is built for each run and disposed on both return paths once loaded. The
        ' detail and summary objects both wrap it, and the Detail option picks which one is used.
        Dim oOrders As New COrders
        Dim asSymbols() As String
        Dim nTimeFrame As Integer = cmbTimeFrame.SelectedIndex
        ' Math.Max turns a missing selection (-1) into index 0, which is both long and short
        ' trades.
        Dim nTrades As enuTradeTypes = manTradeTypes(Math.Max(0, cmbTrades.SelectedIndex))
        Dim oDetail As New CPerformanceDetail(oOrders, nTrades)
        Dim oSummary As New CPerformanceSummary(oOrders, nTrades)
        Dim oReport As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim nType As enuReportTypes

        ' With no strategy or time frame selected, this also returns False, so the caller shows
        ' the "no stored trades" message.
        If cmbStrategy.SelectedIndex < 0 OrElse nTimeFrame < 0 Then Return False
        goMouse.Busy()
        ' Initialize must come before LoadOrders, and GetSymbols reads the orders just loaded for
        ' the same time frame.
        oOrders.Initialize(CStr(cmbStrategy.SelectedItem), mtSettings)
        oOrders.LoadOrders(manPeriodicity(nTimeFrame), manCompression(nTimeFrame))
        asSymbols = oOrders.GetSymbols(manPeriodicity(nTimeFrame), manCompression(nTimeFrame))
        goMouse.Done()
        ' No symbols means no stored trades, and the orders object is disposed before returning.
        If asSymbols Is Nothing OrElse asSymbols.Length = 0 Then
            oOrders.Dispose()
            Return False
        End If
        ' Viewing per-symbol reports opens one viewer over all the symbols. Printing per-symbol
        ' reports, and every strategy report, goes through the loop below.
        If bSymbols AndAlso Not bPrint Then
            Dim frmReport As New frmSymbolReport
            If optDetail.Checked Then frmReport.Initialize(oDetail, asSymbols) Else frmReport.Initialize(oSummary, asSymbols)
            frmReport.ShowDialog(Me)
            frmReport.Dispose()
        Else
            ' The whole strategy is the report of the symbol "" (every symbol's orders).
            If bSymbols Then
                nType = If(optDetail.Checked, enuReportTypes.enuSymbolPerformanceDetail, enuReportTypes.enuSymbolPerformanceSummary)
            Else
                nType = If(optDetail.Checked, enuReportTypes.enuStrategyPerformanceDetail, enuReportTypes.enuStrategyPerformanceSummary)
                ' A strategy report loops exactly once, over the symbol "".
                asSymbols = New String() {""}
            End If
            ' When printing per-symbol reports, each symbol is printed separately, so three
            ' symbols produce three print jobs.
            For Each sSymbol As String In asSymbols
                oReport = CType(If(optDetail.Checked, oDetail.GetSymbolReport(sSymbol), oSummary.GetSymbolReport(sSymbol)), CrystalDecisions.CrystalReports.Engine.ReportDocument)
                ' Only strategy reports are retitled; symbol reports keep the title that
                ' GetSymbolReport gave them.
                If Not bSymbols Then oReport.Title = TL(If(optDetail.Checked, "Strategy Performance Detail", "Strategy Performance Summary")) & " - " & CStr(cmbStrategy.SelectedItem) & " (" & CStr(cmbTimeFrame.SelectedItem) & ")"
                CCrystalUtils.ShowReport(oReport, nType, oReport.Title, Me, bPrint, True)
            Next
        End If
        ' The orders are disposed only after every report has been shown or printed.
        oOrders.Dispose()
        Return True
    End Function

End Class
