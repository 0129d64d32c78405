<System.Runtime.InteropServices.Guid("B95C6125-68F1-45e0-9AE4-65783A09B86A")>
Public Enum enuSymbolTestPriority
    ''' <summary>
    ''' Values run 0 to 9 in listed order. enuPriorityChart is 0 and enuPriorityBulk is 9.
    ''' </summary>
    enuPriorityChart = 0
    enuPriorityManualTest
    enuPriorityTrain
    enuPriorityBulkChartPendingSignal
    enuPriorityBulkChartOpenTrade
    enuPriorityBulkPendingSignal
    enuPriorityBulkOpenTrade
    enuPriorityBulkChartNoPendingSignal
    enuPriorityBulkNewSignal
    enuPriorityBulk
    ' Further names that callers use (added for the callers; see albetix notes).
    ANALYZING = 10
    Closed = 11
    Immediate = enuPriorityChart
    UserCommand = enuPriorityManualTest
    enuNormalPriority = enuPriorityChart
End Enum
