Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modSignals

''' <summary>
''' Votes the signal lines that reach it into one vote line. The lines are the vote lines of its
''' child signals or, with no children, the passed (or forced) system tracks of its own node. A
''' line votes long (short) on a bar when it gave a long (short) signal on that bar or on one of
''' the Tolerance bars before it. A voted signal is written on the first bar of a run where the
''' vote method is met; with IgnoreReinforcedSignals a signal in the direction of the previous
''' voted signal is left out.
''' </summary>
<Serializable()> Public Class CBlockVoting
    Inherits AlbeTix.CStrategyBlockBase

    Public Enum enuVoteMethod
        ''' <summary>More than half of the lines vote the same way (and more of them than the other way).</summary>
        enuMajority = 0
        ''' <summary>At least one line votes one way and none the other way.</summary>
        enuAny = 1
        ''' <summary>Every line votes the same way.</summary>
        enuAll = 2
        ''' <summary>Only the best ranked line (the first track after ranking) is used.</summary>
        enuBestRank = 3
    End Enum

    ''' <summary>
    ''' Starts as Majority and is overwritten by LoadSettings; GetLines and Decide read it on every
    ''' call, so a change takes effect on the next Analyze or probe.
    ''' </summary>
    Private mnVoteMethod As enuVoteMethod = enuVoteMethod.enuMajority
    ''' <summary>
    ''' With 0, a line votes only on the bar its signal was given on; each extra unit lets the
    ''' signal keep voting one more bar back in LineVote.
    ''' </summary>
    Private mnTolerance As Integer
    ''' <summary>
    ''' Kept in memory only: LoadSettings and SaveSettings do not read or write it, and its setter
    ''' does not touch mbDirty.
    ''' </summary>
    Private mbIgnoreReinforcedSignals As Boolean

    Public Property VoteMethod() As enuVoteMethod
        Get
            Return mnVoteMethod
        End Get
        Set(ByVal Value As enuVoteMethod)
            ' mbDirty is set only on a real change, so assigning the same value leaves
            ' SaveSettings with nothing to write unless bReSave is passed.
            If Value <> mnVoteMethod Then mbDirty = True
            mnVoteMethod = Value
        End Set
    End Property

    ''' <summary>Number of bars a signal keeps voting after the bar it was given on.</summary>
    Public Property Tolerance() As Integer
        Get
            Return mnTolerance
        End Get
        Set(ByVal Value As Integer)
            If Value <> mnTolerance Then mbDirty = True
            mnTolerance = Value
        End Set
    End Property

    Public Property IgnoreReinforcedSignals() As Boolean
        Get
            Return mbIgnoreReinforcedSignals
        End Get
        Set(ByVal Value As Boolean)
            mbIgnoreReinforcedSignals = Value
        End Set
    End Property

    Public Overrides Function Name() As String
        ' A fixed string, unlike Description and LongDescription, which go through TL for
        ' translation.
        Return "Voter"
    End Function

    Public Overrides Function Description() As String
        Return TL("Voting")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Votes the signals of the connected blocks into one vote line.")
    End Function

    ''' <summary>
    ''' Several blocks can connect here; GetLines turns each of them into its own vote line.
    ''' </summary>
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

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function MechanicalExits() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' There are no parameters to list or set, which matches the refusal in EditSettingsEx.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    End Sub

