Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008.modMain
Imports OTToolbars2008

''' <summary>What the chart toolbars run: the chart book's tabs, the chart date, months and bars shown, the drawing
''' tools, fast charting and the quick chart.</summary>
Partial Friend Class CToolbarExecute

    Public Sub ChartBookNewTab(ByVal sCaption As String) Implements INSToolbarExecute.ChartBookNewTab
        goChartBook.NewTab(sCaption)
    End Sub

    Public Sub ChartbookCurrentTab(ByVal nTab As Integer) Implements INSToolbarExecute.ChartbookCurrentTab
        goChartBook.SelectTab(nTab)
    End Sub

    Public Sub ChartBookInsertTab() Implements INSToolbarExecute.ChartBookInsertTab
        goChartBook.InsertTab("")
    End Sub

    ''' <summary>The user names the current tab.</summary>
    Public Sub ChartBookLabelTab() Implements INSToolbarExecute.ChartBookLabelTab
        Dim sCaption As String = InputBox(TL("Name of the tab:"), TL("Label Tab"), goChartBook.Page(goChartBook.CurrentTab).TabCaption)
        If Len(Trim(sCaption)) > 0 Then goChartBook.LabelTab(Trim(sCaption))
    End Sub

    ''' <summary>Prints every chart of the current tab.</summary>
    Public Sub ChartBookPrint() Implements INSToolbarExecute.ChartBookPrint
        For Each fChart As frmChart In VisibleCharts()
            fChart.PrintChart()
        Next fChart
    End Sub

    Public Sub ChartBookRemoveTab() Implements INSToolbarExecute.ChartBookRemoveTab
        goChartBook.RemoveTab()
    End Sub

    Public Sub ChartBookReset() Implements INSToolbarExecute.ChartBookReset
        goChartBook.Reset()
    End Sub

    ''' <summary>The charts end at bar nTBO of the active chart (at its last bar when bLastBar).</summary>
    Public Sub ChartDateSetTBO(ByVal nTBO As Integer, ByVal bLastBar As Boolean) Implements INSToolbarExecute.ChartDateSetTBO
        Dim oTP As INSTradePeriodPC = ChartTP()
        Dim dDate As Date
        If oTP Is Nothing Then Exit Sub
        dDate = If(bLastBar, OTProcess2008.CProcessUtils.GetMarketDateTP(oTP), oTP.ConvertTBOToDate(nTBO))
        Call SetChartDate(dDate)
    End Sub

    Public Sub ChartDateSetDate(ByVal dDate As Date, ByVal nCurrentTBO As Integer, ByVal nMinTBO As Integer, ByVal nMaxTBO As Integer) Implements INSToolbarExecute.ChartDateSetDate
        OTToolbars2008.modMain.goToolBars.TB.ChartDateInitialize(nMinTBO, nMaxTBO)
        Call SetChartDate(dDate)
    End Sub

    ''' <summary>The charts show the last nMonths months of bars in the main periodicity.</summary>
    Public Sub ChartMonths(ByVal nMonths As Integer) Implements INSToolbarExecute.ChartMonths
        Dim oTP As INSTradePeriodPC = ChartTP()
        Dim dDate As Date
        If oTP Is Nothing OrElse nMonths <= 0 Then Exit Sub
        dDate = goOTProcessCallback.ChartDate
        If dDate = Date.MinValue Then dDate = OTProcess2008.CProcessUtils.GetMarketDateTP(oTP)
        Call ChartPeriodsSetPeriods(oTP.NumTradeBarsBetween(dDate.AddMonths(-nMonths), dDate))
    End Sub

    ''' <summary>The charts show nPeriods bars.</summary>
    Public Sub ChartPeriodsSetPeriods(ByVal nPeriods As Integer) Implements INSToolbarExecute.ChartPeriodsSetPeriods
        If nPeriods <= 0 Then Exit Sub
        goOTProcessCallback.ChartDays = nPeriods
        For Each fChart As frmChart In VisibleCharts()
            fChart.ChartDays = nPeriods
            Call Redraw(fChart, "ChartPeriods")
        Next fChart
        OTToolbars2008.modMain.goToolBars.TB.ChartPeriodsSetPeriod(nPeriods)
    End Sub

    ''' <summary>The drawing tool chosen on the drawing toolbar acts on the active chart.</summary>
    Public Sub DrawCommand(ByVal nCommand As enuDrawCommand) Implements INSToolbarExecute.DrawCommand
        If gfrmActiveChart Is Nothing Then Exit Sub
        modMain.DrawCommand(gfrmActiveChart.ctlChart, gfrmActiveChart.Chart, nCommand)
    End Sub

    ''' <summary>Fast charting draws the charts without analyzing them first; the charts are loaded again.</summary>
    Public Sub FastCharting(ByVal bChartFast As Boolean) Implements INSToolbarExecute.FastCharting
        goGlobals.ChartSpeed = If(bChartFast, enuChartSpeed.enuSimpleCharting, enuChartSpeed.enuNormal)
        goOTProcessCallback.ChartBookReload(True, String.Empty)
    End Sub

    Public Sub QuickChartChartSymbol(ByVal sSymbol As String) Implements INSToolbarExecute.QuickChartChartSymbol
        DirectCast(goOTProcessCallback, COTProcessCallback).OpenChart(sSymbol)
    End Sub

    ''' <summary>The charts move on one bar.</summary>
    Public Sub AdvanceDate() Implements INSToolbarExecute.AdvanceDate
        Dim oTP As INSTradePeriodPC = ChartTP()
        If oTP Is Nothing OrElse goOTProcessCallback.ChartDate = Date.MinValue Then Exit Sub
        Call SetChartDate(oTP.NextTradeDate(goOTProcessCallback.ChartDate))
        OTToolbars2008.modMain.goToolBars.TB.AdvanceDateSetDate(Format(goOTProcessCallback.ChartDate, "d"))
    End Sub

    Private Sub SetChartDate(ByVal dDate As Date)
        Dim oTP As INSTradePeriodPC = ChartTP()
        goOTProcessCallback.ChartDate = dDate
        goOTProcessCallback.UpdateChartDate()
        For Each fChart As frmChart In VisibleCharts()
            Call Redraw(fChart, "ChartDate")
        Next fChart
        If oTP IsNot Nothing Then OTToolbars2008.modMain.goToolBars.TB.ChartDateSetTBO(oTP.ConvertDateToTBO(dDate), Format(dDate, "d"))
    End Sub

    ''' <summary>The active chart's trade period, else the main periodicity's.</summary>
    Private Function ChartTP() As INSTradePeriodPC
        If gfrmActiveChart IsNot Nothing AndAlso gfrmActiveChart.TP IsNot Nothing Then Return gfrmActiveChart.TP
        Return goTradePeriodMgr.DefaultTP(goGlobals.MainPeriodicity, goGlobals.MainCompression)
    End Function

    ''' <summary>The chart is drawn anew (its bars shown or its date changed).</summary>
    Private Sub Redraw(ByVal fChart As frmChart, ByVal sReason As String)
        fChart.Chart.SetDirty(sReason)
        fChart.ctlChart.Refresh()
    End Sub

    Private Function VisibleCharts() As List(Of frmChart)
        Dim colCharts As New List(Of frmChart)
        If gmdiMain Is Nothing Then Return colCharts
        For Each oChild As System.Windows.Forms.Form In gmdiMain.MdiChildren
            If TypeOf oChild Is frmChart AndAlso oChild.Visible Then colCharts.Add(DirectCast(oChild, frmChart))
        Next oChild
        Return colCharts
    End Function

End Class
