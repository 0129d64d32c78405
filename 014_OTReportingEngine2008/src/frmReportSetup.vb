Option Strict Off
Option Explicit On

''' <summary>
''' Picks what the back-test performance report shows (001 frmStrategyMain's Reports button): the
''' strategy, the timeframe, the trades (long, short or both) and summary or detail; View opens the
''' symbol report viewer (frmSymbolReport) over the strategy's stored orders (COrders).
''' </summary>
Public Class frmReportSetup
    Inherits frmBase

    Friend WithEvents cmbStrategy As New ComboBox
    Friend WithEvents cmbTimeFrame As New ComboBox
    Friend WithEvents cmbTrades As New ComboBox
    Friend WithEvents optSummary As New RadioButton
    Friend WithEvents optDetail As New RadioButton
    Friend WithEvents cmdView As New Button
    Friend WithEvents cmdClose As New Button

    Private ReadOnly manTradeTypes() As enuTradeTypes = {enuTradeTypes.enuBoth, enuTradeTypes.enuLongs, enuTradeTypes.enuShorts}

    Private msProfilePath As String
    Private msProfileName As String
    Private manPeriodicity() As enuPeriodicity
    Private manCompression() As Short
    Private mtSettings As TypeAnalyzeSettings

    Public Sub New()
        MyBase.New()
        Dim nTop As Integer = 12
        Text = TL("Performance Reports")
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Drawing.Size(330, 200)
        AddRow(TL("Strategy:"), cmbStrategy, nTop)
        AddRow(TL("Time Frame:"), cmbTimeFrame, nTop)
        AddRow(TL("Trades:"), cmbTrades, nTop)
        For Each cmb As ComboBox In New ComboBox() {cmbStrategy, cmbTimeFrame, cmbTrades}
            cmb.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        cmbTrades.Items.AddRange(New Object() {TL("Long and Short"), TL("Long"), TL("Short")})
        cmbTrades.SelectedIndex = 0
        optSummary.Text = TL("Summary") : optSummary.SetBounds(118, nTop, 90, 22) : optSummary.Checked = True
        optDetail.Text = TL("Detail") : optDetail.SetBounds(210, nTop, 90, 22)
        cmdView.Text = TL("View") : cmdView.SetBounds(150, nTop + 40, 80, 26)
        cmdClose.Text = TL("Close") : cmdClose.SetBounds(238, nTop + 40, 80, 26)
        cmdClose.DialogResult = Windows.Forms.DialogResult.Cancel
        Controls.AddRange(New Control() {optSummary, optDetail, cmdView, cmdClose})
        AcceptButton = cmdView : CancelButton = cmdClose
    End Sub

    Private Sub AddRow(ByVal sLabel As String, ByVal oControl As Control, ByRef nTop As Integer)
        Dim lbl As New Label With {.Text = sLabel, .AutoSize = False}
        lbl.SetBounds(12, nTop + 3, 100, 20)
        oControl.SetBounds(118, nTop, 200, 22)
        Controls.Add(lbl) : Controls.Add(oControl)
        nTop += 30
    End Sub

    ''' <summary>The strategies and the timeframes (periodicity and compression by index) to offer.</summary>
    Public Sub Initialize(ByVal sProfilePath As String, ByVal sProfileName As String, ByVal asStrategies() As String, ByVal anPeriodicity() As enuPeriodicity, ByVal anCompression() As Short, ByVal tSettings As TypeAnalyzeSettings)
        msProfilePath = sProfilePath
        msProfileName = sProfileName
        manPeriodicity = anPeriodicity
        manCompression = anCompression
        mtSettings = tSettings
        cmbStrategy.Items.Clear()
        If Not asStrategies Is Nothing Then cmbStrategy.Items.AddRange(asStrategies)
        If cmbStrategy.Items.Count > 0 Then cmbStrategy.SelectedIndex = 0
        cmbTimeFrame.Items.Clear()
        If Not anPeriodicity Is Nothing Then
            For i As Integer = 0 To anPeriodicity.Length - 1
                cmbTimeFrame.Items.Add(anCompression(i) & " " & anPeriodicity(i).ToString)
            Next
        End If
        If cmbTimeFrame.Items.Count > 0 Then cmbTimeFrame.SelectedIndex = 0
    End Sub

    Private Sub cmdView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdView.Click
        Dim oOrders As New COrders
        Dim asSymbols() As String
        Dim nTimeFrame As Integer = cmbTimeFrame.SelectedIndex
        Dim nTrades As enuTradeTypes = manTradeTypes(Math.Max(0, cmbTrades.SelectedIndex))
        Dim frmReport As New frmSymbolReport

        If cmbStrategy.SelectedIndex < 0 OrElse nTimeFrame < 0 Then Exit Sub
        goMouse.Busy()
        oOrders.Initialize(CStr(cmbStrategy.SelectedItem), mtSettings)
        oOrders.LoadOrders(manPeriodicity(nTimeFrame), manCompression(nTimeFrame))
        asSymbols = oOrders.GetSymbols(manPeriodicity(nTimeFrame), manCompression(nTimeFrame))
        goMouse.Done()
        If asSymbols Is Nothing OrElse asSymbols.Length = 0 Then
            MsgBox(TL("There are no stored trades of this strategy and time frame. Run the analysis first."), MsgBoxStyle.Information, Text)
        Else
            If optDetail.Checked Then
                frmReport.Initialize(New CPerformanceDetail(oOrders, nTrades), asSymbols)
            Else
                frmReport.Initialize(New CPerformanceSummary(oOrders, nTrades), asSymbols)
            End If
            frmReport.ShowDialog(Me)
        End If
        frmReport.Dispose()
        oOrders.Dispose()
    End Sub

End Class
