Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modLocalize

''' <summary>
''' Examples of the pattern found on a chart: the occurrences of the same pattern at the same power on the symbol's bars,
''' one at a time; the open charts of the symbol draw the current one alone, and all patterns again once it closes.
''' </summary>
Public Class frmPatternExamples
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The list shows one line per entry in mcolExamples, in the same order, so a list index is
    ''' also an example index.
    ''' </summary>
    Private WithEvents lstExamples As New System.Windows.Forms.ListBox
    Private WithEvents cmdPrevious As New System.Windows.Forms.Button
    Private WithEvents cmdNext As New System.Windows.Forms.Button
    Private WithEvents cmdClose As New System.Windows.Forms.Button
    Private lblExample As New System.Windows.Forms.Label
    Private mcolExamples As New List(Of OTPatternEngine2008.CActivePattern)
    ''' <summary>
    ''' mnCurrent is -1 until the first example is shown. Comparing it with the list's SelectedIndex
    ''' stops ShowCurrentExample and the list handler from calling each other in a loop.
    ''' </summary>
    Private mnCurrent As Integer = -1
    ''' <summary>
    ''' Symbol, periodicity and compression pick out the open charts that PlotOnCharts draws on.
    ''' </summary>
    Private msSymbol As String = ""
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short

    Public Sub New()
        ClientSize = New System.Drawing.Size(360, 300)
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        lstExamples.SetBounds(12, 12, 336, 160)
        lblExample.SetBounds(12, 180, 336, 70)
        cmdPrevious.SetBounds(12, 262, 90, 25)
        cmdPrevious.Text = TL("< Previous")
        cmdNext.SetBounds(108, 262, 90, 25)
        cmdNext.Text = TL("Next >")
        cmdClose.SetBounds(258, 262, 90, 25)
        cmdClose.Text = TL("Close")
        CancelButton = cmdClose
        Controls.AddRange(New System.Windows.Forms.Control() {lstExamples, lblExample, cmdPrevious, cmdNext, cmdClose})
    End Sub

    ''' <summary>The examples of oActivePattern (a CActivePattern) on the symbol's first nNumRec bars of the timeframe; the chart's own occurrence is shown first.</summary>
    Public Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRec As Integer, ByVal oTemplate As CChartTemplate, ByVal oActivePattern As Object)
        ' oRTData starts as Nothing and is passed to GetDataReference. The Finally below frees it
        ' only if it was set.
        Dim oDPMgr As IOTDPMgr = New OTProcess2008.CDPMgr
        Dim oRTData As IOTRTData = Nothing
        Dim tDPSymbol As New tSymbol
        Dim oDP As INSDP
        ' Option Strict Off allows this late-bound conversion from Object. An object of any other
        ' type fails here.
        Dim oPattern As OTPatternEngine2008.CActivePattern = oActivePattern
        msSymbol = sSymbol
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        Text = TL("Pattern Examples: %1 (%2)", oPattern.Name, CInt(oPattern.Power))
        ' Both lists are emptied first, so calling Initialize again does not stack the old
        ' examples on top of the new ones.
        mcolExamples.Clear()
        lstExamples.Items.Clear()
        oDP = oDPMgr.GetDataReference(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, nPeriodicity, nCompression, False, oRTData)
        Try
            If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then
                ' This is the last bar index searched. For a positive nNumRec it is capped at the
                ' data's length; zero or less means every bar. With 500 bars, nNumRec 300 gives
                ' 299, and nNumRec 0 gives 499.
                For Each oFound As OTPatternEngine2008.CActivePattern In goPatternMgr.FindPatterns(oDP, New OTIndi2008.CIndicatorLib, If(nNumRec > 0, Math.Min(nNumRec, oDP.NumRec), oDP.NumRec) - 1)
                    ' Only occurrences with the same name and the same power as the chart's
                    ' pattern are kept.
                    If oFound.Name = oPattern.Name AndAlso oFound.Power = oPattern.Power Then mcolExamples.Add(oFound)
                Next oFound
            End If
        Finally
            ' This runs even when FindPatterns throws, so a data reference that was set is always
            ' freed.
            If oRTData IsNot Nothing Then oDPMgr.FreeDataReference(oRTData)
        End Try
        For Each oFound As OTPatternEngine2008.CActivePattern In mcolExamples
            lstExamples.Items.Add(Format(oFound.StartDate, "d") & " - " & Format(oFound.BreakDate, "d"))
        Next oFound
        ' FindIndex gives -1 when the chart's own occurrence, matched by Key, is not among the
        ' results. Math.Max then starts at the first example instead.
        ShowCurrentExample(Math.Max(0, mcolExamples.FindIndex(Function(oFound As OTPatternEngine2008.CActivePattern) oFound.Key = oPattern.Key)))
    End Sub

    ''' <summary>Example nExample becomes the current one: its dates and levels, drawn alone on the symbol's open charts.</summary>
    Public Sub ShowCurrentExample(ByVal nExample As Integer)
        Dim oPattern As OTPatternEngine2008.CActivePattern
        ' With no examples, the label says so. Nothing is drawn, and the buttons and charts are
        ' left as they are.
        If mcolExamples.Count = 0 Then
            lblExample.Text = TL("No examples of this pattern.")
            Exit Sub
        End If
        ' The requested index is clamped into range. With 4 examples, a request for 4 shows
        ' example 3 and a request for -1 shows example 0.
        mnCurrent = Math.Max(0, Math.Min(nExample, mcolExamples.Count - 1))
        oPattern = mcolExamples(mnCurrent)
        ' Changing SelectedIndex raises SelectedIndexChanged. By then mnCurrent already equals the
        ' new index, so the handler does not call back into this method.
        If lstExamples.SelectedIndex <> mnCurrent Then lstExamples.SelectedIndex = mnCurrent
        lblExample.Text = TL("Example %1 of %2: %3 from %4, completed %5 at %6.", mnCurrent + 1, mcolExamples.Count, oPattern.Name, Format(oPattern.StartDate, "d"), _
                             Format(oPattern.BreakDate, "d"), Format(oPattern.Neckline, "0.00"))
        cmdPrevious.Enabled = mnCurrent > 0
        cmdNext.Enabled = mnCurrent < mcolExamples.Count - 1
        PlotOnCharts(oPattern.StartDate, oPattern.BreakDate, oPattern.Name, oPattern.Key)
    End Sub

    Private Sub PlotOnCharts(ByVal dStart As Date, ByVal dBreak As Date, ByVal sName As String, ByVal sKey As String)
        ' Without the main window there are no open charts to draw on.
        If gmdiMain Is Nothing Then Exit Sub
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            Dim oChart As frmChart = TryCast(oChild, frmChart)
            ' Skipped are children that are not charts, charts with no Chart object, other symbols
            ' (compared without regard to case) and other timeframes.
            If oChart Is Nothing OrElse oChart.Chart Is Nothing OrElse StrComp(oChart.Symbol, msSymbol, CompareMethod.Text) <> 0 _
               OrElse oChart.Periodicity <> mnPeriodicity OrElse oChart.Compression <> mnCompression Then Continue For
            oChart.Chart.PlotSpecificPattern(dStart, dBreak, sName, sKey)
            ' ApplyTemplate redraws the chart, so the pattern set by PlotSpecificPattern appears
            ' on it.
            oChart.Chart.ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)
        Next oChild
    End Sub

    Private Sub lstExamples_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstExamples.SelectedIndexChanged
        ' The handler ignores -1 (no selection) and the example that is already current.
        If lstExamples.SelectedIndex >= 0 AndAlso lstExamples.SelectedIndex <> mnCurrent Then ShowCurrentExample(lstExamples.SelectedIndex)
    End Sub

    Private Sub cmdPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPrevious.Click
        ShowCurrentExample(mnCurrent - 1)
    End Sub

    Private Sub cmdNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        ShowCurrentExample(mnCurrent + 1)
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

    Private Sub frmPatternExamples_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Every way the form closes passes through here: the Close button, Escape through
        ' CancelButton, and the window's close box.
        PlotOnCharts(Date.MinValue, Date.MinValue, "", "")
    End Sub

End Class
