' A user control for the scan screen, holding a symbol-list treeview, start lists and criteria
' rules, with its layout saved between sessions. Initialize hides the control, tears down any
' earlier setup through Terminate, attaches the base class to the parent window, loads the symbol
' lists with LoadingTreeview raised, and then wires the list, folder, other and database handlers;
' Terminate unwires those handler groups. SetPosition reads splitter and column sizes from the
' control's INI section once, and the parameterless Dispose writes the same keys back. The reload
' methods rebuild all of the tree or one folder and then refresh symbol counts. Most public
' members pass exceptions through FilterNativeException and LogError instead of letting them reach
' the caller.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

Partial Public Class ctlOmniScans
    Inherits AlbeTix.ctlVB6UserControlBase

#Region " Form Designer Code "

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on a managed dispose, but the node, treeview and global
        ' control references are cleared on every call, after the base class has disposed, so
        ' gctlOmniScans no longer points at this instance.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        mnodCurrentFolderNode = Nothing
        mnodCurrentListNode = Nothing
        moTreeView = Nothing
        gctlOmniScans = Nothing
    End Sub

    Friend WithEvents ctlRangeFinder As DordaZa.ctlRangeFinder
    Friend WithEvents pnlListDefinition As System.Windows.Forms.Panel

    Friend WithEvents splListSplitter As System.Windows.Forms.Splitter
    Friend WithEvents lvStartLists As System.Windows.Forms.ListView
    Friend WithEvents cmdAddStartList As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteStartList As System.Windows.Forms.Button
    Friend WithEvents grpStartLists As System.Windows.Forms.GroupBox
    Friend WithEvents mnuStartLists As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCriteriaRules As System.Windows.Forms.ContextMenu
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAddCriteriaRule As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDeleteCriteriaRule As System.Windows.Forms.MenuItem

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' These are held WithEvents so that handlers in this class can receive their events; the
    ''' criteria library is filled from CCriteriaRuleLibrary.GetInstance at the end of Initialize.
    ''' </summary>
    Private WithEvents mfrmTechFormulaEditor As OTVBA2008.frmFormulaBuilder
    Private WithEvents mfrmFundamentalEditor As frmFundamentalRuleEditor
    Private WithEvents mfrmSaveAsDlg As OTVBA2008.frmSaveAs
    Private WithEvents moCriteriaLibrary As CCriteriaRuleLibrary

#End Region

#Region " Public Class Properties "

    ' Enable base-class functions to determine the component's visibility.
    ' If not, the component throws a GPF at design-time

    Public Overloads Property Visible() As Boolean
        Get
            ' sMessage is handed to the exception filter and then added to the logged stack text;
            ' if an exception is logged, the getter leaves the Try without a Return and so yields
            ' False.
            Dim sMessage As String = String.Empty

            Try
                Return MyBase.Visible

            Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

            End Try

        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

#End Region

