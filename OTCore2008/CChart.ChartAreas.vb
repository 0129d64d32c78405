Option Strict Off
Option Explicit On

''' <summary>
''' CChart's chart areas, the events its chart control (ctlChart) handles, and the point type of its line intersection.
''' </summary>
Partial Public Class CChart

    ''' <summary>
    ''' The areas of a chart (matScales and matPlotInfo are indexed by them). Area 0 is the whole chart. The
    ''' panes and strips a plot or graph can be put in run as the chart zones (enuPCDChartZone) of the same
    ''' number: price 1, its scale 2, volume 3, its scale 4, stops 5, the 16 indicator panes 17-32 (Plot1-16,
    ''' also named Full01-16) with their scale strips 33-48, the Fibonacci strips 49-51 and the chevrons 52.
    ''' The chart's own areas fill the numbers between (the window buttons before the title row they sit in,
    ''' since AreaFromPoint takes the lowest area under a point), the lock buttons from the leftmost (57) to
    ''' the scale lock (59), and enuChartAreaZMin, the last, is the whole chart in pixels ("no area").
    ''' </summary>
    Public Enum enuChartArea
        enuChartAreaPrice = 1
        enuChartAreaPriceScale = 2
        enuChartAreaVolume = 3
        enuChartAreaVolumeScale = 4
        enuChartAreaStops = 5
        enuChartAreaControlsClose = 6
        enuChartAreaControlsMaximize = 7
        enuChartAreaDates = 8
        enuChartAreaControlsMinimize = 9
        enuChartAreaControlsRestore = 10
        enuChartAreaTitlePure = 11
        enuChartAreaTitle = 12
        enuChartAreaSignals = 13
        enuChartAreaFullPlot = 14
        enuChartAreaFullPlotScale = 15
        enuChartAreaBidAsk = 16
        enuChartAreaPlot1 = 17
        enuChartAreaPlot2
        enuChartAreaPlot3
        enuChartAreaPlot4
        enuChartAreaPlot5
        enuChartAreaPlot6
        enuChartAreaPlot7
        enuChartAreaPlot8
        enuChartAreaPlot9
        enuChartAreaPlot10
        enuChartAreaPlot11
        enuChartAreaPlot12
        enuChartAreaPlot13
        enuChartAreaPlot14
        enuChartAreaPlot15
        enuChartAreaPlot16
        enuChartAreaFull01 = enuChartAreaPlot1
        enuChartAreaFull02 = enuChartAreaPlot2
        enuChartAreaFull03 = enuChartAreaPlot3
        enuChartAreaFull04 = enuChartAreaPlot4
        enuChartAreaFull05 = enuChartAreaPlot5
        enuChartAreaFull06 = enuChartAreaPlot6
        enuChartAreaFull07 = enuChartAreaPlot7
        enuChartAreaFull08 = enuChartAreaPlot8
        enuChartAreaFull09 = enuChartAreaPlot9
        enuChartAreaFull10 = enuChartAreaPlot10
        enuChartAreaFull11 = enuChartAreaPlot11
        enuChartAreaFull12 = enuChartAreaPlot12
        enuChartAreaFull13 = enuChartAreaPlot13
        enuChartAreaFull14 = enuChartAreaPlot14
        enuChartAreaFull15 = enuChartAreaPlot15
        enuChartAreaFull16 = enuChartAreaPlot16
        enuChartAreaFibST = 49
        enuChartAreaFibMT = 50
        enuChartAreaFibLT = 51
        enuChartAreaChevron = 52
        enuChartAreaTemplate = 53
        enuChartAreaLockSymbol = 55
        enuChartAreaLockSynchronization = 56
        enuChartAreaLockTimeFrame = 57
        enuChartAreaLockGroup = 58
        enuChartAreaLockAutoScale = 59
        enuChartAreaZMin = 60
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
