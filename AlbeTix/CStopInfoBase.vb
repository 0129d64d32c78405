Option Strict Off
Option Explicit On

''' <summary>
''' Base of the INSStopInfo implementations: each member implements INSStopInfo and is supplied by the subclass.
''' </summary>
Public MustInherit Class CStopInfoBase
	Implements INSStopInfo

	''' <summary>
	''' AddStop accepts any INSPlottable, not only a stop type. How it is stored, and what number it
	''' returns, is left to the subclass.
	''' </summary>
	Public MustOverride Function AddStop(ByVal oStop As INSPlottable) As Integer Implements INSStopInfo.AddStop
	Public MustOverride ReadOnly Property NumStops() As Integer Implements INSStopInfo.NumStops
	''' <summary>
	''' The per-stop reads take a stop number nStop, and ParamValue also takes a parameter number
	''' within that stop. The subclass decides how both are numbered.
	''' </summary>
	Public MustOverride ReadOnly Property UsesClose(ByVal nStop As Integer) As Boolean Implements INSStopInfo.UsesClose
	Public MustOverride ReadOnly Property EntryCalcOption(ByVal nStop As Integer) As INSStops.enuEntryCalcOptions Implements INSStopInfo.EntryCalcOption
	Public MustOverride ReadOnly Property Unit(ByVal nStop As Integer) As enuPriceUnit Implements INSStopInfo.Unit
	Public MustOverride ReadOnly Property NumParams(ByVal nStop As Integer) As Integer Implements INSStopInfo.NumParams
	Public MustOverride ReadOnly Property ParamValue(ByVal nStop As Integer, ByVal nParam As Integer) As Single Implements INSStopInfo.ParamValue

End Class
