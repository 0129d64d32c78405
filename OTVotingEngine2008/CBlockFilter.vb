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

    ''' <summary>
    ''' The filters that reach the block vote together: a bar allows a long (short) signal when every filter allows it.
    ''' The voted signals on bars that do not allow them are taken out.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        ' nNumRec is one past the last analysed record. The flag arrays span records 0 to
        ' nNumRec-1, and Math.Max keeps them at least one element long even when nNumRec is 0 or
        ' less.
        Dim nNumRec As Integer = lStartRec + lNumRec
        Dim abLong(Math.Max(nNumRec, 1) - 1) As Boolean, abShort(Math.Max(nNumRec, 1) - 1) As Boolean
        Dim abFilterLong() As Boolean = Nothing, abFilterShort() As Boolean = Nothing
        Dim anSig() As Integer = Nothing, anLongScore() As Short = Nothing, anShortScore() As Short = Nothing
        Dim sName As String = Nothing, sShortName As String = Nothing
        Dim nNumSig, nRec As Integer
        ' The check comes after the arrays are declared, so with lNumRec <= 0 nothing is filtered
        ' or written.
        If lNumRec <= 0 Then Exit Sub
        ' Every bar starts by allowing both directions. Bars before lStartRec keep True because
        ' the filters below are applied only from lStartRec onward.
        For nRec = 0 To nNumRec - 1
            abLong(nRec) = True : abShort(nRec) = True
        Next
        For nIndex As Integer = 0 To oSignals.NumFilters(nPeriodicity, nCompression) - 1
            oSignals.TrackFilter(nPeriodicity, nCompression, nIndex, sName, sShortName, abFilterLong, abFilterShort)
            For nRec = lStartRec To nNumRec - 1
                ' The filters are combined with And, so one filter that forbids a bar forbids it
                ' for all. If filter A allows a long on bar 12 and filter B does not, bar 12
                ' allows no long. A filter array that is Nothing or too short leaves the bar as it
                ' was, which counts as allowing it.
                If Not abFilterLong Is Nothing AndAlso nRec < abFilterLong.Length Then abLong(nRec) = abLong(nRec) And abFilterLong(nRec)
                If Not abFilterShort Is Nothing AndAlso nRec < abFilterShort.Length Then abShort(nRec) = abShort(nRec) And abFilterShort(nRec)
            Next
        Next
        ' The combined allow-flags are stored as the voted filter before the vote line is pruned
        ' with them.
        oSignals.SetVotedFilter(nPeriodicity, nCompression, nNumRec, abLong, abShort)
        nNumSig = oSignals.VotedSignalsRange(nPeriodicity, nCompression, 0, nNumRec, anSig, anLongScore, anShortScore)
        If nNumSig <= 0 Then Exit Sub
        ' Only bars that have both a signal and a flag are visited, up to Min(nNumSig, nNumRec).
        ' Clearing one direction bit keeps every other bit of the signal word.
        For nRec = lStartRec To Math.Min(nNumSig, nNumRec) - 1
            If Not abLong(nRec) Then anSig(nRec) = anSig(nRec) And Not modSignals.SIG_LONG
            If Not abShort(nRec) Then anSig(nRec) = anSig(nRec) And Not modSignals.SIG_SHORT
        Next
        ' The whole vote line from record 0 is written back, with the scores unchanged.
        oSignals.SetVoteLineRange(nPeriodicity, nCompression, 0, nNumSig, anSig, anLongScore, anShortScore)
    End Sub


End Class
