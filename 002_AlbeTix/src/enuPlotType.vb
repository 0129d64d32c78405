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
    DrawPatterns = 13
    DrawStops = 14
    DrawTradePlan = 15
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
    enuPlotStop = 23
    enuPlotStops = enuPlotTypeStops
    enuPlotStrategy = 25
    enuPlotSystem = enuPlotTypeSystem
    enuPlotTradePlan = 27
    enuPlotTrades = 28
    enuPlotTypeAccount = 29
    enuPlotTypeCustom = 30
    enuPlotTypeFeedback = 31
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
    ptIndicator = 44
    ptSystem = 45
    IndicatorOpenPosType = enuPlotTypeIndicator
    StopPlotType = enuPlotTypeStops
    SystemPlotType = enuPlotTypeSystem
    PatternPlotType = enuPlotTypePatterns
    MeasurePlotType = enuPlotTypeMeasurement
End Enum
