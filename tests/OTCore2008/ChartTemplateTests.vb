Imports Xunit
Imports AlbeTix
Imports OTCore2008

''' <summary>Chart templates: plottables saved with a template and loaded back, colour-chart rules.</summary>
Public Class ChartTemplateTests

    ''' <summary>A template with a 5-bar Chande momentum oscillator (red first line) in the first indicator pane.</summary>
    Private Shared Function TemplateWithIndicator() As CChartTemplate
        Dim oIndicator As New OTIndi2008.CChandeMomentum
        oIndicator.ParameterValue(0) = 5
        oIndicator.LineColor(0) = &HFF
        Dim colPlots As New CPlotTemplateCollectionCore
        colPlots.Add(enuPCDChartZone.enuChartZonePlot1, enuPlotType.Indicator, oIndicator, "OTIndi2008.CChandeMomentum", 1)
        Dim oTemplate As New CChartTemplate
        oTemplate.SetPlots(colPlots)
        Return oTemplate
    End Function

    <Fact>
    Public Sub IndicatorIsSavedWithTheTemplateAndLoadedBack()
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "ChartTemplateTests" & Guid.NewGuid().ToString("N") & ".otd")
        TemplateWithIndicator().SaveAs(sPath, "INI")

        ' The template is read from its store as the template manager reads a named one.
        Dim oLoaded As New CChartTemplate(New OTUtility2008.CIni(sPath, "INI"))
        GetType(CChartTemplate).GetMethod("Load", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oLoaded, New Object() {New OTUtility2008.CIni(sPath, "INI")})
        Dim colPlots As New CPlotTemplateCollectionCore
        oLoaded.GetPlots(colPlots)

        ' After the stop plot (stops shown) and the trade-plan plot that every template holds.
        Assert.Equal({enuPlotType.Stop, enuPlotType.TradePlan, enuPlotType.Indicator}, Enumerable.Range(0, colPlots.Count).Select(Function(i) colPlots.Item(i).Type).ToArray())
        Assert.Equal(enuPCDChartZone.enuChartZonePlot1, colPlots.Item(2).PlotArea)
        Assert.IsType(Of OTIndi2008.CChandeMomentum)(colPlots.Item(2).Plottable)
        Assert.Equal(5.0F, colPlots.Item(2).Plottable.ParameterValue(0))
        Assert.Equal(&HFF, colPlots.Item(2).Plottable.LineColor(0))
    End Sub

    <Fact>
    Public Sub ClonedTemplateHasItsOwnCopyOfThePlottable()
        Dim oTemplate As CChartTemplate = TemplateWithIndicator()
        Dim colOriginal As New CPlotTemplateCollectionCore, colClone As New CPlotTemplateCollectionCore
        oTemplate.GetPlots(colOriginal)
        oTemplate.Clone().GetPlots(colClone)
        ' (beside the clone's stop plot, as it shows stops)
        Dim oIndicator As OTUtility2008.CPlotTemplate = Enumerable.Range(0, colClone.Count).Select(Function(i) colClone.Item(i)).Single(Function(o) o.Type = enuPlotType.Indicator)

        Assert.NotSame(colOriginal.Item(0).Plottable, oIndicator.Plottable)
        Assert.Equal(5.0F, oIndicator.Plottable.ParameterValue(0))
        oIndicator.Plottable.ParameterValue(0) = 9
        Assert.Equal(5.0F, colOriginal.Item(0).Plottable.ParameterValue(0))
    End Sub

    <Fact>
    Public Sub ColorChartRuleIsReportedSavedWithTheTemplateAndGivenAsAScript()
        Dim oTemplate As New CChartTemplate
        Dim nAdded As Integer = -1
        AddHandler oTemplate.ColorChartRuleAdded, Sub(oT As CChartTemplate, nPane As Integer, nArea As Integer, nRule As Integer) nAdded = nRule
        ' The chart's price zone is the colour chart's top pane, which every template has.
        oTemplate.ColorChart.AddColorChartRule(enuPCDChartZone.enuChartPrice, "Bar", "Close > Open", "", Drawing.Color.Blue, "CCTest")
        Assert.Equal(0, nAdded)
        Assert.True(oTemplate.Dirty)

        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "ChartTemplateTests" & Guid.NewGuid().ToString("N") & ".otd")
        oTemplate.SaveAs(sPath, "INI")
        Dim oLoaded As New CChartTemplate(New OTUtility2008.CIni(sPath, "INI"))
        GetType(CChartTemplate).GetMethod("Load", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oLoaded, New Object() {New OTUtility2008.CIni(sPath, "INI")})
        Dim oPane As CColorPane = oLoaded.ColorChart.Item(oLoaded.ColorChart.GetPaneIndex(enuPCDChartZone.ePCDChartTop))
        Dim oArea As CColorPaneArea = oPane.Item(oPane.GetAreaIndex("Bar"))
        Assert.Equal(1, oArea.NumCriteriaRules)
        Assert.Equal("Close > Open", oArea.Rule(0))
        Assert.Equal(Drawing.Color.Blue.ToArgb(), oArea.Color(0).ToArgb())

        ' The rule goes to the script compiler as a Boolean function of the template's colour-chart project, and is taken back.
        Dim sScript As String = frmColorChartRule.ScriptFolder(oTemplate.Name) & "\CCTest.txt"
        frmColorChartRule.SaveScripts(oLoaded.ColorChart, oTemplate.Name)
        Assert.Equal("Return Close > Open", IO.File.ReadAllText(sScript).Trim())
        frmColorChartRule.DeleteScripts(oLoaded.ColorChart, oTemplate.Name)
        Assert.False(IO.File.Exists(sScript))
    End Sub

End Class
