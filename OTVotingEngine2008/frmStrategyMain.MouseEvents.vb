Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.MemoryStream
Imports System.IO.Path
Imports AlbeTix
Imports AlbeTix.modMain
Imports AlbeTix.modStatistics
Imports AlbeTix.modVariables
Imports AlbeTix.modOTFunctions
Imports AlbeTix.modLocalize
Imports AlbeTix.frmTextOutput
Imports AlbeTix.CNSDPBase
Imports AlbeTix.CStrategyBlockBase
Imports AlbeTix.modResources
Imports OTVBA2008.CIDE
Imports VB = Microsoft.VisualBasic

Partial Friend Class frmStrategyMain
	Inherits AlbeTix.frmBase

	'Drag / Add Variables

	'Initial Drag / Move Variables


    Private Sub pnlFlowChart_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlFlowChart.Paint
        Dim sNative As String = String.Empty

        Try

            Dim i As Integer
            Dim nBlockType As Integer
            Dim nLeft As Integer
            Dim nTop As Integer
            Dim nHeight As Integer
            Dim ctlOrigBlock As ctlBlock
            Dim oGraphics As Graphics
            Dim ctlpen As New Pen(Color.Black)

            'If flowchart is NOT ready to be painted at this time (because paint event occurs before
            'any blocks on flowchart are ready (block not instanced yet for first paint event) then
            'exit sub
            If mbPaintFlowChart = False Then
                ctlpen.Dispose()
                Exit Sub
            End If

            'Instantiate graphics object
            oGraphics = pnlFlowChart.CreateGraphics
            For i = 0 To pnlFlowChart.Controls.Count - 1
                'First, determine if object is a block or a timeframe or something else
                'if a block, draw connecting line from parent or child to this block
                If TypeOf pnlFlowChart.Controls.Item(i) Is ctlBlock Then
                    ctlOrigBlock = pnlFlowChart.Controls.Item(i)

                    With ctlOrigBlock
                        Select Case .Name
                            Case msLastChildBlockID
                                DrawChildBlockConnection(ctlOrigBlock, oGraphics, ctlpen)
                            Case msLastParentBlockID
                                DrawParentBlockConnection(ctlOrigBlock, oGraphics, ctlpen)
                        End Select
                    End With

                    'Reinitialize pen to same color as rest of the block connecting lines (if just reset to red)
                    ctlpen.Dispose()
                    ctlpen = New Pen(Color.Black)

                    'This routine draws only the connecting lines to the current block
                    'First, determine if a parent-child connection is being made.
                    'If so, draw connecting lines from child block to parent block.

                    SetOffsets(ctlOrigBlock, nLeft, nTop, nHeight)
                    DrawConnectingLine(ctlOrigBlock, oGraphics, ctlpen, nLeft, nTop, nHeight)
                    DrawArrow(ctlOrigBlock, oGraphics, ctlpen, nLeft, nTop, nHeight)
                    DrawSignalForBlock(ctlOrigBlock, oGraphics)
                End If
            Next i

            ctlpen.Dispose()
            oGraphics.Dispose()
            'Draw rectangle - only used when moving block or when dragging new block over flowchart
            'Set up block variable to check when validating new drag and drop
            If Len(msBlockID) > 0 Then
                Call HighlightBlock(msBlockID)
            End If

            'To avoid flickering lines due to constant redraws for either rectangle or lines,
            'use the mbDrawRect flag to turn on and off the drawing of the rectangle in the mouse move section
            If mbDrawRect = True Then
                Call DrawReversibleRect()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)

        End Try
    End Sub

    Private Sub frmStrategyMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim sNative As String = String.Empty

        Try

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then
                Return
            End If

            If e.KeyData = Keys.Delete Then
                DeleteBlock(msBlockID)
            ElseIf e.KeyCode = Keys.C And e.Control = True Then
                BlockCopy()
            ElseIf e.KeyCode = Keys.X And e.Control = True Then
                If BlockCopy() = True Then
                    DeleteBlock(msBlockID)
                End If
            ElseIf e.KeyCode = Keys.V And e.Control = True Then
                BlockPaste()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try


    End Sub

	'Don't inherit LabelMouseUp form CVotingEngineLib - this is a custom event to handle drag/move/add
	Private Sub LabelMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNative As String = String.Empty

        Try

            Dim oBlock As CStrategyBlockBase
            Dim sNewBlockID As String

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub
            If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub

            If OutsideFlowChart() = True Then
                ResetMove()
                Exit Sub
            End If

            If Len(msAddProgID) = 0 Then Exit Sub

            'Previous to 7.0.24 had UI-block ("add") and non-UI block ("drag") code
            'Migrated both to same location as UI-blocks that saved their settings upon creation
            'for configuration in "Edit Settings" can be set up with "add" functionality
            'i.e. upon creation, same initial values are saved for "edit" settings now
            oBlock = CVotingEngineLib.CreateStrategyBlock(msAddProgID)
            sNewBlockID = DragAddBlock(oBlock, msLastChildBlockID, msLastParentBlockID)

            If Len(sNewBlockID) > 0 Then
                oBlock.DeleteSettings(msStrategyPath)
                oBlock.LoadSettings(msStrategyPath, msProfilePath, msResultsPath, "")
                UpdateBlockDescription(oBlock.UniqueID, oBlock.Description)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try

	End Sub

	Private Sub BlockCopy(ByVal oCopy As ctlBlock)

		msBlockID = oCopy.Name
		Call BlockCopy()

	End Sub

	Private Function BlockCopy() As Boolean

		Dim oBlock As CStrategyBlockBase
		Dim oStream As New MemoryStream()
        Dim formatter As New BinaryFormatter()
        Dim oTree As CVotingTree
        Dim colTree As SortedList

		With oStream

			If Len(msBlockID) = 0 Then Exit Function

			colTree = moTree.GetTreeCollection()

			oTree = CType(colTree.Item(msBlockID), CVotingTree)
			If oTree Is Nothing Then Exit Function

			oBlock = oTree.moBlock

			formatter.Serialize(oStream, oBlock)

			.Close()

			Clipboard.SetDataObject(oStream.ToArray)

			Return True

		End With

	End Function

    Private Sub BlockPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNative As String = String.Empty

        Try

            BlockPaste()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try

    End Sub

    Private Sub BlockPaste()

        Dim oData As IDataObject = Clipboard.GetDataObject()
        Dim bytes() As Byte
        Dim oStream As MemoryStream
        Dim formatter As New BinaryFormatter()
        Dim oBlock As CStrategyBlockBase
        Dim sParentID As String = ""
        Dim oTreeParent As CVotingTree
        Dim sNewBlockID As String

        Dim sCompileErrors As String
        Dim oErrors As OTVBA2008.CIDE.VBAErrorMsg()

        If oData.GetDataPresent("System.Byte[]") = False Then Exit Sub

        goMouse.Busy()

        Try

        bytes = oData.GetData("System.Byte[]")
        oStream = New MemoryStream(bytes)
        ' The clipboard may hold any process's bytes: only the types BlockCopy writes are read.
        formatter.Binder = New CBlockClipboardBinder()
        oBlock = formatter.Deserialize(oStream)

        goProcess.ProcessMajor = TL("Copying block: %1", oBlock.Name)

        'If copied block was an orphan (no children or parent) then you are pasting to the top level tree
        'If copied block was not an orphan, then its parent is the ID of the block to paste to
        oTreeParent = GetTopParent(moTree.GetTreeCollection(), msBlockID)
        If oTreeParent Is Nothing = False Then
            If oTreeParent.maoTree(0).moBlock.UniqueID = oTreeParent.moBlock.UniqueID Then
                sParentID = oTreeParent.moBlock.UniqueID
            End If
        End If

        sNewBlockID = DragAddBlock(oBlock, msBlockID, sParentID)

        If Len(sNewBlockID) > 0 Then
            oBlock.DeleteSettings(msStrategyPath)
            oBlock.SaveSettings(msStrategyPath, True)
            oBlock.LoadSettings(msStrategyPath, msProfilePath, msResultsPath, "")
            'Have to compile strategy file after add
            If OTVBA2008.CIDE.GetInstance.Compile(enuVBACompileProject.vbProjectStrategy, _
                                GetFileNameWithoutExtension(msStrategyPath), _
                                    False, False, True, True, oBlock.SettingsDate, sCompileErrors) = True Then
                'Failure in the form of VBA errors (error during compile)
                'Save as strategy name so script naming is nicer in Messages window
                oErrors = OTVBA2008.CIDE.GetFailedFileVBAErrorMsg(sCompileErrors)
                OTVBA2008.CIDE.DeleteFailedScripts(oErrors, enumVBAScriptType.vbStrategyScript, GetFileNameWithoutExtension(msStrategyPath))
            End If

            UpdateBlockDescription(oBlock.UniqueID, oBlock.Description)
        End If

        Finally
        goMouse.Done()
        goProcess.ProcessMajor = ""
        End Try

    End Sub

    Private Function DragAddBlock(ByVal oBlock As CStrategyBlockBase, ByVal sLastChildBlockID As String, ByVal sLastParentBlockID As String) As String

        Dim sNewBlockID As String
        Dim oParent As CVotingTree
        Dim oChild As CVotingTree
        Dim oTree As SortedList
        Dim nAnswer As VB.MsgBoxResult

        'Wrap DragAddBlock inside function. If false then ResetMove and Exit Sub
        If TypeOf oBlock Is CBlockClassicARM2R2Voting Or TypeOf oBlock Is CBlockClassicARM2R3Voting Then
            nAnswer = MsgBox( _
                TL("This ARM2 block was specifically designed to work within the framework of an ARM2 Strategy.\n" & _
                   "To experiment with ARM2, Nirvana suggests starting with a copy one of the default ARM2 strategies, \n" & _
                   "and modifying the copy as required.") & vbCrLf & vbCrLf & _
                 TL("Are you sure you want to add the ARM2 block to this strategy?"), _
               MsgBoxStyle.Exclamation + MsgBoxStyle.YesNoCancel, TL("Adding ARM2 Block"))

            If nAnswer <> MsgBoxResult.Yes Then
                Call ResetMove()
                Return ""
            End If

        End If

        sNewBlockID = NewUniqueID(oBlock.Name)

        'New added block
        'Check if the first block has been added
        If moTree Is Nothing Then
            'This is the first block added to the strategy
            moTree = New CVotingTree(oBlock, sNewBlockID, 0)
        Else
            If moTree.moBlock Is Nothing Then
                moTree = New CVotingTree(oBlock, sNewBlockID, 0)
            Else
                oTree = moTree.GetTreeCollection()
                oChild = oTree.Item(sLastChildBlockID)
                oParent = oTree.Item(sLastParentBlockID)

                Call InsertNewTree(oTree, oBlock, sNewBlockID, oChild, oParent)
            End If
        End If

        Call ResetMove()
        Call ReInitialize(sNewBlockID)

        Return sNewBlockID

    End Function

    Private Sub LabelMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNative As String = String.Empty

        Try

            Dim nWidth As Integer
            Dim nHeight As Integer

            nWidth = mnCurrentBlockWidth \ 2
            nHeight = mnCurrentBlockHeight \ 2

            Dim oControl As Control
            oControl = sender
            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub
            If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
            'Blank out msBlockID to make sure red rect is not drawn since it is not a block that is being moved but is being added
            'to the tree instead
            msBlockID = ""
            pnlFlowChart.Invalidate()
            mnOffsetX = nWidth
            mnOffsetY = nHeight
            'Mouse is down to signal beginning of move - set mbDrawReversibleRect to true
            mnX = Me.fraBlocks.Location.X + oControl.Location.X + e.X
            mnY = Me.fraBlocks.Location.Y + (oControl.Location.Y) + e.Y
            mbDragging = True

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)

        End Try

    End Sub

	Private Sub LabelMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNative As String = String.Empty

        Try

            Dim oControl As Control
            Dim sLastBlockID As String
            Dim sLastParentID As String
            oControl = sender

            sLastBlockID = ""
            sLastParentID = ""

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub
            If mbDragging = False Then Exit Sub
            If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
            If Len(CStr(oControl.Tag)) = 0 Then Exit Sub

            'Add Block
            msAddProgID = oControl.Tag

            goMouse.Dragging = True
            'first time mouse is invoked, moLastRect will be nothing and
            'moNewRect will be changed from nothing to an actual rectangle
            If mbDrawRect = True Then Call DrawReversibleRect()

            sLastBlockID = msLastChildBlockID
            sLastParentID = msLastParentBlockID
            mnX = Me.fraBlocks.Location.X + oControl.Location.X + e.X
            mnY = Me.fraBlocks.Location.Y + (oControl.Location.Y) + e.Y
            mbDrawRect = True

            DetermineCurrentChildParentBlocks(msLastChildBlockID, msLastParentBlockID)

            'If the block being moved is an orphan block and is moved to the row of blocks that it came from
            'just paint it back on there like it was orphaned and moved back to its origin
            'Also, the move is identical to the case where the block is moved back on top of itself which is inferred by the DetermineCurrentChildParentBlocks
            'subroutine which passes back blank if there is a possible orphan move and the user moves back onto its original spot
            'Can't have an orphan move back to the row it came from
            If Len(msLastChildBlockID) = 0 And Len(msLastParentBlockID) = 0 Then
                'Determine if block has been moved onto an existing location on the tree (final tier) - need to check possibility
                'of final tier block being moved down but rather than having a child, it is being moved onto the parent block as the
                'final tier block in a new sub-branch (from an existing parent)
                msLastParentBlockID = DetermineFirstHorizontalParent()
                'It's not a case where a parent was moved onto a first tier child
                'Determine if child was moved onto a parent (final tier)
                If Len(msLastParentBlockID) = 0 Then
                    msLastParentBlockID = DetermineVerticalParent()
                    msLastChildBlockID = DetermineFinalHorizontalParent()
                    If Len(msLastChildBlockID) > 0 Then msLastParentBlockID = ""
                End If
            End If

            'Reset the last rect so that the first time there is no rect it creates one and not for teh consecutive onesd
            If StrComp(sLastBlockID, msLastChildBlockID, CompareMethod.Text) = 0 And StrComp(sLastParentID, msLastParentBlockID, CompareMethod.Text) = 0 Then
                'Rectangle is inside block - don't do anything
                Call DrawReversibleRect()
            Else
                pnlFlowChart.Invalidate()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)

        End Try

	End Sub

    Private Sub BlockDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNative As String = String.Empty

        Try

            Dim oVotingBlock As ctlBlock
            oVotingBlock = sender
            Dim oStrategyBlock As CStrategyBlockBase
            Dim oResult As CVotingResultBase
            Dim oSignals As CVotingSignalsBase

            oStrategyBlock = mcolStrategies.Item(oVotingBlock.Name)

            'Take found block and assign it's delegate parameter to its delegate parameter
            'The delegate parameter was assigned to the found block by a find done in the VerifyStrategy function
            'that ensures only one delegate parameter is in the strategy
            If mbEditMode = True Or Not mdelAddParam Is Nothing Then
                If mbDragging = True Then
                    'Reinitialize move variable to turn off rectangle painting (so rectangle doesn't come up when added block is double clicked
                    goMouse.Dragging = False
                    mbDrawRect = False
                    mbDragging = False
                End If

                'Edit block
                oStrategyBlock.EditSettingsEx("", msStrategyPath, mdelAddParam)
                oVotingBlock.lblDescription.Text = oStrategyBlock.Description
            Else
                oSignals = moSignals.GetSignals(oStrategyBlock.UniqueID)
                oResult = moResult.GetResult(oStrategyBlock.UniqueID, moDP.Symbol, moDP.Country, moDP.Exchange, moDP.SymbolType)
                oStrategyBlock.ClickVote(1, 1, "", oStrategyBlock.UniqueID, moDP, oResult, oSignals, moSymbol, _
                  moDP.Periodicity, moDP.Compression, mnRec, msStrategyPath)
            End If
            If Len(msBlockID) > 0 Then
                Call HighlightBlock(msBlockID)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)

        End Try


    End Sub

    Private Sub BlockMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNative As String = String.Empty

        Try

            Dim ctlSender As ctlBlock
            Dim nReturnVal As MsgBoxResult
            ctlSender = sender
            nReturnVal = MsgBoxResult.Yes

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub
            If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub

            If FalseDrag() = True Or mbIgnoreMouseUp = True Then
                'routine used to determine if just a click (and at same location) and not an actual movement
                Call ResetMove()
                Exit Sub
            End If

            'This part of the routine will execute if the control mouse was called by an actual
            'drag and drop. It will attempt to move the picture box or command button to the new location
            'This will make sure that the vote block is being dragged to an allowed location and not, for example
            'being moved to a location where this block is both the parent and the child
            If Len(msBlockID) > 0 Then
                If Len(msLastChildBlockID) = 0 And Len(msLastParentBlockID) = 0 Then
                    mbPaintFlowChart = False
                    nReturnVal = MsgBox("Are you sure you want to delete this block?", MsgBoxStyle.YesNoCancel, "Delete block")
                    mbPaintFlowChart = True
                End If

                If nReturnVal = MsgBoxResult.Yes Then
                    Call MoveTree(moTree.GetTreeCollection())
                End If
                Call ResetMove()
                Call ReInitialize("")
                Me.FormBorderStyle = Me.FormBorderStyle

            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try


    End Sub

    Private Sub BlockMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNative As String = String.Empty

        Try

            Dim nWidth As Integer
            Dim nHeight As Integer

            nWidth = mnCurrentBlockWidth \ 2
            nHeight = mnCurrentBlockHeight \ 2

            Dim oControl As ctlBlock
            oControl = sender
            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub
            'Blank out msBlockID to make sure red rect is not drawn since it is not a block that is being moved but is being added
            'to the tree instead
            'even if this isn't a left click, blank it out so a rectangle isn't drawn everywhere they click on the chart
            'Clicks on blocks is handled by the block-click event
            msBlockID = ""
            pnlFlowChart.Invalidate()

            'connection variable - get current block's name
            'Used in divided flowchart environment to tell which block is being connected to and from
            msBlockID = oControl.Name
            Call HighlightBlock(msBlockID)

            If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
            'If RM is down don't allow the drag to take effect
            If oControl.LastMouseButton = Windows.Forms.MouseButtons.Right Then
                mbIgnoreMouseUp = True
                Exit Sub
            Else
                mbIgnoreMouseUp = False
            End If


            'When block first clicked - keep bool flags to indicate initial child and parent block that are to be removed in case they are removed. if there are no child or parent blocks, then it is an ORPHAN and the block
            'is simply moved to the new location AND REMOVED as the child and parent
            msStartChildBlockID = ""
            msStartParentBlockID = ""
            mnOffsetX = e.X
            mnOffsetY = e.Y
            mnX = oControl.Location.X + nWidth
            mnY = oControl.Location.Y + nHeight
            'code to determine the initial parent and/or child to remove if block is moved
            'Also handles the case where a block is moved from its original spot
            'The return value lets you know if it was a block move or no movement at all
            'Store original block location for when block is actually moved but not dropped onto another block or into another location
            moBlockOrigLocation = oControl.Location
            Call DetermineInitialChildParentBlocks(msStartChildBlockID, msStartParentBlockID)
            'If msStartChildBlockID and the msStartParentBlockID vars are blank then you have an orphan move so paint the block back where it came from
            If Len(msStartChildBlockID) = 0 And Len(msStartParentBlockID) = 0 Then
                'user is moving the first block without connecting to the original block
                'the original block up to the current block needs to be moved as well
                'so get the first block and add it to the move block list
                msStartChildBlockID = DetermineFirstChild(msBlockID)
            End If
            'Mouse is down to signal beginning of move - set mbDrawReversibleRect to true
            mbDragging = True

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)

        End Try

    End Sub

	Private Sub BlockMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNative As String = String.Empty

        Try

            Dim oControl As ctlBlock
            Dim sLastBlockID As String
            Dim sLastParentID As String
            oControl = sender

            sLastBlockID = ""
            sLastParentID = ""

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub
            If mbDragging = False Then Exit Sub
            If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
            If oControl.LastMouseButton = Windows.Forms.MouseButtons.Right Then Exit Sub

            If mbDragging = True Then
                'first time mouse is invoked, moLastRect will be nothing and
                'moNewRect will be changed from nothing to an actual rectangle
                If mbDrawRect = True Then Call DrawReversibleRect()
                mbDrawRect = True
                goMouse.Dragging = True

                mnX = oControl.Location.X + e.X
                mnY = oControl.Location.Y + e.Y

                'Need to store last child and parent blocks in temp variables to be compared with desired blocks here
                'If not equal, then DO NOT DRAW rectangle in the moved-to location since in between the time it is drawn
                'there is a possibility that the user will move to an invalied location that would only cause the flowchar to
                'constantly be repainted repeatedly, causing flickering
                sLastBlockID = msLastChildBlockID
                sLastParentID = msLastParentBlockID

                Call DetermineCurrentChildParentBlocks(msLastChildBlockID, msLastParentBlockID)
                'If the block being moved is an orphan block and is moved to the row of blocks that it came from
                'just paint it back on there like it was orphaned and moved back to its origin
                'Also, the move is identical to the case where the block is moved back on top of itself which is inferred by the DetermineCurrentChildParentBlocks
                'subroutine which passes back blank if there is a possible orphan move and the user moves back onto its original spot
                'Can't have an orphan move back to the row it came from
                If Len(msLastChildBlockID) = 0 And Len(msLastParentBlockID) = 0 Then
                    'Determine if block has been moved onto an existing location on the tree (final tier) - need to check possibility
                    'of final tier block being moved down but rather than having a child, it is being moved onto the parent block as the
                    'final tier block in a new sub-branch (from an existing parent)
                    msLastParentBlockID = DetermineFirstHorizontalParent()
                    'It's not a case where a parent was moved onto a first tier child
                    'Determine if child was moved onto a parent (final tier)
                    If Len(msLastParentBlockID) = 0 Then
                        msLastParentBlockID = DetermineVerticalParent()
                        msLastChildBlockID = DetermineFinalHorizontalParent()
                        If Len(msLastChildBlockID) > 0 Then msLastParentBlockID = ""
                    End If
                End If

                'Reset the last rect so that the first time there is no rect it creates one and not for teh consecutive onesd
                If StrComp(sLastBlockID, msLastChildBlockID, CompareMethod.Text) = 0 And StrComp(sLastParentID, msLastParentBlockID, CompareMethod.Text) = 0 Then
                    'Rectangle is inside block - don't do anything
                    Call DrawReversibleRect()
                Else
                    pnlFlowChart.Invalidate()
                End If

            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)

        End Try

    End Sub

    Private Sub DeleteBlock(ByVal sBlockID As String)
        Dim oBlock As ctlBlock
        Dim oControl As Control

        If Len(sBlockID) = 0 Then Exit Sub

        For Each oControl In pnlFlowChart.Controls
            If oControl.Name = sBlockID Then
                oBlock = oControl
                Call DeleteBlock(oBlock)
                Exit Sub
            End If
        Next oControl

    End Sub

    Private Sub DeleteBlock(ByVal oBlock As ctlBlock)
        Dim sNative As String = String.Empty

        Try

            Call DeleteBlock(oBlock, False)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    Private Sub DeleteBlock(ByVal oBlock As ctlBlock, ByVal bSilent As Boolean)

        Dim nWidth As Integer
        Dim nHeight As Integer
        Dim nReturnVal As MsgBoxResult = MsgBoxResult.Yes
        Dim oCurrentTree As CVotingTree
        Dim oChildTree As CVotingTree
        Dim oParentTree As CVotingTree
        Dim colTree As SortedList

        nWidth = mnCurrentBlockWidth \ 2
        nHeight = mnCurrentBlockHeight \ 2

        If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then
            Exit Sub
        End If

        If bSilent Then
            nReturnVal = MsgBoxResult.Yes
        Else
            nReturnVal = MsgBox("Are you sure you want to delete this block?", MsgBoxStyle.YesNoCancel, "Delete block")
        End If


        mnX = oBlock.Location.X + nWidth
        mnY = oBlock.Location.Y + nHeight
        If nReturnVal = MsgBoxResult.Yes Then

            Call DetermineInitialChildParentBlocks(msStartChildBlockID, msStartParentBlockID)

            'If the starting child block is equal to the selected block then do not delete the start child block
            If msStartChildBlockID = oBlock.Name Then
                msStartChildBlockID = ""
            End If

            colTree = moTree.GetTreeCollection()
            oCurrentTree = colTree.Item(oBlock.Name)
            oChildTree = colTree.Item(msStartChildBlockID)
            oParentTree = colTree.Item(msStartParentBlockID)

            If oParentTree Is Nothing = False Then
                If oParentTree.maoTree.Length = 0 Then
                    oParentTree = Nothing
                    msStartParentBlockID = ""
                End If
            End If

            Call DeleteTree(colTree, oCurrentTree, oChildTree, oParentTree)
            Call ResetMove()
            Call ReInitialize("")

        End If

    End Sub

	Private Function SaveChanges() As MsgBoxResult

		Dim sErrors As String

        SaveChanges = MsgBoxResult.Yes

        If mbEditMode Then
            sErrors = ValidateStrategy()
            If Len(sErrors) > 0 Then
                SaveChanges = MsgBox(sErrors & vbCrLf & vbCrLf & TL("Would you like to save anyway?"), MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, TL("Invalid Strategy"))
                If SaveChanges <> MsgBoxResult.Yes Then Exit Function
            End If

            Call SaveTimeframes()
        End If

    End Function

    Private Sub cmdProbeNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdProbeNext.Click
        Dim sNative As String = String.Empty

        Try

            If (mnRec + 1) < moDP.NumRec Then
                Call Terminate()
                Call InitVoteProbeMode(msStrategyPath, msProfilePath, msResultsPath, moTree, msProfileName, _
                  msStrategyName, mcolAllTimeFrames, mcolEnabledTimeFrames, mbAllTimeFrames, Me.Text, _
                    moDP, moSignals, moSymbol, moResult, (mnRec + 1))
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNative)

            Call LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)

        End Try

    End Sub

