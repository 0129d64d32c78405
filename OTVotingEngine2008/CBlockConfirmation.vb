Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>The confirmation part of the Confirm block: keeps the signals confirmed on a second look.</summary>
<Serializable()> Public Class CBlockConfirmation
    Inherits CBlockSettingsBase


    ''' <summary>
    ''' Only the Strategy Finder delegate is kept here, in mdelAddParam; the control itself is not
    ''' read or changed.
    ''' </summary>
    Friend Sub InitUI(ByVal oCtl As ctlBlockConfirmation, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        mdelAddParam = delAddParam
    End Sub

    ''' <summary>
    ''' No values are taken from the control, so the block has no settings of its own beyond the
    ''' settings date that CBlockSettingsBase stores.
    ''' </summary>
    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockConfirmation)
    End Sub

    ''' <summary>
    ''' The probe lists each system's last signal at or before nRec; nCurRec is nRec and nPrevRec the bar of the last
    ''' confirmed signal at or before it (nRec when there is none).
    ''' </summary>
    Friend Sub SetupVoteProbe(ByVal oProbe As ctlBlockConfirmationProbe, ByVal oSignals As CVotingSignalsBase, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByRef nPrevRec As Integer, ByRef nCurRec As Integer)
        Dim anSig() As Integer = Nothing
        Dim sName As String = Nothing
        Dim bPassed, bForced As Boolean
        Dim nSysP As enuPeriodicity
        Dim nSysC As Short
        Dim nColor, nLast As Integer
        ' Both outputs start at nRec, so when no voted signal is found the caller gets nPrevRec =
        ' nCurRec = nRec.
        nCurRec = nRec
        nPrevRec = nRec
        ' The list is rebuilt on each call: one line per track and then one closing line for the
        ' vote.
        oProbe.lstLines.Items.Clear()
        For nIndex As Integer = 0 To oSignals.NumTracks(oDP.Periodicity, oDP.Compression) - 1
            anSig = Nothing
            ' Records 0 to nRec+1 are asked for, so the track's signal on bar nRec itself is
            ' included.
            oSignals.TrackSignalsRange(oDP.Periodicity, oDP.Compression, nIndex, 0, nRec + 1, sName, bPassed, bForced, nSysP, nSysC, anSig, nColor)
            nLast = LastSignal(anSig, nRec)
            ' The If operator evaluates only the branch it picks, so anSig(nLast) is read only
            ' when nLast >= 0. A signal without the SIG_LONG bit is reported as short.
            oProbe.lstLines.Items.Add(sName & ": " & If(nLast < 0, TL("no signal"), If((anSig(nLast) And modSignals.SIG_LONG) <> 0, TL("long on bar %1", nLast), TL("short on bar %1", nLast))))
        Next
        ' Reset so that the last track's array is not read as the vote when VotedSignalsRange
        ' fills nothing.
        anSig = Nothing
        If oSignals.VotedSignalsRange(oDP.Periodicity, oDP.Compression, 0, nRec + 1, anSig, Nothing, Nothing) > 0 Then
            nLast = LastSignal(anSig, nRec)
            If nLast >= 0 Then nPrevRec = nLast
        End If
        ' When nPrevRec = nRec, this is either a vote on bar nRec or no vote at all, so LastSignal
        ' is checked again. With nRec = 10 and a vote on bar 10, both values are 10, so the line
        ' reads "Confirmed signal on bar 10". With no vote, nPrevRec stays 10 but LastSignal gives
        ' -1, so the line reads "No confirmed signal".
        oProbe.lstLines.Items.Add(If(nPrevRec < nRec OrElse LastSignal(anSig, nRec) = nRec, TL("Confirmed signal on bar %1", nPrevRec), TL("No confirmed signal")))
    End Sub

    ''' <summary>
    ''' Scans back from Min(nRec, last index) for the first record with any bit of SIG_SIG_MASK set,
    ''' and returns its index, or -1. For a 5-element array and nRec = 8, the scan starts at index
    ''' 4. An empty array makes the start -1, so the loop never runs and -1 is returned. The same
    ''' happens for Nothing or a negative nRec.
    ''' </summary>
    Private Shared Function LastSignal(ByVal anSig() As Integer, ByVal nRec As Integer) As Integer
        If anSig Is Nothing Then Return -1
        For nBack As Integer = Math.Min(nRec, anSig.Length - 1) To 0 Step -1
            If (anSig(nBack) And modSignals.SIG_SIG_MASK) <> 0 Then Return nBack
        Next
        Return -1
    End Function


    Public Overrides Function Name() As String
        Return "Confirmation"
    End Function

    Public Overrides Function Description() As String
        Return TL("Confirmation")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Keeps the signals that are confirmed.")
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

    ''' <summary>A signal is confirmed when every system of the block gives it (within no tolerance): the vote of all.</summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        ' The work is handed to a CBlockVoting set to enuAll that carries this block's UniqueID.
        ' That object reads the tracks from oSignals and writes the vote into the same oSignals.
        Dim oVote As New CBlockVoting With {.UniqueID = msUniqueID, .VoteMethod = CBlockVoting.enuVoteMethod.enuAll}
        oVote.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
    End Sub


End Class
