' Declares a container of signals for one symbol, with each kind of data kept separately per
' periodicity and compression pair. It holds a voted line (signals, records, long and short
' scores, sources), a list of named track lines, long and short Boolean filters, an order strategy
' and statistics. Functions that return data take ByRef arrays and return the entry count. Range
' variants address a start record and record count instead of the whole line. Containers nest:
' children are reached by index or by unique id. The Convert members move tracks, filters or the
' vote line from one data object to another.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("C66DA867-B967-4983-A98D-CC40394D5B51")> _
Public Interface INSVotingSignals

	'Child Accessors
	ReadOnly Property Symbol() As String
	ReadOnly Property Country() As String
	ReadOnly Property Exchange() As String
	ReadOnly Property SymbolType() As enuSymbolType
	''' <summary>
	''' VotedPassed is read and write, unlike the identity properties above it.
	''' </summary>
	Property VotedPassed() As Boolean
	'Vote Line
	Function NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	'Dimension RedDim arrays
	Function VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
	''' <summary>
	''' Unlike VotedSignals this takes no record array; the span is set by lStartRec and lNumRec.
	''' </summary>
	Function VotedSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
	''' <summary>
	''' The sources come back as strings in the ByRef asSource array, with their count as the
	''' result.
	''' </summary>
	Function VotedSignalsSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef asSource() As String) As Integer
	'Set the Vote line
	Sub SetVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short)
	'Supports the extension of a current vote line for the specified range
	Sub SetVoteLineRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short)
	''' <summary>
	''' lNumSignals is the count of entries in asSource to store for the pair.
	''' </summary>
	Sub SetVoteLineSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumSignals As Integer, ByRef asSource() As String)

	'Track Lines
	Sub AddSystem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal lColor As Integer, ByVal lNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer)
	'Used in cagg systems
	Sub AddSystemRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal lColor As Integer, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anSig() As Integer)
	''' <summary>
	''' The count is per periodicity and compression pair, and it bounds the nIndex that
	''' TrackSignals and TrackSignalsRange accept.
	''' </summary>
	Function NumTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	''' <summary>
	''' nIndex selects one track. Its name, passed and forced flags, its own periodicity and
	''' compression, its arrays and its color all come back ByRef, and the result is the signal
	''' count.
	''' </summary>
	Function TrackSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef lColor As Integer) As Integer
	''' <summary>
	''' This has the same outputs as TrackSignals, but it returns signals only for lStartRec through
	''' lNumRec records and takes no record array.
	''' </summary>
	Function TrackSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef lColor As Integer) As Integer
	''' <summary>
	''' Takes both the system name and an index along with the passed and forced flags.
	''' </summary>
	Sub UpdateTrackIndex(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal nIndex As Integer, ByVal bPassed As Boolean, ByVal bForced As Boolean)
	''' <summary>
	''' Clears tracks only for the given pair; other pairs keep theirs.
	''' </summary>
	Sub ClearTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

	'Filter Settings
	Sub SetVotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
	''' <summary>
	''' The long and short arrays come back ByRef, and the result is their length.
	''' </summary>
	Function VotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer
	''' <summary>
	''' Each filter carries a full name and a short name plus lNumRec long and short flags.
	''' </summary>
	Sub AddFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal sShortName As String, ByVal lNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
	''' <summary>
	''' The count is per pair and bounds the nIndex that TrackFilter accepts.
	''' </summary>
	Function NumFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	''' <summary>
	''' Returns the filter's two names and its long and short arrays ByRef, with the count as the
	''' result.
	''' </summary>
	Function TrackFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sFilterName As String, ByRef sFilterShortName As String, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer
	''' <summary>
	''' Clears filters for the given pair only.
	''' </summary>
	Sub ClearFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

	'Order Strategy
	'Return the number of orders
	Function NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
	'Redim Preserve the array and fill it
	Function GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef atOrders() As COrderStrategy) As Integer
	'Called from the Voting Block to set the order strategy in one step
	Sub SetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lNumOrders As Integer, ByRef atOrders() As COrderStrategy)

	'Saves the orders in the database
	Sub SaveOrders(ByVal oDP As INSDP, ByVal sProfileName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tAnalyzeSettings As TypeAnalyzeSettings)

	'TSI Stats
	'Calculate the voted TSI stats
	Sub CalcVotedStatistics(ByVal oDP As INSDP, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal lBegBT As Integer, ByVal lLenBT As Integer, ByVal lBegFT As Integer, ByVal lLenFT As Integer, ByVal bAllStrategies As Boolean, ByRef tAnalyzeSettings As TypeAnalyzeSettings)
	''' <summary>
	''' This writes a TSTATS for the pair, whereas VotedStatistics reads one back into the ByRef
	''' tStats.
	''' </summary>
	Sub SetVotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tStats As TSTATS)
	''' <summary>
	''' lBegBT with lLenBT and lBegFT with lLenFT are two begin and length pairs, and nIndex picks
	''' the track.
	''' </summary>
	Sub CalcTrackStatistics(ByVal oDP As INSDP, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal lRec As Integer, ByVal lBegBT As Integer, ByVal lLenBT As Integer, ByVal lBegFT As Integer, ByVal lLenFT As Integer)
	''' <summary>
	''' Track statistics use TypeSysStats, while the voted line uses TSTATS.
	''' </summary>
	Sub SetTrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef tSysStats As TypeSysStats)
	Sub VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tStats As TSTATS)
	''' <summary>
	''' Looks up statistics by date instead of by record, and bAllStrategies is passed as in
	''' CalcVotedStatistics.
	''' </summary>
	Sub SignalStatistics(ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal bAllStrategies As Boolean, ByRef tStats As TSTATS)
	''' <summary>
	''' Reads the stored statistics for track nIndex into tStats.
	''' </summary>
	Sub TrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef tStats As TypeSysStats)
	'Between DPS conversions
	Sub ConvertTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP)
	''' <summary>
	''' Takes the same source and target data objects as ConvertTracks.
	''' </summary>
	Sub ConvertFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP)
	''' <summary>
	''' Beyond the two data objects, the vote-line conversion also takes the target symbol and the
	''' trade commissions.
	''' </summary>
	Sub ConvertVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP, ByVal oSymbolTo As INSSymbol, ByRef tCommissions As TypeTradeCommissions)

	''' <summary>
	''' UniqueId is the key that GetSignals and GetStrategySignals look up.
	''' </summary>
	ReadOnly Property UniqueId() As String
	''' <summary>
	''' HasVote, HasTracks and HasFilters are read-only Boolean queries about the container.
	''' </summary>
	ReadOnly Property HasVote() As Boolean
	ReadOnly Property HasTracks() As Boolean
	ReadOnly Property HasFilters() As Boolean

	''' <summary>
	''' The child count is writable, while ChildSignals is read-only and takes an index.
	''' </summary>
	Property NumChildSignals() As Integer
	''' <summary>
	''' nIndex selects one child container.
	''' </summary>
	ReadOnly Property ChildSignals(ByVal nIndex As Integer) As INSVotingSignals
	''' <summary>
	''' TickCount is read and write and keyed by periodicity and compression like the signal data.
	''' </summary>
	Property TickCount(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer

	''' <summary>
	''' Both lookups take a unique id and return a container.
	''' </summary>
	Function GetSignals(ByVal sUniqueId As String) As INSVotingSignals
	Function GetStrategySignals(ByVal sUniqueId As String) As INSVotingSignals
	''' <summary>
	''' The three flags choose independently whether tracks, the vote line and filters are copied to
	''' oSignals.
	''' </summary>
	Sub CopyTo(ByVal oSignals As INSVotingSignals, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilters As Boolean)

	''' <summary>
	''' These setters change the identity that the Symbol, Country, Exchange and SymbolType
	''' properties expose as read-only.
	''' </summary>
	Sub SetSymbol(ByVal sSymbol As String)
	Sub SetCountry(ByVal sCountry As String)
	Sub SetExchange(ByVal sExchange As String)
	Sub SetSymbolType(ByVal SymbolType As enuSymbolType)

End Interface
