Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>Filter block: passes on the voted signals its filters allow.</summary>
<Serializable()> Public Class CBlockFilter
    Inherits CBlockSettingsBase

    Public Overrides Function Name() As String
        Return "Filter"
    End Function

    Public Overrides Function Description() As String
        Return TL("Filter")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Filters the signals of the connected blocks.")
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Throw New NotImplementedException()
    End Sub


End Class
