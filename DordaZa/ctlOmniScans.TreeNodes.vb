' Builds and maintains the symbol-list tree from the folders and lists held by
' goSymbolListManager, and keeps the tree, its context menus and the criteria-rules list view in
' step with that data. InitializeSymbolLists rebuilds the tree through AddFolderNodes,
' AddListNodes and the AddTreeNode_ helpers, then refreshes symbol counts. The Selected*
' properties read the current tree or list-view selection on each access, and the Find* and Move*
' routines use them to locate, create or relink folder nodes after the manager has changed the
' data. The move routines share the mbIsProcessing flag (through IsProcessing) so that calls made
' while the tree is being edited return at once. The Add/Remove handler routines attach and detach
' the same menu and button click handlers and are meant to be called in pairs.
Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports System.Runtime.InteropServices
Imports OTUtility2008
Imports AlbeTix

Partial Public Class ctlOmniScans
  Inherits ctlVB6UserControlBase

  ''' <summary>
  ''' Returns mbIsInitialized; if an exception is caught and logged instead, the getter ends without
  ''' a Return and so yields False, which makes SetSelectedList do nothing.
  ''' </summary>
  Public ReadOnly Property IsInitialized() As Boolean
    Get
      Dim sNativeStack As String = String.Empty

      ' The When filter runs before the stack unwinds; only when FilterNativeException returns
      ' True is the exception caught and logged with sNativeStack appended, otherwise it
      ' propagates to the caller.
      Try
        Return mbIsInitialized

      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try

    End Get
  End Property



    ''' <summary>
    ''' Exposes the ctlNSTreeview field; the setter replaces it unchecked, and every later call in
    ''' this class that uses ctlNSTreeview (building nodes, refreshing counts, resetting) then acts
    ''' on the new control.
    ''' </summary>
    Public Property NSTreeviewCtrl() As ctlNSTreeview
      Get
        Dim sNativeStack As String = String.Empty

        Try
          Return ctlNSTreeview

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
          LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
      End Get

      Set(ByVal value As ctlNSTreeview)
        ctlNSTreeview = value
      End Set
    End Property

  ''' <summary>
  ''' Gives the symbol list behind the selected node only when that node is a CNSTreeNodeSymbolList;
  ''' with a folder selected or no selection it is Nothing. It is re-evaluated on every read, so it
  ''' always follows the current selection.
  ''' </summary>
  Private ReadOnly Property SelectedList() As CSymbolList
    Get
      If Not moTreeView.SelectedNode Is Nothing Then
        If TypeOf (moTreeView.SelectedNode) Is CNSTreeNodeSymbolList Then
          Return CType(moTreeView.SelectedNode, CNSTreeNodeSymbolList).SymbolList

        End If

      End If

      Return Nothing

    End Get

  End Property

    ''' <summary>
    ''' Same lookup as SelectedList but for folder nodes: Nothing unless the selected node is a
    ''' CNSTreeNodeFolder.
    ''' </summary>
    Private ReadOnly Property SelectedFolder() As CSymbolListFolder
        Get
            If Not moTreeView.SelectedNode Is Nothing Then
                If TypeOf (moTreeView.SelectedNode) Is CNSTreeNodeFolder Then
                    Return CType(moTreeView.SelectedNode, CNSTreeNodeFolder).Folder

                End If

            End If

            Return Nothing

        End Get

    End Property

    ''' <summary>
    ''' Maps the single selected row of lvCriteriaRules to the rule at the same index in the
    ''' selected list, which relies on PopulateCriteriaRules adding one row per rule in collection
    ''' order. It gives Nothing when no list is selected, when zero or several rows are selected, or
    ''' when the row index is past the end (e.g. 3 rules and row index 3).
    ''' </summary>
    Private ReadOnly Property SelectedRule() As CCriteriaRule
        Get
      Dim nIndex As Integer

    If Not SelectedList Is Nothing Then
      If lvCriteriaRules.SelectedIndices.Count = 1 Then
          nIndex = lvCriteriaRules.SelectedIndices.Item(0)

          If nIndex < SelectedList.CriteriaRules.Count Then
            SelectedRule = SelectedList.CriteriaRules.Item(nIndex)

          Else
            SelectedRule = Nothing

          End If

        Else
          SelectedRule = Nothing

        End If

      Else
        SelectedRule = Nothing

      End If

    End Get

  End Property

    ''' <summary>
    ''' An index at or past the end of masFundamentalFields gives an empty string instead of an
    ''' error; a stored Nothing also comes back as an empty string through Convert.ToString.
    ''' </summary>
    Private ReadOnly Property FundamentalFields(ByVal nIndex As Integer) As String
        Get
            If nIndex < masFundamentalFields.Count Then
                FundamentalFields = Convert.ToString(masFundamentalFields(nIndex))

            Else
                FundamentalFields = ""

            End If

        End Get

    End Property

    ''' <summary>
    ''' Wraps mbIsProcessing; MoveListToNewFolder and MoveListToFolder set it while they relink
    ''' nodes and return immediately when it is already set.
    ''' </summary>
    Private Property IsProcessing() As Boolean
        Get
            IsProcessing = mbIsProcessing

        End Get

        Set(ByVal Value As Boolean)
            mbIsProcessing = Value

        End Set

    End Property


