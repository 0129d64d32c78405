' Handles the context-menu commands and tree events for the list and folder tree: adding, cloning,
' importing, deleting and renaming lists, adding and removing folders, and backup, restore and
' export. Most commands follow one pattern: a thin On... handler that returns early when
' IsProcessing is set and otherwise calls a worker. The worker asks goSymbolListManager or
' goGroupsManager to change the stored data, mirrors the change in moTreeView, raises the matching
' public event and refreshes the symbol counts. The workers set IsProcessing while they run and
' clear it before starting a label edit, because the rename path refuses to run while the flag is
' set. The tree's AfterSelect handler enables or disables the list-definition controls to match
' the selected node and raises ListSelected.
Imports System.Runtime.InteropServices
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports AlbeTix.modMain
Imports VB = Microsoft.VisualBasic

Partial Public Class ctlOmniScans
    Inherits AlbeTix.ctlVB6UserControlBase

    ''' <summary>
    ''' Raised by the commands below: BeforeAddList and BeforeDeleteList fire before the manager
    ''' call, and ListAdded, ListDeleted, FolderAdded and FolderDeleted fire only after the manager
    ''' reports success and the tree has been updated.
    ''' </summary>
    Public Event BeforeAddList As BeforeAddListEventHandler
    Public Event ListAdded As ListAddedEventHandler
    Public Event BeforeDeleteList As BeforeDeleteListEventHandler
    Public Event ListDeleted As ListDeletedEventHandler
    Public Event ListSelected As ListSelectedEventHandler
    Public Event ListCheckStateChanged As ListCheckStateChangedEventHandler
    Public Event EditList As EditListEventHandler
    Public Event FolderAdded As FolderAddedEventHandler
    Public Event FolderDeleted As FolderDeletedEventHandler
    Public Event RestoreLists As RestoreListsEventHandler

#Region " Properties "

    ''' <summary>
    ''' Set True only while ListSelected handlers run inside AfterSelect and reset right after, so
    ''' code checking it during that call can tell the selection came from this tree.
    ''' </summary>
    Private mbSuspendSetSelectedList As Boolean

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses on AfterSelect and BeforeLabelEdit bind to
    ''' this tree.
    ''' </summary>
    Private WithEvents moTreeView As System.Windows.Forms.TreeView

#End Region

#Region " TreeView Context Menu Popups "

#Region " Popup Methods "

    ''' <summary>
    ''' Adds a plain custom list to the first editable folder, creating one if needed, as the True
    ''' argument requests. If no folder is found, the message is shown and OnAddNewList still runs,
    ''' but it adds nothing when given no folder.
    ''' </summary>
    Private Sub OnAddScanList(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Const SSPROC_No_Folder_Found As String = "Unable to find or create folder to add List to."
        Const SSTTL_OmniScan As String = "OmniScan"

        Dim sNativeErrorInfo As String = String.Empty
        Dim oFolderTreeNode As CNSTreeNodeFolder

        Try
            ' The True argument lets the lookup create a folder when none exists.
            oFolderTreeNode = FindFirstEditableFolderNode(True)
            If oFolderTreeNode Is Nothing Then
                ' This problem was the result of a software design error not an input error
                NSMsgBox(SSPROC_No_Folder_Found, MsgBoxStyle.Information, SSTTL_OmniScan)
            End If

            ' Skips the add while another command is in progress, so a second menu click cannot
            ' start a nested add.
            If Not IsProcessing Then
                Call OnAddNewList(oFolderTreeNode, enuListType.enuCustomList)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            ' The When filter runs before the stack unwinds; sNativeErrorInfo is passed to it and
            ' then appended under the native section of the logged stack text.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as OnAddScanList, but the target is the static-symbols folder and the list type is
    ''' a static symbol list.
    ''' </summary>
    Private Sub OnAddStaticList(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Const SSPROC_No_Folder_Found As String = "Unable to find or create ""My Symbols"" folder to add List to."
        Const SSTTL_OmniScan As String = "OmniScan"

        Dim sNativeErrorInfo As String = String.Empty
        Dim oFolderTreeNode As CNSTreeNodeFolder

        Try
            ' Unlike the custom-list path, no create flag is passed here.
            oFolderTreeNode = FindStaticFolderNode()
            If oFolderTreeNode Is Nothing Then
                ' This problem was the result of a software design error not an input error
                NSMsgBox(SSPROC_No_Folder_Found, MsgBoxStyle.Information, SSTTL_OmniScan)
            End If

            If Not IsProcessing Then
                Call OnAddNewList(oFolderTreeNode, enuListType.enuStaticSymbolList)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as OnAddScanList for a custom group, placed in the groups folder; the group record
    ''' itself is created later in OnAddNewList.
    ''' </summary>
    Private Sub OnAddGroupList(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Const SSPROC_No_Folder_Found As String = "Unable to find or create ""My Symbols"" folder to add List to."
        Const SSTTL_OmniScan As String = "OmniScan"

        Dim sNativeErrorInfo As String = String.Empty
        Dim oFolderTreeNode As CNSTreeNodeFolder


        Try
            ' A missing groups folder leaves oFolderTreeNode as Nothing, and OnAddNewList then
            ' adds nothing.
            oFolderTreeNode = FindGroupsFolderNode()
            If oFolderTreeNode Is Nothing Then
                ' This problem was the result of a software design error not an input error
                NSMsgBox(SSPROC_No_Folder_Found, MsgBoxStyle.Information, SSTTL_OmniScan)
            End If

            If Not IsProcessing Then
                OnAddNewList(oFolderTreeNode, enuListType.enuCustomGroup)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Shared worker for the three add commands. It creates the list in goSymbolListManager, adds
    ''' its tree node under the given folder, selects that node, raises ListAdded and EditList, and
    ''' for every type but custom groups starts an inline rename. A Nothing folder node makes the
    ''' whole method a no-op apart from toggling IsProcessing.
    ''' </summary>
    Private Sub OnAddNewList(ByVal oFolderTreeNode As CNSTreeNodeFolder, ByVal nListType As enuListType)

        Dim sNativeErrorInfo As String = String.Empty
        Dim oFolder As CSymbolListFolder
        Dim oList As CSymbolList
        Dim oCustomGroup As CCustomGroup
        Dim oTreeNode As CNSTreeNodeSymbolList
        Dim sGroupID As String
        Dim eState As enuCheckBoxState

        Try
            ' oFolder stays unassigned when the folder node is Nothing, but it is only used inside
            ' the matching check below.
            If Not oFolderTreeNode Is Nothing Then oFolder = oFolderTreeNode.Folder
            oCustomGroup = Nothing

            ' Blocks the On... handlers from starting another command while this one changes the
            ' tree.
            IsProcessing = True

            If Not oFolderTreeNode Is Nothing Then

                ' Listeners are told before the manager adds anything, so they can prepare, for
                ' example by saving state.
                RaiseEvent BeforeAddList()

                ' Custom groups need a group record first; its Symbol becomes the group ID passed
                ' to AddSymbolList. Other list types pass an empty ID.
                If nListType = enuListType.enuCustomGroup Then
                    oCustomGroup = goGroupsManager.CreateGroup()
                    ' If the group could not be created the flag is cleared here, because Exit Sub
                    ' skips the reset at the end of the method.
                    If oCustomGroup Is Nothing Then
                        IsProcessing = False
                        Exit Sub
                    Else
                        sGroupID = oCustomGroup.Symbol
                    End If
                Else
                    sGroupID = ""
                End If

                ' Returns Nothing on failure, in which case no node, event or rename follows.
                oList = goSymbolListManager.AddSymbolList(oFolder, nListType, sGroupID)

                If Not oList Is Nothing Then
                    If nListType = enuListType.enuCustomGroup Then
                        ' The group's display name replaces whatever name AddSymbolList gave the
                        ' list.
                        oList.ListName = oCustomGroup.DisplayName   'changed to set the list name
                    End If
                    With oList
                        ' Select Case True takes the first matching case, so a list that is both
                        ' always-analyzed and analyzed gets the locked state rather than checked;
                        ' only a list that is neither is shown unchecked.
                        Select Case True
                            Case .IsAlwaysAnalyzed
                                eState = enuCheckBoxState.enuLocked

                            Case .IsAnalyzed
                                eState = enuCheckBoxState.enuChecked

                            Case Else
                                eState = enuCheckBoxState.enuUnchecked
                        End Select
                        ' The new node goes under the folder's own Nodes collection, and the
                        ' returned node is used for selection below.
                        oTreeNode = AddTreeNode_List(oFolderTreeNode.Nodes, oList, 1, eState)
                    End With

                    ' Raised after the node exists, so handlers that look the list up in the tree
                    ' can find it.
                    RaiseEvent ListAdded(oList.ListID)

                    ' Selecting the node makes it the SelectedList that the rename below works on.
                    moTreeView.SelectedNode = oTreeNode
                    SetChildTreeNodeProperties(moTreeView.SelectedNode)

                    ' Counts are refreshed after the node is in the tree so that the new list is
                    ' included.
                    ctlNSTreeview.RefreshSymbolCount(True)


                    ' Cleared before renaming, because OnRenameList and RenameList both return
                    ' immediately while IsProcessing is True.
                    IsProcessing = False

                    ' Groups keep the display name set above, so no inline rename is started for
                    ' them.
                    If nListType <> enuListType.enuCustomGroup Then
                        Call OnRenameList(Nothing, Nothing)
                    End If

                    ' Raised for every added type, custom groups included, after any rename has
                    ' been started.
                    RaiseEvent EditList(oList.ListID)

                End If

            End If

            ' Final reset for the paths that added nothing: no folder, or AddSymbolList returned
            ' Nothing.
            IsProcessing = False

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            ' Unlike the menu handlers, this passes False as the last LogError argument.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Menu wrapper for duplicating the selected list, guarded by IsProcessing and the
    ''' native-exception filter.
    ''' </summary>
    Private Sub OnCloneList(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                Call CloneList()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Duplicates SelectedList into a folder that matches its type: the groups folder, the static
    ''' folder, or the first editable folder. Custom groups are copied through goGroupsManager and
    ''' then get a new group list, while other types go through goSymbolListManager.CloneList. The
    ''' copy is always added as checked.
    ''' </summary>
    Private Sub CloneList()

        Dim oFolder As CSymbolListFolder
        Dim oFolderNode As CNSTreeNodeFolder
        Dim oList As CSymbolList
        Dim oGroup As CCustomGroup = Nothing
        Dim oTreeNode As CNSTreeNodeSymbolList

        ' Nothing is set yet, so an early exit here needs no reset of IsProcessing.
        If SelectedList Is Nothing Then
            NSMsgBox(TL("An existing list must be chosen to use the Duplicate feature."), MsgBoxStyle.Critical, TL("Duplicate OmniScan List"))
            Exit Sub
        End If
        ' Set only after the selection check, so the exit above leaves the flag untouched.
        IsProcessing = True

        ' The clone goes into the same kind of folder as the source; only plain lists get the
        ' folder-creating lookup.
        Select Case SelectedList.ListType
            Case enuListType.enuCustomGroup
                oFolderNode = FindGroupsFolderNode()
            Case enuListType.enuStaticSymbolList
                oFolderNode = FindStaticFolderNode()
            Case Else
                oFolderNode = FindFirstEditableFolderNode(True)
        End Select

        If Not (oFolderNode Is Nothing) Then oFolder = oFolderNode.Folder

        If Not (oFolderNode Is Nothing) Then
            RaiseEvent BeforeAddList()

            ' The group must exist in goGroupsManager before it can be duplicated; if it does not,
            ' the user is told and the method exits with the flag cleared.
            If SelectedList.IsCustomGroup Then

                If Not goGroupsManager.GroupExists(SelectedList.ListID) Then
                    NSMsgBox(TL("The selected Custom Group output file cannot be found.  Duplication failed."), MsgBoxStyle.Critical, TL("Duplicate Custom Group"))
                    IsProcessing = False
                    Exit Sub
                End If

                ' A Nothing result is treated as a failed duplication and ends the method without
                ' touching the tree.
                oGroup = goGroupsManager.DuplicateGroup(SelectedList.ListID)
                If oGroup Is Nothing Then
                    IsProcessing = False
                    Exit Sub
                End If
            End If

            ' For groups, the new list points at the duplicated group's Symbol and takes its
            ' DisplayName, as a newly added group does.
            If SelectedList.IsCustomGroup Then
                oList = goSymbolListManager.AddSymbolList(oFolder, enuListType.enuCustomGroup, oGroup.Symbol)
                If Not oList Is Nothing Then oList.ListName = oGroup.DisplayName
            Else
                ' Non-group lists are copied by the manager into oFolder.
                oList = goSymbolListManager.CloneList(SelectedList, oFolder)
            End If

            If Not oList Is Nothing Then
                ' Added as checked, so ListCheckStateChanged is raised with True right after
                ' ListAdded to match what the tree shows.
                oTreeNode = AddTreeNode_List(oFolderNode.Nodes, oList, 1, enuCheckBoxState.enuChecked)

                RaiseEvent ListAdded(oList.ListID)
                RaiseEvent ListCheckStateChanged(oList.ListID, True)

                moTreeView.SelectedNode = oTreeNode
                SetChildTreeNodeProperties(moTreeView.SelectedNode)

                ctlNSTreeview.RefreshSymbolCount(True)

                ' Cleared before the rename for the same reason as in OnAddNewList; cloned groups
                ' keep their duplicated name.
                IsProcessing = False
                If oList.ListType <> enuListType.enuCustomGroup Then
                    Call OnRenameList(Nothing, Nothing)
                End If

            End If

        End If
        ' Also covers the paths where no folder was found or the manager returned no list.
        IsProcessing = False

    End Sub

    ''' <summary>
    ''' Menu wrapper for DeleteList, skipped while another command is running.
    ''' </summary>
    Private Sub OnDeleteList(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                Call DeleteList()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes SelectedList through the manager and, only on success, raises ListDeleted, removes
    ''' the selected tree node and refreshes counts.
    ''' </summary>
    Private Sub DeleteList()

        Dim sListID As String

        IsProcessing = True

        If Not SelectedList Is Nothing Then
            ' The ID is captured first because SelectedList follows the tree selection, which
            ' changes once the node is removed.
            sListID = SelectedList.ListID

            ' Raised before the delete is attempted, so it fires even when the manager then
            ' refuses the delete.
            RaiseEvent BeforeDeleteList()

            ' A False result leaves the tree and listeners untouched.
            If goSymbolListManager.DeleteList(SelectedList) Then
                RaiseEvent ListDeleted(sListID)

                ' Removes the node for the deleted list, which is still the selected node at this
                ' point.
                ctlNSTreeview.RemoveSelectedNode()

                ctlNSTreeview.RefreshSymbolCount(False)

            End If

        End If

        IsProcessing = False

    End Sub

    ''' <summary>
    ''' Menu wrapper for RenameList; the add, clone and import paths call it with Nothing arguments
    ''' after selecting the new node.
    ''' </summary>
    Private Sub OnRenameList(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                Call RenameList()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Placeholder command that only shows a not-implemented message.
    ''' </summary>
    Private Sub OnConvertToStatic(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Const SSMSG_NotImplemented As String = "Save as ""My Symbols"" List is not implemented yet."
        Const SSTTL_OmniScan As String = "OmniScan"

        Dim sNativeErrorInfo As String = String.Empty

        Try
            NSMsgBox(SSMSG_NotImplemented, MsgBoxStyle.Information, SSTTL_OmniScan)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Placeholder command that only shows a not-implemented message.
    ''' </summary>
    Private Sub OnConvertToGroup(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Const SSMSG_NotImplemented As String = "Save as Custom Group is not implemented yet."
        Const SSTTL_OmniScan As String = "OmniScan"

        Dim sNativeErrorInfo As String = String.Empty

        Try
            NSMsgBox(SSMSG_NotImplemented, MsgBoxStyle.Information, SSTTL_OmniScan)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Starts inline editing of the selected list's tree label. It first resets the label to the
    ''' stored name: for custom groups the name comes from the group record, for other lists from
    ''' ListName. Lists that are not editable, or groups whose record no longer exists, are left as
    ''' they are.
    ''' </summary>
    Private Sub RenameList()
        'change to select the name in the list and begin edit
        Dim sName As String

        ' Checked again here because callers reach this only through OnRenameList, and the add
        ' workers clear the flag just before calling it.
        If IsProcessing Then Exit Sub

        If Not Me.SelectedList Is Nothing Then

            ' A missing group ends the method without a message.
            If Me.SelectedList.IsCustomGroup Then
                If Not goGroupsManager.GroupExists(Me.SelectedList.ListID) Then
                    Exit Sub
                End If
                ' For groups the group's Name is used, not the list's ListName.
                sName = goGroupsManager.Groups.Item(Me.SelectedList.ListID).Name
            Else
                sName = Me.SelectedList.ListName
            End If

            ' The text is reset before BeginEdit so the edit box starts from the stored name.
            ' BeforeLabelEdit repeats the editability check and cancels edits on locked items.
            If Me.SelectedList.IsEditable Then
                ' Rename List
                CType(Me.moTreeView.SelectedNode, CNSTreeNodeSymbolList).Text = sName
                ' Enable Label Editing
                Me.moTreeView.LabelEdit = True
                ' Select Node for Editing
                Me.moTreeView.SelectedNode.BeginEdit()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Menu wrapper for AddNewFolder, guarded by IsProcessing.
    ''' </summary>
    Private Sub OnAddNewFolder(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                Call AddNewFolder()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a folder through the manager, adds it as a top-level tree node, selects it, raises
    ''' FolderAdded and then starts an inline rename of the new folder.
    ''' </summary>
    Private Sub AddNewFolder()

        Dim oFolder As CSymbolListFolder
        Dim oTreeNode As TreeNode

        IsProcessing = True

        ' A Nothing result means no folder was created, and only the flag reset below runs.
        oFolder = goSymbolListManager.AddFolder()

        If Not oFolder Is Nothing Then
            ' Folders are added to the tree's root Nodes, not under another node.
            oTreeNode = AddTreeNode_Folder(moTreeView.Nodes, oFolder, 0, 1)

            RaiseEvent FolderAdded(oFolder.FolderID)

            moTreeView.SelectedNode = oTreeNode
            ctlNSTreeview.RefreshSymbolCount(True)
            ' Scrolls so that the newly selected folder can be seen before its label edit begins.
            ctlNSTreeview.EnsureSelectedNodeVisible(1)

            ' Cleared first because OnRenameFolder and RenameFolder skip their work while
            ' IsProcessing is True.
            IsProcessing = False
            Call OnRenameFolder(Nothing, Nothing)
        End If

        IsProcessing = False

    End Sub

    ''' <summary>
    ''' Menu wrapper for DeleteFolder, guarded by IsProcessing.
    ''' </summary>
    Private Sub OnDeleteFolder(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                Call DeleteFolder()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected folder through the manager and, only on success, removes its tree node,
    ''' re-applies node formatting, raises FolderDeleted and refreshes counts.
    ''' </summary>
    Private Sub DeleteFolder()

        Dim sFolderID As String

        ' A second guard inside the worker, so a direct call while busy also does nothing.
        If IsProcessing Then Exit Sub
        IsProcessing = True

        If Not Me.SelectedFolder Is Nothing Then
            ' Captured before the delete because SelectedFolder follows the tree selection, which
            ' changes once the node is removed.
            sFolderID = Me.SelectedFolder.FolderID

            ' A False result leaves the tree unchanged and raises nothing.
            If goSymbolListManager.DeleteFolder(Me.SelectedFolder) Then

                Me.ctlNSTreeview.RemoveSelectedNode()
                ' Node formatting is re-applied after the removal, before listeners hear of the
                ' deletion.
                Call FormatNodeProperties()

                RaiseEvent FolderDeleted(sFolderID)

                ctlNSTreeview.RefreshSymbolCount(False)

            End If

        End If

        IsProcessing = False

    End Sub

    ''' <summary>
    ''' Menu wrapper for RenameFolder; AddNewFolder calls it after selecting the new folder.
    ''' </summary>
    Private Sub OnRenameFolder(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                Call RenameFolder()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Turns on label editing for the selected folder node unless that node is already in edit
    ''' mode. BeforeLabelEdit cancels the edit if the folder is not editable.
    ''' </summary>
    Private Sub RenameFolder()

        If Me.IsProcessing Then Exit Sub

        ' The IsEditing check keeps BeginEdit from being called again on a label that is already
        ' open for editing.
        If Not Me.SelectedFolder Is Nothing And Not moTreeView.SelectedNode.IsEditing Then
            ' Enable Label Editing
            Me.moTreeView.LabelEdit = True
            ' Select Node for Editing
            Me.moTreeView.SelectedNode.BeginEdit()
        End If

    End Sub

    ''' <summary>
    ''' Imports a list through the manager into the first editable folder, adds it unchecked,
    ''' selects it, analyzes it, refreshes the rule display and counts, and then starts an inline
    ''' rename.
    ''' </summary>
    Private Sub OnImportList(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' ********************************************************************************************
        ' *********  Import List Process  ************************************************************
        ' ********************************************************************************************

        Dim sNativeErrorInfo As String = String.Empty
        Dim oFolder As CSymbolListFolder
        Dim oFolderNode As CNSTreeNodeFolder
        Dim oList As CSymbolList
        Dim oTreeNode As CNSTreeNodeSymbolList
        Dim sErrors As String

        Try
            ' The same folder lookup as the custom-list add; a missing folder makes the import a
            ' no-op.
            oFolderNode = FindFirstEditableFolderNode(True)
            If Not oFolderNode Is Nothing Then oFolder = oFolderNode.Folder

            If Not oFolderNode Is Nothing Then

                RaiseEvent BeforeAddList()

                ' The manager returns Nothing when no list was imported, and then the tree is left
                ' unchanged.
                oList = goSymbolListManager.ImportList(oFolder)

                If Not oList Is Nothing Then
                    ' Imported lists always start unchecked, unlike clones, which start checked.
                    oTreeNode = AddTreeNode_List(oFolderNode.Nodes, oList, 1, enuCheckBoxState.enuUnchecked)

                    RaiseEvent ListAdded(oList.ListID)

                    moTreeView.SelectedNode = oTreeNode
                    SetChildTreeNodeProperties(moTreeView.SelectedNode)

                    ' SelectedList is the imported list here because its node was selected just
                    ' above. If the analysis fails, the collected error text is shown to the user,
                    ' and the import continues either way.
                    If Not goSymbolListManager.AnalyzeList(SelectedList, True, sErrors) Then DisplayCompileErrors(sErrors)
                    RefreshCriteriaRuleDisplay()
                    ctlNSTreeview.RefreshSymbolCount(True)

                    ' Unlike the add workers, this path never sets IsProcessing, so the rename
                    ' guard does not block here.
                    Call OnRenameList(Nothing, Nothing)
                End If

            End If
            IsProcessing = False

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Exports the selected list through the manager; does nothing while busy or when no list is
    ''' selected.
    ''' </summary>
    Private Sub OnExportList(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' ********************************************************************************************
        ' *********  Export List Process  ************************************************************
        ' ********************************************************************************************

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                If Not SelectedList Is Nothing Then
                    Call goSymbolListManager.ExportList(SelectedList)
                End If
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the stored lists from backup and, only when the manager reports success, reloads
    ''' the control, raises RestoreLists and confirms to the user.
    ''' </summary>
    Private Sub OnRestoreLists(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' ********************************************************************************************
        ' *********  Restore Symbol Lists Folder  ****************************************************
        ' ********************************************************************************************

        Const SSMSG_Restore_Complete As String = "The OmniScan Restore process completed successfully."
        Const SSTTL_OmniScan_Restore As String = "OmniScan Restore"

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If goSymbolListManager.RestoreFromBackup() Then
                ' Reloaded before RestoreLists is raised so that listeners see a tree rebuilt from
                ' the restored data.
                Call Reload()

                RaiseEvent RestoreLists()

                NSMsgBox(SSMSG_Restore_Complete, MsgBoxStyle.Information, SSTTL_OmniScan_Restore)

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the manager for a backup and shows a confirmation only when it reports success; a
    ''' failure shows nothing here.
    ''' </summary>
    Private Sub OnBackupLists(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' ********************************************************************************************
        ' *********  Backup Symbol Lists Folder  ****************************************************
        ' ********************************************************************************************

        Const SSMSG_Backup_Complete As String = "The OmniScan Backup process completed successfully."
        Const SSTTL_OmniScan_Backup As String = "OmniScan Restore"

        Dim sNativeErrorInfo As String = String.Empty

        Try
            If goSymbolListManager.BackupOmniScan() Then
                NSMsgBox(SSMSG_Backup_Complete, MsgBoxStyle.Information, SSTTL_OmniScan_Backup)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

#End Region

#Region " TreeView Events"

    ''' <summary>
    ''' Reacts to a selection change. It clears both list views, then enables or disables the
    ''' definition panel, library and buttons to suit the node. For a viewable list it fills the
    ''' start lists and criteria rules, and it enables the criteria section only when the list has
    ''' start lists. It then raises ListSelected if the same list is still selected after pending
    ''' messages run.
    ''' </summary>
    Private Sub moTreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles moTreeView.AfterSelect

        ' ********************************************************************************************
        ' *********  TreeView After Select Event  ****************************************************
        ' ********************************************************************************************

        Dim sListID As String
        Dim bListIsEditable As Boolean

        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' Shows the busy state while the views are rebuilt; it is reset at the end of the try
            ' block.
            Call goMouse.Busy()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            ' Cleared first so that neither kind of node shows rows left over from the previous
            ' selection.
            Me.lvStartLists.Items.Clear()
            Me.lvCriteriaRules.Items.Clear()

            ' A folder node has no definition, so all list-level editing controls and the delete
            ' and clone buttons are disabled.
            If Not (Me.SelectedFolder Is Nothing) Then

                ' Selected node is a folder node
                Me.pnlListDefinition.Enabled = False
                CType(Me.ctlLibrary, System.Windows.Forms.Control).Enabled = False
                Me.cmdDeleteList.Enabled = False
                Me.cmdCloneList.Enabled = False

            ElseIf Not Me.SelectedList Is Nothing Then

                ' Selected node is a list node

                With Me.SelectedList
                    ' Delete and clone are enabled by the list's own flags, whether or not it is
                    ' viewable.
                    Me.cmdDeleteList.Enabled = .IsDeletable
                    Me.cmdCloneList.Enabled = .IsClonable

                    ' Only viewable lists fill the panel. Editing buttons follow IsEditable, so a
                    ' read-only list is shown but cannot be changed.
                    If .IsViewable Then
                        bListIsEditable = .IsEditable
                        ' Enable list definition controls
                        Me.pnlListDefinition.Enabled = True
                        Call PopulateCriteriaRules()
                        Call PopulateStartLists()

                        ' Enable/Disable buttons based on edit permissions
                        Me.cmdAddStartList.Enabled = bListIsEditable
                        Me.cmdDeleteStartList.Enabled = bListIsEditable

                        Call EnableCriteriaRuleButtons()


                        ' With no start lists the criteria section is disabled, for example when a
                        ' list has 0 start lists; one or more enables it.
                        If Me.SelectedList.StartLists.Count = 0 Then
                            Call DisableCriteriaSection()
                        Else
                            Call EnableCriteriaSection()
                        End If
                    Else
                        Me.lvStartLists.Items.Clear()
                        Me.lvCriteriaRules.Items.Clear()
                        Me.pnlListDefinition.Enabled = False
                        CType(Me.ctlLibrary, System.Windows.Forms.Control).Enabled = False
                    End If

                    ' The ID is saved before DoEvents, which can process a newer selection click.
                    sListID = Me.SelectedList.ListID
                    ' Lets pending UI messages run, which may change the selection before the
                    ' event below is raised.
                    System.Windows.Forms.Application.DoEvents()

                    If Not Me.SelectedList Is Nothing Then
                        If Me.SelectedList.ListID = sListID Then
                            ' ListSelected is raised only if the same list is still selected, so
                            ' listeners never hear about a selection the user has already moved
                            ' past.
                            mbSuspendSetSelectedList = True
                            RaiseEvent ListSelected(Me.SelectedList.ListID)
                            mbSuspendSetSelectedList = False
                        End If
                    End If
                End With

            End If

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            Call goMouse.Done()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels a label edit when the selected folder or list is not editable. This holds even for
    ''' edits started by RenameFolder, which does not check editability itself.
    ''' </summary>
    Private Sub moTreeView_BeforeLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles moTreeView.BeforeLabelEdit

        Dim sNativeErrorInfo As String = String.Empty

        ' Cancel Editing if List or Folder is not editable

        Try
            ' Folders are checked first; when neither a folder nor a list is selected, the edit is
            ' allowed.
            If Not Me.SelectedFolder Is Nothing Then
                e.CancelEdit = Not Me.SelectedFolder.IsEditable
            ElseIf Not Me.SelectedList Is Nothing Then
                e.CancelEdit = Not Me.SelectedList.IsEditable
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

#End Region

#End Region

End Class
