Option Strict On
Option Explicit On

''' <summary>
''' Interface to communicate with an Analysis
''' </summary>
<Runtime.InteropServices.Guid("C5D001B8-03D4-41EB-884C-D65E3FA0BF32")> _
Public Interface IOTAnalyzeNotify
	''' <summary>
	''' The values are explicit. NotifyChange qualifies the type as
	''' IOTAnalyzeNotify.enuAnalysisChangedType because the enum is nested.
	''' </summary>
	<Runtime.InteropServices.Guid("5AD51456-0959-49F9-A6E3-97D78FDC06AE")> _
	Enum enuAnalysisChangedType
		enuAnalysis_SeizePtrUsage = 0
		enuAnalysis_PtrChanged = 1
		enuAnalysis_StatusChanged = 2
    ' Further names that callers use (added for the callers; see albetix notes).
    eAll = 3
    eBacktestOutOfDate = 4
    enuClear = eAll
    enuComplete = 6
    enuResolution = 7
	End Enum
	Sub NotifyVote(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
	Sub NotifyChange(ByVal oAnalysis As IAnalyze, ByVal nMessage As IOTAnalyzeNotify.enuAnalysisChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
	ReadOnly Property Name() As String
End Interface
