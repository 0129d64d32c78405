' Edits the settings of a neural-network scoring block: its input list (ctlAIEditor1), its target
' (ctlAITarget1) and its network settings for a long and a short network (ctlNNSettings1).
' Initialize must run first; it stores the workspace database path, the block's unique ID and the
' caller's two network objects, then checks that database for trained networks to set up the
' buttons. While the form is open, edits and the Reset and Duplicate buttons act on those networks
' and their stored tables. On OK the form validates, deletes stored results if anything changed,
' and closes with DialogResult OK; the caller then reads the edited values back through GetValues
' and NNReset.
Imports AlbeTix

Friend Class frmBlockScoring
    Inherits frmBase

    ''' <summary>
    ''' Path of the Jet database file; it is the Data Source of every connection opened here, and
    ''' its file name without extension is passed to the editor and target controls.
    ''' </summary>
    Private msPath As String
    ''' <summary>
    ''' Prefix of this block's table names, for example ID &amp; "_Grid-L", and the key passed to
    ''' DeleteResults and CIni.
    ''' </summary>
    Private msUniqueID As String
    Private msVBABaseName As String
    ''' <summary>
    ''' Set when an input is added, combined with the child controls' Dirty flags on OK, and cleared
    ''' at the end of Initialize.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' The caller's network objects are kept by reference, so Inputs changes and ResetNetwork calls
    ''' made here act on the caller's instances.
    ''' </summary>
    Private moLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork
    Private moShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork
    ''' <summary>
    ''' mbLong and mbShort are never assigned directly in this form; they are passed to
    ''' CheckNetworkExistance and read afterward as showing that a trained long or short network
    ''' exists.
    ''' </summary>
    Private mbLong As Boolean
    Private mbShort As Boolean
    ''' <summary>
    ''' False after Initialize and set true whenever stored results are deleted, by OK with changes
    ''' or by Reset.
    ''' </summary>
    Private mbNNReset As Boolean
    Private mbShowLong As Boolean
    Private mbInitialized As Boolean
    Private mbExtraTargets As Boolean
    ''' <summary>
    ''' When non-null the form runs in a parameter mode: OK becomes Close, Cancel is hidden, Reset
    ''' is disabled and Train is forced on; it is also passed to all three child controls.
    ''' </summary>
    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Lets the caller learn, after the dialog closes, that the stored trained results were deleted
    ''' and the networks need retraining.
    ''' </summary>
    Friend ReadOnly Property NNReset() As Boolean
        Get
            Return mbNNReset
        End Get
    End Property

    Protected Overrides Sub TranslateForm()

        Me.Text = AlbeTix.modLocalize.TL("NN Score")

        ' Captions depend on mdelAddParam, so with a delegate there is only a Close button and no
        ' Cancel.
        If mdelAddParam Is Nothing Then
            Me.cmdOK.Text = AlbeTix.modLocalize.TL("&OK")
            Me.cmdCancel.Text = AlbeTix.modLocalize.TL("&Cancel")
        Else
            Me.cmdOK.Text = AlbeTix.modLocalize.TL("&Close")
            Me.cmdCancel.Visible = False
        End If

        Me.cmdReset.Text = AlbeTix.modLocalize.TL("Reset NN")
        Me.chkRetrain.Text = AlbeTix.modLocalize.TL("Train NN")

        Me.ToolTip1.SetToolTip(Me.cmdOK, AlbeTix.modLocalize.TL("Accept the changes."))
        Me.ToolTip1.SetToolTip(Me.cmdCancel, AlbeTix.modLocalize.TL("Cancel any changes made."))
        Me.ToolTip1.SetToolTip(Me.cmdReset, AlbeTix.modLocalize.TL("Delete the trained networks."))
        Me.ToolTip1.SetToolTip(Me.chkRetrain, AlbeTix.modLocalize.TL("Enable this network for training."))

    End Sub

    Protected Overrides Sub InitializeNSComponents()

        ' Sizes each child control to the label that marks its place on the form.
        Me.ctlAIEditor1.SetControlSize(Me.lblctlAIEditor)
        Me.ctlAITarget1.SetControlSize(Me.lblctlAITarget)
        Me.ctlNNSettings1.SetControlSize(Me.lblctlNNSettings)

    End Sub

    Private Sub frmBlockScoring_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        Dim sMsg As String = ""

        Try

            ' A CIni for the path and ID is created and disposed at once, and nothing else is done
            ' with it; this is skipped when either string is empty.
            If Len(Me.msPath) > 0 And Len(Me.msUniqueID) > 0 Then
                Dim oIni As New OTUtility2008.CIni(Me.msPath, Me.msUniqueID)
                oIni.Dispose()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
            'NOTE: No need to show an error to the user, the form is closed.
        End Try

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim sMsg As String = ""

        Try

            Dim oConn As New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & Me.msPath)
            Dim i As Integer
            Dim colInputs As Collection = Nothing
            Dim bOK As Boolean

            Me.ctlAIEditor1.GetValues(colInputs)

            'check if there are any inputs specified...if not, there is no sense in continuing
            i = colInputs.Count
            ' An empty input list stops here and leaves the dialog open with nothing deleted.
            If i = 0 Then
                MsgBox(AlbeTix.modLocalize.TL("No inputs were specified!"), MsgBoxStyle.Exclamation, AlbeTix.modLocalize.TL("NN Score"))
                Exit Sub
            End If

            '----Validity tests----
            If Not ValidateInput() Then
                Exit Sub
            End If

            ' Picks up changes made inside the target and settings controls, which this form does
            ' not track itself.
            mbDirty = mbDirty Or Me.ctlAITarget1.Dirty Or Me.ctlNNSettings1.Dirty

            'if the form is dirty warn the user that they will need to re-train the network
            If (Me.mbLong Or Me.mbShort) And Me.mbDirty Then
                bOK = (MsgBox(AlbeTix.modLocalize.TL("The changes you have made require that you delete the trained networks.  Are you sure?"), vbOKCancel, AlbeTix.modLocalize.TL("NN Score")) = MsgBoxResult.Ok)
            Else
                bOK = True
            End If

            If bOK Then
                ' Example: a trained long network and one added input mean that after confirming,
                ' DeleteResults runs, NNReset becomes true and Train is checked so the network is
                ' retrained.
                If Me.mbDirty Then
                    Call OTNeuralNetworkSolver2008.CNeuralNetwork.DeleteResults(Me.msPath, Me.msUniqueID, False)
                    Me.mbNNReset = True
                    If Me.mbLong Or Me.mbShort Then
                        Me.chkRetrain.Checked = True
                    End If
                End If

                ' DialogResult is set before Close so the caller sees OK; Cancel and the window's
                ' close button leave it unset.
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sMsg As String = ""

        Try

            'exit the form
            Me.Close()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try

    End Sub


    Private Sub cmdReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReset.Click

        Dim sMsg As String = ""

        Dim sQuestion As String
        Dim bLong As Boolean
        Dim bShort As Boolean
        Dim oConn As OTUtility2008.CADOConnection

        Try

            Dim oNN As New OTNeuralNetworkSolver2008.CNeuralNetwork

            'give the users a chance to change their mind
            sQuestion = AlbeTix.modLocalize.TL("Do you want to delete the trained network(s)?")
            ' Answering No leaves the networks, the stored tables and the flags untouched.
            If MsgBox(sQuestion, MsgBoxStyle.YesNo, AlbeTix.modLocalize.TL("Reset")) = MsgBoxResult.Yes Then

                'delete results from datastore
                Call OTNeuralNetworkSolver2008.CNeuralNetwork.DeleteResults(Me.msPath, Me.msUniqueID, False)

                ' Both in-memory networks are reset to match the deleted stored results, even if
                ' only one of them was trained.
                With Me.moLongNN
                    .ResetNetwork()
                End With

                With Me.moShortNN
                    .ResetNetwork()
                End With

                'set the reset flag
                Me.mbNNReset = True

                'set the flag on the local networks
                oConn = New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & Me.msPath)
                ' The existence check runs again so that mbLong and mbShort reflect the database
                ' after the delete.
                oConn.Open()

                oNN.CheckNetworkExistance(oConn, msUniqueID, Me.mbLong, Me.mbShort, bLong, bShort)

                oConn.Close()
                oConn.Dispose()

                'update buttons
                Me.cmdReset.Visible = Me.mbLong Or Me.mbShort
                Me.chkRetrain.Checked = Not (Me.mbLong Or Me.mbShort)

            End If

            oNN = Nothing

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Recounts the inputs for each side with CountInputs, using True for long and False for short,
    ''' and passes the counts to the settings control in the order ChangeInput, SaveSettings, then
    ''' SetAutomaticSettings for long and short.
    ''' </summary>
    Private Sub tdbAIEditor_AddNewInput() Handles ctlAIEditor1.AddNewInput

        Dim sMsg As String = ""

        Dim colInputs As Collection = Nothing

        Try

            Me.ctlAIEditor1.GetValues(colInputs)
            Me.moLongNN.Inputs = CountInputs(colInputs, True)
            Me.moShortNN.Inputs = CountInputs(colInputs, False)

            'change to default if necessary
            Me.ctlNNSettings1.ChangeInput(Me.moLongNN.Inputs, Me.moShortNN.Inputs)

            Me.ctlNNSettings1.SaveSettings(Me.moLongNN.Inputs, Me.moShortNN.Inputs)

            Me.ctlNNSettings1.SetAutomaticSettings(Me.moLongNN.Inputs, True)
            Me.ctlNNSettings1.SetAutomaticSettings(Me.moShortNN.Inputs, False)

            'mark the form as dirty
            Me.mbDirty = True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try

    End Sub

    Private Sub cmdDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDuplicate.Click

        Dim sMsg As String = ""

        Try

            'check if we're configured for longs first
            If Me.moLongNN.TrainFor <> OTNeuralNetworkSolver2008.CNeuralNetwork.enuTrainFor.lngLong Then
                MsgBox(AlbeTix.modLocalize.TL("Train the network for Longs only to use this feature!"), MsgBoxStyle.Exclamation, AlbeTix.modLocalize.TL("NN Score Block"))
                Exit Sub
            End If

            Dim oConn As New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & Me.msPath)

            Try
            oConn.Open()
            ' Copies the five long tables to their short names, for example "B1_Grid-L" to
            ' "B1_Grid-S" for ID "B1".
            CopyTable(oConn, msUniqueID & "_Winputhidden-L", msUniqueID & "_Winputhidden-S")
            CopyTable(oConn, msUniqueID & "_Whiddenhidden-L", msUniqueID & "_Whiddenhidden-S")
            CopyTable(oConn, msUniqueID & "_Whiddenoutput-L", msUniqueID & "_Whiddenoutput-S")
            CopyTable(oConn, msUniqueID & "_Grid-L", msUniqueID & "_Grid-S")
            CopyTable(oConn, msUniqueID & "_Certainty-L", msUniqueID & "_Certainty-S")
            Finally
                oConn.Close()
                oConn.Dispose()
            End Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try

    End Sub

    'initialize all the form controls
    Public Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String, ByVal colInputs As Collection, ByVal oStopNBar As CStopBase, _
        ByVal oStopNPP As CStopBase, ByVal nTargetType As OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType, ByVal bRetrain As Boolean, _
        ByVal bShowLong As Boolean, ByVal oLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork, ByVal oShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork, _
        ByVal sVBABaseName As String, ByVal bResearch As Boolean, ByVal fParameter As Single, ByVal sVBATargetLong As String, _
        ByVal sVBATargetShort As String, ByVal bCollect As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        Dim bLong As Boolean
        Dim bShort As Boolean
        Dim oNN As New OTNeuralNetworkSolver2008.CNeuralNetwork

        mdelAddParam = delAddParam

        'save name of workspace
        Me.msPath = sPath
        Me.msUniqueID = sUniqueID
        Me.mbNNReset = False

        'set long is visible flag
        Me.mbShowLong = bShowLong

        'save VBA specific information
        Me.msVBABaseName = sVBABaseName

        Me.mbExtraTargets = bResearch

        'save reference to the network objects
        Me.moLongNN = oLongNN
        Me.moShortNN = oShortNN

        'setup the ai editor control
        Me.ctlAIEditor1.Initialize(colInputs, System.IO.Path.GetFileNameWithoutExtension(Me.msPath), msVBABaseName & "Input", False, False, False, True, False, mdelAddParam)

        'setup the made target controls
        Call Me.ctlAITarget1.Initialize(System.IO.Path.GetFileNameWithoutExtension(Me.msPath), msVBABaseName & "Target", oStopNBar, oStopNPP, nTargetType, False, bResearch, fParameter, sVBATargetLong, sVBATargetShort, mdelAddParam)

        'setup the nn settings control
        Call Me.ctlNNSettings1.Initialize(oLongNN, oShortNN, bShowLong, True, bResearch, mdelAddParam)

        'check if the network exists
        Dim oConn As New OTUtility2008.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & Me.msPath)
        ' mbLong and mbShort are read only after this check, so the buttons below show what is
        ' stored in the database.
        oConn.Open()

        oNN.CheckNetworkExistance(oConn, msUniqueID, Me.mbLong, Me.mbShort, bLong, bShort)

        oConn.Close()
        oConn.Dispose()

        'update buttons
        Me.cmdReset.Visible = Me.mbLong Or Me.mbShort
        ' Retrain starts from the caller's value, but parameter mode further down forces it on and
        ' locks it.
        Me.chkRetrain.Checked = bRetrain
        If bResearch Then
            Me.chkCollect.Checked = bCollect
        End If

        ' Duplicate is offered only in research mode and only when a trained long network exists
        ' to copy.
        Me.cmdDuplicate.Visible = bResearch And Me.mbLong
        Me.chkCollect.Visible = bResearch

        If Not mdelAddParam Is Nothing Then

            Me.cmdReset.Enabled = False
            Me.chkRetrain.Checked = True
            Me.chkRetrain.Enabled = False

        End If

        'set the flag
        Me.mbDirty = False
        Me.mbInitialized = True
        oNN = Nothing

    End Sub

    ''' <summary>
    ''' Copies only when the long table exists and the short one does not, so an existing short
    ''' table is never overwritten and repeated clicks copy nothing more.
    ''' </summary>
    Private Sub CopyTable(ByVal oConn As OTUtility2008.CADOConnection, ByVal sTableLong As String, ByVal sTableShort As String)

        If oConn.TableExists(sTableLong) And Not oConn.TableExists(sTableShort) Then
            oConn.CopyTable(msPath, sTableLong, sTableShort)
        End If

    End Sub

    ''' <summary>
    ''' Reads the edited values back from the three child controls and the two check boxes; the
    ''' caller uses it after the dialog returns.
    ''' </summary>
    Public Sub GetValues(ByRef colInputs As Collection, ByRef oStopNBar As CStopBase, ByRef oStopNPP As CStopBase, ByRef nTargetType As OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType, _
            ByRef bRetrain As Boolean, ByRef bShowLong As Boolean, ByRef oLongNN As OTNeuralNetworkSolver2008.CNeuralNetwork, ByRef oShortNN As OTNeuralNetworkSolver2008.CNeuralNetwork, _
            ByRef fParameter As Single, ByRef sVBATargetLong As String, ByRef sVBATargetShort As String, ByRef bCollect As Boolean)

        Call Me.ctlAIEditor1.GetValues(colInputs)
        Dim nVBATargetID As Integer
        Call Me.ctlAITarget1.GetValues(oStopNBar, oStopNPP, nVBATargetID, fParameter, sVBATargetLong, sVBATargetShort)
        Call Me.ctlNNSettings1.GetValues(oLongNN, oShortNN, bShowLong)

        'assign
        nTargetType = CType(nVBATargetID, OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType)
        bRetrain = Me.chkRetrain.Checked

        bCollect = Me.chkCollect.Checked

    End Sub

    Private Function ValidateInput() As Boolean

        'check form for validity
        If Not Me.ctlAITarget1.ValidateInput Then Return False
        If Not Me.ctlNNSettings1.ValidateInput(True) Then Return False

        'return
        Return True

    End Function

End Class
