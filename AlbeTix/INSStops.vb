' Declares the contract for a stop or exit rule: a nested exit-result structure, an enum for how
' the entry price is taken, and members to calculate, plot and configure the stop. CalculateExit
' takes the trade direction, the data and indicator objects, the entry record and the entry value.
' It returns its result through the ByRef TypeExitInfo and the two advisor arrays. CalculateParam
' returns a single level through its ByRef fStopLevel.
Option Strict On
Option Explicit On

''' <summary>
''' The fixed Guid gives the interface a stable COM identity, so changing it breaks COM clients
''' already built against it.
''' </summary>
<Runtime.InteropServices.Guid("D44C85AF-4FC3-48A9-81BE-7D4D9F9FAD40")> _
Public Interface INSStops
	<Runtime.InteropServices.Guid("39CAD679-EE45-4325-907E-DCF165733CA6")> _
	Structure TypeExitInfo
		Dim nExitBar As Integer
		Dim nSigExit As enuStops
		Dim fCurrentLossLevel As Single
		Dim fNextLossLevel As Single
		Dim fCurrentProfitLevel As Single
		Dim fNextProfitLevel As Single
		Dim fThreshold As Single
		Dim bActive As Boolean
		Dim nActiveBar As Integer
	End Structure
	<Runtime.InteropServices.Guid("BE3E1DC9-734F-4865-9A82-CE4D16045F8F")> _
	Enum enuEntryCalcOptions
		enuHighLow = 0
		enuClose = 1
		enuEntry = 2
		enuOpen = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    DefinedByClient = 4
    TP_ENTRYCALC_CLOSE = enuClose
    TP_ENTRYCALC_ENTRY = enuEntry
    TP_ENTRYCALC_HIGHLOW = enuHighLow
    TP_ENTRYCALC_NEXTOPEN = enuOpen
    enHighLow = enuHighLow
    enClose = enuClose
    enEntry = enuEntry
    enOpen = enuOpen
	End Enum
	ReadOnly Property StopLossType() As Boolean
	''' <summary>
	''' The advisor arrays and tExitInfo are passed ByRef, so the callee can fill or reallocate them
	''' and the caller sees the change.
	''' </summary>
	Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short, ByRef tExitInfo As TypeExitInfo)
	Sub Plot(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short)
	Property UseClosePrice() As Boolean
	Property Unit() As enuPriceUnit
	Property EntryCalcOption() As enuEntryCalcOptions
	Property Term() As enuTerm
	ReadOnly Property TermUsed() As Boolean
	ReadOnly Property CalcOptionUsed() As Boolean
	''' <summary>
	''' Unlike the other parameters, fStopLevel is ByRef and carries the computed level back to the
	''' caller.
	''' </summary>
	Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
	ReadOnly Property PriceBased() As Boolean
	ReadOnly Property ActiveOptionUsed() As Boolean
	Property Active() As Boolean
End Interface
