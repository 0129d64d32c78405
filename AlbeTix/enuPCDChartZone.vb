''' <summary>
''' Chart-zone identifiers in which the negative values are markers rather than zones, 1 to 5 are
''' the price, volume and stops zones, and 17 onward holds sixteen plot zones, then their sixteen
''' scale zones, then four Fibonacci and chevron zones.
''' </summary>
<System.Runtime.InteropServices.Guid("FC0D59CD-8C34-4480-9EF7-43A13021C4E6")>
Public Enum enuPCDChartZone
    enuChartZoneNone = -1 'indicates no chart zone specifically
    enuChartZoneSystemPlot = -2 'indicates that the Chart zone is implied by the actual Plot object
    enuChartZonePricePlot = 1
    enuChartZonePriceScale
    enuChartZoneVolumePlot
    enuChartZoneVolumeScale
    enuChartZoneStops
    ''' <summary>
    ''' A count (16), not a zone; it is also the gap between each enuChartZonePlotN and its
    ''' enuChartZonePlotScaleN, for example Plot3 is 19 and PlotScale3 is 35.
    ''' </summary>
    enuNumPlotAreas = 16
    ''' <summary>
    ''' The explicit 17 restarts the sequence, so 6 to 15 belong to no zone.
    ''' </summary>
    enuChartZonePlot1 = 17
    enuChartZonePlot2
    enuChartZonePlot3
    enuChartZonePlot4
    enuChartZonePlot5
    enuChartZonePlot6
    enuChartZonePlot7
    enuChartZonePlot8
    enuChartZonePlot9
    enuChartZonePlot10
    enuChartZonePlot11
    enuChartZonePlot12
    enuChartZonePlot13
    enuChartZonePlot14
    enuChartZonePlot15
    enuChartZonePlot16
    enuChartZonePlotScale1
    enuChartZonePlotScale2
    enuChartZonePlotScale3
    enuChartZonePlotScale4
    enuChartZonePlotScale5
    enuChartZonePlotScale6
    enuChartZonePlotScale7
    enuChartZonePlotScale8
    enuChartZonePlotScale9
    enuChartZonePlotScale10
    enuChartZonePlotScale11
    enuChartZonePlotScale12
    enuChartZonePlotScale13
    enuChartZonePlotScale14
    enuChartZonePlotScale15
    enuChartZonePlotScale16
    ''' <summary>
    ''' The Fibonacci and chevron zones follow the scale zones at 49 to 52.
    ''' </summary>
    enuChartZoneFibST
    enuChartZoneFibMT
    enuChartZoneFibLT
    enuChartZoneChevron
    ' Further names that callers use (added for the callers; see albetix notes).
    AutoSelectZone = 53
    ChartZone = 54
    ChartZone1 = enuChartZonePricePlot
    Null = enuChartZoneNone
    PatternStops = enuChartZoneStops
    Price = enuChartZonePricePlot
    ePCDChartBottom = 59
    ePCDChartTop = 60
    enuChartPrice = enuChartZonePricePlot
    enuChartVolume = enuChartZoneVolumePlot
    enuChartZone_CandleStick = enuChartZonePricePlot
    enuChartZone_ORS_PPS = enuChartZonePlot1
    enuChartZone_PlusDI_MinusDI = enuChartZonePlot16
    enuChartZone_Unknown = enuChartZoneNone
    enuChartZone_Volume = enuChartZoneVolumePlot
    enuMainChart = enuChartZonePricePlot
    enuPCDCharZoneMinPricePixels = 69
    enuPCDChartPrice = enuChartZonePricePlot
    enuPCDChartSystem = enuChartZonePlot1
    ''' <summary>
    ''' enuPCDChartSystem and enuPCDChartSystemEnd alias Plot1 (17) and Plot16 (32), so together
    ''' they bound the plot-zone range.
    ''' </summary>
    enuPCDChartSystemEnd = enuChartZonePlot16
    enuPCDChartZoneChevronArea = 73
    enuPCDChartZoneDeHilite = 74
    enuPCDChartZoneFullPlotPriceScale = 75
    enuPCDChartZoneMaxChevronScalePixels = 76
    enuPCDChartZoneMinVolumeaPixels = 77
    enuPCDChartZonePrice = enuChartZonePricePlot
    enuPCDChartZonePriceScale = enuChartZonePriceScale
    enuPCDChartZoneTitle = 80
    enuPCDChartZoneTitlePure = 81
    enuPCDChartZoneVolume = enuChartZoneVolumePlot
    enuPCDChartZoneVolumeScale = enuChartZoneVolumeScale
    enuPCDP8 = 84
    enuPCDZoneOsc1 = enuChartZonePlot1
    enuPCDZoneOsc6 = enuChartZonePlot6
End Enum