#Region "Security Functions"
    ''' <summary>
    ''' The tree must be rebuilt before RefreshSymbolCount runs, since the refresh works over the
    ''' nodes that AddTreeViewNodes has just created.
    ''' </summary>
    Friend Sub InitializeSymbolLists()

    AddTreeViewNodes()

    ctlNSTreeview.RefreshSymbolCount(True)

  End Sub


#End Region

    ''' <summary>
    ''' Selects the list node whose ListID matches, doing nothing while mbSuspendSetSelectedList is
    ''' set or before initialization. The tree is reset first, then only the children of root folder
    ''' nodes are searched; if no match is found the tree stays as ResetTreeview left it and focus
    ''' is not moved.
    ''' </summary>
    Public Sub SetSelectedList(ByVal sSymbolListID As String)

    Dim oFolder As TreeNode
    Dim sNativeStack As String = String.Empty

    Try
      If mbSuspendSetSelectedList = True Then Exit Sub

      If IsInitialized = False Then Exit Sub

      Call ctlNSTreeview.ResetTreeview()

      For Each oFolder In moTreeView.Nodes
        If TypeOf (oFolder) Is CNSTreeNodeFolder Then
          If FindSymbolListNode(oFolder.Nodes, sSymbolListID) = True Then
            Call Me.Focus()
            Exit For

          End If

        End If

      Next oFolder

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub

  ''' <summary>
  ''' Depth-first search of one node collection: nodes that are not list nodes are skipped along
  ''' with their children, and a list's child nodes are searched only when its SymbolList has
  ''' sub-lists. On a match it selects the node, refreshes the selected count and returns True,
  ''' which stops every enclosing loop. Example: folder &gt; list A (ID "1") &gt; list B (ID "2");
  ''' searching "2" misses A, finds A has one sub-list, recurses and selects B.
  ''' </summary>
  Private Function FindSymbolListNode(ByVal oTreeNodes As TreeNodeCollection, _
                                      ByVal sSymbolListID As String) As Boolean

    Dim oSymbolListNode As CNSTreeNodeSymbolList
    Dim oTreeNode As TreeNode

    FindSymbolListNode = False

    For Each oTreeNode In oTreeNodes
      If TypeOf (oTreeNode) Is CNSTreeNodeSymbolList Then
        oSymbolListNode = CType(oTreeNode, CNSTreeNodeSymbolList)

        If oSymbolListNode.SymbolList.ListID = sSymbolListID Then
          moTreeView.SelectedNode = CType(oSymbolListNode, TreeNode)
          Call ctlNSTreeview.RefreshSelectedSymbolCount(False, True)
          FindSymbolListNode = True
          Exit For

        Else
          If oSymbolListNode.SymbolList.Lists.Count > 0 Then
            If FindSymbolListNode(oTreeNode.Nodes, sSymbolListID) = True Then
              FindSymbolListNode = True
              Exit For

            End If

          End If

        End If

      End If

    Next oTreeNode

    oSymbolListNode = Nothing
    oTreeNode = Nothing

  End Function

  ''' <summary>
  ''' Polls the text box about every 5 ms while pumping messages, so the user can keep typing, and
  ''' returns once the upper-cased text has stayed the same for 50 consecutive polls (at least about
  ''' 250 ms) or has become empty. sSearchString receives the last text seen, upper-cased.
  ''' </summary>
  Private Sub WaitForStringToStopChanging(ByRef sSearchString As String, _
                                          ByVal txtTargetTextBox As TextBox)

    Dim nTicks As Integer


    nTicks = 0
    Do While nTicks < 50
      Thread.Sleep(5)
      Application.DoEvents()

      ' Any change resets the count, so typing "A", then "AB" a moment later, restarts the 50-poll
      ' wait from zero; a caller passing a string that is not upper-cased also triggers one reset
      ' on the first poll.
      If sSearchString <> txtTargetTextBox.Text.ToUpper Then
        sSearchString = txtTargetTextBox.Text.ToUpper
        nTicks = 0

      Else
        nTicks = nTicks + 1

      End If

      ' Checked after the update, so clearing the box ends the wait on the next poll without
      ' counting any ticks.
      If sSearchString.Length = 0 Then
        GoTo ExitProc

      End If

    Loop
ExitProc:
    Exit Sub

  End Sub

    ''' <summary>
    ''' For a selected folder, True only if it is the static folder (bIsList set to False); a
    ''' non-static folder returns False and leaves bIsList unchanged. For a selected list, bIsList
    ''' is set to True and the list's IsStatic is returned.
    ''' </summary>
    Private Function IsSelectedNodeStatic(Optional ByRef bIsList As Boolean = False) As Boolean

        Dim oFolder As CSymbolListFolder = SelectedFolder
        Dim oStaticFolder As CSymbolListFolder = goSymbolListManager.GetMySymbolsFolder

        If oFolder IsNot Nothing Then
            If oFolder.IsStaticFolder = True Then
                bIsList = False
                Return True
            End If

        ElseIf SelectedList IsNot Nothing Then
            bIsList = True
            Return SelectedList.IsStatic

        End If

        Return False

    End Function


  ''' <summary>
  ''' Returns the folder node for static lists: the selected folder, or the parent of a selected
  ''' static list, when the selection is static; otherwise the root node whose folder compares equal
  ''' to the manager's static folder; otherwise a new node for that folder inserted at the top of
  ''' the tree.
  ''' </summary>
  Private Function FindStaticFolderNode() As CNSTreeNodeFolder

    Dim bIsList As Boolean
    Dim odbNCTreeNode As CNSTreeNodeFolder
    Dim oStaticFolder As CSymbolListFolder = goSymbolListManager.GetMySymbolsFolder

    odbNCTreeNode = Nothing

    If IsSelectedNodeStatic(bIsList) = True Then
      If bIsList = True Then
        FindStaticFolderNode = CType(moTreeView.SelectedNode.Parent, CNSTreeNodeFolder)

      Else
        FindStaticFolderNode = CType(moTreeView.SelectedNode, CNSTreeNodeFolder)

      End If

      GoTo ExitProc

    End If

    If odbNCTreeNode Is Nothing Then
      ' The typed For Each casts every root node to CNSTreeNodeFolder, so all root nodes must be
      ' folder nodes here.
      For Each odbNCTreeNode In moTreeView.Nodes
        If odbNCTreeNode.Folder.CompareTo(oStaticFolder) = 0 Then
          FindStaticFolderNode = CType(odbNCTreeNode, CNSTreeNodeFolder)
          GoTo ExitProc
        End If

      Next

      FindStaticFolderNode = AddTreeNode_Folder(moTreeView.Nodes, oStaticFolder, 0, 0)

    Else
      FindStaticFolderNode = Nothing

    End If

    Exit Function
ExitProc:
    Exit Function

  End Function


  ''' <summary>
  ''' Same search as FindStaticFolderNode, keyed to the manager's groups folder and
  ''' IsSelectedNodeGroup, creating the groups folder node at the top when none exists.
  ''' </summary>
  Private Function FindGroupsFolderNode() As CNSTreeNodeFolder

    Dim bIsList As Boolean
    Dim oGroupFolderNode As CNSTreeNodeFolder
    Dim oGroupsFolder As CSymbolListFolder = goSymbolListManager.GetMyGroupsFolder

    oGroupFolderNode = Nothing

    If IsSelectedNodeGroup(bIsList) = True Then
      If bIsList = True Then
        FindGroupsFolderNode = CType(moTreeView.SelectedNode.Parent, CNSTreeNodeFolder)

      Else
        FindGroupsFolderNode = CType(moTreeView.SelectedNode, CNSTreeNodeFolder)

      End If

      GoTo ExitProc

    End If

    If oGroupFolderNode Is Nothing Then
      For Each oGroupFolderNode In moTreeView.Nodes
        If oGroupFolderNode.Folder.CompareTo(oGroupsFolder) = 0 Then
          FindGroupsFolderNode = CType(oGroupFolderNode, CNSTreeNodeFolder)
          GoTo ExitProc
        End If

      Next

      FindGroupsFolderNode = AddTreeNode_Folder(moTreeView.Nodes, oGroupsFolder, 0, 0)

    Else
      FindGroupsFolderNode = Nothing

    End If

    Exit Function
ExitProc:
    Exit Function

  End Function

    ''' <summary>
    ''' Mirrors IsSelectedNodeStatic but tests IsCustomGroupFolder for folders and IsCustomGroup for
    ''' lists; bIsList is left unchanged when a non-group folder is selected.
    ''' </summary>
    Private Function IsSelectedNodeGroup(ByRef bIsList As Boolean) As Boolean

        Dim oFolder As CSymbolListFolder = SelectedFolder

        If oFolder IsNot Nothing Then
            If oFolder.IsCustomGroupFolder = True Then
                bIsList = False
                Return True
            End If

        ElseIf SelectedList IsNot Nothing Then
            bIsList = True
            Return SelectedList.IsCustomGroup

        End If

        Return False

    End Function

    ''' <summary>
    ''' Picks the target folder in order: the selected folder or the selected list's folder (only
    ''' when bUseSelectedFolderFirst), then the first editable folder in manager order, then a newly
    ''' added folder. The new folder's node is inserted at the top and FolderAdded is raised before
    ''' returning it.
    ''' </summary>
    Private Function FindFirstEditableFolderNode(ByVal bUseSelectedFolderFirst As Boolean) As CNSTreeNodeFolder

        Dim oTargetFolder As CSymbolListFolder = Nothing
        Dim nCount As Integer
        Dim oCurrentFolder As CNSTreeNodeFolder = Nothing
        Dim oFolderNode As CNSTreeNodeFolder

        If bUseSelectedFolderFirst = True Then
            If Not SelectedFolder Is Nothing Then
                oTargetFolder = SelectedFolder

            ElseIf Not SelectedList Is Nothing Then
                oTargetFolder = goSymbolListManager.FindFolderByID(SelectedList.FolderID)

            End If
        End If


        If oTargetFolder Is Nothing OrElse oTargetFolder.IsEditable = False Then
            For nCount = 0 To goSymbolListManager.Folders.Count - 1
                If goSymbolListManager.Folders.Item(nCount).IsEditable = True Then
                    oTargetFolder = goSymbolListManager.Folders(nCount)
                    Exit For

                End If

            Next

            If oTargetFolder Is Nothing OrElse oTargetFolder.IsEditable = False Then
                'There are no editable folders so add a new folder
                oTargetFolder = goSymbolListManager.AddFolder
                oFolderNode = AddTreeNode_Folder(moTreeView.Nodes, oTargetFolder, 0, 0)
                RaiseEvent FolderAdded(oTargetFolder.FolderID)
                FindFirstEditableFolderNode = oFolderNode


                GoTo ExitProc

            End If
        End If

        If oCurrentFolder Is Nothing Then
            ' Matches root nodes by FolderID; the result is Nothing when the chosen folder has no
            ' root node, for example an editable folder marked IsAlwaysAnalyzed, which
            ' AddFolderNodes never adds.
            For Each oFolderNode In moTreeView.Nodes
                If oFolderNode.Folder.FolderID = oTargetFolder.FolderID Then
                    FindFirstEditableFolderNode = oFolderNode
                    GoTo ExitProc
                End If

            Next

        End If

        FindFirstEditableFolderNode = Nothing


ExitProc:
        Exit Function

    End Function


#Region "Code to handle closing of form"

    ''' <summary>
    ''' Focuses the tree view before saving the analyzed lists and refreshing counts; any failure is
    ''' passed through the same native-exception filter and logged.
    ''' </summary>
    Public Sub OnFormHide()

        Dim sNativeStack As String = String.Empty

        Try
            ctlNSTreeview.Focus()

            goSymbolListManager.SaveAnalyzedLists()
            ctlNSTreeview.RefreshSymbolCount(False)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

#End Region

  Private Sub AddTreeViewNodes()

    Call AddFolderNodes(goSymbolListManager.Folders)

  End Sub

    ''' <summary>
    ''' Clears the whole tree, then appends one node per folder in collection order, skipping
    ''' folders marked IsAlwaysAnalyzed, fills each with its lists and expands it. Passing -1 as the
    ''' insert index appends, so the tree keeps the manager's folder order.
    ''' </summary>
    Private Sub AddFolderNodes(ByVal oFolderColl As CSymbolListFolderCollection)

        Dim oFolderNode As CNSTreeNodeFolder
        Dim oProjectFolder As CSymbolListFolder

        ctlNSTreeview.Nodes.Clear()

        For Each oProjectFolder In oFolderColl
            If oProjectFolder.IsAlwaysAnalyzed = False Then
                oFolderNode = AddTreeNode_Folder(ctlNSTreeview.Nodes, oProjectFolder, 0, -1)

                If oProjectFolder.Lists.Count > 0 Then
                    Call AddListNodes(oFolderNode, oProjectFolder.Lists)

                End If

                oFolderNode.Expand()
            End If


        Next

    End Sub

    ''' <summary>
    ''' Adds each list in collection order under ParentNode and recurses into its sub-lists, so the
    ''' tree mirrors the list hierarchy to any depth. Static lists raise UpdateSymbolCount before
    ''' their node is created.
    ''' </summary>
    Private Sub AddListNodes(ByVal ParentNode As TreeNode,
                             ByVal oListColl As CSymbolListCollection)

        Dim eCheckBoxState As enuCheckBoxState
        Dim nIconIndex As Integer
        Dim oListNode As CNSTreeNodeSymbolList
        Dim oSymbolList As CSymbolList

        For Each oSymbolList In oListColl
            If oSymbolList.IsStatic Then
                RaiseEvent UpdateSymbolCount(oSymbolList.ListID)

            End If

            ' The icon depends on HasChildren, while the recursion below depends on Lists.Count.
            nIconIndex = CInt(IIf(oSymbolList.HasChildren = True, _
                                  enuIconIndex.enuLISTFOLDER, _
                                  enuIconIndex.enuLIST))


            ' Always-analyzed lists get a locked checkbox regardless of IsAnalyzed; the rest are
            ' checked or unchecked from IsAnalyzed.
            If oSymbolList.IsAlwaysAnalyzed() Then
                eCheckBoxState = enuCheckBoxState.enuLocked
            Else
                eCheckBoxState = CInt(IIf(oSymbolList.IsAnalyzed = True, _
                                      enuCheckBoxState.enuChecked,
                                      enuCheckBoxState.enuUnchecked))
            End If

            oListNode = AddTreeNode_List(ParentNode.Nodes, oSymbolList, nIconIndex, eCheckBoxState)

            If oSymbolList.Lists.Count > 0 Then
                Call AddListNodes(oListNode, oSymbolList.Lists)

            End If

            ' The regular font is applied after the node is in the tree, since
            ' SetChildTreeNodeProperties reads the font of the node's TreeView.
            Call SetChildTreeNodeProperties(CType(oListNode, TreeNode))

            ' Pumping messages for every list keeps the UI responsive on large trees, but lets
            ' other queued events run while the tree is only partly built.
            Call Application.DoEvents()


        Next

    End Sub

    ''' <summary>
    ''' Uses the same image for normal and selected states so the icon does not change on selection.
    ''' The node is attached to the collection first, then its checkbox state is set both on the
    ''' node and through ctlNSTreeview.
    ''' </summary>
    Private Function AddTreeNode_List(ByVal colNodes As TreeNodeCollection,
                                      ByVal oSymbolList As CSymbolList,
                                      ByVal nImageIndex As Integer,
                                      ByVal eCheckBoxState As enuCheckBoxState) As CNSTreeNodeSymbolList

        Dim oListNode As New CNSTreeNodeSymbolList(oSymbolList)


        oListNode.ImageIndex = nImageIndex
        oListNode.SelectedImageIndex = nImageIndex
        colNodes.Add(CType(oListNode, TreeNode))
        oListNode.CheckBoxState = eCheckBoxState       'Required for proper operation with lvTreeView
        Call ctlNSTreeview.SetTreeNodeState(oListNode, eCheckBoxState)

        AddTreeNode_List = oListNode

    End Function

    ''' <summary>
    ''' A non-negative nInsertIndex inserts at that position (0 puts the folder first); a negative
    ''' one appends. Folder nodes always get no checkbox (enuNone, state 0).
    ''' </summary>
    Private Function AddTreeNode_Folder(ByVal colNodes As TreeNodeCollection,
                                        ByVal oFolder As CSymbolListFolder,
                                        ByVal nImageIndex As Integer, ByVal nInsertIndex As Integer) As CNSTreeNodeFolder

        Dim oFolderNode As New CNSTreeNodeFolder(oFolder)

        oFolderNode.ImageIndex = nImageIndex
        oFolderNode.SelectedImageIndex = nImageIndex
        If nInsertIndex >= 0 Then
            colNodes.Insert(nInsertIndex, CType(oFolderNode, TreeNode))
        Else
            colNodes.Add(CType(oFolderNode, TreeNode))
        End If

        oFolderNode.CheckBoxState = enuCheckBoxState.enuNone       'Required for proper operation with lvTreeView
        Call ctlNSTreeview.SetTreeNodeState(oFolderNode, 0)

        AddTreeNode_Folder = oFolderNode

    End Function

  ''' <summary>
  ''' Gives the node a regular-style copy of its tree view's font; the node must already belong to a
  ''' TreeView, or reading nodCurrent.TreeView.Font fails and the error goes through the filter.
  ''' </summary>
  Public Sub SetChildTreeNodeProperties(ByRef nodCurrent As TreeNode)

    Dim sNativeStack As String = String.Empty

    Try
      nodCurrent.NodeFont = New Drawing.Font(nodCurrent.TreeView.Font, _
                                             Drawing.FontStyle.Regular)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub

  ''' <summary>
  ''' Only root-level nodes are visited; list nodes nested under folders or other lists are not
  ''' reached by this loop.
  ''' </summary>
  Public Sub FormatNodeProperties()

    Dim sNativeStack As String = String.Empty

    Try
      For Each odbNCTreeNode As TreeNode In moTreeView.Nodes
        If TypeOf odbNCTreeNode Is CNSTreeNodeSymbolList Then
          odbNCTreeNode.NodeFont = New Drawing.Font(odbNCTreeNode.TreeView.Font, _
                                                      Drawing.FontStyle.Regular)
        End If
      Next

    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub


  ''' <summary>
  ''' Each AddHandler here must be matched by the call in RemoveListNodeEventHandlers; adding twice
  ''' without removing makes the handler run twice per click.
  ''' </summary>
  Private Sub AddListMenuEventHandlers()

    AddHandler mnuList_AddScanList.Click, AddressOf OnAddScanList
    AddHandler mnuList_AddStaticList.Click, AddressOf OnAddStaticList
    AddHandler mnuList_AddGroup.Click, AddressOf OnAddGroupList
    AddHandler mnuList_DeleteList.Click, AddressOf OnDeleteList
    AddHandler mnuList_CloneList.Click, AddressOf OnCloneList
    AddHandler mnuList_RenameList.Click, AddressOf OnRenameList
    AddHandler mnuList_Export.Click, AddressOf OnExportList
    AddHandler mnuList_Import.Click, AddressOf OnImportList
    AddHandler mnuList_BackupLists.Click, AddressOf OnBackupLists
    AddHandler mnuList_RestoreLists.Click, AddressOf OnRestoreLists
    AddHandler mnuList_ConvertToStatic.Click, AddressOf OnConvertToStatic
    AddHandler mnuList_ConvertToGroup.Click, AddressOf OnConvertToGroup

  End Sub

  ''' <summary>
  ''' Detaches exactly the handlers attached by AddListMenuEventHandlers; removing a handler that is
  ''' not attached does nothing.
  ''' </summary>
  Private Sub RemoveListNodeEventHandlers()

    RemoveHandler mnuList_AddScanList.Click, AddressOf OnAddScanList
    removehandler mnuList_AddStaticList.Click, AddressOf OnAddStaticList
    removehandler mnuList_AddGroup.Click, AddressOf OnAddGroupList
    RemoveHandler mnuList_DeleteList.Click, AddressOf OnDeleteList
    RemoveHandler mnuList_CloneList.Click, AddressOf OnCloneList
    RemoveHandler mnuList_RenameList.Click, AddressOf OnRenameList
    RemoveHandler mnuList_Export.Click, AddressOf OnExportList
    RemoveHandler mnuList_Import.Click, AddressOf OnImportList
    RemoveHandler mnuList_BackupLists.Click, AddressOf OnBackupLists
    RemoveHandler mnuList_RestoreLists.Click, AddressOf OnRestoreLists
    RemoveHandler mnuList_ConvertToStatic.Click, AddressOf OnConvertToStatic
    RemoveHandler mnuList_ConvertToGroup.Click, AddressOf OnConvertToGroup

  End Sub

  ''' <summary>
  ''' The buttons share handlers with the list menu (delete, clone, restore, backup); only
  ''' cmdNewList uses OnAddList.
  ''' </summary>
  Private Sub AddOtherEventHandlers()

    AddHandler cmdNewList.Click, AddressOf OnAddList
    AddHandler cmdDeleteList.Click, AddressOf OnDeleteList
    AddHandler cmdCloneList.Click, AddressOf OnCloneList
    AddHandler cmdRestore.Click, AddressOf OnRestoreLists
    AddHandler cmdBackupLists.Click, AddressOf OnBackupLists

  End Sub

  Private Sub RemoveOtherEventHandlers()

    RemoveHandler cmdNewList.Click, AddressOf OnAddList
    RemoveHandler cmdDeleteList.Click, AddressOf OnDeleteList
    RemoveHandler cmdCloneList.Click, AddressOf OnCloneList
    RemoveHandler cmdRestore.Click, AddressOf OnRestoreLists
    RemoveHandler cmdBackupLists.Click, AddressOf OnBackupLists

  End Sub


  ''' <summary>
  ''' Enables the folder menu with events and menu items
  ''' </summary>
  Private Sub AddFolderMenuEventHandlers()

    ' The three add-list items use the same handlers as the matching list-menu items.
    AddHandler mnuFolder_NewFolder.Click, AddressOf OnAddNewFolder
    AddHandler mnuFolder_DeleteFolder.Click, AddressOf OnDeleteFolder
    AddHandler mnuFolder_RenameFolder.Click, AddressOf OnRenameFolder
    AddHandler mnuFolder_AddScanList.Click, AddressOf OnAddScanList
    AddHandler mnuFolder_AddStaticList.Click, AddressOf OnAddStaticList
    AddHandler mnuFolder_AddGroupList.Click, AddressOf OnAddGroupList
    AddHandler mnuFolder_BackupLists.Click, AddressOf OnBackupLists
    AddHandler mnuFolder_RestoreLists.Click, AddressOf OnRestoreLists

  End Sub

  ''' <summary>
  ''' Disables the folder menu with events and menu items
  ''' </summary>
  Private Sub RemoveFolderMenuEventHandlers()

    RemoveHandler mnuFolder_NewFolder.Click, AddressOf OnAddNewFolder
    RemoveHandler mnuFolder_DeleteFolder.Click, AddressOf OnDeleteFolder
    RemoveHandler mnuFolder_RenameFolder.Click, AddressOf OnRenameFolder
    RemoveHandler mnuFolder_AddScanList.Click, AddressOf OnAddScanList
    RemoveHandler mnuFolder_AddStaticList.Click, AddressOf OnAddStaticList
    RemoveHandler mnuFolder_AddGroupList.Click, AddressOf OnAddGroupList
    RemoveHandler mnuFolder_BackupLists.Click, AddressOf OnBackupLists
    RemoveHandler mnuFolder_RestoreLists.Click, AddressOf OnRestoreLists


  End Sub

    ''' <summary>
    ''' Sets visibility of list-menu items from the list's kind and their enabled state from the
    ''' list and its folder. It returns True on every path; when the list's folder cannot be found,
    ''' the menu keeps its previous settings.
    ''' </summary>
    Private Function SetListMenuProperties(oSymbolList As CSymbolList) As Boolean

        Dim bIsOmniScanList As Boolean
        Dim bIsUserList As Boolean
        Dim bIsStatic As Boolean
        Dim bIsCustomGroup As Boolean
        Dim oFolder As CSymbolListFolder

        bIsOmniScanList = oSymbolList.IsOmniScan
        ' The 1/0 result converts to True/False, so bIsUserList is True only for OmniScan user
        ' lists; it controls the move items below.
        bIsUserList = If(bIsOmniScanList AndAlso oSymbolList.IsUserList, 1, 0)
        bIsStatic = oSymbolList.IsStatic
        bIsCustomGroup = oSymbolList.IsCustomGroup

        oFolder = goSymbolListManager.FindFolderByID(oSymbolList.FolderID)
        If oFolder Is Nothing Then Return True

        mnuList_AddGroup.Visible = oSymbolList.IsCustomGroup
        ' Enabled only when the item is visible and the user is an authorized group trader.
        mnuList_AddGroup.Enabled = If(mnuList_AddGroup.Visible AndAlso goSecurity.AuthorizedGroupTrader, 1, 0)
        mnuList_AddStaticList.Visible = oSymbolList.IsStatic
        mnuList_AddStaticList.Enabled = True
        mnuList_AddScanList.Visible = bIsOmniScanList
        mnuList_AddScanList.Enabled = oFolder.IsEditable

        mnuList_SaveAsSeparator.Visible = False
        mnuList_SaveSymbolsAs.Visible = False
        mnuList_MoveList.Visible = bIsUserList
        mnuList_MoveSeparator.Visible = bIsUserList
        mnuList_ImportSeparator.Visible = bIsOmniScanList
        mnuList_Import.Visible = bIsOmniScanList
        mnuList_Export.Visible = bIsOmniScanList

        mnuList_Import.Enabled = oFolder.IsEditable
        mnuList_Export.Enabled = oSymbolList.IsEditable
        mnuList_DeleteList.Enabled = oSymbolList.IsDeletable
        mnuList_RenameList.Enabled = oSymbolList.IsEditable
        mnuList_CloneList.Enabled = oSymbolList.IsClonable

        Return True
    End Function

    ''' <summary>
    ''' New Folder is always enabled; delete and rename follow the folder's editability, and Add
    ''' Scan List is enabled only for an editable user folder. Add Group List's enabled state
    ''' ignores whether it is visible.
    ''' </summary>
    Private Function SetFolderMenuProperties(oFolder As CSymbolListFolder) As Boolean

        mnuFolder_NewFolder.Enabled = True
        mnuFolder_DeleteFolder.Enabled = oFolder.IsEditable
        mnuFolder_RenameFolder.Enabled = oFolder.IsEditable
        mnuFolder_AddGroupList.Visible = oFolder.IsCustomGroupFolder
        mnuFolder_AddGroupList.Enabled = goSecurity.AuthorizedGroupTrader
        mnuFolder_AddScanList.Visible = oFolder.IsOmniScanFolder
        mnuFolder_AddScanList.Enabled = If(oFolder.IsEditable AndAlso oFolder.IsUserFolder, 1, 0)
        mnuFolder_AddStaticList.Visible = oFolder.IsStaticFolder
        mnuFolder_AddStaticList.Enabled = True

        Return True
    End Function

  Private Sub MoveListToNewFolder()

    Dim oTargetFolder As CSymbolListFolder
    Dim oFolderNode As TreeNode
    Dim oListNode As CNSTreeNodeSymbolList

    'see the callers to this function for why this is necessary
    If IsProcessing Then Exit Sub

    ' Requires a list node to be selected; SelectedList below reads the same selection.
    oListNode = CType(moTreeView.SelectedNode, CNSTreeNodeSymbolList)

    ' The manager moves the list before the tree is touched, so a failed move leaves the list
    ' where it was and only adds the empty folder.
    oTargetFolder = goSymbolListManager.AddFolder
    If oTargetFolder Is Nothing Then GoTo ExitProc
    If goSymbolListManager.MoveList(SelectedList, oTargetFolder.FolderID) = False Then
      AddTreeNode_Folder(moTreeView.Nodes, oTargetFolder, 0, 0)
      RaiseEvent FolderAdded(oTargetFolder.FolderID)
      GoTo ExitProc
    End If

    'block further events
    IsProcessing = True
    ' From here the tree is relinked with painting suspended and IsProcessing set, so nested calls
    ' to the move routines return at once.
    moTreeView.BeginUpdate()


    ' The new folder goes to index 0, which is why the list is then scrolled into view at index 0.
    oFolderNode = AddTreeNode_Folder(moTreeView.Nodes, oTargetFolder, 0, 0)
    ' The existing list node, with its sub-list nodes, is detached and appended under the new
    ' folder rather than rebuilt.
    oListNode.Remove()
    oFolderNode.Nodes.Add(oListNode)
    oFolderNode.Expand()

    RaiseEvent FolderAdded(oTargetFolder.FolderID)

    ' The new folder is left selected before OnRenameFolder is called, after painting and
    ' IsProcessing are restored.
    moTreeView.SelectedNode = oFolderNode

    'refresh the node symbol counts
    Call ctlNSTreeview.RefreshSymbolCount(True)

    Call ctlNSTreeview.EnsureSelectedNodeVisible(0)

    'unblock events
    moTreeView.EndUpdate()
    IsProcessing = False

    'Now allow the user to name the folder
    Call OnRenameFolder(Nothing, Nothing)