End Class

''' <summary>
''' Binds only the types that BlockCopy puts on the clipboard: a block, the settings and networks
''' it holds, and the framework types these are made of. Any other type stops the paste.
''' </summary>
Friend NotInheritable Class CBlockClipboardBinder
    Inherits System.Runtime.Serialization.SerializationBinder

    Private Shared ReadOnly maoTypes() As Type = {GetType(CIni), GetType(OTNeuralNetworkSolver2008.CNeuralNetwork), GetType(DataTable), _
        GetType(SortedList), GetType(CaseInsensitiveComparer), GetType(Globalization.CompareInfo), GetType(Globalization.SortVersion), _
        GetType(Guid), GetType(Version), GetType(System.Collections.Generic.List(Of Single))}

    Public Overrides Function BindToType(ByVal sAssemblyName As String, ByVal sTypeName As String) As Type
        Dim oType As Type = Type.GetType(sTypeName & ", " & sAssemblyName, False)

        If oType IsNot Nothing AndAlso (GetType(CStrategyBlockBase).IsAssignableFrom(oType) OrElse oType.IsEnum OrElse Array.IndexOf(maoTypes, oType) >= 0) Then Return oType
        Throw New System.Runtime.Serialization.SerializationException("Not a strategy block: " & sTypeName)
    End Function

End Class
