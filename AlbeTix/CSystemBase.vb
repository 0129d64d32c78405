Option Strict Off
Option Explicit On

''' <summary>
''' Base of the trading systems: a plottable that makes signals (IOTSystem), supplied by the subclass.
''' </summary>
Public MustInherit Class CSystemBase
	Inherits CPlottableBase
	Implements IOTSystem

	Public MustOverride ReadOnly Property [Class]() As enuSystemClass Implements IOTSystem.Class
	Public MustOverride ReadOnly Property AdvisorText() As String Implements IOTSystem.AdvisorText
	Public MustOverride ReadOnly Property NumMeasurements() As Integer Implements IOTSystem.NumMeasurements
	Public MustOverride Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib) Implements IOTSystem.CreateSignals
	Public MustOverride Sub CreatePlot(ByVal oDP As INSDP, ByVal osignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot) Implements IOTSystem.CreatePlot
	Public MustOverride Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal nIndex As Integer, ByRef afMeasurement() As Single) Implements IOTSystem.CalculateSystemMeasurements

	''' <summary>
	''' The library the plug-in came from, set by the program when it loads it.
	''' </summary>
	Public Overridable Property Library() As CLibraryBase
	''' <summary>
	''' The menu the plug-in is listed under.
	''' </summary>
	Public MustOverride ReadOnly Property MenuCategory() As String
End Class
