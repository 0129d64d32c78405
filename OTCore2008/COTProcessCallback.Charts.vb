Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008.modMain
Imports OTToolbars2008.modMain
Imports OTProcess2008.modMain

''' <summary>
''' The chart windows' side of the callback: a chart opened for a symbol (the focus list's request, the quick-chart
''' toolbar), the chart toolbars set to the active chart, charts drawn again after a dialog, and whether a symbol's
''' signals are older than the strategy.
''' </summary>
Partial Public Class COTProcessCallback

    ''' <summary>Bars a new chart shows when no toolbar has set them (the chart book's default).</summary>
    Private Const DEFAULT_CHART_DAYS As Integer = 60

    ''' <summary>
    ''' Opens a chart of sSymbol in the current chart-book page, or brings forward the page's chart of it; its bars come
    ''' through the data server (ctlChart.Initialize).
    ''' </summary>
    Friend Sub OpenChart(ByVal sSymbol As String)
        Dim fChart As frmChart
        sSymbol = UCase(Trim(sSymbol))
        If Len(sSymbol) = 0 OrElse gmdiMain Is Nothing OrElse goProfile Is Nothing Then Exit Sub
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            If TypeOf oChild Is frmChart AndAlso oChild.Visible AndAlso StrComp(DirectCast(oChild, frmChart).Symbol, sSymbol, CompareMethod.Text) = 0 Then
                oChild.Activate()
                Exit Sub
            End If
        Next oChild
        If mnChartDays <= 0 Then mnChartDays = DEFAULT_CHART_DAYS
        If mdChartDate = Date.MinValue Then mdChartDate = OTProcess2008.CProcessUtils.GetMarketDateTP(goTradePeriodMgr.DefaultTP(goGlobals.MainPeriodicity, goGlobals.MainCompression))
        ' The data server loads the chart's timeframe for every symbol it serves.
        If Not goDataServer Is Nothing Then goDataServer.AddPCToLoad(goGlobals.MainPeriodicity, goGlobals.MainCompression, 0, False)
        fChart = New frmChart
        fChart.MdiParent = gmdiMain
        fChart.Show()
        goChartBook.SetChartSymbol(fChart, sSymbol)
        ' Drawn again now that its bars and date are set.
        fChart.Chart.SetDirty("OpenChart")
        fChart.ctlChart.Refresh()
        gmdiMain.Retile(False, False)
        Call SetupChartControls()
    End Sub

    ''' <summary>The toolbars follow the active chart: its symbol, periodicity, bars shown and date.</summary>
    Public Sub SetupChartControls() Implements IOTProcessCallback.SetupChartControls
        Dim fChart As frmChart = gfrmActiveChart
        If fChart IsNot Nothing AndAlso (fChart.IsDisposed OrElse Not fChart.Visible) Then fChart = Nothing
        moActiveChart = If(fChart Is Nothing, Nothing, fChart.Chart)
        If Not gmdiMain Is Nothing AndAlso Not gmdiMain.IsDisposed Then gmdiMain.ChartHasFocus = (fChart IsNot Nothing)
        If goToolBars Is Nothing OrElse fChart Is Nothing OrElse fChart.TP Is Nothing Then Exit Sub
        With goToolBars.TB
            .QuickChartActiveSymbol = fChart.Symbol
            .PeriodicitySetPeriodicityCompression(fChart.Periodicity, fChart.Compression)
            .ChartMonthsSetTimeFrame(fChart.Periodicity)
            .ChartPeriodsInitialize(1, System.Math.Max(fChart.NumBars, 1))
            .ChartPeriodsSetPeriod(fChart.ChartDays)
            .ChartDateInitialize(0, System.Math.Max(fChart.NumBars - 1, 0))
            .ChartDateSetTBO(System.Math.Max(fChart.NumBars - 1, 0), Format(fChart.ChartDate, "d"))
        End With
    End Sub

    ''' <summary>The charts are drawn again (after a dialog closed over them).</summary>
    Public Sub PreventShadows(ByVal bReRender As Boolean) Implements IOTProcessCallback.PreventShadows
        If gmdiMain Is Nothing Then Exit Sub
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            If TypeOf oChild Is frmChart AndAlso oChild.Visible Then
                If bReRender Then DirectCast(oChild, frmChart).ctlChart.Refresh() Else oChild.Invalidate(True)
            End If
        Next oChild
    End Sub

    ''' <summary>A symbol's signals must be run again when its back test is older than the strategy's settings.</summary>
    Public Function NeedToRunSignalOnSymbol(ByVal oSymbol As INSSymbol, ByVal nSubSet As enumRunType, ByVal dtSettings As Date) As Boolean Implements IOTProcessCallback.NeedToRunSignalOnSymbol
        If oSymbol Is Nothing Then Return False
        Return oSymbol.GetDate("BTRunDate", False) < dtSettings
    End Function

End Class
