' Handles the symbol-list tree and its menus for this partial control: renaming lists and folders
' in place, checking lists for analysis, moving lists between folders, and inserting criteria
' rules from a formula library. A right mouse-down selects the node and picks the folder or list
' context menu, and each menu's Popup handler then sets its items from the current selection. F2
' leads to the same rename routines, and AfterLabelEdit commits the new name through
' goSymbolListManager before the public events fire. Every handler catches only exceptions that
' modOTError.FilterNativeException accepts and logs them, so a failure never leaves the handler
' half-raised.
Imports AlbeTix
Imports OTVBA2008

Partial Public Class ctlOmniScans
  Inherits AlbeTix.ctlVB6UserControlBase

#Region " Public Events "
  ''' <summary>
  ''' Raised only after goSymbolListManager.RenameList succeeds, carrying the renamed list's ID.
  ''' </summary>
  Public Event ListRenamed As ListRenamedEventHandler
  ''' <summary>
  ''' Raised only after goSymbolListManager.RenameFolder succeeds, carrying the renamed folder's ID.
  ''' </summary>
  Public Event FolderRenamed As FolderRenamedEventHandler
#End Region

#Region " Controls "
#End Region

#Region " Private Indicators, Sub Classes, and Structures "
#End Region
#Region " Member Variables "
  ''' <summary>
  ''' Set to True by moTreeView_MouseDown once a right-click has landed on a node and a context menu
  ''' has been assigned.
  ''' </summary>
  Private mbSuspendTreeViewMouseMove As Boolean