#Region " Exposed Methods "

    Public Overloads Sub Initialize(ByVal nWndParent As IntPtr)
        Dim sMessage As String = String.Empty

        Try
            ' The control stays hidden while it is rebuilt, and the Finally block shows it again
            ' even when setup fails.
            Me.Visible = False
            Try
                goMouse.Busy()
                goProcess.ProcessMajor = AlbeTix.TL("Initializing OmniScan User Interface...")
                ' Calling Initialize a second time first unwires the earlier handlers, so events
                ' are not delivered twice.
                If Me.IsInitialized = True Then
                    Me.Terminate()
                End If
                MyBase.Initialize(nWndParent)

                ' UpdateListCount skips its tree refresh while this flag is set, so list counts
                ' reported during the load do not redraw a half-built tree.
                Me.ctlNSTreeview.LoadingTreeview = True
                Me.InitializeSymbolLists()

                Me.ctlNSTreeview.LoadingTreeview = False

                ' The treeview is cached only after its nodes are loaded.
                moTreeView = Me.ctlNSTreeview.TreeView

                ' Add event handlers for the list decisions
                Me.AddListMenuEventHandlers()
                Me.AddFolderMenuEventHandlers()
                Me.AddOtherEventHandlers()
                Me.AddDatabaseEventHandlers()

                mbIsInitialized = True

                Me.moCriteriaLibrary = CCriteriaRuleLibrary.GetInstance

            Finally
                ' The progress text and mouse cursor are reset here whether or not setup
                ' succeeded.
                goProcess.ProcessMajor = TL("")
                goMouse.Done()
                Me.Visible = True
            End Try
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' Forwards goBatchDownload's ReleaseDatabaseObjects as this control's own event, so its
    ''' listeners can let go of database objects; ReOpenDatabase below does the same for reopening.
    ''' </summary>
    Sub ReleaseDatabase()
        Dim sMessage As String = String.Empty
        Try
            RaiseEvent ReleaseDatabaseObjects()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try
    End Sub

    Sub ReOpenDatabase()
        Dim sMessage As String = String.Empty
        Try
            RaiseEvent ReOpenDatabaseObjects()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try
    End Sub

    Public Overloads Sub Terminate()
        Dim sMessage As String = String.Empty

        Try

            Me.RemoveListNodeEventHandlers()
            Me.RemoveFolderMenuEventHandlers()
            Me.RemoveOtherEventHandlers()
            Me.RemoveDatabaseEventHandlers()
            mbIsInitialized = False

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' Does nothing when there is no batch downloader. The handlers are removed first, so repeated
    ''' calls leave one subscription to each event instead of stacking duplicates.
    ''' </summary>
    Friend Sub AddDatabaseEventHandlers()
        If goBatchDownload Is Nothing Then
            Exit Sub
        End If
        Me.RemoveDatabaseEventHandlers() 'make sure not to add multiple handlers
        AddHandler goBatchDownload.ReleaseDatabaseObjects, New CBatchDownload.ReleaseDatabaseObjectsEventHandler(AddressOf ReleaseDatabase)
        AddHandler goBatchDownload.ReOpenDatabaseObjects, New CBatchDownload.ReOpenDatabaseObjectsEventHandler(AddressOf ReOpenDatabase)

    End Sub

    Friend Sub RemoveDatabaseEventHandlers()
        If goBatchDownload Is Nothing Then
            Exit Sub
        End If
        ' Removing by a fresh delegate works because delegates compare equal when they share a
        ' target and method.
        RemoveHandler goBatchDownload.ReleaseDatabaseObjects, New CBatchDownload.ReleaseDatabaseObjectsEventHandler(AddressOf ReleaseDatabase)
        RemoveHandler goBatchDownload.ReOpenDatabaseObjects, New CBatchDownload.ReOpenDatabaseObjectsEventHandler(AddressOf ReOpenDatabase)
    End Sub

    Public Overloads Sub SetPosition(ByVal nLeft As Integer, _
                                     ByVal nTop As Integer, _
                                     ByVal nWidth As Integer, _
                                     ByVal nHeight As Integer)

        Dim sMessage As String = String.Empty

        Try
            ' Settings are read from OT.otd in the application folder, in a section named after
            ' the control.
            Dim oIni As OTUtility2008.CIni = New OTUtility2008.CIni(AppPath & "\OT.otd", "INI")

            Call MyBase.SetPosition(nLeft, nTop, nWidth, nHeight)

            ' This procedure is called on a duplicate of this control
            ' when viewing symbol data in OmniView. Since, when this control
            ' is on the OmniScans form, this procedure is first invoked
            ' from the load event for this control, when those OmniView
            ' methods are referenced on this instance we get an exception
            ' because the treeview that this control creates is declared
            ' using the WithEvents and the events are getting cleared out
            ' on this instance. 
            If mbPositionInitialized = False Then

                ' Each current designer size is passed as the default, so a missing key keeps that
                ' size. The seven keys match those that Dispose saves.
                Me.pnlTreeViewControls.Width() = oIni.LoadData(Me.Name, "pnlTreeViewControlsWidth", CInt(Me.pnlTreeViewControls.Width))
                Me.grpStartLists.Height() = oIni.LoadData(Me.Name, "grpStartListsHeight", CInt(Me.grpStartLists.Height))
                Me.colListName.Width() = oIni.LoadData(Me.Name, "StartListNameColumnWidth", CInt(Me.colListName.Width))
                Me.colStartCount.Width() = oIni.LoadData(Me.Name, "StartListCountColumnWidth", CInt(Me.colStartCount.Width))
                Me.colRuleText.Width() = oIni.LoadData(Me.Name, "CriteriaRuleTextColumnWidth", CInt(Me.colRuleText.Width))
                Me.colSymbol.Width() = oIni.LoadData(Me.Name, "CriteriaSymbolColumnWidth", CInt(Me.colSymbol.Width))
                Me.colCount.Width() = oIni.LoadData(Me.Name, "CriteriaCountColumnWidth", CInt(Me.colCount.Width))
                ' The flag limits the INI read to the first positioning, so later SetPosition
                ' calls only move and resize the control.
                mbPositionInitialized = True
            End If

            oIni.Dispose()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' Saves the current splitter and column sizes under the keys that SetPosition reads, then
    ''' disposes the base control.
    ''' </summary>
    Public Overloads Sub Dispose()
        Dim sMessage As String = String.Empty

        Try
            Dim oIni As OTUtility2008.CIni = New OTUtility2008.CIni(AppPath & "\OT.otd", "INI")

            Call oIni.SaveData(Me.Name, "pnlTreeViewControlsWidth", CInt(Me.pnlTreeViewControls.Width))
            Call oIni.SaveData(Me.Name, "grpStartListsHeight", CInt(Me.grpStartLists.Height))
            Call oIni.SaveData(Me.Name, "StartListNameColumnWidth", CInt(Me.colListName.Width))
            Call oIni.SaveData(Me.Name, "StartListCountColumnWidth", CInt(Me.colStartCount.Width))
            Call oIni.SaveData(Me.Name, "CriteriaRuleTextColumnWidth", CInt(Me.colRuleText.Width))
            Call oIni.SaveData(Me.Name, "CriteriaSymbolColumnWidth", CInt(Me.colSymbol.Width))
            Call oIni.SaveData(Me.Name, "CriteriaCountColumnWidth", CInt(Me.colCount.Width))

            oIni.Dispose()

            MyBase.Dispose()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' Wraps the base focus call so that a failure is logged instead of being raised.
    ''' </summary>
    Public Overloads Sub SetFocus()
        Dim sMessage As String = String.Empty

        Try
            Call MyBase.SetFocus()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' Does nothing until the control is initialized. The tree is rebuilt with the loading flag
    ''' set, the counts are refreshed once at the end, and fundamental-scan listeners are then told
    ''' that the fields have changed.
    ''' </summary>
    Public Sub Reload()

        Dim sMessage As String = String.Empty

        Try
            If Me.IsInitialized = False Then
                Exit Sub
            End If

            Me.ctlNSTreeview.LoadingTreeview = True

            Me.AddTreeViewNodes()

            Me.ctlNSTreeview.RefreshSymbolCount(False)

            Me.ctlNSTreeview.LoadingTreeview = False
            goFundamentalScans.RaiseFieldsUpdatedEvent()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds only the static folder: its child nodes are cleared and recreated from that
    ''' folder's Lists, and then the counts are refreshed for the whole tree.
    ''' </summary>
    Public Sub ReloadMySymbols()
        Dim sMessage As String = String.Empty

        Try
            Dim ComnsTreeNodeFolder As CNSTreeNodeFolder

            If Me.IsInitialized = False Then
                Exit Sub
            End If

            Me.ctlNSTreeview.LoadingTreeview = True

            ComnsTreeNodeFolder = Me.FindStaticFolderNode

            ComnsTreeNodeFolder.Nodes.Clear()

            Me.AddListNodes(ComnsTreeNodeFolder, ComnsTreeNodeFolder.Folder.Lists)
            Me.ctlNSTreeview.RefreshSymbolCount(False)
            Me.ctlNSTreeview.LoadingTreeview = False
            goFundamentalScans.RaiseFieldsUpdatedEvent()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' The list manager reloads custom groups even before the control is initialized; only the
    ''' rebuild of the tree nodes depends on initialization.
    ''' </summary>
    Public Sub ReloadMyGroups()
        Dim sMessage As String = String.Empty
        Try
            'tell the Symbollist manager to reload the list of 
            'custom lists.
            goSymbolListManager.LoadCustomGroups()

            'The list of custom lists is refleced in the Record
            'structure's analyzed member, so you have to reset the
            'analyzed object by calling the symbollistmanagers
            goSymbolListManager.SetListsAnalyzedFlag()

            ' The groups folder is cleared and refilled from its Lists, in the same way
            ' ReloadMySymbols handles the static folder.
            If Me.IsInitialized = True Then
                Me.ctlNSTreeview.LoadingTreeview = True

                Dim ComnsTreeNodeFolder As CNSTreeNodeFolder = Me.FindGroupsFolderNode

                ComnsTreeNodeFolder.Nodes.Clear()

                Me.AddListNodes(ComnsTreeNodeFolder, ComnsTreeNodeFolder.Folder.Lists)

                Me.ctlNSTreeview.RefreshSymbolCount(False)
                Me.ctlNSTreeview.LoadingTreeview = False
            End If

            ' The fields-updated event is raised whether or not the tree was rebuilt.
            goFundamentalScans.RaiseFieldsUpdatedEvent()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try

    End Sub

    ''' <summary>
    ''' Refreshes counts only after initialization, because before then there is no loaded tree to
    ''' update.
    ''' </summary>
    Public Sub RefreshSymbolCount()
        Dim sMessage As String = String.Empty

        Try
            If Me.IsInitialized = True Then
                Me.ctlNSTreeview.RefreshSymbolCount(False)
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' The manager always stores the new count. For example, UpdateListCount("A", 25) called during
    ''' Reload stores 25 but skips the redraw, and Reload's own RefreshSymbolCount then shows it.
    ''' </summary>
    Public Sub UpdateListCount(ByVal sListId As String, ByVal nNewCount As Integer)
        Dim sMessage As String = String.Empty

        Try
            goSymbolListManager.UpdateListCount(sListId, nNewCount)

            If Me.IsInitialized = True Then
                If Me.ctlNSTreeview.LoadingTreeview = True Then
                    Exit Sub
                Else
                    Me.ctlNSTreeview.RefreshSymbolCount(False)
                End If
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)

        End Try

    End Sub

    ''' <summary>
    ''' Inside this class the name hides Visual Basic's MsgBox, so prompts are raised as the
    ''' MessageBox event and the host shows them. The answer is read back from nResult. If no
    ''' handler sets it, the result is 0, which matches none of the MsgBoxResult members such as Ok
    ''' or Yes.
    ''' </summary>
    Friend Function MsgBox(ByVal sMessage As String, ByVal nStyle As MsgBoxStyle, ByVal sTitle As String) As MsgBoxResult
        Dim nResult As Integer
        RaiseEvent MessageBox(sMessage, CInt(nStyle), sTitle, nResult)
        Return CType(nResult, MsgBoxResult)
    End Function

#End Region

End Class
