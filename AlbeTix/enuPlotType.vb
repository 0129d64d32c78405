<System.Runtime.InteropServices.Guid("436CF65E-4961-40E8-985D-BE3180AD5447")>
Public Enum enuPlotType
    enuPlotTypeNone = 0
    enuPlotTypeSystem
    enuPlotTypeIndicator
    enuPlotTypeFilter
    enuPlotTypeStops
    enuPlotTypePatterns
    enuPlotTypeTradePlans
    enuPlotTypeMeasurement
    ''' <summary>
    ''' enuNumPlotTypes is 8, the count of the types above it. It only stays the count while it
    ''' remains last.
    ''' </summary>
    enuNumPlotTypes
    ' Further names that callers use (added for the callers; see albetix notes).
    Analyst = 9
    Bar = 10
    COMPARISON = 11
    Custom = 12
    DrawPatterns = enuPlotTypePatterns
    DrawStops = enuPlotTypeStops
    DrawTradePlan = enuPlotTypeTradePlans
    Indicator = enuPlotTypeIndicator
    Pattern = enuPlotTypePatterns
    Signal = 16
    [Stop] = enuPlotTypeStops
    System = enuPlotTypeSystem
    Telechart = 17
    TradePlan = enuPlotTypeTradePlans
    eOrderSignals = 18
    enuPlotIndicator = enuPlotTypeIndicator
    enuPlotPatterns = enuPlotTypePatterns
    enuPlotPrice = 21
    enuPlotSignal = 22
    enuPlotStop = enuPlotTypeStops
    enuPlotStops = enuPlotTypeStops
    enuPlotStrategy = 25
    enuPlotSystem = enuPlotTypeSystem
    enuPlotTradePlan = enuPlotTypeTradePlans
    ' The stops plot that the chart hands the strategy manager (CStrategyManager.Plot), which its strategies draw.
    enuPlotTrades = enuPlotTypeStops
    ' The chart's stops plot (CChart.DrawStops), whose stop levels PlotPlotObject has the strategy manager draw.
    enuPlotTypeAccount = enuPlotTypeStops
    enuPlotTypeCustom = 30
    ' The chart's trade-plan plot (CChart.DrawTradePlans), which PlotPlotObject hands to the broker manager to draw.
    enuPlotTypeFeedback = enuPlotTypeTradePlans
    enuPlotTypePattern = enuPlotTypePatterns
    enuPlotTypePrice = 32
    enuPlotTypeScale = 33
    enuPlotTypeStrategy = 34
    enuPlotTypeTrade = 35
    enuPlotTypeTransaction = 36
    enuPlotTypeVolume = 37
    enuPlotType_Invalid = 38
    enuPlotType_SubProgID = 39
    enuPlotVoting = 40
    nptDateVisibleLine = 41
    nptDefaultArea = 42
    nptRefreshEOD = 43
    ptIndicator = enuPlotTypeIndicator
    ptSystem = enuPlotTypeSystem
    IndicatorOpenPosType = enuPlotTypeIndicator
    StopPlotType = enuPlotTypeStops
    SystemPlotType = enuPlotTypeSystem
    PatternPlotType = enuPlotTypePatterns
    MeasurePlotType = enuPlotTypeMeasurement
    ' Names OTCore2008 uses.
    ptPrice = enuPlotTypePrice
    ptFilter = enuPlotTypeFilter
    ptStop = enuPlotTypeStops
    ptPattern = enuPlotTypePatterns
    ptTradePlan = enuPlotTypeTradePlans
    ptMeasurement = enuPlotTypeMeasurement
    ' The indicator plots drawn in a chart area (the options form adds them as ptIndicator).
    ptArea = enuPlotTypeIndicator
End Enum
