' Hosts the script editor in the IDE form, turns key presses and File/popup menu clicks into save,
' compile, print and help actions, and creates new script files and project folders under
' AppPath\VBA. The handlers share a few fields. moTextEditorControl is the editor, msFileName is
' empty when no file is open, msCode is used by Save As, and moFilePathTable maps each bare file
' name to its full path. InitializeEditorControl has to run before any other member touches
' moTextEditorControl, because none of them check it for Nothing. Most handlers catch an exception
' only when FilterNativeException returns True, and then log it through LogError with sCallStack
' appended.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports AlbeTix.modTypes
Imports AlbeTix.modStatusInfo

Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008.modAppUtils
Imports AlbeTix.modRegistry
Imports AlbeTix.modStatic

Partial Public Class frmIDE
    Inherits AlbeTix.frmBase

#Region "Editor interface"

    ''' <summary>
    ''' Builds the editor, adds it to pnlTopFill and applies display settings between SuspendLayout
    ''' and ResumeLayout, so the layout is computed once, after all properties are set.
    ''' </summary>
    Public Sub InitializeEditorControl()
        Const PROC_NAME As String = MODULE_NAME & "." & "InitializeEditorControl"

        Dim sCallStack As String = String.Empty

        Try

            ' Instantiate the editor
            moTextEditorControl = New Editor.TextEditorControl(mbADVANCDEDMODE, AppPath, msLanguageDll, True, True)

            ' Set up editor parameters
            moTextEditorControl.SuspendLayout()

            ' Dock the editor control
            moTextEditorControl.Name = "TextEditorControl"
            ' The control is added to the panel before it is sized, because its size is taken from
            ' the panel's current client dimensions.
            pnlTopFill.Controls.Add(moTextEditorControl)

            moTextEditorControl.Location = New Point(4, 4)
            ' Leaves a 4-pixel border on every side, e.g. a 800x600 panel gives a 792x592 editor
            ' at (4,4). Anchoring on all four edges keeps that border as the panel resizes.
            moTextEditorControl.Size = New Size(pnlTopFill.Width - 8, pnlTopFill.Height - 8)
            moTextEditorControl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right

            ' With TabStop False, the Tab key never moves focus into the editor. This matches
            ' OnKeyDown, which leaves Tab to the editor once it already has focus.
            moTextEditorControl.IsIconBarVisible = False
            moTextEditorControl.ShowVRuler = True
            moTextEditorControl.TabStop = False
            moTextEditorControl.TextEditorProperties.VerticalRulerRow = 599 ' The right-margin column
            moTextEditorControl.ShowLineNumbers = True

            moTextEditorControl.ResumeLayout()
            moTextEditorControl.Show()


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            ' The final False passed to LogError here and in GetEditor differs from the True
            ' passed by every event handler below.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try

    End Sub

    ' Read-only property
    Public ReadOnly Property GetEditor() As Editor.TextEditorControl
        Get
            Const PROC_NAME As String = MODULE_NAME & ".GetEditor"

            Dim sCallStack As String = String.Empty

            Try

                ' Returns Nothing until InitializeEditorControl has assigned the field.
                Return moTextEditorControl

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
            End Try

        End Get
    End Property

#End Region

