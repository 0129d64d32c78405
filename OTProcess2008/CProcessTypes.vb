Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTPatternEngine2008

''' <summary>
''' One periodicity/compression of a CRTData: its data packet handle, load state and the ticks
''' buffered since the last bar update.
''' </summary>
Public Structure PCDef
    Public Periodicity As enuPeriodicity
    Public Compression As Short
    Public MinRecs As Integer
    Public DP As Integer
    Public oTradePeriodPC As INSTradePeriodPC
    Public DataLoadIsPending As Boolean
    Public InitialDataLoaded As Boolean
    Public DataOutdated As Boolean
    Public bDataRequested As Boolean
    Public bDataSavedUpToDate As Boolean
    Public dStartDate As Date
    Public dEndDate As Date
    Public dRequested As Date
    Public dLastSaved As Date
    Public lNumRecsRequested As Integer
    Public dLastTick As Date
    Public dLastTickNotified As Date
    Public dNextBar As Date
    Public dNextBarNotified As Date
    Public fLastUpdated As Single
    Public nTicks As Integer
    Public nMaxTicks As Integer
    Public alTimes() As Integer
    Public afPrices() As Single
    Public afVolume() As Single
End Structure

''' <summary>
''' One periodicity/compression of a CAnalyze: the last signals, their statistics and pattern info.
''' </summary>
Public Structure TypePCRecord
    Public nPeriodicity As enuPeriodicity
    Public nCompression As Short
    Public oSignals As CVotingSignalsBase
    Public lOffset As Integer
    Public nCurrentSignal As Integer
    Public nPreviousSignal As Integer
    Public stats As TSTATS
    Public colStats As SortedList(Of String, TSTATS)
    Public oPatternInfo As CPatternInfo
    Public dForwardTestStart As Date
    Public dForwardTestEnd As Date
End Structure
