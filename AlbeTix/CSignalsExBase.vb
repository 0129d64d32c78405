' Extends the signal base with IOTSignalsEx, adding a signal count and read-only arrays of
' signals, record numbers, plot values and zones, all MustOverride. The interface members that
' share names with base members are implemented by private forwarders that call the base
' MustOverride members. As a result, one subclass override serves both IOTSignals and IOTSignalsEx
' callers.
Option Strict On
Option Explicit On

Partial Public MustInherit Class CSignalsExBase
	Inherits CSignalsBase
	Implements IOTSignalsEx
	
	Public MustOverride ReadOnly Property NumberOfSignals() As Short Implements IOTSignalsEx.NumberOfSignals
	
	Public MustOverride ReadOnly Property ArrPlotAtValues() As Single() Implements IOTSignalsEx.ArrPlotAtValues
	
	Public MustOverride ReadOnly Property ArrRecordNumbers() As Integer() Implements IOTSignalsEx.ArrRecordNumbers
	
	Public MustOverride ReadOnly Property ArrSignals() As enuSignals() Implements IOTSignalsEx.ArrSignals
	
	Public MustOverride ReadOnly Property ArrZone() As enuPCDChartZone() Implements IOTSignalsEx.ArrZone
	
	''' <summary>
	''' Always calls the two-argument overload, so the three-argument AddSignal is never reached
	''' through IOTSignalsEx.
	''' </summary>
	Private Sub IOTSignalsEx_AddSignal(ByVal nSignal As enuSignals, ByVal nRec As Integer) Implements IOTSignalsEx.AddSignal
		AddSignal(nSignal, nRec)
	End Sub
	
	Private Sub IOTSignalsEx_AddSignalToPlot(ByVal nSignal As enuSignals, ByVal nRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone) Implements IOTSignalsEx.AddSignalToPlot
		AddSignalToPlot(nSignal, nRec, fPlotAtValue, nZone)
	End Sub
	
	''' <summary>
	''' Passes every ByRef argument straight through, so values the subclass override writes reach
	''' the IOTSignalsEx caller.
	''' </summary>
	Private Function IOTSignalsEx_GetNextTradeEx(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean Implements IOTSignalsEx.GetNextTradeEx
		IOTSignalsEx_GetNextTradeEx = GetNextTradeEx(nStartRec, nEntryRec, nExitRec, nNextEntryRec, nLastExitRec, fEntryValue, bLong)
	End Function
	
	Private ReadOnly Property IOTSignalsEx_LastSignal() As enuSignals Implements IOTSignalsEx.LastSignal
		Get
			IOTSignalsEx_LastSignal = LastSignal
		End Get
	End Property
	
	Private Sub IOTSignalsEx_Reset() Implements IOTSignalsEx.Reset
		Reset()
	End Sub
End Class
