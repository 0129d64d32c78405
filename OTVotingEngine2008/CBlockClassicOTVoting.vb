Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The "Vote" block of the flowchart: ranks the lines that reach it (CBlockSystemRanking) and votes
''' the passing ones (CBlockVoting), both under this block's unique ID. AdvisorCutOff is the score
''' the advisor needs before it advises a trade.
''' </summary>
<Serializable()> Public Class CBlockClassicOTVoting
    Inherits AlbeTix.CStrategyBlockBase

    ''' <summary>
    ''' Each instance owns its own ranking and voting stage, created with the object; every
    ''' settings, analysis and click call below is routed to one or both of them.
    ''' </summary>
    Private moRanking As New CBlockSystemRanking
    Private moVote As New CBlockVoting
    ''' <summary>
    ''' Kept in this block's own ini section (msUniqueID), under section "Advisor" and key "CutOff",
    ''' apart from the children's settings.
    ''' </summary>
    Private mnAdvisorCutOff As Integer

    Public Property AdvisorCutOff() As Integer
        Get
            Return mnAdvisorCutOff
        End Get
        Set(ByVal Value As Integer)
            ' Only a real change marks the block dirty, so assigning the current value again does
            ' not force SaveSettings to rewrite the ini entry.
            If Value <> mnAdvisorCutOff Then mbDirty = True
            mnAdvisorCutOff = Value
        End Set
    End Property

    Public Overrides Property UniqueID() As String
        Get
            Return msUniqueID
        End Get
        Set(ByVal Value As String)
            ' Both children take the same id as this block; LoadSettings and SaveSettings also
            ' open the ini section by msUniqueID, so the id must be set before either is called.
            msUniqueID = Value
            moRanking.UniqueID = Value
            moVote.UniqueID = Value
        End Set
    End Property

    ''' <summary>
    ''' Name is a fixed key and is not passed through TL, unlike Description and LongDescription.
    ''' </summary>
    Public Overrides Function Name() As String
        Return "Vote"
    End Function

    Public Overrides Function Description() As String
        Return TL("Classic Voting")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Ranks the connected systems and votes the best of them into one vote line.")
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
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True when the cut-off changed or either child has unsaved changes; VB's Or evaluates all
    ''' three, so neither child may be Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Return mbDirty Or moRanking.Dirty Or moVote.Dirty
        End Get
    End Property

    Public Overrides Function MechanicalExits() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' These three overrides do nothing, so parameter lists, parameter sets and timeframes are not
    ''' forwarded to the ranking or voting stage.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        ' The short overload loads with no DAO database and no OLE DB connection.
        Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
        Dim sError As String = String.Empty
        Try
            ' The children load first; an exception in either skips reading the cut-off and leaves
            ' mbDirty as it was.
            moRanking.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            moVote.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            ' Opened with the strategy password and database, unlike the CIni in SaveSettings,
            ' which gets only the path and id.
            Dim oIni As New CIni(sStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            mnAdvisorCutOff = oIni.LoadData("Advisor", "CutOff", 0)
            oIni.Dispose()
            ' Cleared last so that loading stored values does not itself count as an unsaved
            ' change.
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sError As String = String.Empty
        Try
            ' The children are always asked to save, whatever this block's own dirty state is.
            moRanking.SaveSettings(sPath, bReSave)
            moVote.SaveSettings(sPath, bReSave)
            ' The cut-off is written only when it changed or bReSave is True; for example, with
            ' mbDirty False and bReSave False the method returns here, after the children have
            ' saved.
            If Not mbDirty And Not bReSave Then Exit Sub
            Dim oIni As New CIni(sPath, msUniqueID)
            oIni.SaveData("Advisor", "CutOff", mnAdvisorCutOff)
            oIni.Dispose()
            ' The save time is recorded only when the cut-off is actually written; SettingsDate
            ' then compares it with the children's dates.
            mdSettingsDate = Now
            mbDirty = False
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the latest of the three dates; for example, if the ranking date is later than both
    ''' this block's date and the vote date, the ranking date is returned.
    ''' </summary>
    Public Overrides ReadOnly Property SettingsDate() As Date
        Get
            Dim dDate As Date = mdSettingsDate
            If moRanking.SettingsDate > dDate Then dDate = moRanking.SettingsDate
            If moVote.SettingsDate > dDate Then dDate = moVote.SettingsDate
            Return dDate
        End Get
    End Property

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        ' Only the voting stage is asked to delete; the ranking stage and the Advisor/CutOff entry
        ' are not touched here.
        moVote.DeleteSettings(sPath)
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sPath As String) As Boolean
        Return EditSettingsEx(sProfileName, sPath, Nothing)
    End Function

    ''' <summary>
    ''' On OK both children read their controls back and SaveSettings is called with bReSave True,
    ''' which writes the cut-off even when it did not change; on Cancel nothing is read back or
    ''' saved.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Dim oForm As New frmStrategyManager
        Dim bOK As Boolean
        oForm.Text = Description()
        ' Only the ranking stage receives delAddParam; the voting stage's InitUI call gets no
        ' delegate.
        moRanking.InitUI(oForm.ctlBlockSystemRanking1, True, delAddParam)
        moVote.InitUI(oForm.ctlBlockVoting1, True, True, False)
        ' The exit and reinforcing choices are the strategy manager's (its own settings dialog), not this block's.
        oForm.chkExitOnReversingSignals.Visible = False
        oForm.chkUseReinforcingSignals.Visible = False
        bOK = oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK
        If bOK Then
            moRanking.GetValuesFromUI(oForm.ctlBlockSystemRanking1)
            moVote.GetValuesFromUI(oForm.ctlBlockVoting1)
            SaveSettings(sPath, True)
        End If
        oForm.Dispose()
        Return bOK
    End Function

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        ' Ranking runs first and the vote second on the same ByRef oSignals, so the vote stage
        ' sees whatever the ranking stage left there; swapping the calls changes its input.
        moRanking.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
        moVote.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
    End Sub

    ''' <summary>
    ''' Nothing is drawn for this block.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        ' All button and shift handling is left to the voting stage, with every argument passed
        ' through unchanged.
        moVote.ClickVote(nButton, nShift, sStrategyId, sBlockId, oDP, oResult, oSignals, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
    End Sub

    ''' <summary>
    ''' Clicks on tracks are ignored here, and the ranking stage is not called.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    End Sub

End Class
