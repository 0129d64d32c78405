' Runs the script side of the IDE form: the file tree of script folders, the formula
' building-block toolbox, the runtime/debug/build message panes, and loading, saving and compiling
' the code in the editor. Initialize restores layout and toolbox settings from the OT.otd INI file
' under AppPath, and SaveUI writes the same keys back. SetFiles builds the tree and fills
' moFilePathTable, which maps a bare file name to its full path, and ProcessErrorLine uses that
' table to jump from an error line to a file and line. SaveCode and LoadCode share msFileName,
' msCode (the last loaded or saved text) and mbDirty, and SaveAndCompile raises Compile only when
' that flag is set or the compile is forced.
#Region " Option Statements "

Option Explicit On

#End Region

#Region " Imports "

Imports System.IO
Imports Editor.FileService
Imports AlbeTix.modOTError
Imports Editor
Imports System.Text
Imports AlbeTix
Imports OTUtility2008
Imports OTEditor2008
Imports System.Windows.Forms

#End Region

Partial Public Class frmIDE
    Inherits AlbeTix.frmBase

#Region " Declarations "

#End Region

#Region " Methods "

    ''' <summary>
    ''' Inserts the toolbox's current InsertText into the editor when the Insert button is clicked.
    ''' </summary>
    Private Sub cmdInsert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdInsert.Click

        Dim sCallStack As String = String.Empty
        ' The filter FilterNativeException fills sCallStack before the stack unwinds, so the
        ' logged text carries both the managed trace and the native stack info; Err.Clear then
        ' resets the VB Err object so the error is not seen again later.
        Try

            InsertBuildingBlock(ctlFormulaBuildingBlocks1.InsertText)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Same insert as the button, triggered by the toolbox control's own InsertSelectedBlock event.
    ''' </summary>
    Private Sub ctlFormulaBuildingBlocks1_InsertSelectedBlock(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlFormulaBuildingBlocks1.InsertSelectedBlock

        Dim sCallStack As String = String.Empty
        Try

            InsertBuildingBlock(ctlFormulaBuildingBlocks1.InsertText)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Reads the control's Category property, not the sNewCategory argument, and compares
    ''' case-insensitively.
    ''' </summary>
    Private Sub ctlFormulaBuildingBlocks1_CategoryChanged(ByVal sNewCategory As String) Handles ctlFormulaBuildingBlocks1.CategoryChanged

        Dim sCallStack As String = String.Empty
        Try

            ' "Insert code only" is enabled only for All or Criteria Library, while "Insert long
            ' names" is enabled for every category except OmniLanguage; for example "omnilanguage"
            ' disables both boxes and "All" enables both.
            Dim bIsAll As Boolean = (StrComp(ctlFormulaBuildingBlocks1.Category, "All", CompareMethod.Text) = 0)
            chkInsertCodeOnly.Enabled = bIsAll OrElse StrComp(ctlFormulaBuildingBlocks1.Category, "Criteria Library", CompareMethod.Text) = 0
            chkInsertLongNames.Enabled = bIsAll OrElse Not (StrComp(ctlFormulaBuildingBlocks1.Category, "OmniLanguage", CompareMethod.Text) = 0)

            ctlFormulaBuildingBlocks1.CheckColumnSettings()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' This handler and the two below copy a checkbox state straight into the matching toolbox
    ''' property, so the next insert uses it.
    ''' </summary>
    Private Sub chkInsertParams_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkInsertParams.CheckedChanged

        Dim sCallStack As String = String.Empty
        Try

            ctlFormulaBuildingBlocks1.InsertParameters = chkInsertParams.Checked

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
            Err.Clear()
        End Try

    End Sub

    Private Sub chkInsertLongNames_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkInsertLongNames.CheckedChanged

        Dim sCallStack As String = String.Empty
        Try

            ctlFormulaBuildingBlocks1.InsertLongNames = chkInsertLongNames.Checked

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
            Err.Clear()
        End Try

    End Sub

    Private Sub chkInsertCodeOnly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkInsertCodeOnly.CheckedChanged

        Dim sCallStack As String = String.Empty
        Try

            ctlFormulaBuildingBlocks1.InsertCodeOnly = chkInsertCodeOnly.Checked

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, True)
            Err.Clear()
        End Try

    End Sub
