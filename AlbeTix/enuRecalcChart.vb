<System.Runtime.InteropServices.Guid("D11B1640-D680-49E3-B6B7-CC1AA6017662")>
Public Enum enuRecalcChart
    ''' <summary>
    ''' Starts at 1, so the three modes are 1 to 3 and 0 matches no member.
    ''' </summary>
    enuRecalcChartSystemPlot = 1
    enuRecalcChartRefresh
    enuRecalcChartAll
    ' Further names that callers use (added for the callers; see albetix notes).
    OTRecalcDisplaySettings = enuRecalcChartRefresh
    OTRecalcSeries = enuRecalcChartSystemPlot
    enuRecalcAll = enuRecalcChartAll
    enuRecalcPlotOnly = enuRecalcChartSystemPlot
End Enum
