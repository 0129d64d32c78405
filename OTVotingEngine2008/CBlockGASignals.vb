Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>GA Signals block (first block of a branch): signals from a genetic-algorithm search; needs an ARM3 licence.</summary>
<Serializable()> Public Class CBlockGASignals
    Inherits CBlockSettingsBase

    Public Overrides Function Name() As String
        Return "GA Signals"
    End Function

    Public Overrides Function Description() As String
        Return TL("GA Signals")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Creates signals found by the genetic algorithm.")
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        ' Without an ARM3 licence for this symbol type nothing is analysed.
        If Not goSecurity.AuthorizedARM3(oDP.SymbolType) Then Exit Sub
        ' The signal tracks the genetic algorithm found for the block vote by majority into its signals.
        Dim oVote As New CBlockVoting With {.UniqueID = msUniqueID}
        oVote.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
    End Sub


End Class
