' Declares a trading system's contract. Each work method receives a data object, an IOTSignals
' list and an indicator library. CreateSignals fills signals over a record range, CreatePlot draws
' into an IOTSystemPlot, and CalculateSystemMeasurements writes values into a ByRef Single array.
Imports System.Runtime.InteropServices

<Guid("59E3172D-C282-4ACE-B02C-CE6C91395A59")> Public Interface IOTSystem
   ''' <summary>
   ''' Class is bracketed because it is a Visual Basic keyword.
   ''' </summary>
   ReadOnly Property [Class]() As enuSystemClass
   ReadOnly Property AdvisorText() As String
   ReadOnly Property NumMeasurements() As Integer
   Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib)
   Sub CreatePlot(ByVal oDP As INSDP, ByVal osignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot)
   ''' <summary>
   ''' afMeasurement is ByRef, so the callee can resize or replace the caller's array.
   ''' </summary>
   Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
End Interface