#End Region

  ''' <summary>
  ''' Commits an in-place rename. On failure it reopens the editor instead of committing. For list
  ''' nodes it writes the node text itself and cancels the TreeView's own update, so the displayed
  ''' text is the stored name padded with 5000 spaces.
  ''' </summary>
  Private Sub moTreeView_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles moTreeView.AfterLabelEdit
    Const csFUNCTION_NAME As String = "moTreeView_AfterLabelEdit"
    Dim lFnRtn As Int32
    Dim oFolder As CSymbolListFolder
    Dim oList As CSymbolList
    Dim oTopNode As System.Windows.Forms.TreeNode
    Dim sError As String = String.Empty
    Dim sNewText As String
    Dim sNotDone As String
    Dim sNote As String
    Dim sOldText As String

    Try
      ' A Nothing label means no new text was supplied. A selected list node is re-padded, and the
      ' edit is cancelled so the TreeView keeps that text.
      If e.Label Is Nothing Then
        If Me.SelectedList IsNot Nothing Then
          e.Node.Text &= New String(" "c, 5000)
          e.CancelEdit = True
        End If
      Else
        sNewText = e.Label
        If Me.SelectedFolder IsNot Nothing Then
          ' The folder branch depends on the edited node being a CNSTreeNodeFolder whenever
          ' SelectedFolder is set; any other node type would make this cast throw.
          oFolder = CType(e.Node, CNSTreeNodeFolder).Folder
          If sNewText <> oFolder.FolderName Then
            ' A rejected name cancels the edit and restarts it on the same node. Exit Sub skips
            ' the LabelEdit reset below, so the user stays in edit mode until a name is accepted
            ' or the edit is abandoned.
            If goSymbolListManager.RenameFolder(oFolder, sNewText) = False Then
              e.CancelEdit = True
              e.Node.BeginEdit()
              Exit Sub
            Else
              RaiseEvent FolderRenamed(oFolder.FolderID)
            End If
          End If
        ElseIf TypeOf e.Node Is CNSTreeNodeSymbolList Then
          ' Folder renames leave e.CancelEdit False, so the TreeView applies the typed label
          ' itself; list renames are written manually below.
          oList = CType(e.Node, CNSTreeNodeSymbolList).SymbolList
          If e.Label <> oList.ListName Then
            If goSymbolListManager.RenameList(oList, sNewText) = False Then
              e.CancelEdit = True
              e.Node.BeginEdit()
              Exit Sub
            Else
              ' The displayed text comes back from the list after the rename rather than from the
              ' typed label, so any change the manager makes to the name is what the node shows.
              sNewText = oList.ListName
              RaiseEvent ListRenamed(oList.ListID)
            End If
          End If
          ' Reached for both changed and unchanged labels, e.g. typing "Tech" gives node text
          ' "Tech" followed by 5000 spaces; CancelEdit then stops the TreeView from overwriting it
          ' with the bare label.
          e.Node.Text = sNewText & New String(" "c, 5000)
          e.CancelEdit = True
          Me.moTreeView.Refresh()
        End If
      End If
      ' Label editing is switched off after every completed edit, so another rename has to enable
      ' it again.
      moTreeView.LabelEdit = False
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      ' The log entry joins the stack trace with sError, the text that accompanied the filter
      ' call; exceptions the filter rejects are not caught here and propagate to the caller.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try

  End Sub

  ''' <summary>
  ''' Only right clicks on a node do anything. The node becomes the selection and gets a context
  ''' menu chosen by its type before the menu opens, so the Popup handlers below see that node.
  ''' </summary>
  Private Sub moTreeView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles moTreeView.MouseDown
    Const csFUNCTION_NAME As String = "moTreeView_MouseDown"
    Dim nodCurrent As TreeNode
    Dim sError As String = String.Empty
    Try

      If e.Button = MouseButtons.Right Then
        'Great! User is trying to do something with this node.
        '  * Store a reference to this node if right hand mouse button is pressed
        '  * Prevent onmousemove events from changing our selected node if our context menu is displayed.
        '  * Load appropriate context menu for this type of node.
        nodCurrent = moTreeView.GetNodeAt(e.X, e.Y)
        If nodCurrent IsNot Nothing Then
          moTreeView.SelectedNode = nodCurrent
          ' Any node that is not a CNSTreeNodeFolder, not only list nodes, receives the list menu.
          If TypeOf nodCurrent Is CNSTreeNodeFolder Then
            moTreeView.ContextMenu = Me.mnuFolderMenu
          Else
            moTreeView.ContextMenu = Me.mnuListMenu
          End If
          mbSuspendTreeViewMouseMove = True
        End If
      End If
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

  Private Sub moTreeView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles moTreeView.KeyDown
    Const csFUNCTION_NAME As String = "moTreeView_KeyDown"
    Dim sError As String = String.Empty
    Try
      ' F2 prefers the selected list; the folder rename runs only when no list is selected. Both
      ' are called with Nothing sender and args, as if from a menu without a source.
      If e.KeyCode = Keys.F2 Then
        If SelectedList IsNot Nothing Then
          OnRenameList(Nothing, Nothing)
        ElseIf SelectedFolder IsNot Nothing Then
          OnRenameFolder(Nothing, Nothing)
        End If
      End If
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

  Private Sub pnlTreeViewControls_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTreeViewControls.Resize
    Const csFUNCTION_NAME As String = "pnlTreeViewControls_Resize"
    Dim sError As String = String.Empty
    Try
      ' Keeps the panel at least 288 wide, e.g. 200 becomes 288 while 300 is left alone. The
      ' Resize raised by this assignment finds the width already at the minimum and changes
      ' nothing, so it does not loop.
      pnlTreeViewControls.Width = System.Math.Max(pnlTreeViewControls.Width, 288)
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

  Private Sub ctlNSTreeview_CheckBoxStateChange(ByVal oNodeSymbolList As CNSTreeNodeSymbolList) Handles ctlNSTreeview.CheckBoxStateChange
    Const csFUNCTION_NAME As String = "ctlNSTreeview_CheckBoxStateChange"
    Dim sError As String = String.Empty
    Dim bShowErrors As Boolean
    Dim oList As CSymbolList
    Dim rscGmErrors As String

    Try
      oList = oNodeSymbolList.SymbolList
      ' The list's IsAnalyzed follows the checkbox, so only a newly checked list can pass the test
      ' below.
      oList.IsAnalyzed = (oNodeSymbolList.CheckBoxState = enuCheckBoxState.enuChecked)
      ' Analysis runs only for analyzable, checked lists whose BasedOn is "D" or "M". Unchecking a
      ' list or any other BasedOn value goes straight to UpdateAnalyzed.
      If (oList.IsAnalyzable = True) And (oList.IsAnalyzed = True) AndAlso ((oList.BasedOn = "D") Or (oList.BasedOn = "M")) Then
        goProcess.ProcessMajor = TL("Updating %1...", oList.ListName)
        Me.Cursor = Cursors.WaitCursor
        Try
          bShowErrors = (goSymbolListManager.AnalyzeList(oList, False, rscGmErrors) = False)
          goProcess.ProcessMajor = ""
        Finally
          Me.Cursor = Cursors.Default
        End Try
        ' A False result from AnalyzeList shows rscGmErrors. Everything after Else, up to the end
        ' of the line, is the success branch: the symbol count and rule display are refreshed,
        ' then ListRecalculated is raised.
        If bShowErrors = True Then DisplayCompileErrors(rscGmErrors) Else Me.ctlNSTreeview.RefreshSelectedSymbolCount(True, False) : RefreshCriteriaRuleDisplay() : RaiseEvent ListRecalculated(oList.ListID)
      End If
      ' Runs whatever the analysis outcome, recording the node's Checked state and raising
      ' ListCheckStateChanged with it.
      goSymbolListManager.UpdateAnalyzed(oNodeSymbolList.SymbolList, oNodeSymbolList.Checked)
      RaiseEvent ListCheckStateChanged(oNodeSymbolList.SymbolList.ListID, oNodeSymbolList.Checked)
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

  Private Sub mnuListMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuListMenu.Popup
    Const csFUNCTION_NAME As String = "mnuListMenu_Popup"
    Dim sError As String = String.Empty
    Try
      ' Sets the list menu items from whatever list is selected when the menu opens.
      SetListMenuProperties(Me.SelectedList)

    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

  Private Sub mnuFolderMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFolderMenu.Popup
    Const csFUNCTION_NAME As String = "mnuFolderMenu_Popup"
    Dim sError As String = String.Empty
    Try
      ' Sets the folder menu items from the folder selected when the menu opens.
      SetFolderMenuProperties(Me.SelectedFolder)

    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

  ''' <summary>
  ''' Rebuilds the Move List submenu on every opening. It holds the sorted target folders, a
  ''' separator when any exist, and then the designer's mnuList_MoveToNew item; with no selected
  ''' list the submenu stays empty.
  ''' </summary>
  Private Sub mnuListMoveList_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuList_MoveList.Popup
    Const csFUNCTION_NAME As String = "mnuListMoveList_Popup"
    Dim nIdx As Integer
    Dim nFolderID As Integer
    Dim oFolder As CSymbolListFolder
    Dim oMenuItem As MenuItem
    Dim oSortedFolders As SortedList
    Dim sError As String = String.Empty

    Try
      oSortedFolders = New SortedList
      mnuList_MoveList.MenuItems.Clear()
      If Me.SelectedList IsNot Nothing Then
        'Let's iterate through our Symbol List Folders and add each to the menu
        For Each oFolder In goSymbolListManager.Folders
          ' Only folders with numeric, negative IDs other than the list's current folder qualify.
          ' With IDs "-3", "5" and "abc" and the list in "5", only folder "-3" is offered.
          If IsNumeric(oFolder.FolderID) = True Then
            nFolderID = Integer.Parse(oFolder.FolderID)
            If (nFolderID < 0) AndAlso (String.Compare(oFolder.FolderID, Me.SelectedList.FolderID) <> 0) Then
              ' Keyed by name, so entries come out in sorted order. Two qualifying folders with
              ' the same name make Add throw, and the submenu then ends up only partly built.
              oSortedFolders.Add(oFolder.FolderName, oFolder.FolderName)
            End If
          End If
        Next oFolder
        For nIdx = 0 To oSortedFolders.Count - 1
          ' Each folder item shares the New Folder item's Click handler, which tells them apart by
          ' their text.
          oMenuItem = mnuList_MoveList.MenuItems.Add(CStr(oSortedFolders.GetByIndex(nIdx)), AddressOf Me.mnuListMoveToNew_Click)
        Next nIdx
        If oSortedFolders.Count > 0 Then mnuList_MoveList.MenuItems.Add("-")
        mnuList_MoveList.MenuItems.Add(Me.mnuList_MoveToNew)
      End If
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try

  End Sub

  ''' <summary>
  ''' Dispatches on the clicked item's text. "[New Folder]", in any letter case, creates a folder;
  ''' any other text is matched case-insensitively against folder names.
  ''' </summary>
  Private Sub mnuListMoveToNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuList_MoveToNew.Click
    Const csFUNCTION_NAME As String = "mnuListMoveToNew_Click"
    Dim oFolder As CSymbolListFolder
    Dim oMenuItem As MenuItem
    Dim sError As String = String.Empty
    Dim sFolderName As String

    Try
      oMenuItem = CType(sender, MenuItem)
      sFolderName = oMenuItem.Text
      If String.Compare(sFolderName, "[New Folder]", True) = 0 Then
        'We are going to have to create our new Folder and then move the list
        MoveListToNewFolder()
      Else
        'We are moving our list to an existing folder
        For Each oFolder In goSymbolListManager.Folders
          ' The loop does not stop at the first match, so MoveListToFolder is called once for
          ' every folder whose name matches.
          If String.Compare(sFolderName, oFolder.FolderName, True) = 0 Then
            MoveListToFolder(oFolder)
          End If
        Next
      End If
      oMenuItem = Nothing
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

