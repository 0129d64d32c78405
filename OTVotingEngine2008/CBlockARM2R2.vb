' Filters a voting block's voted signals: a long signal on a bar is cleared when any short score
' above zero falls on that bar or the Tolerance bars before it, and a short signal likewise for
' long scores. FilterVoteLine, called by Analyze, reads the vote line from record 0 to the end of
' the analysed range and filters only the analysed records. It then writes the whole read range
' back. SetupVoteProbe runs the same filter on one bar to fill the probe. Tolerance is the only
' setting, moved between the settings control, the ini section ARM2R2 and the filter.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>The ARM2R2 part of the ARM2R2 voting block: filters the voted signals; needs an ARM2 licence.</summary>
<Serializable()> Public Class CBlockARM2R2
    Inherits CBlockSettingsBase


    Private mnTolerance As Integer

    ''' <summary>Bars a signal keeps counting after the bar it was given on (copied from the voting block).</summary>
    Public Property Tolerance() As Integer
        Get
            Return mnTolerance
        End Get
        Set(ByVal Value As Integer)
            ' Marks the block dirty only on a real change, so assigning the same value from the
            ' control leaves it clean.
            If Value <> mnTolerance Then mbDirty = True
            mnTolerance = Value
        End Set
    End Property

    Friend Sub InitUI(ByVal sPath As String, ByVal oCtl As ctlBlockARM2R2)
        oCtl.SetValues(mnTolerance)
    End Sub

    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockARM2R2)
        Tolerance = oCtl.GetValues()
    End Sub

    Protected Overrides Function SettingsControl() As System.Windows.Forms.Control
        Dim oCtl As New ctlBlockARM2R2
        InitUI("", oCtl)
        Return oCtl
    End Function

    Protected Overrides Sub SettingsFromControl(ByVal oCtl As System.Windows.Forms.Control)
        GetValuesFromUI(CType(oCtl, ctlBlockARM2R2))
    End Sub

    ''' <summary>The probe lists the long and short scores of nRec and the Tolerance bars before it; eVoteSignal is the filtered vote on nRec.</summary>
    Friend Sub SetupVoteProbe(ByVal oProbe As ctlBlockARM2R2Probe, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nRec As Integer, ByRef eVoteSignal As OTUtility2008.modSignals.enuSigSign)
        Dim anSig() As Integer = Nothing, anLongScore() As Short = Nothing, anShortScore() As Short = Nothing
        oProbe.lstLines.Items.Clear()
        eVoteSignal = modSignals.enuSigSign.enuNone
        ' Reads records 0 to nRec so the look-back bars are present; with no voted signals the
        ' probe stays empty and the vote stays enuNone.
        If oSignals.VotedSignalsRange(oDP.Periodicity, oDP.Compression, 0, nRec + 1, anSig, anLongScore, anShortScore) <= 0 Then Exit Sub
        ' The window is clamped at record 0, e.g. nRec 1 with Tolerance 3 lists bars 0 and 1.
        For nBack As Integer = Math.Max(0, nRec - mnTolerance) To nRec
            oProbe.lstLines.Items.Add(TL("Bar %1: %2 long, %3 short", nBack, ScoreAt(anLongScore, nBack), ScoreAt(anShortScore, nBack)))
        Next
        ' Filters only nRec, in place, so just anSig(nRec) below reflects the filter.
        FilterVotes(anSig, anLongScore, anShortScore, nRec, nRec, mnTolerance)
        If (anSig(nRec) And modSignals.SIG_LONG) <> 0 Then eVoteSignal = modSignals.enuSigSign.enuLong
        ' Tested after the long flag, so a bar keeping both flags reports enuShort.
        If (anSig(nRec) And modSignals.SIG_SHORT) <> 0 Then eVoteSignal = modSignals.enuSigSign.enuShort
    End Sub

    Private Shared Function ScoreAt(ByVal anScore() As Short, ByVal nRec As Integer) As Integer
        ' A missing or too short score array counts as score 0, so it never clears a signal.
        If anScore Is Nothing OrElse nRec >= anScore.Length Then Return 0
        Return anScore(nRec)
    End Function

    ''' <summary>
    ''' The ARM2R2 filter on records nBeg to nEnd of a vote line: a voted signal stays only when no line voted the other
    ''' way on its bar or on the nTolerance bars before it.
    ''' </summary>
    Friend Shared Sub FilterVotes(ByVal anSig() As Integer, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByVal nBeg As Integer, ByVal nEnd As Integer, ByVal nTolerance As Integer)
        ' nEnd is clamped to the last signal, so a range past the data stops early instead of
        ' failing.
        For nRec As Integer = nBeg To Math.Min(nEnd, anSig.Length - 1)
            ' Only scores are read in the window, never anSig, so clearing one bar's flag cannot
            ' change the outcome for a later bar.
            For nBack As Integer = Math.Max(0, nRec - nTolerance) To nRec
                ' Example with Tolerance 2: a long on bar 5 is cleared if the short score of bar
                ' 3, 4 or 5 is above zero.
                If (anSig(nRec) And modSignals.SIG_LONG) <> 0 AndAlso ScoreAt(anShortScore, nBack) > 0 Then anSig(nRec) = anSig(nRec) And Not modSignals.SIG_LONG
                If (anSig(nRec) And modSignals.SIG_SHORT) <> 0 AndAlso ScoreAt(anLongScore, nBack) > 0 Then anSig(nRec) = anSig(nRec) And Not modSignals.SIG_SHORT
            Next
        Next
    End Sub

    ''' <summary>Runs the ARM2R2 filter over the node's vote line.</summary>
    Friend Shared Sub FilterVoteLine(ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal nTolerance As Integer)
        Dim anSig() As Integer = Nothing, anLongScore() As Short = Nothing, anShortScore() As Short = Nothing
        ' Reading from record 0 gives the filter the Tolerance bars before lStartRec.
        Dim nNumSig As Integer = oSignals.VotedSignalsRange(nPeriodicity, nCompression, 0, lStartRec + lNumRec, anSig, anLongScore, anShortScore)
        If nNumSig <= 0 Then Exit Sub
        FilterVotes(anSig, anLongScore, anShortScore, lStartRec, lStartRec + lNumRec - 1, nTolerance)
        ' Writes back all nNumSig records read, though only lStartRec onward were filtered.
        oSignals.SetVoteLineRange(nPeriodicity, nCompression, 0, nNumSig, anSig, anLongScore, anShortScore)
    End Sub


    Public Overrides Function Name() As String
        Return "ARM2R2 Filter"
    End Function

    Public Overrides Function Description() As String
        Return TL("ARM2R2")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Filters the voted signals with the ARM2R2 method.")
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
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub LoadIni(ByVal oIni As OTUtility2008.CIni)
        MyBase.LoadIni(oIni)
        ' Defaults to 0, so only the signal's own bar is checked.
        mnTolerance = oIni.LoadData("ARM2R2", "Tolerance", 0)
    End Sub

    Protected Overrides Sub SaveIni(ByVal oIni As OTUtility2008.CIni)
        MyBase.SaveIni(oIni)
        oIni.SaveData("ARM2R2", "Tolerance", mnTolerance)
    End Sub

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        ' Without an ARM2 licence for this symbol type nothing is analysed.
        If Not goSecurity.AuthorizedARM2(oDP.SymbolType) Then Exit Sub
        ' Uses the stored Tolerance; the other settings passed in play no part in the filter.
        FilterVoteLine(oSignals, nPeriodicity, nCompression, lStartRec, lNumRec, mnTolerance)
    End Sub


End Class
