Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>ARM2R3 voting block; needs an ARM3 licence.</summary>
<Serializable()> Public Class CBlockClassicARM2R3Voting
    Inherits CBlockSettingsBase

    ''' <summary>
    ''' Name returns a fixed key that is not passed through TL, unlike Description and
    ''' LongDescription, so it stays the same in every language.
    ''' </summary>
    Public Overrides Function Name() As String
        Return "ARM2R3"
    End Function

    Public Overrides Function Description() As String
        Return TL("ARM2R3 Voting")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Votes the connected signals with the ARM2R3 method.")
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The block reports a vote line but no filters and no tracks of its own, and it takes several
    ''' incoming connections to combine.
    ''' </summary>
    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The licence is checked against oDP.SymbolType, so oDP must not be Nothing even when no
    ''' licence is held.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        ' Without an ARM3 licence for this symbol type nothing is analysed.
        If Not goSecurity.AuthorizedARM3(oDP.SymbolType) Then Exit Sub
        ' The majority vote of the connected signals, filtered as ARM2R2 does (within no tolerance).
        Dim oVote As New CBlockVoting With {.UniqueID = msUniqueID}
        ' oSignals is passed ByRef, so the helper may replace it; the filter below then works on
        ' whatever object oSignals refers to after this call.
        oVote.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
        ' The filter runs after the vote, over the same periodicity, compression and record
        ' window, so that it sees the vote just written.
        CBlockARM2R2.FilterVoteLine(oSignals, nPeriodicity, nCompression, lStartRec, lNumRec, 0)
    End Sub


End Class