#Region "Form Events"

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Const PROC_NAME As String = MODULE_NAME & "." & "...."

        Dim sCallStack As String = String.Empty

        Try

            ' The debug box only catches up with msDebugMsg when the timer ticks, so it can lag
            ' behind the latest message by up to one interval.
            txtDebug.Text = msDebugMsg.ToString()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' The UI state is saved and the form hidden before the compile runs, so the window is gone
    ''' while SaveAndCompile works.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "cmdOK_Click"

        Dim sCallStack As String = String.Empty

        Try

            SaveUI()
            Hide()

            SaveAndCompile(False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try
        
    End Sub

    Private Sub frmIDE_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Const PROC_NAME As String = MODULE_NAME & "." & "frmIDE_Closing"

        Dim sCallStack As String = String.Empty

        Try

            ' Cancelling the close keeps the form and its editor alive. Closing only hides the
            ' window, so the same instance can be shown again with its state intact.
            e.Cancel = True

            SaveUI()
            Hide()

            SaveAndCompile(False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try
        
    End Sub

    ''' <summary>
    ''' OnKeyDown compares key presses against these Shortcut properties, not against constants, so
    ''' changing a value here changes both the menu hint and the keyboard dispatch.
    ''' </summary>
    Private Sub InitShortcutMenus()

        ' Initialise the menuitem shortcuts
        mnuFilePrint.Shortcut = Shortcut.CtrlP
        mnuFileSave.Shortcut = Shortcut.CtrlS
        mnuEditCut.Shortcut = Shortcut.CtrlX
        mnuEditCopy.Shortcut = Shortcut.CtrlC
        mnuEditPaste.Shortcut = Shortcut.CtrlV
        mnuEditDelete.Shortcut = Shortcut.Del
        mnuEditGoTo.Shortcut = Shortcut.CtrlG
        mnuEditSelectAll.Shortcut = Shortcut.CtrlA
        mnuEditUndo.Shortcut = Shortcut.CtrlZ
        mnuEditRedo.Shortcut = Shortcut.CtrlY
        mnuBuildCompileAll.Shortcut = Shortcut.CtrlB
        mnuBuildCompile.Shortcut = Shortcut.CtrlShiftB
        mnuHelpContents.Shortcut = Shortcut.CtrlShiftF1
        mnuHelpIndex.Shortcut = Shortcut.CtrlShiftF2
        mnuHelpSearch.Shortcut = Shortcut.CtrlShiftF3

        ' Now set the other menu options correctly
        mnuFileNewMeasurement.Visible = False
        ' The Measurement items are hidden in both the File menu and the popup menu, so their
        ' click handler cannot be reached from the menus.
        mnuPopupNewMeasurement.Visible = False

    End Sub

    ''' <summary>
    ''' Handles Tab navigation and the file, build and help shortcuts. Keys not matched here (cut,
    ''' copy, paste, undo, redo, delete) are left to the focused control.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        Const PROC_NAME As String = MODULE_NAME & ".onkeyDown"

        Dim sCallStack As String = String.Empty

        Try

            ' If the user presses TAB move on to the next control
            If e.KeyData = Keys.Tab And Not (Me.ActiveControl Is moTextEditorControl) Then
                ' Moves forward among tab-stop controls, wrapping at the end. The editor is
                ' excluded by the test above, so a Tab typed inside it reaches the editor.
                Me.SelectNextControl(Me.ActiveControl, True, True, False, True)
                Exit Sub
            End If

            ' An empty msFileName means no file is open. The same rule gates the File and popup
            ' menu items below.
            Dim bFileOpen As Boolean = (msFileName.Length > 0)
            ' Key code plus modifier flags share the bit layout of the Shortcut enum, e.g. Ctrl+S
            ' gives Keys.Control Or Keys.S, which equals Shortcut.CtrlS.
            Dim Shortcut As Shortcut = CType(e.KeyCode Or e.Modifiers, Shortcut)

            ' Save, print, go-to and select-all run only with a file open. Compile, compile-all
            ' and the help items always run.
            Select Case Shortcut
                Case mnuFileSave.Shortcut
                    ' Save the file
                    If bFileOpen Then mnuFileSave_Click(mnuFileSave, New System.EventArgs)

                Case mnuFilePrint.Shortcut
                    ' Print the file
                    If bFileOpen Then mnuFilePrint_Click(mnuFilePrint, New System.EventArgs)

                Case mnuEditGoTo.Shortcut
                    ' Goto line
                    If bFileOpen Then mnuEditGoTo_Click(mnuEditGoTo, New System.EventArgs)

                Case mnuEditSelectAll.Shortcut
                    ' Select All
                    If bFileOpen Then mnuEditSelectAll_Click(mnuEditSelectAll, New System.EventArgs)

                Case mnuBuildCompile.Shortcut
                    ' Compile
                    mnuBuildCompile_Click(mnuBuildCompile, New System.EventArgs)

                Case mnuBuildCompileAll.Shortcut
                    mnuBuildCompileAll_Click(mnuBuildCompileAll, New System.EventArgs)

                Case mnuHelpContents.Shortcut
                    mnuHelpContents_Click(mnuHelpContents, New System.EventArgs)

                Case mnuHelpIndex.Shortcut
                    mnuHelpIndex_Click(mnuHelpIndex, New System.EventArgs)

                Case mnuHelpSearch.Shortcut
                    mnuHelpSearch_Click(mnuHelpSearch, New System.EventArgs)

            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    Private Sub mnuFile_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFile.Popup
        Const PROC_NAME As String = MODULE_NAME & "." & "...."

        Dim sCallStack As String = String.Empty

        Try

            ' Enable/disable some menu options depending on file open
            Dim bFileOpen As Boolean = (msFileName.Length > 0)
            ' Recomputed every time the menu opens, so the items follow the current msFileName
            ' without separate bookkeeping.
            mnuFileDelete.Enabled = bFileOpen
            mnuFilePrint.Enabled = bFileOpen
            mnuFileSave.Enabled = bFileOpen
            mnuFileSaveAs.Enabled = bFileOpen

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try
        
    End Sub

    Private Sub mnuPopup_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopup.Popup
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuPopup_Popup"

        Dim sCallStack As String = String.Empty

        Try

            Dim bFileOpen As Boolean = (msFileName.Length > 0)
            ' Applies the same open-file rule as mnuFile_Popup to the context menu.
            mnuPopupDelete.Enabled = bFileOpen
            mnuPopupPrint.Enabled = bFileOpen
            mnuPopupSave.Enabled = bFileOpen
            mnuPopupSaveAs.Enabled = bFileOpen

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try
        
    End Sub

