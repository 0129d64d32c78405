Option Strict Off
Option Explicit On

''' <summary>
''' Base of the vote lines (CVotingSignalsBase and OTVotingEngine2008.CVotingSignals): the symbol, the
''' voted signals, orders and statistics per periodicity and compression.
''' </summary>
Public MustInherit Class CVoteLineBase
	Implements INSVoteLine

	Public MustOverride Function NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVoteLine.NumVotedSignals
	Public MustOverride Function VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer Implements INSVoteLine.VotedSignals
	Public MustOverride Function NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVoteLine.NumOrders
	Public MustOverride Function GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef atOrders() As COrderStrategy) As Integer Implements INSVoteLine.GetOrders
	Public MustOverride Sub VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tStats As TSTATS) Implements INSVoteLine.VotedStatistics

	Public MustOverride ReadOnly Property Symbol() As String
	Public MustOverride ReadOnly Property Country() As String
	Public MustOverride ReadOnly Property Exchange() As String
	Public MustOverride ReadOnly Property SymbolType() As enuSymbolType
	''' <summary>
	''' Ticks counted into the vote line of one periodicity and compression.
	''' </summary>
	Public MustOverride Property TickCount(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	''' <summary>
	''' When the signals were last worked out; -1 marks signals never worked out.
	''' </summary>
	Public Overridable Property TimeStamp() As Integer
End Class