#Region " Private XP Translation "
  ''' <summary>
  ''' Sets each caption by passing its text through TL. The column indexes require the list views'
  ''' columns to already exist, or the assignment throws.
  ''' </summary>
  Protected Overrides Sub TranslateForm()
    lblSymbolListsHeader.Text = TL("Symbol Lists:")
    lblCountHeader.Text = TL("Count:")

    cmdNewList.Text = TL("&New List")
    cmdDeleteList.Text = TL("&Delete List")
    cmdCloneList.Text = TL("Duplicate")
    cmdBackupLists.Text = TL("Backup")

    grpStartLists.Text = TL("Starting Population")
    cmdAddStartList.Text = TL("&Add")
    cmdDeleteStartList.Text = TL("&Delete")
    lvStartLists.Columns(0).Text = TL("List Names")
    lvStartLists.Columns(1).Text = TL("Count")

    grpCriteriaRules.Text = TL("Criteria Rules")
    cmdAddFundRule.Text = TL("&Fundamental")
    cmdAddTechRule.Text = TL("&Technical")
    ctlLibrary.ButtonText = TL("&Library")
    cmdEditRule.Text = TL("&Edit")
    cmdDeleteRule.Text = TL("&Delete")

    Me.cmdMoveCriteriaDown.Text = TL("Do&wn")
    cmdMoveCriteriaUp.Text = TL("&Up")

    lblNewRule.Text = TL("New Rule:")
    lvCriteriaRules.Columns(0).Text = TL("Rules")
    lvCriteriaRules.Columns(1).Text = TL("Symbol")
    lvCriteriaRules.Columns(2).Text = TL("Count")
  End Sub
