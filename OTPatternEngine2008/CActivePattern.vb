Option Strict Off
Option Explicit On

''' <summary>
''' One pattern found on a symbol's bars: its name, power, the pivot records that form it, the
''' neckline whose break completes it, and the bar of that break. Selected is set when the user
''' picks the pattern on a chart.
''' </summary>
Public Class CActivePattern

    ''' <summary>
    ''' Holds one pattern occurrence as CPatternEngineLib.FindPatterns builds it, and
    ''' CPatternManager reads it to filter, plot and pick final patterns. The constructor sets every
    ''' field except mbSelected, and no other member changes them. StartRec and Key are derived from
    ''' the stored pivots, power and start date. Direction turns the break record into a current,
    ''' recent or distant class against a last record the caller gives.
    ''' </summary>
    Private msName As String
    Private msShortName As String
    Private mnPower As enuPatternPower
    Private mbLong As Boolean
    ''' <summary>
    ''' Stored and returned by PivotRecords as the same array, so a change made through it by a
    ''' caller shows here too. The engine passes the three pivot records in bar order.
    ''' </summary>
    Private manPivotRecs() As Integer
    Private mafPivotValues() As Single
    ''' <summary>
    ''' The engine sets this to the middle pivot value, the valley of a top or the peak of a bottom.
    ''' </summary>
    Private mfNeckline As Single
    ''' <summary>
    ''' Record of the first close beyond the neckline after the third pivot.
    ''' </summary>
    Private mnBreakRec As Integer
    Private mdStartDate As Date
    Private mdBreakDate As Date
    Private mbSelected As Boolean

    Public Sub New(ByVal sName As String, ByVal sShortName As String, ByVal nPower As enuPatternPower, ByVal bLong As Boolean, _
                   ByVal anPivotRecs() As Integer, ByVal afPivotValues() As Single, ByVal fNeckline As Single, _
                   ByVal nBreakRec As Integer, ByVal dStartDate As Date, ByVal dBreakDate As Date)
        msName = sName
        msShortName = sShortName
        mnPower = nPower
        mbLong = bLong
        manPivotRecs = anPivotRecs
        mafPivotValues = afPivotValues
        mfNeckline = fNeckline
        mnBreakRec = nBreakRec
        mdStartDate = dStartDate
        mdBreakDate = dBreakDate
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property ShortName() As String
        Get
            Return msShortName
        End Get
    End Property

    Public ReadOnly Property Power() As enuPatternPower
        Get
            Return mnPower
        End Get
    End Property

    Public ReadOnly Property IsLong() As Boolean
        Get
            Return mbLong
        End Get
    End Property

    Public ReadOnly Property PivotRecords() As Integer()
        Get
            Return manPivotRecs
        End Get
    End Property

    Public ReadOnly Property PivotValues() As Single()
        Get
            Return mafPivotValues
        End Get
    End Property

    Public ReadOnly Property Neckline() As Single
        Get
            Return mfNeckline
        End Get
    End Property

    Public ReadOnly Property StartRec() As Integer
        Get
            ' Reads the first pivot, so the pivot array must hold at least one element.
            Return manPivotRecs(0)
        End Get
    End Property

    Public ReadOnly Property BreakRec() As Integer
        Get
            Return mnBreakRec
        End Get
    End Property

    Public ReadOnly Property StartDate() As Date
        Get
            Return mdStartDate
        End Get
    End Property

    Public ReadOnly Property BreakDate() As Date
        Get
            Return mdBreakDate
        End Get
    End Property

    ''' <summary>Identifies the occurrence: short name, power and start date.</summary>
    Public ReadOnly Property Key() As String
        Get
            ' Two occurrences with the same short name, power and start bar get the same key even
            ' when their breaks differ.
            Return msShortName & "_" & CInt(mnPower) & "_" & mdStartDate.Ticks
        End Get
    End Property

    Public Property Selected() As Boolean
        Get
            Return mbSelected
        End Get
        Set(ByVal bValue As Boolean)
            mbSelected = bValue
        End Set
    End Property

    ''' <summary>
    ''' Current when the break is on nLastRec, recent when it lies fewer than
    ''' CPatternEngineLib.RECENT_BARS bars before it, distant otherwise.
    ''' </summary>
    Public ReadOnly Property Direction(ByVal nLastRec As Integer) As enuPatternDirection
        Get
            ' Worked example with nLastRec 100: a break on 97 gives age 3, which is recent. A
            ' break on 95 gives age 5, which is distant.
            Dim nAge As Integer = nLastRec - mnBreakRec
            ' A break after nLastRec gives a negative age, which also counts as current.
            If nAge <= 0 Then
                Return If(mbLong, enuPatternDirection.enuLongCurrent, enuPatternDirection.enuShortCurrent)
            ElseIf nAge < CPatternEngineLib.RECENT_BARS Then
                Return If(mbLong, enuPatternDirection.enuLongRecent, enuPatternDirection.enuShortRecent)
            Else
                Return If(mbLong, enuPatternDirection.enuLongDistant, enuPatternDirection.enuShortDistant)
            End If
        End Get
    End Property

End Class
