Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The "Performance" block: ranks the lines that reach it (child vote lines, or the system tracks
''' of its own node) best first and lets only the NumBest best pass (0 = all). The criterion
''' RateSystemsBy 5 is "most samples": the line with the most signals in the range ranks first; the others
''' (enuCalculationType) rank by the performance of the line's signals.
''' </summary>
<Serializable()> Public Class CBlockSystemRanking
    Inherits AlbeTix.CStrategyBlockBase

    ''' <summary>
    ''' Sentinel value of mnRateSystemsBy meaning "most samples". Rate tests for it before casting
    ''' any other value to enuCalculationType, so this check wins even if an enum member has the
    ''' same number.
    ''' </summary>
    Friend Const RATE_BY_MAX_SAMPLES As Integer = 5

    ''' <summary>
    ''' Defaults to most samples, and LoadSettings falls back to the same value when the stored key
    ''' is absent.
    ''' </summary>
    Private mnRateSystemsBy As Integer = RATE_BY_MAX_SAMPLES
    ''' <summary>
    ''' Starts at 0, which lets every ranked line pass; the ranking loops treat any value of 0 or
    ''' less the same way because they test mnNumBest &lt;= 0.
    ''' </summary>
    Private mnNumBest As Integer

    Public Property RateSystemsBy() As Integer
        Get
            Return mnRateSystemsBy
        End Get
        Set(ByVal Value As Integer)
            ' Marks the block dirty only on a real change, so SaveSettings without bReSave writes
            ' nothing when the same value is assigned again.
            If Value <> mnRateSystemsBy Then mbDirty = True
            mnRateSystemsBy = Value
        End Set
    End Property

    ''' <summary>How many of the best ranked lines pass; 0 lets all pass.</summary>
    Public Property NumBest() As Integer
        Get
            Return mnNumBest
        End Get
        Set(ByVal Value As Integer)
            If Value <> mnNumBest Then mbDirty = True
            mnNumBest = Value
        End Set
    End Property

    Public Overrides Function Name() As String
        Return "Performance"
    End Function

    Public Overrides Function Description() As String
        Return TL("System Ranking")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Ranks the connected systems and lets the best pass.")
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
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function MechanicalExits() As Boolean
        Return False
    End Function

    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        ' Forwards with no DAO database and no OleDb connection; the full overload does not read
        ' the connection argument.
        Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        Dim sError As String = String.Empty
        Try
            ' The fields are set directly rather than through the properties, so loading itself
            ' never raises mbDirty, and the flag is then cleared so freshly loaded values count as
            ' saved.
            Dim oIni As New CIni(sStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            mnRateSystemsBy = oIni.LoadData("General", "RateSystemsBy", RATE_BY_MAX_SAMPLES)
            mnNumBest = oIni.LoadData("General", "NumBest", 0)
            mdSettingsDate = oIni.LoadData("General", "SettingsDate", Now)
            oIni.Dispose()
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sError As String = String.Empty
        Try
            ' Skips the write when nothing changed since the last load or save, unless the caller
            ' forces it with bReSave, as EditSettingsEx does.
            If Not mbDirty And Not bReSave Then Exit Sub
            Dim oIni As New CIni(sPath, msUniqueID)
            oIni.SaveData("General", "RateSystemsBy", mnRateSystemsBy)
            oIni.SaveData("General", "NumBest", mnNumBest)
            ' The stored SettingsDate is refreshed on every write that actually happens, and the
            ' field is updated to match it.
            mdSettingsDate = Now
            oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            oIni.Dispose()
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        ' There is no handler here, so a failure while opening or dropping the table reaches the
        ' caller.
        Dim oIni As New CIni(sPath, msUniqueID)
        oIni.DropTable()
        oIni.Dispose()
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean
        Return EditSettingsEx(sProfileName, sPath, Nothing)
    End Function

    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Dim oForm As New System.Windows.Forms.Form
        Dim oCtl As New ctlBlockSystemRanking
        Dim bOK As Boolean
        oForm.Text = Description()
        oForm.Controls.Add(oCtl)
        oCtl.Dock = System.Windows.Forms.DockStyle.Fill
        InitUI(oCtl, True, delAddParam)
        ' On OK the edited values are copied back and saved with bReSave True, so the write
        ' happens even if nothing changed; on any other result the block keeps its values.
        bOK = oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK
        If bOK Then GetValuesFromUI(oCtl) : SaveSettings(sPath, True)
        oForm.Dispose()
        Return bOK
    End Function

    Friend Sub InitUI(ByVal oCtl As ctlBlockSystemRanking, ByVal bShowButtons As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        mdelAddParam = delAddParam
        ' bShowButtons is passed on to the control; EditSettingsEx passes True.
        oCtl.SetValues(mnRateSystemsBy, mnNumBest, bShowButtons)
    End Sub

    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockSystemRanking)
        Dim nRate, nBest As Integer
        oCtl.GetValues(nRate, nBest)
        ' Goes through the properties rather than the fields so that a changed value sets mbDirty.
        RateSystemsBy = nRate
        NumBest = nBest
    End Sub

    ''' <summary>Rank of a line: its number of signals in the range (criterion "most samples").</summary>
    Private Function Samples(ByVal anSig() As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer) As Integer
        ' Counts non-zero entries from nStartRec to the end of the range, clipped to the array
        ' length. With 100 entries, nStartRec 90 and nNumRec 20, the loop covers 90 to 99. A start
        ' at or beyond the end gives 0.
        Dim nRec, nCount As Integer
        If anSig Is Nothing Then Return 0
        For nRec = nStartRec To Math.Min(nStartRec + nNumRec, anSig.Length) - 1
            If anSig(nRec) <> 0 Then nCount += 1
        Next
        Return nCount
    End Function

    ''' <summary>
    ''' Rank of a line by RateSystemsBy: most samples, or the hit rate, APR, net profit or average per trade
    ''' (enuCalculationType) of its signals traded one after the other on the closes of oDP.
    ''' </summary>
    Private Function Rate(ByVal oDP As CNSDPBase, ByVal anSig() As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer) As Single
        Dim tStats As TypeProfitStats
        Dim anRecSig As New List(Of Integer), anRec As New List(Of Integer)
        ' The cast comes before the most-samples check, so an oDP that is set but is not a
        ' COTDPBase throws even when only samples are counted.
        Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
        ' Most samples returns the integer count widened to Single.
        If mnRateSystemsBy = RATE_BY_MAX_SAMPLES Then Return Samples(anSig, nStartRec, nNumRec)
        ' A line with no signal array scores Single.MinValue, which becomes Single.MaxValue after
        ' the negation used for sorting and so ranks last.
        If anSig Is Nothing Then Return Single.MinValue
        ' Collects only the non-zero signals and, in parallel, their record numbers, so Calculate
        ' receives compact arrays of equal length with anRec.Count entries.
        For nRec As Integer = nStartRec To Math.Min(nStartRec + nNumRec, anSig.Length) - 1
            If anSig(nRec) <> 0 Then anRecSig.Add(anSig(nRec)) : anRec.Add(nRec)
        Next
        tStats.Calculate(anRecSig.ToArray(), anRec.ToArray(), anRec.Count, oOTDP.ArrClose, oOTDP.ArrTBO, oOTDP.TradePeriodPC.NumBarsPerYear, oDP.ProfitData, nStartRec, nNumRec)
        ' Any value other than the three named types, including numbers that match no member,
        ' ranks by average profit per trade.
        Select Case CType(mnRateSystemsBy, enuCalculationType)
            Case enuCalculationType.enuCalculationTypeHitRate : Return tStats.nHitRate
            Case enuCalculationType.enuCalculationTypeAPR : Return tStats.fAPR
            Case enuCalculationType.enuCalculationTypeNetProfit : Return tStats.fTotalNet
            Case Else : Return tStats.fAvgPerTrade
        End Select
    End Function

    Private Function AnyChildVoted(ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        ' Returns True as soon as one child has at least one voted signal in this time frame, and
        ' False when there are no children or none has voted.
        For i As Integer = 0 To oSignals.NumChildSignals - 1
            If oSignals.ChildSignals(i).NumVotedSignals(nPeriodicity, nCompression) > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>Orders the tracks of oSignals best first; only the NumBest best stay passed.</summary>
    Private Sub RankTracks(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer)
        ' With no tracks nCount is 0, so the arrays get length 0 and both loops are skipped.
        Dim nCount As Integer = oSignals.NumTracks(nPeriodicity, nCompression)
        Dim anScore(nCount - 1) As Single
        Dim asName(nCount - 1) As String
        Dim anSig() As Integer
        Dim sName As String = Nothing
        Dim bPassed, bForced As Boolean
        Dim nSysP As enuPeriodicity
        Dim nSysC As Short
        Dim nColor, i As Integer
        For i = 0 To nCount - 1
            ' Reset for every track so that, if TrackSignalsRange leaves the array unset, the
            ' previous track's signals are not scored again.
            anSig = Nothing
            oSignals.TrackSignalsRange(nPeriodicity, nCompression, i, lStartRec, lNumRec, sName, bPassed, bForced, nSysP, nSysC, anSig, nColor)
            asName(i) = sName
            anScore(i) = Rate(oDP, anSig, lStartRec, lNumRec)
        Next
        ' ConvertAll builds a negated copy of the scores as sort keys. Sorting it ascending
        ' reorders asName alongside it, so the best line comes first and anScore stays unchanged.
        ' Example: scores A 3, B 7, C 5 give keys -3, -7, -5, which sort to -7, -5, -3, giving the
        ' order B, C, A. Array.Sort is not stable, so equal scores may come out in any order.
        Array.Sort(Array.ConvertAll(anScore, Function(n As Single) -n), asName)
        For i = 0 To nCount - 1
            ' Each track gets its new position as its index; with NumBest 2 in the example, B and
            ' C pass and A at index 2 does not.
            oSignals.UpdateTrackIndex(nPeriodicity, nCompression, asName(i), i, (mnNumBest <= 0 Or i < mnNumBest), False)
        Next
    End Sub

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Dim sError As String = String.Empty
        Try
            Dim anSig() As Integer
            Dim anScore() As Single
            Dim aoChild() As CVotingSignalsBase
            Dim i, nCount As Integer

            ' Child lines are ranked as wholes only if at least one child voted; otherwise the
            ' tracks of the children, or of this node, are ranked instead.
            If oSignals.NumChildSignals > 0 AndAlso AnyChildVoted(oSignals, nPeriodicity, nCompression) Then
                nCount = oSignals.NumChildSignals
                ReDim anScore(nCount - 1) : ReDim aoChild(nCount - 1)
                For i = 0 To nCount - 1
                    aoChild(i) = oSignals.ChildSignals(i)
                    anSig = Nothing
                    ' A child with no voted signals in the range keeps the default score 0, not
                    ' Single.MinValue, so it can rank above children whose net profit or APR is
                    ' negative.
                    If aoChild(i).VotedSignalsRange(nPeriodicity, nCompression, lStartRec, lNumRec, anSig, Nothing, Nothing) > 0 Then anScore(i) = Rate(oDP, anSig, lStartRec, lNumRec)
                Next
                ' Uses the same negated-key sort as RankTracks. The local array aoChild is
                ' reordered and then written back, so oSignals lists its children best first.
                Array.Sort(Array.ConvertAll(anScore, Function(n As Single) -n), aoChild)
                For i = 0 To nCount - 1
                    oSignals.ChildSignals(i) = aoChild(i)
                    ' Passing depends on the new position i: the first NumBest children pass, and
                    ' all pass when NumBest is 0 or less.
                    aoChild(i).VotedPassed = (mnNumBest <= 0 Or i < mnNumBest)
                Next
            ElseIf oSignals.NumChildSignals > 0 Then
                ' Children without vote lines (Systems blocks): their system tracks are ranked.
                For i = 0 To oSignals.NumChildSignals - 1
                    ' Each child is ranked on its own, so NumBest applies per child: with NumBest
                    ' 1 and two children, one track of each passes.
                    RankTracks(oDP, oSignals.ChildSignals(i), nPeriodicity, nCompression, lStartRec, lNumRec)
                Next
            Else
                ' With no children, the tracks this node holds itself are ranked.
                RankTracks(oDP, oSignals, nPeriodicity, nCompression, lStartRec, lNumRec)
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws nothing; the block's only effect is the order and the pass flags set in Analyze. The
    ''' two click handlers below likewise ignore clicks.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    End Sub

End Class
