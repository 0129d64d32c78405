' Keeps one symbol's pattern-analysis outcome together with per-pattern bookkeeping of when each
' pattern was last run. The constructor fixes the symbol's identity and bar settings, stores the
' result array and creates an empty statistics table. SaveAnalysisStats, GetStatInfo and
' DeleteStat all use the same pattern-name key into that table, so a name saved by one is found or
' removed by the others.
Option Strict On
Option Explicit On 

Imports AlbeTix.CPatternBase

Friend Class CPatternResult

    Private mnSymbolIndex As Integer                                ' symbol index of analysis
    Private msSymbol As String                                      ' symbol analyzed
    Private msCountry As String                                     ' symbol country
    Private msExchange As String                                    ' symbol exchange
    Private mnSymbolType As AlbeTix.enuSymbolType                ' symbol type
    Private mnPeriodicity As AlbeTix.enuPeriodicity              ' type of bars analyzed
    Private mnCompression As Short                                  ' compression of bars analyzed
    ''' <summary>
    ''' The array reference is stored as given, not copied, so the caller and this object share and
    ''' see each other's element changes.
    ''' </summary>
    Private matResults() As AlbeTix.CPatternBase.TypePatternResult    ' result of the pattern analysis
    ''' <summary>
    ''' Maps a pattern name to its CPatternStatistic, and holds at most one entry per name because
    ''' SaveAnalysisStats updates an existing entry instead of adding another.
    ''' </summary>
    Private mcolStats As Hashtable                                  ' collection of pattern statistics

    Public Sub New(ByVal nSymbolIndex As Integer, _
                   ByVal sSymbol As String, _
                   ByVal sCountry As String, _
                   ByVal sExchange As String, _
                   ByVal nSymbolType As AlbeTix.enuSymbolType, _
                   ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
                   ByVal nCompression As Short, _
                   ByVal atResults() As AlbeTix.CPatternBase.TypePatternResult, _
                   ByVal nNumPatterns As Integer)

        mnSymbolIndex = nSymbolIndex
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        ' nNumPatterns only sizes the table initially; it grows past that as names are added, and
        ' a negative value throws.
        mcolStats = New Hashtable(nNumPatterns)
        matResults = atResults

    End Sub

    Public ReadOnly Property SymbolIndex() As Integer
        Get
            Return mnSymbolIndex
        End Get
    End Property

    Public ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property

    Public ReadOnly Property Country() As String
        Get
            Return msCountry
        End Get

    End Property

    Public ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get

    End Property

    Public ReadOnly Property SymbolType() As AlbeTix.enuSymbolType
        Get
            Return mnSymbolType
        End Get
    End Property

    Public ReadOnly Property Periodicity() As AlbeTix.enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
    End Property

    Public ReadOnly Property Compression() As Short
        Get
            Return mnCompression
        End Get
    End Property

    Public Property Results() As AlbeTix.CPatternBase.TypePatternResult()
        Get
            Return matResults
        End Get
        Set(ByVal atResults() As AlbeTix.CPatternBase.TypePatternResult)
            matResults = atResults
        End Set
    End Property

    Public ReadOnly Property Statistics() As ICollection
        Get
            ' Values is a live view of the table, so a save of a new name or a delete during
            ' enumeration invalidates the enumerator.
            Return mcolStats.Values
        End Get
    End Property

    Public Sub SaveAnalysisStats(ByVal sPatternName As String, ByVal dLastBarDate As Date, ByVal dAnalysisDate As Date)

        ' The Hashtable indexer returns Nothing for an unknown name rather than throwing; a
        ' Nothing name throws.
        Dim lStat As CPatternStatistic = CType(mcolStats(sPatternName), CPatternStatistic)

        ' A first save for "A" adds a new statistic; a second save for "A" overwrites both dates
        ' on that same object.
        If lStat Is Nothing Then
            mcolStats.Add(sPatternName, New CPatternStatistic(sPatternName, dLastBarDate, dAnalysisDate))
        Else
            lStat.LastBarDate = dLastBarDate
            lStat.LastAnalyzed = dAnalysisDate
        End If
    End Sub

    Public Sub DeleteStat(ByVal sPatternName As String)
        ' Removing a name that is not present does nothing.
        mcolStats.Remove(sPatternName)
    End Sub

    Public Function GetStatInfo(ByVal sPatternName As String, _
                                ByRef dLastBarDate As Date, _
                                ByRef dLastAnalyzed As Date) As Boolean

        Dim lStat As CPatternStatistic = CType(mcolStats(sPatternName), CPatternStatistic)

        ' A missing entry yields False with both dates set to Date.MinValue, so callers should
        ' test the return value before trusting the dates.
        If lStat Is Nothing Then
            dLastBarDate = Date.MinValue
            dLastAnalyzed = Date.MinValue
            Return False
        Else
            dLastBarDate = lStat.LastBarDate
            dLastAnalyzed = lStat.LastAnalyzed
            Return True
        End If
    End Function


End Class