#End Region
#Region " Libary Manager Event Handlers "
  Private Sub ctlLibrary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlLibrary.Click
    Const csFUNCTION_NAME As String = "ctlLibrary_Click"
    Dim sError As String = String.Empty
    Try
      ' Requires a selected list before the library opens. This handler is also attached to the
      ' dropdown's "Open Criteria Library..." item, so that path gets the same check.
      If SelectedList Is Nothing Then
        NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
      Else
        moCriteriaLibrary.ShowCriteriaLibrary()
      End If
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

  ''' <summary>
  ''' Builds mnuLibrary from the named formula collection on every dropdown, shows it, then detaches
  ''' handlers and clears the items, so each opening reflects the formulas current at that moment.
  ''' </summary>
  Private Sub ctlLibrary_DropdownClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlLibrary.DropdownClick
    Const csFUNCTION_NAME As String = "ctlLibrary_DropdownClick"
    Dim nIdx As Integer
    Dim oNamedFormula As CNamedFormula
    Dim oNamedFormulaCtlr As CNamedFormulaMgr
    Dim oMenuItem As MenuItem
    Dim oNCollection As SortedList
    Dim sError As String = String.Empty

    Try

      ' The manager comes from GetInstance and is initialized again on each dropdown before its
      ' collection is read.
      oNamedFormulaCtlr = OTVBA2008.CNamedFormulaMgr.GetInstance()
      oNamedFormulaCtlr.Initialize()
      oNCollection = oNamedFormulaCtlr.NamedFormulaCollection

      If Not oNCollection Is Nothing Then
        For nIdx = 0 To oNCollection.Count - 1
          oNamedFormula = CType(oNCollection.GetByIndex(nIdx), CNamedFormula)
          oMenuItem = mnuLibrary.MenuItems.Add(oNamedFormula.FormulaName)
          AddHandler oMenuItem.Click, AddressOf ClickLibraryItem
        Next nIdx
      End If

      ' The separator is added only when formulas were listed, so the item count is formulas + 2,
      ' or exactly 1 when there are none.
      If mnuLibrary.MenuItems.Count > 0 Then mnuLibrary.MenuItems.Add("-")
      oMenuItem = mnuLibrary.MenuItems.Add("Open Criteria Library...")
      AddHandler oMenuItem.Click, AddressOf ctlLibrary_Click
      Me.ctlLibrary.ShowContextMenu()

      ' Upper bound Count - 3 covers just the formula items: with 3 formulas Count is 5 and
      ' indexes 0 to 2 are visited. With none, Count is 1 and the loop is skipped.
      For nIdx = 0 To mnuLibrary.MenuItems.Count - 3
        oMenuItem = mnuLibrary.MenuItems.Item(nIdx)
        RemoveHandler oMenuItem.Click, AddressOf ClickLibraryItem
      Next
      ' The last item is always "Open Criteria Library...", whose handler is removed separately
      ' before the items are cleared.
      RemoveHandler mnuLibrary.MenuItems.Item(mnuLibrary.MenuItems.Count - 1).Click, AddressOf ctlLibrary_Click
      mnuLibrary.MenuItems.Clear()
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try

  End Sub

  Private Sub ClickLibraryItem(ByVal sender As Object, ByVal e As System.EventArgs)
    Const csFUNCTION_NAME As String = "ClickLibraryItem"
    Dim oMenuItem As MenuItem
    Dim oNamedFormula As CCriteriaRule
    Dim sError As String = String.Empty

    Try
      oMenuItem = CType(sender, MenuItem)
      ' The rule is found in moCriteriaLibrary by the menu text. This relies on the names from
      ' CNamedFormulaMgr matching rule names there.
      oNamedFormula = Me.moCriteriaLibrary.GetRuleByName(oMenuItem.Text)
      InsertLibraryRule(oNamedFormula)
    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub

  ''' <summary>
  ''' Serves both library menu clicks and the library's own InsertRule event. The blank rule is
  ''' added before CriteriaRuleUpdated receives the library rule.
  ''' </summary>
  Private Sub InsertLibraryRule(ByVal oCriteriaRule As CCriteriaRule) Handles moCriteriaLibrary.InsertRule
    Const csFUNCTION_NAME As String = "InsertLibraryRule"
    Dim sError As String = String.Empty

    Try

      OnAddCriteriaRule(enuCriteriaRuleType.enuBlank)
      CriteriaRuleUpdated(oCriteriaRule)

    Catch ex As System.Exception When modOTError.FilterNativeException(IntPtr.Zero, sError)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
    End Try
  End Sub
