' Implements a strategy block named Policy that reports fixed capabilities and keeps no settings
' of its own. Its load, save, edit, parameter and script-notification members have empty bodies,
' and Analyze only writes a vote line without data for the requested period. The right-click
' handling in ClickVote opens the system assistant or the empty vote probe.
Imports AlbeTix
Imports OTUtility2008
Imports OTEditor2008

Public Class CPolicyPageBlock
    Inherits CStrategyBlockBase
    Dim mbDirty As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return True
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

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the full overload, whose body is empty, so loading changes nothing.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassword As String, ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String) As Boolean
    End Function

    ''' <summary>
    ''' Ignores the delegate. EditSettings has an empty body, so the result is the default False.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter) As Boolean
        Return EditSettings(sProfileName, sStrategyPath)
    End Function

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
    End Sub

    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As AlbeTix.enuPeriodicity, ByRef anCompression() As Short)
    End Sub

    ''' <summary>
    ''' Writes a vote line without data for the requested periodicity and compression and hands the
    ''' same object back through the ByRef argument.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As AlbeTix.CNSDPBase, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As AlbeTix.CVotingResultBase, ByRef oSignals As AlbeTix.CVotingSignalsBase)
        Dim oPeriod As CPeriod
        Dim oSignals2 As CVotingSignals

        oPeriod = New CPeriod(nPeriodicity, nCompression)
        ' This assignment narrows CVotingSignalsBase to CVotingSignals, so the caller must
        ' pass that type or the conversion throws InvalidCastException.
        oSignals2 = oSignals
        oSignals2.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, 0, Nothing, Nothing, Nothing, Nothing)
        oSignals = oSignals2
    End Sub

    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer,
         ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    End Sub

    Public Overrides Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByVal oStopInfo As CStopInfoBase)
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal oResult As AlbeTix.CVotingResultBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As AlbeTix.enuTrackType)
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As AlbeTix.CNSDPBase, ByVal oResult As AlbeTix.CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)

        Try
            ' A right click with Ctrl+Shift opens the assistant, and a plain right click runs the
            ' empty DoVoteProbe. Exceptions from either are swallowed without logging.
            If (nButton) = enuMouseButtons.mbRightButton And CInt(nShift) = enuShiftHeldDown.shCTRLShift Then
                DoAssistant(oDP, oResult)
            ElseIf (nButton) = enuMouseButtons.mbRightButton And CInt(nShift) = enuShiftHeldDown.shNoShift Then
                DoVoteProbe(oDP, oSignals, lRec)
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private mdelAddParam As DelegateAddStrategyFinderParameter

    Public Sub DoAssistant(ByVal oDP As AlbeTix.CNSDPBase, ByVal oResult As AlbeTix.CVotingResultBase)
        Dim oAssist As FrmSystemAssistant

        Try
            ' The assistant is titled with this block's ID. The omitted optional arguments take
            ' their declared defaults.
            oAssist = New FrmSystemAssistant("Assistant for " & msUniqueID, mdelAddParam, msUniqueID, , "", , , False)
            oAssist.ShowDialog()
        Catch ex As Exception
            modOTError.LogError(ex, Err.Number, Err.Description, False)

        End Try
    End Sub

    Public Sub DoVoteProbe(ByVal oDP As AlbeTix.CNSDPBase, ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal nRec As Integer)
        Try

        Catch ex As Exception
            modOTError.LogError(ex, Err.Number, Err.Description, False)

        End Try
    End Sub

    ''' <summary>
    ''' Name, Description and LongDescription all return the same fixed text.
    ''' </summary>
    Public Overrides Function Name() As String
        Return "Policy"
    End Function

    Public Overrides Function Description() As String
        Return "Policy"
    End Function

    Public Overrides Function LongDescription() As String
        Return "Policy"
    End Function

    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
    End Sub

    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Return Name()
        End Get
    End Property

    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As AlbeTix.enumNotifyPriority
        Get
            Return AlbeTix.enumNotifyPriority.VBA_Script_Changed
        End Get
    End Property

    Public Overrides Sub VBAScriptDeleted(ByVal nType As AlbeTix.enumVBAScriptType, ByVal sProgID As String)
    End Sub

    Public Overrides Sub VBAScriptChanged(ByRef anType() As AlbeTix.enumVBAScriptType, ByRef asProgID() As String)
    End Sub

    Public Overrides Sub VBAScriptChangedFinalCall()
    End Sub

    Public Overrides Sub DelegatesUpdated(ByVal nType As AlbeTix.enuVBACompileProject)
    End Sub
End Class
