''' <summary>
''' Every value is explicit, from 0 to 18. enuGraphTypeOther is 0, the value an unset field holds.
''' </summary>
<System.Runtime.InteropServices.Guid("9D040A23-2508-4E22-8D29-A84DC407E792")>
Public Enum enuGraphType
    enuGraphTypeOther = 0
    enuGraphTypeText = 1
    enuGraphTypeLine = 2
    enuGraphTypeSegment = 3
    enuGraphTypeRay = 4
    enuGraphTypeSupport = 5
    enuGraphTypeSystem = 6
    enuGraphTypeEights = 7
    enuGraphTypeAlert = 8
    enuGraphTypeSignalsArray = 9
    enuGraphTypeSignal = 10
    enuGraphTypeZigZag = 11
    enuGraphTypeFibonacciRetracement = 12
    enuGraphTypeRewardRisk = 13
    enuGraphTypePatternAssistant = 14
    enuGraphTypeChart = 15
    enuGraphTypeEquityCurve = 16
    enuGraphTypeFulcrum = 17
    enuGraphTypeStrategyFinderCurve = 18
End Enum
