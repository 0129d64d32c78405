Option Strict Off
Option Explicit On

''' <summary>
''' Base of the indicators: a plottable that draws an indicator (INSIndicator), supplied by the subclass.
''' </summary>
Public MustInherit Class CIndicatorBase
	Inherits CPlottableBase
	Implements INSIndicator

	Public MustOverride ReadOnly Property IndicatorType() As enuIndicatorType Implements INSIndicator.IndicatorType
	Public MustOverride Sub Plot(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByVal oSignals As INSVoteLine) Implements INSIndicator.Plot
	Public MustOverride Function GetEntryFilterData(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByRef afLongIndicator As Single(), ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean Implements INSIndicator.GetEntryFilterData

	''' <summary>
	''' The library the plug-in came from, set by the program when it loads it.
	''' </summary>
	Public Overridable Property Library() As CLibraryBase
	''' <summary>
	''' The menu the plug-in is listed under.
	''' </summary>
	Public MustOverride ReadOnly Property MenuCategory() As String
End Class