#End Region

#Region "Menu Handlers"

    Private Sub mnuFileClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileClose.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuFileClose_Click"

        Dim sCallStack As String = String.Empty

        Try

            ' The order differs from cmdOK_Click: the compile runs first, so the form is still
            ' visible while it works, and is hidden afterwards.
            SaveAndCompile(False)

            SaveUI()
            Hide()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    Private Sub mnuFileSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFileSave.Click, mnuPopupSave.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuFileSave_Click"

        Dim sCallStack As String = String.Empty

        Try

            ' Shared by the File menu and the popup menu. It only saves, while the compile paths
            ' go through SaveAndCompile.
            SaveCode(False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    Private Sub cmdCompile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCompile.Click, mnuPopupCompile.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "cmdCompile_Click"

        Dim sCallStack As String = String.Empty

        Try

            ' Shared by the Compile button and the popup Compile item. It is the one caller here
            ' that passes True to SaveAndCompile.
            SaveAndCompile(True)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    Private Sub mnuFileSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileSaveAs.Click, mnuPopupSaveAs.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuFileSaveAs_Click"

        Dim sCallStack As String = String.Empty

        Try

            ' The unsaved edits are captured in sText and the editor is put back to msCode before
            ' a new file is created. If CreateNewFile returns False, the editor keeps msCode and
            ' the captured edits are dropped.
            Dim sText As String = moTextEditorControl.GetCurrentText()
            moTextEditorControl.Text = msCode

            ' The new file gets the same script type as the current one, so CreateNewFile picks
            ' the matching folder and template. Both are then overwritten by the copied text.
            Dim eScriptType As enumVBAScriptType = CIDE.DetermineScriptType(msFileName)

            If CreateNewFile(eScriptType) Then

                ' Copy changes to new file
                moTextEditorControl.Text = sText

                ' This second save writes the copied text over the template that CreateNewFile has
                ' just saved to the new file.
                SaveCode(True)

                mbDirty = True

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try


    End Sub

    Private Sub mnuFileNewIndicator_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewIndicator.Click, mnuPopupNewIndicator.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuFileNewIndicator_Click"

        Dim sCallStack As String = String.Empty

        Try

            ' The current file is saved before CreateNewFile switches the editor to the new file.
            ' The Boolean result is ignored, so cancelling the name prompt leaves only this save
            ' behind.
            SaveCode(False)
            CreateNewFile(enumVBAScriptType.Indicator)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    Private Sub mnuFileNewSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewSystem.Click, mnuPopupNewSystem.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuFileNewSystem_Click"

        Dim sCallStack As String = String.Empty

        Try

            SaveCode(False)
            ' The System menu items create Graph scripts.
            CreateNewFile(enumVBAScriptType.Graph)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    Private Sub mnuFileNewStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewStop.Click, mnuPopupNewStop.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuFileNewStop_Click"

        Dim sCallStack As String = String.Empty

        Try

            SaveCode(False)

            ' Saves the current file, then offers a new StopRule script.
            CreateNewFile(enumVBAScriptType.StopRule)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    Private Sub mnuFileNewMeasurement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewMeasurement.Click, mnuPopupNewMeasurement.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuFileNewMeasurement_Click"

        Dim sCallStack As String = String.Empty

        Try

            SaveCode(False)

            ' Saves the current file, then offers a new Measurement script.
            CreateNewFile(enumVBAScriptType.Measurement)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a New File, adds it to the Selected item in the File Tree
    ''' Or the Root Nodes if the selected item is not a Directory.
    ''' </summary>
    ''' <param name="nScriptType"></param>
    ''' <remarks></remarks>
    Private Function CreateNewFile(ByVal nScriptType As enumVBAScriptType) As Boolean

        ' The name is checked in a fixed order: empty, then file-name characters, then script-name
        ' rules, then keyword, leading digit, then duplicate. The first failure shows a message
        ' and returns False before anything is written. Only after all checks pass are the folder,
        ' table entry, tree node and saved file created, and the function returns True.
        Const PROC_NAME As String = MODULE_NAME & "." & "CreateNewFile"

        ' Get the filename from the user
        Dim sDefaultText As String = ""
        ' Cancel and an all-blank entry both end up as an empty string after Trim, so both stop at
        ' the length check.
        Dim sFilename As String = InputBox(TL("Enter the name for the function"), TL("Function Name"), sDefaultText)
        sFilename = sFilename.Trim()   ' Remove any trailing or leading white space.

        ' Check the Filename is not zero length, cancel was pressed
        If Len(sFilename) = 0 Then
            Return False
        End If

        ' Process the new filename before checking for duplicates so that 
        ' the retained filename is checked
        Dim sRawName As String = FileNameFixup(sFilename)

        ' Any change FileNameFixup would make counts as a rejection rather than a silent
        ' correction. The same applies to ScriptNameFix below.
        If sRawName <> sFilename Then
            MsgBox(TL("'%1' is an invalid filename! Filenames cannot include the characters \/:?*""<>|", sFilename), MsgBoxStyle.Exclamation, TL("Invalid filename"))
            Return False
        End If

        Dim sObjName As String = CIDE.ScriptNameFix(sRawName)

        If sRawName <> sObjName Then
            MsgBox(TL("'%1' is an invalid VB.Net name!\nVB.Net names can only contain letters, and numbers, and must start with a letter.", sFilename), MsgBoxStyle.Exclamation, TL("Invalid VB.Net name"))
            Return False
        End If

        ' Is it a reserved keyword?
        If CIDE.IsNirvanaKeyword(sObjName) Then
            MsgBox(TL("'%1' is a reserved keyword in OmniLanguage.", sFilename), MsgBoxStyle.Exclamation, TL("Invalid file name"))
            Return False
        End If

        ' Check the name doesn't start with a number
        If InStr("0123456789", sRawName.Substring(0, 1), vbTextCompare) > 0 Then
            ' Substring(0, 1) is safe because empty names were already rejected, e.g. "3Lines" is
            ' refused here.
            MsgBox(TL("'%1' is an invalid function name! Function names cannot start with a number.", sFilename), MsgBoxStyle.Exclamation, TL("Invalid function name"))
            Return False
        End If

        ' Add the .txt/.vb extension to sFilename if necessary.
        If StrComp(System.IO.Path.GetExtension(sRawName), ".txt", vbTextCompare) <> 0 AndAlso _
        StrComp(System.IO.Path.GetExtension(sRawName), ".vb", vbTextCompare) <> 0 Then
            ' Without a .txt or .vb extension (compared case-insensitively), .txt is appended,
            ' e.g. "Trend" becomes "Trend.txt" while "Trend.VB" is kept.
            sRawName &= ".txt"
        End If

        ' Check the sRawName is not already present
        If moFilePathTable.ContainsKey(sRawName) Then
            ' The table is keyed by bare file name, so names must be unique across all folders.
            ' The message shows the clashing file as folder\name, e.g. a stored path ending in
            ' VBA\Indicators\Trend.txt prints "Indicators\Trend.txt".
            Dim sPrintFile As String = System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(CStr(moFilePathTable(sRawName)))) & "\" & System.IO.Path.GetFileName(sRawName)

            MsgBox(TL("A file with this name already exists! Please enter a unique name."), _
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, TL("Not unique file name: %1", sPrintFile))
            Return False
        End If

        ' Check if an ineligible directory is selected, if so select the Root node.
        Dim nSelectedNode As TreeNode = TreeView1.SelectedNode
        ' A node with a parent is a file, so its parent folder is used instead. Top-level nodes
        ' are taken as folders.
        If nSelectedNode IsNot Nothing AndAlso nSelectedNode.Parent IsNot Nothing Then nSelectedNode = nSelectedNode.Parent
        ' With no selection, the file goes to the default directory for its script type.
        Dim sDirectory As String = If(nSelectedNode Is Nothing, CIDE.GetScriptDirectory(nScriptType, ""), nSelectedNode.Text)

        If CIDE.IsGlobalDirectory(AppPath & "\VBA\" & sDirectory) Then
            ' Global directories are not accepted as targets, so the type's default directory
            ' replaces them.
            sDirectory = CIDE.GetScriptDirectory(nScriptType, "")
        End If

        ' Ensure the directory exists.
        If Not System.IO.Directory.Exists(AppPath & "\VBA\" & sDirectory) Then
            ' Covers a default directory that has not been created on disk yet.
            System.IO.Directory.CreateDirectory(AppPath & "\VBA\" & sDirectory)
        End If

        ' Add to table
        moFilePathTable.Add(sRawName, AppPath & "\VBA\" & sDirectory & "\" & sRawName)

        ' Update the folder - do not prompt for file location
        AddFileToTree(AppPath & "\VBA\" & sDirectory & "\" & sRawName, True, True)

        ' Add the Selected node to the file visible in the file editor.
        DisplaySelection(TreeView1.SelectedNode)

        ' A Measurement script starts empty only when it lands in the Measurement default
        ' directory. Every other case starts with the type's directive followed by a blank line.
        If nScriptType = enumVBAScriptType.Measurement _
        AndAlso StrComp(sDirectory, CIDE.GetScriptDirectory(enumVBAScriptType.Measurement, ""), CompareMethod.Text) = 0 Then
            moTextEditorControl.Text = ""
        Else
            moTextEditorControl.Text = CIDE.GetScriptDirective(nScriptType) & vbCrLf & vbCrLf
        End If

        If nScriptType = enumVBAScriptType.Indicator Then
            ' Indicators additionally get a placeholder return, so a fresh indicator script is
            ' "directive, blank line, Return 0".
            moTextEditorControl.Text = moTextEditorControl.Text & _
            "Return 0     ' Return the value calculated by the indicator" & vbCrLf
        End If

        ' Save to the file system.
        SaveCode(True)

        ' Need to manually refresh - ValueChanged event not fired above...
        moTextEditorControl.Refresh()
        ' Focus moves to the editor, so the user can start typing into the new script at once.
        moTextEditorControl.Focus()

        Return True

    End Function

    ''' <summary>
    ''' Creates a top-level project folder and its tree node, and selects that node. A following
    ''' CreateNewFile then finds a parentless selected node and places the new file in this folder.
    ''' </summary>
    Private Sub mnuFileNewProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewProject.Click, mnuPopupNewProject.Click
        Const PROC_NAME As String = MODULE_NAME & "." & "mnuFileNewProject_Click"

        Dim sCallStack As String = String.Empty

        Try

            ' Save:
            SaveCode(False)

            ' Get the filename from the user
            Dim sDefaultText As String = ""
            Dim sFilename As String = InputBox(TL("Enter the name for the project."), TL("New Project"), sDefaultText)
            sFilename = sFilename.Trim()   ' Remove any trailing or leading white space.

            ' Check the Filename is not zero length, cancel was pressed
            If Len(sFilename) = 0 Then
                Exit Sub
            End If

            ' Process the new filename before checking for duplicates so that 
            ' the retained filename is checked
            Dim sRawName As String = FileNameFixup(sFilename)

            ' Project names go through FileNameFixup only; the script-name, keyword and
            ' leading-digit checks apply to files, not projects.
            If sRawName <> sFilename Then
                MsgBox(TL("'%1' is an invalid project name! Projects cannot include the characters \/:?*""<>|", sFilename), _
                       MsgBoxStyle.Exclamation, TL("Invalid project name"))
                Exit Sub
            End If

            ' If folder already exists, exit
            If System.IO.Directory.Exists(AppPath & "\VBA\" & sRawName) Then
                ' Duplicates are checked against the folders on disk, not against moFilePathTable,
                ' which holds only file names.
                MsgBox(TL("A project with this name already exists! Please enter a unique name."), _
                       MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, TL("Not unique file name: %1", AppPath & "\VBA\" & sRawName))
                Exit Sub
            End If

            ' Make the new folder.
            System.IO.Directory.CreateDirectory(AppPath & "\VBA\" & sRawName)

            ' Add the new folder to the TreeView1
            Dim nNode As TreeNode = TreeView1.Nodes.Add(sRawName)
            ' Selecting the new node makes it the target folder for the next new file, as no file
            ' is created here.
            TreeView1.SelectedNode = nNode

            ' Do NOT create a new file in the tree view.

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try

    End Sub

#End Region

End Class