#End Region


#Region " IDE Methods "
    ''' <summary>
    ''' Set after the first Initialize so that layout restore and shortcut menus run only once.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' The building blocks are rebuilt on every call, before the guard; on the first call they use
    ''' the checkbox states the form starts with, because LoadUI restores the saved states only
    ''' afterwards.
    ''' </summary>
    Friend Sub Initialize()
        InitializeBuildingBlocks()

        If mbInitialized Then
            Return
        End If

        LoadUI()
        InitShortcutMenus()
        mbInitialized = True
    End Sub

    Friend Sub InitializeBuildingBlocks()

        ' Reloads the toolbox with its current category and the long-name and parameter flags,
        ' pointing it at the OT.otd settings file, then adds the OmniLanguage blocks to the same
        ' control.
        ctlFormulaBuildingBlocks1.Initialize(ctlFormulaBuildingBlocks1.Category, _
                chkInsertLongNames.Checked, _
                chkInsertParams.Checked, _
                OTUtility2008.modAppUtils.AppPath & "\OT.otd", True, True, True, True, _
                Editor.Enums.UserType.Other)

        CFormulaBuildingBlockOmniLanguage.AddOmniLanguage(ctlFormulaBuildingBlocks1)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree: three fixed script-type folders, then any other folder under
    ''' AppPath\VBA, then one node per file in asPaths.
    ''' </summary>
    Friend Sub SetFiles(ByVal asPaths() As String)
        Dim sPaths() As String
        Dim nScriptType As enumVBAScriptType
        Dim sPath As String
        Dim index As Integer
        Dim bExcludeFolder As Boolean

        TreeView1.Nodes.Clear()
        ' The directory strings start with a separator, which the concatenation with sRoot below
        ' relies on; Substring(1) drops it to get the node text.
        TreeView1.Nodes.Add((CIDE.GetScriptDirectory(enumVBAScriptType.Formula, "").Substring(1)))
        TreeView1.Nodes.Add((CIDE.GetScriptDirectory(enumVBAScriptType.Condition, "").Substring(1)))
        TreeView1.Nodes.Add((CIDE.GetScriptDirectory(enumVBAScriptType.Command, "").Substring(1)))

        ' Slashes are normalized to backslashes so the text comparisons below match paths
        ' whichever separator they use.
        Dim sRoot As String = (AppPath & "\VBA").Replace("/", "\")
        sPaths = System.IO.Directory.GetDirectories(sRoot)

        For index = 0 To sPaths.Length - 1
            sPaths(index) = sPaths(index).Replace("/", "\")
            bExcludeFolder = False
            ' A folder is left out if it equals any script type's directory, is VBA\Temp, or is an
            ' ancestor of a script directory; the appended "\" stops "VBA\Form" from counting as
            ' an ancestor of "VBA\Formula\X".
            For nScriptType = enumVBAScriptType.Formula To enumVBAScriptType.UnmatchedCriterias
                If StrComp(sPaths(index), sRoot & CIDE.GetScriptDirectory(nScriptType, ""), CompareMethod.Text) = 0 OrElse
                    StrComp(sPaths(index), sRoot & "\Temp", CompareMethod.Text) = 0 OrElse
                    (sRoot & CIDE.GetScriptDirectory(nScriptType, "")).StartsWith(sPaths(index) & "\") Then

                    bExcludeFolder = True
                End If
            Next
            If Not bExcludeFolder Then
                TreeView1.Nodes.Add(System.IO.Path.GetFileName(sPaths(index)))
            End If
        Next
        ' Each file goes under the node named after its parent folder. The table is keyed by file
        ' name alone, so for duplicate names in different folders the first path wins.
        For index = 0 To asPaths.Length - 1
            Me.AddFileToTree(asPaths(index), True, False)
            sPath = System.IO.Path.GetFileName(asPaths(index))
            If Not (moFilePathTable.ContainsKey(sPath)) Then
                moFilePathTable.Add(sPath, asPaths(index))
            End If
        Next
        ' Filling the tree is not an edit, so nothing is pending for SaveAndCompile.
        mbDirty = False

        SetTreeViewNodesExpandedAndSelected()
    End Sub

    Friend Sub SwitchToTab(ByVal nTab As enuSwitchToTab)
        Select Case nTab
            Case enuSwitchToTab.enuBuild
                tabControl.SelectedTab = tabBuild
            Case enuSwitchToTab.enuDebug
                tabControl.SelectedTab = tabDebug
            Case enuSwitchToTab.enuRuntime
                tabControl.SelectedTab = tabRuntime
        End Select
    End Sub

    ''' <summary>
    ''' The pane is capped at 250000 characters: once a message would exceed that, it is dropped and
    ''' the marker line is appended, but only if the text doesn't already end with it. Example:
    ''' 249,990 chars plus a 20-char message gives 250,010, so the message is dropped and the marker
    ''' is added once.
    ''' </summary>
    Friend Sub ShowRuntimeMessage(ByVal sMessage As String, ByVal bAppend As Boolean)
        If (txtRuntimeErrors.Text.Length + sMessage.Length) > 250000 Then
            If txtRuntimeErrors.Text.Substring(txtRuntimeErrors.Text.Length - "Too many runtime errors.".Length, "Too many runtime errors.".Length) <> "Too many runtime errors." Then
                txtRuntimeErrors.Text = txtRuntimeErrors.Text & vbNewLine & "Too many runtime errors."
            End If
        ElseIf bAppend Then
            txtRuntimeErrors.Text = txtRuntimeErrors.Text & vbNewLine & sMessage
        Else
            txtRuntimeErrors.Text = sMessage
        End If
    End Sub

    ''' <summary>
    ''' Same cap and marker as the runtime pane, but it writes only to the msDebugMsg builder, with
    ''' no line separator added; txtDebug is not changed here.
    ''' </summary>
    Friend Sub ShowDebugMessage(ByVal sMessage As String, ByVal bAppend As Boolean)

        If (msDebugMsg.Length + sMessage.Length) > 250000 Then
            If msDebugMsg.ToString.Substring(msDebugMsg.Length - "Too many debug messages.".Length, "Too many debug messages.".Length) <> "Too many debug messages." Then
                msDebugMsg.Append("Too many debug messages.")
            End If
        ElseIf bAppend Then
            msDebugMsg.Append(sMessage)
        Else
            msDebugMsg = New StringBuilder(sMessage)
        End If

    End Sub

    ''' <summary>
    ''' No cap and no separator; Refresh repaints at once so build output shows while the caller is
    ''' still working on the UI thread.
    ''' </summary>
    Friend Sub ShowBuildMessage(ByVal sMessage As String, ByVal bAppend As Boolean)
        If bAppend Then
            txtBuild.Text = txtBuild.Text & sMessage
        Else
            txtBuild.Text = sMessage
        End If
        txtBuild.Refresh()
    End Sub

    Friend Sub FlushDebugWindow()
        txtDebug.Refresh()
    End Sub

    ''' <summary>
    ''' Stores the expanded top-level nodes as one tab-joined string of node texts, plus
    ''' msSelectedNode, under the frmIDE section.
    ''' </summary>
    Private Sub SaveTreeViewNodesExpandedAndSelected()
        Dim ini As CIni
        Dim selected As TreeNode = Nothing
        Dim sFile As String = AppPath & "\\OT.otd"
        selected = Nothing
        ini = New CIni(sFile, "INI")

        Dim sExpanded As String = ""

        For Each selected In TreeView1.Nodes
            If selected.IsExpanded Then
                If sExpanded.Length > 0 Then
                    sExpanded = sExpanded & vbTab & selected.Text
                Else
                    sExpanded = selected.Text
                End If
            End If
        Next

        ini.SaveData("frmIDE", "ExpandedNodes", sExpanded)

        ini.SaveData("frmIDE", "SelectedNode", msSelectedNode)

        ini.Dispose()
    End Sub

    ''' <summary>
    ''' With no saved expansion list it selects the first script. Otherwise it expands every
    ''' top-level node whose text matches a saved name (case-insensitive), then restores the saved
    ''' selection, so the selection is restored only when something was saved as expanded.
    ''' </summary>
    Public Sub SetTreeViewNodesExpandedAndSelected()

        Dim sCallStack As String = String.Empty
        Try

            Dim sFile As String = AppPath & "\\OT.otd"
            Dim selected As TreeNode = Nothing
            Dim sExpanded As String = ""
            Dim split As String() = New String() {vbTab}
            Dim ini As CIni
            Dim nodes As String()
            Dim index As Integer

            ini = New CIni(sFile, "INI")
            sExpanded = ini.LoadData("frmIDE", "ExpandedNodes", sExpanded)

            If sExpanded.Length = 0 Then
                SelectFirstAvailableScript()
            Else

                nodes = sExpanded.Split(split, StringSplitOptions.RemoveEmptyEntries)
                For Each selected In TreeView1.Nodes
                    For index = 0 To nodes.Length - 1
                        If StrComp(selected.Text, nodes(index), CompareMethod.Text) = 0 Then
                            selected.Expand()
                        End If
                    Next
                Next

                msSelectedNode = ini.LoadData("frmIDE", "SelectedNode", "")
                SetSelectNode(msSelectedNode)
            End If
            ini.Dispose()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Matches the file's parent folder name to a top-level node. With bAdd it adds the file as a
    ''' child; without it, it looks for an existing child of that name. The Return stops the
    ''' debug-only branch below from running once a folder matched.
    ''' </summary>
    Friend Sub AddFileToTree(ByVal sPath As String, ByVal bAdd As Boolean, ByVal bSelectNode As Boolean)
        Dim oNode As TreeNode = Nothing
        Dim oScriptNode As TreeNode
        Dim sFile As String
        Dim sDir As String
        Dim nScriptType As enumVBAScriptType

        sFile = System.IO.Path.GetFileName(sPath)
        sDir = System.IO.Path.GetDirectoryName(sPath)
        sDir = System.IO.Path.GetFileName(sDir)

        For Each oScriptNode In Me.TreeView1.Nodes
            If StrComp(oScriptNode.Text, sDir, CompareMethod.Text) = 0 Then
                If bAdd Then
                    oNode = oScriptNode.Nodes.Add(sFile)
                Else
                    For Each oNode In oScriptNode.Nodes
                        If StrComp(oNode.Text, sFile, CompareMethod.Text) = 0 Then Exit For
                    Next
                End If
                If bSelectNode And (oNode Is Nothing) = False Then
                    TreeView1.SelectedNode = oNode
                End If
                Return
            End If
        Next

        ' Only in debug mode are files from folders without a node placed at all: lists go under a
        ' "Lists" node with their folder as a child, strategy and utility scripts go under
        ' "Strategies" grouped by their grandparent folder, and anything else gets a new top-level
        ' folder node.
        If gbDebug Then
            nScriptType = CIDE.DetermineScriptType(sPath)

            If nScriptType = AlbeTix.enumVBAScriptType.List Then
                oNode = FindNode(Me.TreeView1.Nodes, "Lists")
                If oNode Is Nothing Then
                    oNode = Me.TreeView1.Nodes.Add("Lists")
                End If
                oNode = oNode.Nodes.Add(sDir)
            ElseIf nScriptType = enumVBAScriptType.Strategy Or nScriptType = enumVBAScriptType.Utility Then
                oScriptNode = FindNode(Me.TreeView1.Nodes, "Strategies")
                If oScriptNode Is Nothing Then
                    oScriptNode = Me.TreeView1.Nodes.Add("Strategies")
                End If
                ' Two directory levels up from the file: for ...\MyStrat\Sub\a.vb this gives
                ' "MyStrat".
                Dim sStrategy As String = IO.Path.GetFileName(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(sPath)))
                oNode = FindNode(oScriptNode.Nodes, sStrategy)
                If oNode Is Nothing Then
                    oNode = oScriptNode.Nodes.Add(sStrategy)
                End If
            Else
                oNode = Me.TreeView1.Nodes.Add(sDir)
            End If

            If bAdd Then
                oNode = oNode.Nodes.Add(sFile)
            End If

            If bSelectNode Then
                TreeView1.SelectedNode = oNode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive search of the direct children only; it returns the first match, or Nothing
    ''' when none match.
    ''' </summary>
    Private Shared Function FindNode(ByVal oNodes As TreeNodeCollection, ByVal sNode As String) As TreeNode
        For Each oNewNode As TreeNode In oNodes
            If StrComp(oNewNode.Text, sNode, CompareMethod.Text) = 0 Then
                Return oNewNode
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Drops the name-to-path entry first, then the node. Exit Sub leaves as soon as a node is
    ''' removed, so the loops never continue over a collection that was just changed.
    ''' </summary>
    Private Sub RemoveFileFromTree(ByVal sPath As String)
        Dim oChildNode As TreeNode
        Dim oScriptNode As TreeNode
        Dim sFile As String
        Dim sScriptType As String

        sFile = System.IO.Path.GetFileName(sPath)
        sScriptType = System.IO.Path.GetDirectoryName(sPath)
        sScriptType = System.IO.Path.GetFileName(sScriptType)

        moFilePathTable.Remove(sFile)

        For Each oScriptNode In Me.TreeView1.Nodes
            If StrComp(oScriptNode.Text, sScriptType, CompareMethod.Text) = 0 Then
                For Each oChildNode In oScriptNode.Nodes
                    If StrComp(oChildNode.Text, sFile, CompareMethod.Text) = 0 Then
                        TreeView1.Nodes.Remove(oChildNode)
                        Exit Sub
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selects the first child of the first top-level node that has any children; with an empty
    ''' tree nothing is selected.
    ''' </summary>
    Private Sub SelectFirstAvailableScript()
        Dim oChildNode As TreeNode
        Dim oScriptNode As TreeNode
        For Each oScriptNode In Me.TreeView1.Nodes
            oChildNode = oScriptNode.FirstNode
            If oChildNode Is Nothing = False Then
                TreeView1.SelectedNode = oChildNode
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each top-level node is checked before its own children; a top-level match ends the search,
    ''' as does the first child whose text matches. So for a file name found in two folders, the
    ''' earlier folder wins.
    ''' </summary>
    Private Sub SetSelectNode(ByVal sNodeText As String)
        Dim oChildNode As TreeNode
        Dim oScriptNode As TreeNode
        For Each oScriptNode In Me.TreeView1.Nodes
            If StrComp(oScriptNode.Text, sNodeText, CompareMethod.Text) = 0 Then
                TreeView1.SelectedNode = oScriptNode
                Exit For
            End If
            For Each oChildNode In oScriptNode.Nodes
                If oChildNode Is Nothing = False Then
                    If StrComp(oChildNode.Text, sNodeText, CompareMethod.Text) = 0 Then
                        TreeView1.SelectedNode = oChildNode
                        Exit Sub
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Acts only on the line holding the caret that contains "FileName". The part before ";" yields
    ''' the name after ":", and the part after ";" yields a 1-based line number. Example: "FileName:
    ''' Calc.vb; Line: 12" opens Calc.vb and puts the caret on line index 11.
    ''' </summary>
    Private Sub ProcessErrorLine(ByVal oControl As TextBox)
        Dim sLine() As String
        Dim vParts() As String
        Dim nIndex As Integer
        Dim nLine As Integer
        Dim sText As String
        Dim sFileName As String
        Dim sPath As String
        Dim nPos As Integer
        sText = oControl.Text

        sLine = Split(sText, vbNewLine)
        For nIndex = 0 To sLine.Length - 1
            sFileName = sLine(nIndex).Trim

            If InStr(sFileName, "FileName", CompareMethod.Text) > 0 Then
                nPos = GetStartPosInSelection(sText, sFileName, oControl.SelectionStart)
                If nPos <> -1 Then
                    oControl.Select(nPos, sFileName.Length)
                    vParts = Split(sFileName, ";")
                    sFileName = Split(vParts(0), ":")(1).Trim
                    sPath = moFilePathTable(sFileName)

                    ' The current code is saved before LoadCode replaces msFileName and msCode, so
                    ' pending edits in the open file are written first.
                    moTextEditorControl.Enabled = True
                    SaveCode(False)
                    AddFileToTree(sPath, False, True)
                    LoadCode(sPath)

                    ' The loop stops only once a line number has been applied; a FileName line
                    ' without one opens the file and keeps scanning.
                    If vParts.Length > 1 AndAlso vParts(1).IndexOf(":") <> -1 Then
                        sFileName = Split(vParts(1), ":")(1).Trim
                        nLine = Integer.Parse(sFileName) - 1

                        moTextEditorControl.Focus()
                        moTextEditorControl.ActiveTextAreaControl.SelectionManager.ClearSelection()
                        moTextEditorControl.ActiveTextAreaControl.Caret.Line = nLine
                        moTextEditorControl.ActiveTextAreaControl.ScrollToCaret()
                        Exit For
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the offset of the first occurrence of sLine when nSelStart falls inside it,
    ''' otherwise -1. Example: a 25-char line at offset 40 gives 40 for a caret at 50 and -1 for a
    ''' caret at 65.
    ''' </summary>
    Private Function GetStartPosInSelection(ByVal sTxt As String, _
            ByVal sLine As String, _
            ByVal nSelStart As Integer) As Integer

        Dim nStart As Integer

        nStart = sTxt.IndexOf(sLine)
        If nSelStart < (nStart + sLine.Length) AndAlso nSelStart >= (nStart) Then
            Return nStart
        End If
        Return -1

    End Function

    ''' <summary>
    ''' Shows the busy cursor, saves any changes, and raises Compile for the whole project only if
    ''' something was saved since the last compile or bForce is set; the flag is then cleared.
    ''' </summary>
    Private Sub SaveAndCompile(ByVal bForce As Boolean)
        goMouse.Busy()
        SaveCode(False)

        If mbDirty Or bForce Then
            RaiseEvent Compile(Me, enuVBACompileProject.Project, "", bForce)
            mbDirty = False
        End If
        goMouse.Done()
    End Sub

    ''' <summary>
    ''' Saves only when a file is open and the editor text differs from the msCode baseline;
    ''' bForceSave skips both checks. After saving, the baseline is updated and mbDirty is set, so
    ''' the next SaveAndCompile recompiles.
    ''' </summary>
    Friend Sub SaveCode(ByVal bForceSave As Boolean)

        If msFileName.Length > 0 AndAlso moTextEditorControl.GetCurrentText <> msCode Then

        Else
            If bForceSave = False Then Return
        End If
        msCode = moTextEditorControl.GetCurrentText()
        moTextEditorControl.SaveFile(msFileName)
        mbDirty = True
    End Sub

    ''' <summary>
    ''' Nothing is treated as an empty name. An existing file's loaded text becomes the msCode
    ''' baseline; otherwise the editor starts a new empty document with an empty baseline, so an
    ''' untouched blank editor is not saved unless forced.
    ''' </summary>
    Private Sub LoadCode(ByVal sFileName As String)

        If sFileName Is Nothing Then
            sFileName = ""
        End If

        If Me.msFileName <> sFileName Then
            Me.msFileName = sFileName
        End If

        If File.Exists(Me.msFileName) Then
            Me.msCode = moTextEditorControl.LoadFile(sFileName, 0, True)
        Else
            Me.msCode = ""
            moTextEditorControl.NewFile()
        End If
    End Sub
    ''' <summary>
    ''' Restores form position, the three pane sizes (150 if no value is stored), the three insert
    ''' checkboxes and the toolbox category ("All" by default) from OT.otd.
    ''' </summary>
    Private Sub LoadUI()

        Dim ini As CIni
        Dim sIniFile As String
        Dim sToolboxCategory As String

        sIniFile = AppPath & "\\OT.otd"

        ini = New CIni(sIniFile, "INI")
        ini.RestoreFormPosition(Me, MyBase.Location, MyBase.Size)

        pnlTopLeft.Width = ini.LoadData("frmIDE", "LeftPane", 150)
        pnlTopRight.Width = ini.LoadData("frmIDE", "RightPane", 150)
        pnlBottom.Height = ini.LoadData("frmIDE", "BottomPane", 150)
        chkInsertCodeOnly.Checked = ini.LoadData("FormulaBuilder", "InsertCodeOnly", False)
        chkInsertLongNames.Checked = ini.LoadData("FormulaBuilder", "InsertLongNames", False)
        chkInsertParams.Checked = ini.LoadData("FormulaBuilder", "InsertParams", True)

        sToolboxCategory = ini.LoadData("FormulaBuilder", "ToolboxCategory", "All")
        ctlFormulaBuildingBlocks1.SetCategory(sToolboxCategory)

        ini.Dispose()

    End Sub
    ''' <summary>
    ''' Writes back the same keys LoadUI reads, plus the toolbox's own settings and the tree state;
    ''' SaveTreeViewNodesExpandedAndSelected opens its own CIni on the same file while this one is
    ''' still open.
    ''' </summary>
    Private Sub SaveUI()
        Dim ini As CIni
        Dim sIniFile As String
        Dim selected As TreeNode = Nothing


        sIniFile = AppPath & "\\OT.otd"
        selected = Nothing
        ini = New CIni(sIniFile, "INI")

        ini.SaveFormPosition(Me)

        ini.SaveData("frmIDE", "LeftPane", pnlTopLeft.Width)
        ini.SaveData("frmIDE", "RightPane", pnlTopRight.Width)
        ini.SaveData("frmIDE", "BottomPane", pnlBottom.Height)
        ini.SaveData("FormulaBuilder", "InsertLongNames", chkInsertLongNames.Checked)
        ini.SaveData("FormulaBuilder", "InsertParams", chkInsertParams.Checked)
        ini.SaveData("FormulaBuilder", "InsertCodeOnly", chkInsertCodeOnly.Checked)
        ini.SaveData("FormulaBuilder", "ToolboxCategory", ctlFormulaBuildingBlocks1.Category)
        ctlFormulaBuildingBlocks1.SaveSettings(sIniFile)

        SaveTreeViewNodesExpandedAndSelected()

        ini.Dispose()

    End Sub
    ''' <summary>
    ''' Puts the focus back in the editor after inserting so the user can keep typing.
    ''' </summary>
    Private Sub InsertBuildingBlock(ByVal sInsertText As String)
        moTextEditorControl.InsertText(sInsertText)
        moTextEditorControl.Focus()
    End Sub

#End Region

End Class
