Option Strict Off
Option Explicit On

''' <summary>
''' CChart's chart areas, the events its chart control (ctlChart) handles, and the point type of its line intersection.
''' </summary>
Partial Public Class CChart

    ''' <summary>
    ''' The areas of a chart, in the order the code loops over them (enuChartAreaPrice To enuChartAreaZMin): price and
    ''' volume panes with their scales, the 16 indicator panes (Plot1-16) and the 16 full panes (Full01-16), then the
    ''' fixed areas; enuChartAreaZMin stands for "no area".
    ''' </summary>
    Public Enum enuChartArea
        enuChartAreaPrice = 0
        enuChartAreaVolume = 1
        enuChartAreaPriceScale = 2
        enuChartAreaVolumeScale = 3
        enuChartAreaPlot1 = 4
        enuChartAreaPlot2 = 5
        enuChartAreaPlot3 = 6
        enuChartAreaPlot4 = 7
        enuChartAreaPlot5 = 8
        enuChartAreaPlot6 = 9
        enuChartAreaPlot7 = 10
        enuChartAreaPlot8 = 11
        enuChartAreaPlot9 = 12
        enuChartAreaPlot10 = 13
        enuChartAreaPlot11 = 14
        enuChartAreaPlot12 = 15
        enuChartAreaPlot13 = 16
        enuChartAreaPlot14 = 17
        enuChartAreaPlot15 = 18
        enuChartAreaPlot16 = 19
        enuChartAreaFull01 = 20
        enuChartAreaFull02 = 21
        enuChartAreaFull03 = 22
        enuChartAreaFull04 = 23
        enuChartAreaFull05 = 24
        enuChartAreaFull06 = 25
        enuChartAreaFull07 = 26
        enuChartAreaFull08 = 27
        enuChartAreaFull09 = 28
        enuChartAreaFull10 = 29
        enuChartAreaFull11 = 30
        enuChartAreaFull12 = 31
        enuChartAreaFull13 = 32
        enuChartAreaFull14 = 33
        enuChartAreaFull15 = 34
        enuChartAreaFull16 = 35
        enuChartAreaFullPlot = 36
        enuChartAreaFullPlotScale = 37
        enuChartAreaDates = 38
        enuChartAreaTitle = 39
        enuChartAreaTitlePure = 40
        enuChartAreaSignals = 41
        enuChartAreaStops = 42
        enuChartAreaChevron = 43
        enuChartAreaBidAsk = 44
        enuChartAreaFibST = 45
        enuChartAreaFibMT = 46
        enuChartAreaFibLT = 47
        enuChartAreaLockAutoScale = 48
        enuChartAreaLockGroup = 49
        enuChartAreaLockSymbol = 50
        enuChartAreaLockSynchronization = 51
        enuChartAreaLockTimeFrame = 52
        enuChartAreaControlsClose = 53
        enuChartAreaControlsMaximize = 54
        enuChartAreaControlsMinimize = 55
        enuChartAreaControlsRestore = 56
        enuChartAreaTemplate = 57
        enuChartAreaZMin = 58
        enuChartAreaOsc6 = enuChartAreaFull06
        nChartAreaClose = enuChartAreaControlsClose
        nChartAreaVolume = enuChartAreaVolume
    End Enum

    ''' <summary>A left click ended on the chart (the chart control then runs the drawing tool chosen).</summary>
    Public Event LeftClick()
    ''' <summary>A right click on an area of the chart: the menu for that area at (fX, fY).</summary>
    Public Event RightClick(ByVal nMenu As AlbeTix.INSChartMenuEvents.enuChartRightClick, ByVal fX As Single, ByVal fY As Single)
    ''' <summary>The chart's template (or its settings) changed.</summary>
    Public Event TemplateChanged()
    ''' <summary>One of the chart's window buttons (minimize, maximize, restore) was clicked.</summary>
    Public Event WindowStateChange(ByVal nWindowState As System.Windows.Forms.FormWindowState)
    ''' <summary>The chart's close button was clicked.</summary>
    Public Event CloseChart()
    ''' <summary>The user's scale adjustment was reset.</summary>
    Public Event ScaleAdjustReset()
    ''' <summary>Right-clicked items were deleted from the chart (its signal tree drops them too).</summary>
    Public Event DeletedRightClickedItems()

End Class

''' <summary>A point in the chart's user scale.</summary>
Friend Structure tPoint
    Dim fX As Single
    Dim fY As Single
End Structure