ExitProc:
    Exit Sub

  End Sub

    ''' <summary>
    ''' Finds the target root folder node by a case-insensitive match of node text to FolderName,
    ''' not by FolderID; if two folders share a name the first one found is used.
    ''' </summary>
    Private Sub MoveListToFolder(ByVal oNewFolder As CSymbolListFolder)

        Dim oParentNode As TreeNode = Nothing
        Dim oListNode As CNSTreeNodeSymbolList
        Dim oFolderNode As TreeNode 'CNSTreeNodeFolder

        'see the callers to this function for why this is necessary
        If IsProcessing Then Exit Sub

        oListNode = CType(moTreeView.SelectedNode, CNSTreeNodeSymbolList)

        For Each oFolderNode In moTreeView.Nodes
      If TypeOf (oFolderNode) Is CNSTreeNodeFolder AndAlso
        string.Compare(oFolderNode.Text,oNewFolder.FolderName, true) = 0 Then
          oParentNode = oFolderNode
          Exit For

        End If

    Next

    'perform the move, previous lists will be removed as well
    If oParentNode IsNot Nothing AndAlso goSymbolListManager.MoveList(SelectedList, oNewFolder.FolderID) = True Then

        'block further events
        IsProcessing = True

        oListNode.Remove()
        ' The list node is appended last under its new folder, so oListNode.Index is its final
        ' position for EnsureSelectedNodeVisible.
        oParentNode.Nodes.Add(oListNode)
        oParentNode.Expand()
        moTreeView.SelectedNode = oListNode
        'refresh the node symbol counts
        Call ctlNSTreeview.RefreshSymbolCount(True)
        Call ctlNSTreeview.EnsureSelectedNodeVisible(oListNode.Index)

        'unblock events
        IsProcessing = False

        oFolderNode = Nothing
        oParentNode = Nothing
        oListNode = Nothing
        Exit Sub

    End If

    NSMsgBox("Unable to move the list to the designated folder.", MsgBoxStyle.Exclamation, "OmniScan")

    End Sub

    ''' <summary>
    ''' Rebuilds the rules list view from the selected list: one row per rule in collection order,
    ''' which SelectedRule depends on, showing the name when the rule is named and its rule text
    ''' otherwise, plus the symbol display and count text columns. With no list selected the view is
    ''' left empty.
    ''' </summary>
    Private Sub PopulateCriteriaRules()

        Dim oItem As ListViewItem
        Dim oCriteria As CCriteriaRule

        lvCriteriaRules.BeginUpdate()
        lvCriteriaRules.Items.Clear()

        If SelectedList IsNot Nothing Then
            For Each oCriteria In SelectedList.CriteriaRules
                If oCriteria.IsNamed = True Then
                    oItem = lvCriteriaRules.Items.Add(oCriteria.Name)

                Else
                    oItem = lvCriteriaRules.Items.Add(oCriteria.RuleDisplayText)

                End If

                oItem.SubItems.Add(oCriteria.SymbolDisplay)
                oItem.SubItems.Add(oCriteria.SymbolCountText)

            Next

        End If

        lvCriteriaRules.EndUpdate()

        oCriteria = Nothing
        oItem = Nothing
    End Sub


End Class
