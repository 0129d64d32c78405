Option Strict Off
Option Explicit On

''' <summary>
''' Base of the stops: a plottable that also works out exit levels (INSStops), supplied by the subclass.
''' </summary>
Public MustInherit Class CStopBase
	Inherits CPlottableBase
	Implements INSStops

	Public MustOverride ReadOnly Property StopLossType() As Boolean Implements INSStops.StopLossType
	Public MustOverride Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo) Implements INSStops.CalculateExit
	Public MustOverride Sub Plot(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short) Implements INSStops.Plot
	Public MustOverride Property UseClosePrice() As Boolean Implements INSStops.UseClosePrice
	Public MustOverride Property Unit() As enuPriceUnit Implements INSStops.Unit
	Public MustOverride Property EntryCalcOption() As INSStops.enuEntryCalcOptions Implements INSStops.EntryCalcOption
	Public MustOverride Property Term() As enuTerm Implements INSStops.Term
	Public MustOverride ReadOnly Property TermUsed() As Boolean Implements INSStops.TermUsed
	Public MustOverride ReadOnly Property CalcOptionUsed() As Boolean Implements INSStops.CalcOptionUsed
	Public MustOverride Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean) Implements INSStops.CalculateParam
	Public MustOverride ReadOnly Property PriceBased() As Boolean Implements INSStops.PriceBased
	Public MustOverride ReadOnly Property ActiveOptionUsed() As Boolean Implements INSStops.ActiveOptionUsed
	Public MustOverride Property Active() As Boolean Implements INSStops.Active

	''' <summary>
	''' False while the stop's script has not compiled.
	''' </summary>
	Public MustOverride ReadOnly Property Compiled() As Boolean
	Public MustOverride ReadOnly Property HasThreshold() As Boolean
	Public MustOverride Sub CalculateThreshold(ByVal fEntryValue As Single, ByRef fThreshold As Single, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
	Public MustOverride ReadOnly Property ParamAdjustable(ByVal nIndex As Integer) As Boolean
	''' <summary>
	''' The parameter values themselves, so callers can fill them in one copy.
	''' </summary>
	Public MustOverride ReadOnly Property ArrParameterValue() As Single()

	''' <summary>
	''' fLevel rounded to the nearest multiple of dTickSize (unchanged when the tick size is 0).
	''' </summary>
	Public Shared Function RoundLevel(ByVal fLevel As Single, ByVal dTickSize As Double) As Single
		If dTickSize <= 0 Then Return fLevel
		Return CSng(Math.Round(fLevel / dTickSize) * dTickSize)
	End Function
End Class