#Region " Settings "

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        ' Passes Nothing for both the DAO database and the OleDb connection.
        Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        Dim sError As String = String.Empty
        Try
            Dim oIni As New CIni(sStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            ' The method is stored as an integer and cast back to the enum. The third LoadData
            ' arguments match the field defaults (Majority, 0).
            mnVoteMethod = CType(oIni.LoadData("Voting", "VoteMethod", CInt(enuVoteMethod.enuMajority)), enuVoteMethod)
            mnTolerance = oIni.LoadData("Voting", "Tolerance", 0)
            mdSettingsDate = oIni.LoadData("General", "SettingsDate", Now)
            oIni.Dispose()
            ' The fields are assigned directly rather than through the properties, and the flag is
            ' cleared last, so a fresh load leaves nothing to save.
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sError As String = String.Empty
        Try
            ' Skips the write when nothing changed, unless the caller forces it. EditSettingsEx
            ' always forces it after OK.
            If Not mbDirty And Not bReSave Then Exit Sub
            Dim oIni As New CIni(sPath, msUniqueID)
            oIni.SaveData("Voting", "VoteMethod", CInt(mnVoteMethod))
            oIni.SaveData("Voting", "Tolerance", mnTolerance)
            ' The settings date is stamped at save time and stored with the values.
            mdSettingsDate = Now
            oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            oIni.Dispose()
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        ' Drops the block's settings table. There is no Try here, so a failure reaches the caller.
        Dim oIni As New CIni(sPath, msUniqueID)
        oIni.DropTable()
        oIni.Dispose()
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean
        Return EditSettingsEx(sProfileName, sPath, Nothing)
    End Function

    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Dim oForm As New System.Windows.Forms.Form
        Dim oCtl As New ctlBlockVoting
        Dim bOK As Boolean
        ' With a Strategy Wizard delegate the form is never built: the user is told there are no
        ' parameters, and False is returned.
        If delAddParam IsNot Nothing Then
            MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
            Return False
        End If
        oForm.Text = Description()
        oForm.Controls.Add(oCtl)
        oCtl.Dock = System.Windows.Forms.DockStyle.Fill
        InitUI(oCtl, True, True, True)
        ' Only OK counts. Cancel or closing the form leaves every setting as it was.
        bOK = oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK
        ' Both statements after the colon belong to the single-line If. The property setters mark
        ' dirty, and SaveSettings then writes because bReSave is True.
        If bOK Then GetValuesFromUI(oCtl) : SaveSettings(sPath, True)
        oForm.Dispose()
        Return bOK
    End Function

    ''' <summary>Shows the settings in the control; the flags choose which of its parts may be edited.</summary>
    Friend Sub InitUI(ByVal oCtl As ctlBlockVoting, ByVal bShowMethod As Boolean, ByVal bShowTolerance As Boolean, ByVal bShowButtons As Boolean)
        oCtl.SetValues(mnVoteMethod, mnTolerance, bShowMethod, bShowTolerance, bShowButtons)
    End Sub

    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockVoting)
        Dim nMethod As enuVoteMethod
        Dim nTolerance As Integer
        oCtl.GetValues(nMethod, nTolerance)
        ' Going through the properties rather than the fields means mbDirty tracks whether the
        ' dialog changed anything.
        VoteMethod = nMethod
        Tolerance = nTolerance
    End Sub

#End Region

#Region " Voting "

    ''' <summary>One signal line: its name and its signals indexed by record.</summary>
    Private Class CLine
        Public sName As String
        ''' <summary>
        ''' Indexed by absolute record number, so it must reach at least record nStartRec + nNumRec
        ''' - 1 for LineVote.
        ''' </summary>
        Public anSig() As Integer
    End Class

    ''' <summary>
    ''' Collects the lines in order. A child that passed the vote gives its vote line. A child with
    ''' no voted signals but with tracks is searched recursively, and its lines are flattened in.
    ''' With no children, each passed or forced track of this node is a line. Children with neither
    ''' voted signals nor tracks add nothing.
    ''' </summary>
    Private Function GetLines(ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer) As List(Of CLine)
        Dim colLines As New List(Of CLine)
        Dim oLine As CLine
        Dim oChild As CVotingSignalsBase
        Dim nIndex As Integer
        Dim anSig() As Integer = Nothing
        Dim sName As String = Nothing
        Dim bPassed, bForced As Boolean
        Dim nSysPeriodicity As enuPeriodicity
        Dim nSysCompression As Short
        Dim nColor As Integer

        If oSignals.NumChildSignals > 0 Then
            For nIndex = 0 To oSignals.NumChildSignals - 1
                oChild = oSignals.ChildSignals(nIndex)
                ' Missing children and children whose vote did not pass are left out.
                If oChild Is Nothing OrElse Not oChild.VotedPassed Then Continue For
                If oChild.NumVotedSignals(nPeriodicity, nCompression) > 0 Then
                    oLine = New CLine With {.sName = oChild.UniqueID}
                    ' The array is pre-sized with zeros, so a child whose range read returns
                    ' nothing still gives a line that votes 0 on every bar. It still counts toward
                    ' nLines in Decide.
                    ReDim oLine.anSig(nStartRec + nNumRec - 1)
                    anSig = Nothing
                    If oChild.VotedSignalsRange(nPeriodicity, nCompression, nStartRec, nNumRec, anSig, Nothing, Nothing) > 0 Then oLine.anSig = anSig
                    colLines.Add(oLine)
                ElseIf oChild.HasTracks Then
                    ' The recursive call also applies the best-rank trim, so with enuBestRank each
                    ' nested node contributes at most one line before the outer trim.
                    colLines.AddRange(GetLines(oChild, nPeriodicity, nCompression, nStartRec, nNumRec))
                End If
            Next
        Else
            For nIndex = 0 To oSignals.NumTracks(nPeriodicity, nCompression) - 1
                anSig = Nothing
                oSignals.TrackSignalsRange(nPeriodicity, nCompression, nIndex, nStartRec, nNumRec, sName, bPassed, bForced, nSysPeriodicity, nSysCompression, anSig, nColor)
                ' Tracks that are neither passed nor forced are skipped.
                If Not (bPassed Or bForced) Then Continue For
                oLine = New CLine With {.sName = sName}
                ' A missing or too-short array is replaced by zeros without Preserve, so such a
                ' line is indexable everywhere but never votes.
                If anSig Is Nothing OrElse anSig.Length < nStartRec + nNumRec Then ReDim anSig(nStartRec + nNumRec - 1)
                oLine.anSig = anSig
                colLines.Add(oLine)
            Next
        End If
        ' Best rank keeps whichever line arrived first: child order, then track order. Three lines
        ' become one; zero or one line is left alone.
        If mnVoteMethod = enuVoteMethod.enuBestRank AndAlso colLines.Count > 1 Then colLines.RemoveRange(1, colLines.Count - 1)
        Return colLines
    End Function

    ''' <summary>1 when the line votes long on nRec, -1 short, 0 none.</summary>
    Private Function LineVote(ByVal oLine As CLine, ByVal nRec As Integer, ByVal nStartRec As Integer) As Integer
        Dim nBack As Integer
        Dim nSig As Integer
        ' Walks back from nRec at most mnTolerance bars, never before nStartRec, and the newest
        ' signal wins. For example, with Tolerance 2, nRec 10 and a start of 9, only bars 10 and 9
        ' are read: short on 9 and nothing on 10 gives -1. A negative tolerance makes the loop run
        ' zero times, so the result is 0.
        For nBack = nRec To Math.Max(nStartRec, nRec - mnTolerance) Step -1
            ' Masks off the other flag bits so only the direction is compared.
            nSig = oLine.anSig(nBack) And SIG_SIG_MASK
            If nSig = SIG_LONG Then Return 1
            If nSig = SIG_SHORT Then Return -1
        Next
        Return 0
    End Function

    ''' <summary>The vote method applied to the counts: 1 long, -1 short, 0 no vote.</summary>
    Private Function Decide(ByVal nLong As Integer, ByVal nShort As Integer, ByVal nLines As Integer) As Integer
        ' Majority with 5 lines, 3 long and 1 short: 6 > 5 and 3 > 1, so the result is 1. With 4
        ' lines, 2 long and 2 short, there is no vote. Any with 1 long and 1 short gives 0.
        ' enuBestRank falls to Case Else, so its single line decides alone. With no lines every
        ' method gives 0.
        Select Case mnVoteMethod
            Case enuVoteMethod.enuAll
                If nLines > 0 And nLong = nLines Then Return 1
                If nLines > 0 And nShort = nLines Then Return -1
            Case enuVoteMethod.enuMajority
                If nLong * 2 > nLines And nLong > nShort Then Return 1
                If nShort * 2 > nLines And nShort > nLong Then Return -1
            Case Else
                If nLong > 0 And nShort = 0 Then Return 1
                If nShort > 0 And nLong = 0 Then Return -1
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' For each bar it counts the long and short votes, stores both scores, and applies Decide. A
    ''' signal is written only on the first bar of a run of equal decisions. Each written signal
    ''' gets one source string, in bar order.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Dim sError As String = String.Empty
        Try
            Dim colLines As List(Of CLine)
            ' Arrays are indexed by absolute record 0..nEnd, so bars before lStartRec stay 0.
            ' Math.Max keeps the bound non-negative when nEnd is -1.
            Dim nEnd As Integer = lStartRec + lNumRec - 1
            Dim anVoted(Math.Max(nEnd, 0)) As Integer
            Dim anLongScore(Math.Max(nEnd, 0)) As Short
            Dim anShortScore(Math.Max(nEnd, 0)) As Short
            Dim asSources As New List(Of String)
            Dim nRec, nLong, nShort, nVote, nPrevVote, nLastSignal As Integer
            Dim sSource As String

            ' An empty or negative range clears the vote line and returns before any line is read.
            ' TickCount is not bumped on this path.
            If lNumRec <= 0 Then
                oSignals.SetVoteLine(nPeriodicity, nCompression, 0, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            End If
            colLines = GetLines(oSignals, nPeriodicity, nCompression, lStartRec, lNumRec)

            For nRec = lStartRec To nEnd
                nLong = 0 : nShort = 0
                For Each oLine As CLine In colLines
                    Select Case LineVote(oLine, nRec, lStartRec)
                        Case 1 : nLong += 1
                        Case -1 : nShort += 1
                    End Select
                Next
                ' Counts are stored as Short. More than 32767 lines would make CShort throw, and
                ' that exception would go to the Catch.
                anLongScore(nRec) = CShort(nLong)
                anShortScore(nRec) = CShort(nShort)
                nVote = Decide(nLong, nShort, colLines.Count)
                ' nPrevVote and nLastSignal start at 0 on each call. For decisions 0,1,1,0,1,-1 on
                ' bars 0–5, long is written on bars 1 and 4 and short on bar 5. With
                ' IgnoreReinforcedSignals, bar 4 is dropped because it repeats the last written
                ' signal.
                If nVote <> 0 And nVote <> nPrevVote And Not (mbIgnoreReinforcedSignals And nVote = nLastSignal) Then
                    anVoted(nRec) = If(nVote > 0, SIG_LONG, SIG_SHORT)
                    sSource = If(nVote > 0, "L", "S")
                    For Each oLine As CLine In colLines
                        ' LineVote is re-run to list the agreeing lines, for example "L|A|C".
                        If LineVote(oLine, nRec, lStartRec) = nVote Then sSource &= "|" & oLine.sName
                    Next
                    ' The k-th entry belongs to the k-th non-zero bar of anVoted, since the
                    ' strings carry no record number.
                    asSources.Add(sSource)
                    nLastSignal = nVote
                End If
                nPrevVote = nVote
            Next

            oSignals.SetVoteLineRange(nPeriodicity, nCompression, lStartRec, lNumRec, anVoted, anLongScore, anShortScore)
            oSignals.SetVoteLineSource(nPeriodicity, nCompression, asSources.Count, asSources.ToArray())
            ' Bumped once per completed analysis of this time frame.
            oSignals.TickCount(nPeriodicity, nCompression) += 1
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>Fills the probe with every line's vote on nRec; eVoteSignal gets the voted sign on nRec.</summary>
    Friend Sub SetupVoteProbe(ByVal oProbe As ctlBlockVotingProbe, ByVal oSignals As CVotingSignalsBase, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByRef eVoteSignal As enuSigSign)
        ' The probe reads lines from record 0 through nRec and uses 0 as the tolerance floor. It
        ' decides on this bar alone without the transition rule, so the probe can show a vote
        ' where Analyze wrote no signal.
        Dim colLines As List(Of CLine) = GetLines(oSignals, oDP.Periodicity, oDP.Compression, 0, nRec + 1)
        Dim nLong, nShort, nVote As Integer
        oProbe.Clear()
        For Each oLine As CLine In colLines
            nVote = LineVote(oLine, nRec, 0)
            If nVote > 0 Then nLong += 1
            If nVote < 0 Then nShort += 1
            oProbe.AddLine(oLine.sName, nVote)
        Next
        ' Decide's 1, -1 or 0 is cast directly to enuSigSign.
        eVoteSignal = CType(Decide(nLong, nShort, colLines.Count), enuSigSign)
        oProbe.SetResult(eVoteSignal)
    End Sub

#End Region

    ''' <summary>
    ''' Draws nothing for this block.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    End Sub

    ''' <summary>A click opens the vote probe of the clicked bar.</summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim oForm As New System.Windows.Forms.Form
        Dim oProbe As New ctlBlockVotingProbe
        Dim eVote As enuSigSign
        ' A record outside 0..NumRec-1 returns before any form is shown.
        If lRec < 0 Or lRec > oDP.NumRec - 1 Then Exit Sub
        oForm.Text = TL("Vote probe")
        oForm.Controls.Add(oProbe)
        oProbe.Dock = System.Windows.Forms.DockStyle.Fill
        SetupVoteProbe(oProbe, oSignals, oDP, lRec, eVote)
        oForm.ShowDialog()
        oForm.Dispose()
    End Sub

    ''' <summary>
    ''' With HasTracks False, a track click has nothing here to act on.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    End Sub

End Class
