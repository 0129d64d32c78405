' Handles the menu, tree and error-list events of the script editor form, with a tree of script
' folders and their files on the left and a text editor on the right. Top-level tree nodes are
' folders under AppPath\VBA and their children are files. Selecting, deleting or compiling first
' calls SaveCode(False) so the editor's pending edits are saved before the selection or files
' change. DisplaySelection then loads the chosen file and sets msFileName, msCode and
' msSelectedNode. mnuEdit_Popup reads msFileName, the editor's selection and undo stack, and the
' clipboard to decide which Edit commands are available.
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008.modAppUtils
Imports OTUtility2008
Imports OTVBA2008.CIDE

Partial Public Class frmIDE
    Inherits frmBase

    ' Added for TextEditor

    '**************************************
    ' Menu Handlers
    '**************************************

    Private Sub mnuFileDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupDelete.Click, mnuFileDelete.Click
        ' Serves both File > Delete and the tree's popup Delete, so it acts on the tree's selected
        ' node rather than on msFileName.
        Const ksPROC As String = "mnuFileDelete_Click"
        Dim sStackTrace As String = String.Empty

        Try

            Dim oResult As DialogResult

            ' Pending edits to the open file are saved before anything about the tree or editor
            ' changes.
            SaveCode(False)

            ' A missing selection and a root node are rejected with different messages, because
            ' root nodes are folders and only a child node names a file.
            If (TreeView1.SelectedNode Is Nothing) Then
                MessageBox.Show(TL("Select a file to delete"), TL("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf (TreeView1.SelectedNode.Parent Is Nothing) Then
                MessageBox.Show(TL("Select a valid file to be deleted"), TL("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else

                ' Declarations
                Dim sSelectedNode As String = TreeView1.SelectedNode.Text
                Dim sParentNode As String = TreeView1.SelectedNode.Parent.Text
                Dim sFullPath As String = AppPath() & "\VBA\" & sParentNode & "\" & sSelectedNode

                oResult = MessageBox.Show(TL("Are you sure you want to delete '%1'?", sSelectedNode), TL("File Delete"), MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

                ' Only OK proceeds; Cancel or closing the box leaves the file, tree and editor
                ' untouched.
                If (oResult = DialogResult.OK) Then

                    ' The open-file state is cleared before the editor is reset so that no field
                    ' still refers to the file being removed.
                    msFileName = ""
                    msCode = ""

                    goMouse.Busy()

                    RemoveFileFromTree(sFullPath)

                    moTextEditorControl.NewFile()

                    ' This method deletes nothing on disk itself; the full path goes out through
                    ' the Delete event to the form's subscribers.
                    RaiseEvent Delete(sFullPath)

                    mbDirty = True
                    ' The form is marked dirty, and the editor is then reset or reloaded from
                    ' whatever node the tree selects after the removal.
                    DisplaySelection(TreeView1.SelectedNode)

                    goMouse.Done()

                End If

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            ' Exceptions are caught only when FilterNativeException returns True, and all other
            ' exceptions propagate. The log entry combines the managed stack trace with whatever
            ' text sStackTrace holds after the filter call. Every handler in this file uses the
            ' same pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuFilePrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilePrint.Click, mnuPopupPrint.Click
        Const ksPROC As String = "mnuFilePrint_Click"
        Dim sStackTrace As String = String.Empty

        Try

            Dim oPrintText As New CPrintText
            ' The print header is the parent folder plus the file name; for example, msFileName
            ' "C:\App\VBA\Signals\Cross.vb" gives "Signals\Cross.vb".
            Dim sPrintHeader As String = Path.GetFileName(Path.GetDirectoryName(msFileName)) & "\" & Path.GetFileName(msFileName)

            ' The editor's current text is printed, not the file on disk, so unsaved edits appear
            ' on paper.
            oPrintText.Print(sPrintHeader, "", moTextEditorControl.Text)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try


    End Sub

    Private Sub mnuEdit_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Popup
        Const ksPROC As String = "mnuEdit_Popup"
        Dim sStackTrace As String = String.Empty

        Try

            Dim bEnable As Boolean
            Dim bHasSelectedText As Boolean
            Dim iClpData As IDataObject
            Dim bCanPaste As Boolean

            ' An empty msFileName means no file is loaded, since DisplaySelection clears it for
            ' folders and empty selections, and then every Edit item is disabled.
            bEnable = (msFileName.Length > 0)

            ' Check to see if there is a selected block of code
            bHasSelectedText = moTextEditorControl.ActiveTextAreaControl.SelectionManager.HasSomethingSelected

            ' Check to see that there is something on the clipboard
            iClpData = Clipboard.GetDataObject
            ' AndAlso keeps GetDataPresent from being called when the clipboard returns Nothing;
            ' only text content enables Paste.
            bCanPaste = Not iClpData Is Nothing AndAlso iClpData.GetDataPresent(DataFormats.Text)

            ' Every item is first set from bEnable, which covers the commands with no extra
            ' condition (comment, indent, select all, go to). The lines below then narrow specific
            ' items, so they must stay after this loop or the loop would overwrite them.
            For Each oMenuItem As MenuItem In mnuEdit.MenuItems
                oMenuItem.Enabled = bEnable
            Next

            ' Undo and Redo also follow the document's undo stack, so they stay disabled on a
            ' freshly loaded file.
            mnuEditUndo.Enabled = (bEnable AndAlso moTextEditorControl.Document.UndoStack.CanUndo)
            mnuEditRedo.Enabled = (bEnable AndAlso moTextEditorControl.Document.UndoStack.CanRedo)

            mnuEditCut.Enabled = bEnable AndAlso bHasSelectedText
            mnuEditCopy.Enabled = bEnable AndAlso bHasSelectedText
            mnuEditPaste.Enabled = bEnable AndAlso bCanPaste
            mnuEditDelete.Enabled = bEnable AndAlso bHasSelectedText

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditUndo.Click
        Const ksPROC As String = "mnuEditUndo_Click"
        Dim sStackTrace As String = String.Empty

        Try

            ' This and the edit handlers that follow each forward one call to the editor; whether
            ' they can be reached from the menu is decided by mnuEdit_Popup.
            moTextEditorControl.Undo()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditRedo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditRedo.Click
        Const ksPROC As String = "mnuEditRedo_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.Redo()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try


    End Sub

    Private Sub mnuEditCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditCut.Click
        Const ksPROC As String = "mnuEditCut_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.CutText()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditCopy.Click
        Const ksPROC As String = "mnuEditCopy_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.CopyText()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditPaste.Click
        Const ksPROC As String = "mnuEditPaste_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.PasteText()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditDelete.Click
        Const ksPROC As String = "mnuEditDelete_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.Delete()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditComment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditComment.Click
        Const ksPROC As String = "mnuEditComment_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.AddCommentBlock()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditUncomment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditUncomment.Click
        Const ksPROC As String = "mnuEditUncomment_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.RemoveCommentBlock()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditIncreaseIndent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditIncreaseIndent.Click
        Const ksPROC As String = "mnuEditIncreaseIndent_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.IncreaseLineIndent()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditDecreaseIndent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditDecreaseIndent.Click
        Const ksPROC As String = "mnuEditDecreaseIndent_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.DecreaseLineIndent()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try


    End Sub

    Private Sub mnuEditSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditSelectAll.Click
        Const ksPROC As String = "mnuEditSelectAll_Click"
        Dim sStackTrace As String = String.Empty

        Try

            moTextEditorControl.SelectAll()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuEditGoTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditGoTo.Click
        Const ksPROC As String = "mnuEditGoTo_Click"
        Dim sStackTrace As String = String.Empty

        Try

            ' DisplaySelection disables the editor when no file is open and for files found in the
            ' script folders, so Go To does nothing in those cases.
            If Not moTextEditorControl.Enabled Then Exit Sub

            Dim iTotalNumberOfLines As Integer
            Dim iCurrentLineNumber As Integer
            Dim sLine As String

            iTotalNumberOfLines = moTextEditorControl.Document.TotalNumberOfLines

            ' Caret.Line counts from 0, so 1 is added to show the user a 1-based default; the
            ' caret on the first line shows "1".
            iCurrentLineNumber = moTextEditorControl.ActiveTextAreaControl.Caret.Line + 1
            sLine = InputBox(TL("Line number (1 - %1)", iTotalNumberOfLines), TL("Go To Line"), iCurrentLineNumber.ToString)

            ' InputBox returns an empty string on Cancel, so cancelling and clearing the box both
            ' do nothing.
            If sLine.Length > 0 Then
                ' IsNumeric also accepts text such as "12.5", and CInt then rounds it, so "12.5"
                ' becomes 12 and then index 11.
                If IsNumeric(sLine) = True Then
                    ' -1 here because the editor lines are 0 based..
                    iCurrentLineNumber = CInt(sLine) - 1
                    ' The upper clamp compares the typed value, not the rounded one. For example, 250
                    ' typed in a 100-line document gives CSng 250 > 99, so the caret goes to line
                    ' index 99, the last line.
                    If iCurrentLineNumber < 0 Then
                        ' Typing 0 or a negative number gives an index of -1 or less, which is
                        ' pinned to the first line.
                        iCurrentLineNumber = 0
                    ElseIf CSng(sLine) > (iTotalNumberOfLines - 1) Then
                        iCurrentLineNumber = iTotalNumberOfLines - 1
                    End If

                    ' Focus comes first so the caret move and scroll apply to the active text
                    ' area, and the old selection is cleared so it does not stay highlighted away
                    ' from the new caret.
                    moTextEditorControl.Focus()
                    moTextEditorControl.ActiveTextAreaControl.SelectionManager.ClearSelection()
                    moTextEditorControl.ActiveTextAreaControl.Caret.Line = iCurrentLineNumber
                    moTextEditorControl.ActiveTextAreaControl.ScrollToCaret()
                Else
                    MsgBox("You must enter a numeric value!", MsgBoxStyle.Exclamation)
                End If
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuBuildCompile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildCompile.Click
        Const ksPROC As String = "mnuBuildCompile_Click"
        Dim sStackTrace As String = String.Empty

        Try
            Dim sParentDirectory As String

            ' With nothing selected nothing is compiled. A root node names the folder itself,
            ' while a file node names its parent folder.
            If (TreeView1.SelectedNode Is Nothing) Then Exit Sub
            If (TreeView1.SelectedNode.Parent Is Nothing) Then
                sParentDirectory = TreeView1.SelectedNode.Text
            Else
                sParentDirectory = TreeView1.SelectedNode.Parent.Text
            End If

            goMouse.Busy()

            ' Pending edits are saved before the Compile event is raised.
            SaveCode(False)

            ' A global folder is compiled as the global project with an empty project name; any
            ' other folder is compiled as a user project named after the folder.
            If IsGlobalDirectory(AppPath() & "\VBA\" & sParentDirectory) Then
                RaiseEvent Compile(Me, enuVBACompileProject.Global, "", True)
            Else
                RaiseEvent Compile(Me, enuVBACompileProject.User, sParentDirectory, True)
            End If

            goMouse.Done()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuBuildCompileAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildCompileAll.Click
        Const ksPROC As String = "mnuBuildCompileAll_Click"
        Dim sStackTrace As String = String.Empty

        Try

            ' Unlike Compile, this needs no tree selection.
            SaveAndCompile(True)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

#Region " Help "

    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click
        Const ksPROC As String = "mnuHelpContents_Click"
        Dim sStackTrace As String = String.Empty

        Try

            ' All three help commands open the same help file in AppPath; only the view shown
            ' differs.
            CHTMLHelp.DisplayContents(Me, AppPath() & "\OmniTrader_Professional_Help.chm")

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuHelpIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpIndex.Click
        Const ksPROC As String = "mnuHelpIndex_Click"
        Dim sStackTrace As String = String.Empty

        Try

            CHTMLHelp.DisplayIndex(Me, AppPath() & "\OmniTrader_Professional_Help.chm")

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub mnuHelpSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpSearch.Click
        Const ksPROC As String = "mnuHelpSearch_Click"
        Dim sStackTrace As String = String.Empty

        Try

            CHTMLHelp.DisplaySearch(Me, AppPath() & "\OmniTrader_Professional_Help.chm")

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

#End Region

#Region " Tree View "

    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        Const ksPROC As String = "TreeView1_AfterSelect"
        Dim sStackTrace As String = String.Empty

        Try

            ' Ok, now we've selected something.. lets turn it into something for the editor

            ' Save Code
            SaveCode(False)

            ' Display the code
            DisplaySelection(e.Node)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub TreeView1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseUp
        Const ksPROC As String = "TreeView1_MouseUp"
        Dim sStackTrace As String = String.Empty

        Try

            If (e.Button = Windows.Forms.MouseButtons.Right) Then
                ' The node under the pointer is selected before the popup opens so that popup
                ' Delete and Print act on it. A programmatic change raises AfterSelect, which
                ' saves and loads as for a click. Right-clicking empty space gives Nothing, so
                ' popup Delete then reports that no file is selected.
                TreeView1.SelectedNode = TreeView1.GetNodeAt(e.X, e.Y)
                mnuPopup.Show(TreeView1, New Point(e.X, e.Y))
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the file for a tree node into the editor, or clears and disables the editor when the
    ''' node is not a file.
    ''' </summary>
    Private Sub DisplaySelection(ByVal oNode As TreeNode)

        ' msSelectedNode ends as the node's text whenever a node is given and stays empty only for
        ' Nothing.
        msSelectedNode = ""

        ' If there is no node, if we are at the root or if the node has children...
        '.. clear the editor
        If (oNode Is Nothing) OrElse (oNode.Parent Is Nothing) OrElse (oNode.GetNodeCount(False) > 0) Then
            ' A disabled editor with no line numbers marks "no file". The empty msFileName set
            ' below also disables the Edit menu on its next popup.
            moTextEditorControl.Enabled = False
            moTextEditorControl.NewFile()
            moTextEditorControl.ShowLineNumbers = False
            msCode = ""
            msFileName = ""
        Else
            moTextEditorControl.Enabled = True
            moTextEditorControl.ShowLineNumbers = True

            Dim sDir As String

            sDir = AppPath() & "\VBA\"

            ' Else, it is (hopefully) a script file
            ' Determine file...
            If File.Exists(sDir & oNode.Parent.Text & "\" & oNode.Text) Then
                LoadCode(sDir & oNode.Parent.Text & "\" & oNode.Text)
            ElseIf File.Exists(sDir & GetScriptDirectory(enumVBAScriptType.Indicator_Script, oNode.Parent.Text) & "\" & oNode.Text) Then
                LoadCode(sDir & GetScriptDirectory(enumVBAScriptType.Indicator_Script, oNode.Parent.Text) & "\" & oNode.Text)
                ' Files found in a script folder are shown read-only: this overrides the Enabled =
                ' True set above, after LoadCode has run.
                moTextEditorControl.Enabled = False
                msSelectedNode = oNode.Text
            ElseIf File.Exists(sDir & GetScriptDirectory(enumVBAScriptType.CIS_Script, oNode.Parent.Text) & "\" & oNode.Text) Then
                LoadCode(sDir & GetScriptDirectory(enumVBAScriptType.CIS_Script, oNode.Parent.Text) & "\" & oNode.Text)
                moTextEditorControl.Enabled = False
            ElseIf File.Exists(sDir & GetScriptDirectory(enumVBAScriptType.Signal, oNode.Parent.Text) & "\" & oNode.Text) Then
                LoadCode(sDir & GetScriptDirectory(enumVBAScriptType.Signal, oNode.Parent.Text) & "\" & oNode.Text)
                moTextEditorControl.Enabled = False
            Else
                ' When no candidate exists, the direct path is passed to LoadCode anyway, and the
                ' editor stays enabled.
                LoadCode(sDir & oNode.Parent.Text & "\" & oNode.Text)
            End If
        End If

        If oNode IsNot Nothing Then
            msSelectedNode = oNode.Text
        End If

    End Sub

#End Region

#Region " Error Handlers "

    Private Sub txtBuild_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBuild.DoubleClick
        Const ksPROC As String = "txtBuild_DoubleClick"
        Dim sStackTrace As String = String.Empty

        Try

            ' Double-clicking a line of build output or runtime errors hands that text box to
            ' ProcessErrorLine; both lists share the same routine.
            ProcessErrorLine(txtBuild)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

    Private Sub txtRuntimeErrors_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRuntimeErrors.DoubleClick
        Const ksPROC As String = "txtRuntimeErrors_DoubleClick"
        Dim sStackTrace As String = String.Empty

        Try

            ProcessErrorLine(txtRuntimeErrors)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub

#End Region

End Class
