Option Strict On
Option Explicit On

''' <summary>
''' When a pattern was last analyzed for a symbol, and the date of the last bar that analysis saw
''' (kept per pattern name by CPatternResult).
''' </summary>
Friend Class CPatternStatistic

    Private msPatternName As String
    Private mdLastBarDate As Date
    Private mdLastAnalyzed As Date

    Public Sub New(ByVal sPatternName As String, ByVal dLastBarDate As Date, ByVal dAnalysisDate As Date)
        msPatternName = sPatternName
        mdLastBarDate = dLastBarDate
        mdLastAnalyzed = dAnalysisDate
    End Sub

    Public ReadOnly Property PatternName() As String
        Get
            Return msPatternName
        End Get
    End Property

    Public Property LastBarDate() As Date
        Get
            Return mdLastBarDate
        End Get
        Set(ByVal dValue As Date)
            mdLastBarDate = dValue
        End Set
    End Property

    Public Property LastAnalyzed() As Date
        Get
            Return mdLastAnalyzed
        End Get
        Set(ByVal dValue As Date)
            mdLastAnalyzed = dValue
        End Set
    End Property

End Class
