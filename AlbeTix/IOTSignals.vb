' Declares two COM interfaces for a list of signals. Signals are added per record number,
' optionally with a plot value and chart zone, cleared by Reset, and walked as trades by
' GetNextTradeEx. IOTSignalsEx repeats all five IOTSignals members without inheriting it, and adds
' a count plus four read-only arrays.
Imports System.Runtime.InteropServices

<Guid("5BA1D732-5823-4FF5-8F04-7732360A35A2")> Public Interface IOTSignals
   ReadOnly Property LastSignal() As enuSignals
   Sub AddSignal(ByVal nSignal As enuSignals, ByVal lRec As Integer)
   Sub AddSignalToPlot(ByVal nSignal As enuSignals, ByVal lRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone)
   Sub Reset()
   ''' <summary>
   ''' Starting at lStartRec, results come back through six ByRef outputs: entry and exit records,
   ''' next entry, last exit, entry value and direction. A Boolean is returned as well.
   ''' </summary>
   Function GetNextTradeEx(ByVal lStartRec As Integer, ByRef lEntryRec As Integer, ByRef lExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
End Interface
''' <summary>
''' This interface does not inherit IOTSignals, so an object serves as both only if it implements
''' each one.
''' </summary>
<Guid("74A15512-34A7-42AC-9F92-4967A2806292")> Public Interface IOTSignalsEx
   Sub AddSignal(ByVal nSignal As enuSignals, ByVal lRec As Integer)
   Sub AddSignalToPlot(ByVal nSignal As enuSignals, ByVal lRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone)
   Sub Reset()
   ReadOnly Property LastSignal() As enuSignals
   Function GetNextTradeEx(ByVal lStartRec As Integer, ByRef lEntryRec As Integer, ByRef lExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
   ''' <summary>
   ''' The count is a Short (at most 32767), while record numbers are Integer.
   ''' </summary>
   ReadOnly Property NumberOfSignals() As Short
   ''' <summary>
   ''' By type, the four arrays match AddSignalToPlot's arguments: signal, record, plot value and
   ''' zone.
   ''' </summary>
   ReadOnly Property ArrSignals() As enuSignals()
   ReadOnly Property ArrRecordNumbers() As Integer()
   ReadOnly Property ArrPlotAtValues() As Single()
   ReadOnly Property ArrZone() As enuPCDChartZone()
End Interface