#End Region

#Region " Event Delegates "
  ''' <summary>
  ''' Signatures for this control's public events. Lists and folders are identified by string IDs.
  ''' </summary>
  Public Delegate Sub BeforeAddListEventHandler()
  Public Delegate Sub BeforeDeleteListEventHandler()
  Public Delegate Sub CopySymbolsToListEventHandler(ByVal sSourceListID As String, ByVal sDestListID As String)
  Public Delegate Sub EditListEventHandler(ByVal sListID As String)
  Public Delegate Sub FolderAddedEventHandler(ByVal sFolderID As String)
  Public Delegate Sub FolderDeletedEventHandler(ByVal sFolderID As String)
  Public Delegate Sub FolderRenamedEventHandler(ByVal sFolderID As String)
  Public Delegate Sub ListAddedEventHandler(ByVal sListID As String)
  Public Delegate Sub ListCheckStateChangedEventHandler(ByVal sListID As String, ByVal bChecked As Boolean)
  Public Delegate Sub ListDeletedEventHandler(ByVal sListID As String)
  Public Delegate Sub ListRecalculatedEventHandler(ByVal sListID As String)
  Public Delegate Sub ListRenamedEventHandler(ByVal sListID As String)
  Public Delegate Sub ListSelectedEventHandler(ByVal sListID As String)
  ''' <summary>
  ''' nResult is ByRef, so a handler can set the chosen button's value and the code raising the
  ''' event reads it back afterwards.
  ''' </summary>
  Public Delegate Sub MessageBoxEventHandler(ByVal sMessage As String, ByVal nButtons As Integer, ByVal sTitle As String, ByRef nResult As Integer)
  Public Delegate Sub ReOpenDatabaseObjectsEventHandler()
  Public Delegate Sub ReleaseDatabaseObjectsEventHandler()
  Public Delegate Sub RestoreListsEventHandler()
  Public Delegate Sub StaticSymbolAddedEventHandler(ByVal sListID As String, ByVal sStaticSymbol As String)
  Public Delegate Sub StaticSymbolDeletedEventHandler(ByVal sListID As String, ByVal sStaticSymbol As String)
  Public Delegate Sub UpdateSymbolCountEventHandler(ByVal sListID As String)
#End Region

End Class
