' Presents a voting block and an ARM2R2 block as one strategy block, with the voting block running
' first and the ARM2R2 block filtering after it. Almost every override passes the call to both
' children in the same order, voting first, or to the voting block alone.
' SynchronizeVoteProperties keeps the children aligned after deserialization, LoadSettings and
' SaveSettings: it copies the voting tolerance into the ARM2R2 block and forces the vote method to
' enuAny. Serialization stores only the two children, and the block's ID is rebuilt from them on
' load. Editing, probing and analysis are gated by ARM2 authorization checks on goSecurity.
Option Strict On
Option Explicit On

''' <summary>
''' Each Try in this class uses the same pattern. If FilterNativeException accepts an exception, it
''' is logged with the native info in sERR_RETURN. A Function or property getter then reaches its
''' end without a Return, so the caller gets the type's default: Nothing, False, 0 or the default
''' Date.
''' </summary>
<Serializable()> Public Class CBlockClassicARM2R2Voting
    Inherits AlbeTix.CStrategyBlockBase
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Declared as the base type but cast with DirectCast to CBlockVoting wherever voting-specific
    ''' members are needed. Any other subtype here makes those casts throw InvalidCastException.
    ''' </summary>
    Private moVote As AlbeTix.CStrategyBlockBase        'CBlockVoting
    ''' <summary>
    ''' Cast with DirectCast to CBlockARM2R2 in the same places as moVote, so it must hold that
    ''' concrete type.
    ''' </summary>
    Private moARM2R2 As AlbeTix.CStrategyBlockBase   'CBlockARM2R2

    'Serialization code
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo,
                        ByVal oContext As System.Runtime.Serialization.StreamingContext)


        ' The keys "moVote" and "moARM2R2" must match those written in GetObjectData, or GetValue
        ' fails and deserialization aborts.
        moVote = DirectCast(oData.GetValue("moVote", GetType(CBlockVoting)), CBlockVoting)
        moARM2R2 = DirectCast(oData.GetValue("moARM2R2", GetType(CBlockARM2R2)), CBlockARM2R2)
        ' The children carry the same ID as this block, so it is taken from the voting block.
        msUniqueID = moVote.UniqueID
        ' Runs after both children are restored, so the ARM2R2 tolerance and the enuAny vote
        ' method hold again even if the stored children disagreed.
        SynchronizeVoteProperties()

    End Sub

    ''' <summary>
    ''' Demands serialization-formatter permission from callers before the children are written out.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
    Protected Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo,
                                ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        ' Only the two children are stored; msUniqueID is not written because the constructor
        ' recovers it from the voting block.
        oData.AddValue("moVote", moVote, GetType(CBlockVoting))
        oData.AddValue("moARM2R2", moARM2R2, GetType(CBlockARM2R2))
    End Sub


    ''' <summary>
    ''' Returns a fixed, unlocalized identifier, unlike Description, which is passed through TL.
    ''' </summary>
    Public Overrides Function Name() As String
        Const sPROCEDURE_NAME As String = "Name"

        Dim sERR_RETURN As String = String.Empty

        Try
            Return "ARM2R2"
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Function

    ''' <summary>
    ''' The getter reads the local copy, while the setter pushes the same value into both children,
    ''' keeping all three IDs equal.
    ''' </summary>
    Public Overrides Property UniqueID() As String
        Get
            Const sPROCEDURE_NAME As String = "UniqueID[Get]"

            Dim sERR_RETURN As String = String.Empty

            Try
                Return msUniqueID
            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
        Set(value As String)
            ' All three assignments must stay together: Plot and ClickVote callers may use the
            ' child IDs, and deserialization trusts the voting block's ID to be the composite's
            ' ID.
            msUniqueID = value
            moVote.UniqueID = value
            moARM2R2.UniqueID = value
        End Set
    End Property


    Public Overrides Function Description() As String
        Const sPROCEDURE_NAME As String = "Description"

        Dim sERR_RETURN As String = String.Empty

        Try
            Return AlbeTix.modLocalize.TL("ARM2 Release 2 Voting")
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Const sPROCEDURE_NAME As String = "LongDescription"

        Dim sERR_RETURN As String = String.Empty

        Try
            Return AlbeTix.modLocalize.TL("Vote arrays of signals and generates a voteline." &
                    " Then filter the signals using the ARM2 Release 2 Knowledge Base.")
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Function

    ''' <summary>
    ''' An empty Symbol and a Timeframe of 0 are fixed answers for this composite and are not taken
    ''' from either child.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Const sPROCEDURE_NAME As String = "Symbol[Let]"

            Dim sERR_RETURN As String = String.Empty

            Try
                Return ""
            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Const sPROCEDURE_NAME As String = "Timeframe"

            Dim sERR_RETURN As String = String.Empty

            Try
                Return 0

            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only the voting block decides whether several inputs may connect, since it is the block that
    ''' receives the signal arrays.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "HasMultipleConnections"

            Dim sERR_RETURN As String = String.Empty

            Try
                Return moVote.AcceptsMultipleConnections

            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Or, not OrElse, so both children are always queried; the result is True if either child has
    ''' tracks. HasVote, HasFilters and Dirty use the same rule.
    ''' </summary>
    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "HasTracks"

            Dim sERR_RETURN As String = String.Empty

            Try
                Return moVote.HasTracks Or moARM2R2.HasTracks

            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "HasVote"

            Dim sERR_RETURN As String = String.Empty

            Try
                Return moVote.HasVote Or moARM2R2.HasVote

            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "HasFilters"

            Dim sERR_RETURN As String = String.Empty

            Try
                Return moVote.HasFilters Or moARM2R2.HasFilters

            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The composite is dirty when either child is dirty, e.g. voting clean and ARM2R2 dirty gives
    ''' True, so a save covers both.
    ''' </summary>
    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "Dirty"

            Dim sERR_RETURN As String = String.Empty

            Try
                Return moVote.Dirty Or moARM2R2.Dirty
            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the later of the two children's settings dates by comparing their OLE Automation
    ''' numbers. For example, 3.5 and 2.0 give Math.Max 3.5, which FromOADate turns back into the
    ''' voting date. Going through doubles keeps only OADate precision, so sub-millisecond
    ''' differences in the children's Date values are lost.
    ''' </summary>
    Public Overrides ReadOnly Property SettingsDate As Date
        Get
            Const sPROCEDURE_NAME As String = "SettingsDate"

            Dim sERR_RETURN As String = String.Empty
            Dim dtVote As Date

            Try
                dtVote = moVote.SettingsDate
                Return Date.FromOADate(Math.Max(dtVote.ToOADate, moARM2R2.SettingsDate.ToOADate))

            Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

                AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Convenience overload that passes Nothing for both the DAO database and the OLE DB
    ''' connection; the children must accept Nothing there.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String,
                                      ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Const sPROCEDURE_NAME As String = "LoadSettings"

        Dim sERR_RETURN As String = String.Empty

        Try

            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String,
                                 ByVal sResultsPath As String, ByVal sStrategyPassWord As String,
                                 ByVal oDB As dao.Database, ByVal oADOConn As JetOleDb.OleDbConnection)

        Const sPROCEDURE_NAME As String = "LoadSettings"

        Dim sERR_RETURN As String = String.Empty

        Try
            ' Voting loads before ARM2R2, and synchronization comes only after both loads.
            ' Otherwise the ARM2R2 load would overwrite the tolerance copied from the voting
            ' block.
            moVote.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            moARM2R2.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)

            SynchronizeVoteProperties()

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Both children save to the same sPath with the same bReSave flag, voting first. The
    ''' synchronization afterwards realigns the in-memory state once both saves are done.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Const sPROCEDURE_NAME As String = "SaveSettings"

        Dim sERR_RETURN As String = String.Empty

        Try
            moVote.SaveSettings(sPath, bReSave)
            moARM2R2.SaveSettings(sPath, bReSave)

            SynchronizeVoteProperties()

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Not wrapped in its own Try, so a failed cast or setter goes up to the caller's handler. In
    ''' the deserialization constructor there is no handler at all. The voting block owns the
    ''' tolerance and ARM2R2 only mirrors it, so edit the voting side; a value set directly on the
    ''' ARM2R2 block is replaced at the next load or save.
    ''' </summary>
    Private Sub SynchronizeVoteProperties()
        Const sPROCEDURE_NAME As String = "SynchronizeVoteProperties"

        Dim vote As CBlockVoting = DirectCast(moVote, CBlockVoting)
        Dim arm2r2 As CBlockARM2R2 = DirectCast(moARM2R2, CBlockARM2R2)

        arm2r2.Tolerance = vote.Tolerance
        ' The vote method is forced to enuAny every time, whatever value was loaded or edited in
        ' the voting block.
        vote.VoteMethod = CBlockVoting.enuVoteMethod.enuAny
    End Sub

    ''' <summary>
    ''' Removes both children's settings under the same path, voting first. If the first delete
    ''' throws, the second does not run.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Const sPROCEDURE_NAME As String = "DeleteSettings"

        Dim sERR_RETURN As String = String.Empty

        Try
            moVote.DeleteSettings(sPath)
            moARM2R2.DeleteSettings(sPath)

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Plain editing is EditSettingsEx without a Strategy Wizard delegate, so the parameter refusal
    ''' below never applies on this path.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String) As Boolean
        Const sPROCEDURE_NAME As String = "EditSettings"

        Dim sERR_RETURN As String = String.Empty

        Try
            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing)

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Function

    ''' <summary>
    ''' Checks authorization, then the wizard delegate, then shows one form that hosts both child
    ''' editors. Values are copied back to the children only when the dialog returns OK.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String,
                                             ByVal delAddParam As AlbeTix.CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean
        Const sPROCEDURE_NAME As String = "EditSettings"

        Dim sERR_RETURN As String = String.Empty

        Try

            Dim oEditForm As OTVotingEngine2008.frmBlockClassicARM2R2Voting
            Dim bOK As Boolean

            'Cast locals:
            Dim vote As CBlockVoting = DirectCast(moVote, CBlockVoting)
            Dim arm2r2 As CBlockARM2R2 = DirectCast(moARM2R2, CBlockARM2R2)

            ' Passes when the user has any of the three ARM2 authorizations (stocks, futures or
            ' funds); only when all three are False is the editor refused.
            If (goSecurity.AuthorizedARM2Stocks() Or goSecurity.AuthorizedARM2Futures() Or goSecurity.AuthorizedARM2Funds) = False Then
                MsgBox(AlbeTix.modLocalize.TL("You're not authorized to use ARM2."),
                       MsgBoxStyle.Exclamation, "Not Authorized")
                Return False
            End If

            ' A non-Nothing delegate means the Strategy Wizard is asking for parameters; this
            ' block offers none, matching the empty GetParameterList.
            If Not (delAddParam Is Nothing) Then
                MsgBox(AlbeTix.modLocalize.TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."),
                      MsgBoxStyle.Information,
                      AlbeTix.modLocalize.TL("Strategy Wizard"))
                Return False
            End If

            oEditForm = New OTVotingEngine2008.frmBlockClassicARM2R2Voting

            ' Each child fills its own control on the shared form; the voting block gets three
            ' flag arguments and the ARM2R2 block gets the strategy path.
            vote.InitUI(oEditForm.ctlBlockVoting1, False, False, True)
            arm2r2.InitUI(sPath, oEditForm.ctlBlockARM2R21)

            ' On Cancel or close, neither GetValuesFromUI runs, so both children keep their
            ' previous settings.
            bOK = oEditForm.ShowDialog() = DialogResult.OK

            If bOK Then
                vote.GetValuesFromUI(oEditForm.ctlBlockVoting1)
                arm2r2.GetValuesFromUI(oEditForm.ctlBlockARM2R21)
            End If
            ' The form is disposed after its values are read; an exception before this line leaves
            ' disposal to the garbage collector.
            oEditForm.Dispose()

            Return bOK

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Function

    ''' <summary>
    ''' Both children receive the same periodicity and compression arrays for nNumPCs price charts,
    ''' voting first.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short,
                                        ByRef anPeriodicity() As AlbeTix.enuPeriodicity,
                                        ByRef anCompression() As Short)
        Const sPROCEDURE_NAME As String = "SetTimeFrames"

        Dim sERR_RETURN As String = String.Empty

        Try
            moVote.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
            moARM2R2.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves colList unchanged: this block exposes no parameters, in line with the Strategy Wizard
    ''' refusal in EditSettingsEx.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Const sPROCEDURE_NAME As String = "GetParameterList"

        Dim sERR_RETURN As String = String.Empty

        Try

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads nothing from colList, the counterpart of the empty GetParameterList.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Const sPROCEDURE_NAME As String = "SetParameters"

        Dim sERR_RETURN As String = String.Empty

        Try

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Both children draw into the same oPlot with identical arguments; the ARM2R2 drawing is
    ''' issued after the voting drawing.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String,
                              ByVal oDP As AlbeTix.CNSDPBase,
                              ByVal nPeriodicity As AlbeTix.enuPeriodicity,
                              ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer,
                              ByVal oSymbol As AlbeTix.INSSymbol,
                              ByVal oResult As AlbeTix.CVotingResultBase, ByVal oSignals As AlbeTix.CVotingSignalsBase,
                              ByVal oPlot As AlbeTix.CSystemPlotExBase,
                              ByVal oDisplaySettings As AlbeTix.INSDisplaySettings)
        Const sPROCEDURE_NAME As String = "Plot"

        Dim sERR_RETURN As String = String.Empty

        Try
            moVote.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings)
            moARM2R2.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings)

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Routes only left clicks: button 1 with shift 0 opens the voting assistant, and button 1 with
    ''' shift 1 opens the combined probe. For example, nButton 2 or nShift 2 matches neither branch
    ''' and does nothing.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String,
                                   ByVal sBlockID As String, ByVal oDP As AlbeTix.CNSDPBase,
                                   ByVal oResult As AlbeTix.CVotingResultBase,
                                   ByVal oSignals As AlbeTix.CVotingSignalsBase,
                                   ByVal oSymbol As AlbeTix.INSSymbol, ByVal nPeriodicity As AlbeTix.enuPeriodicity,
                                   ByVal nCompression As Short,
                                   ByVal lRec As Integer, ByVal sStrategyPath As String)
        Const sPROCEDURE_NAME As String = "ClickVote"

        Dim sERR_RETURN As String = String.Empty

        Try
            If (nButton = 1) And (nShift = 0) Then
                DoAssistant(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, nPeriodicity, nCompression, lRec, sStrategyPath)
            ElseIf (nButton = 1) And (nShift = 1) Then
                DoVoteProbe(oSignals, oDP, oSymbol, lRec)
            End If

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Track clicks go only to the voting block; the ARM2R2 block never receives them.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String,
                                   ByVal oDP As AlbeTix.CNSDPBase,
                                   ByVal oResult As AlbeTix.CVotingResultBase,
                                   ByVal oSignals As AlbeTix.CVotingSignalsBase,
                                   ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short,
                                   ByVal sName As String, ByVal nType As AlbeTix.enuTrackType)
        Const sPROCEDURE_NAME As String = "ClickTrack"

        Dim sERR_RETURN As String = String.Empty

        Try

            moVote.ClickTrack(nButton, nShift, sUniqueID, oDP, oResult, oSignals, nPeriodicity, nCompression, sName, nType)

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unauthorized symbol types return silently, leaving oResult and oSignals exactly as the
    ''' caller passed them.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As AlbeTix.CNSDPBase,
                    ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short,
                    ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean,
                    ByRef tSettings As AlbeTix.TypeAnalyzeSettings,
                    ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As AlbeTix.CVotingResultBase,
                    ByRef oSignals As AlbeTix.CVotingSignalsBase)
        Const sPROCEDURE_NAME As String = "Analyze"
        Dim sERR_RETURN As String = String.Empty

        Try
            If goSecurity.AuthorizedARM2(oDP.SymbolType) = False Then Exit Sub

            ' Voting runs before ARM2R2 and both share oResult and the ByRef oSignals, matching
            ' the vote-then-filter order in LongDescription. Swapping the two calls changes that
            ' order.
            moVote.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec,
                           bOptimize, tSettings, oSymbol, oResult, oSignals)
            moARM2R2.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec,
                          bOptimize, tSettings, oSymbol, oResult, oSignals)

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sERR_RETURN)

            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERR_RETURN, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the click to the voting block alone and passes Nothing in place of a symbol, so the
    ''' voting assistant must not need one.
    ''' </summary>
    Private Sub DoAssistant(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String,
                            ByVal sBlockID As String, ByVal oDP As AlbeTix.CNSDPBase,
                            ByVal oResult As AlbeTix.CVotingResultBase,
                            ByVal oSignals As AlbeTix.CVotingSignalsBase, ByVal nPeriodicity As AlbeTix.enuPeriodicity,
                            ByVal nCompression As Short,
                            ByVal lRec As Integer, ByVal sStrategyPath As String)
        Const sPROCEDURE_NAME As String = "DoAssistant"

        moVote.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, Nothing,
                         nPeriodicity, nCompression, lRec, sStrategyPath)

    End Sub

    ''' <summary>
    ''' Opens a modal probe that shows the voting and ARM2R2 views of one record side by side.
    ''' </summary>
    Private Sub DoVoteProbe(ByVal oSignals As AlbeTix.CVotingSignalsBase,
                ByVal oDP As AlbeTix.CNSDPBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal nRec As Integer)
        Const sPROCEDURE_NAME As String = "DoVoteProbe"

        Dim oProbeForm As frmBlockClassicARM2R2Probe
        Dim oVoteProbe As OTVotingEngine2008.ctlBlockVotingProbe
        Dim oARM2Probe As OTVotingEngine2008.ctlBlockARM2R2Probe

        Dim eVoteSignal As OTUtility2008.modSignals.enuSigSign

        'Cast locals:
        Dim vote As CBlockVoting = DirectCast(moVote, CBlockVoting)
        Dim arm2r2 As CBlockARM2R2 = DirectCast(moARM2R2, CBlockARM2R2)

        ' Records outside 0 to NumRec - 1 are ignored; with NumRec 100, nRec 100 or -1 returns
        ' before any form is created.
        If nRec > oDP.NumRec - 1 Then Return
        If nRec < 0 Then Return

        ' oVoteProbe and oARM2Probe are still Nothing here and are handed to the form constructor
        ' before the setup calls use them.
        oProbeForm = New frmBlockClassicARM2R2Probe(oVoteProbe, oARM2Probe)

        ' eVoteSignal goes first to the voting setup and then to the ARM2R2 setup, so the second
        ' call receives whatever value it holds after the first.
        vote.SetupVoteProbe(oVoteProbe, oSignals, oDP, nRec, eVoteSignal)
        arm2r2.SetupVoteProbe(oARM2Probe, oDP, oSignals, oSymbol, nRec, eVoteSignal)

        ' Modal display: the probe blocks until closed and is disposed immediately afterward.
        oProbeForm.ShowDialog()
        oProbeForm.Dispose()

    End Sub

End Class
