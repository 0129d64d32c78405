Option Strict On
Option Explicit On

''' <summary>
''' Exposes a vote line's signals, orders and statistics, each looked up by a periodicity and
''' compression pair. Results come back through ByRef arrays or structures, which the callee may
''' resize or replace.
''' </summary>
<Runtime.InteropServices.Guid("1D813132-EA29-49F9-9677-E51930C254A0")> _
Public Interface INSVoteLine

	Function NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	''' <summary>
	''' The four ByRef arrays are parallel outputs that the callee may resize before filling.
	''' </summary>
	Function VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
	Function NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	''' <summary>
	''' Because atOrders is ByRef, the callee can resize or replace the caller's array.
	''' </summary>
	Function GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef atOrders() As COrderStrategy) As Integer
	''' <summary>
	''' This is a Sub, so statistics return only through the ByRef tStats.
	''' </summary>
	Sub VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tStats As TSTATS)
End Interface
