Imports System.Windows.Forms

''' <summary>
''' A tree node holding a symbol-list folder.
''' </summary>
Public Class CNSTreeNodeFolder
    Inherits TreeNode

    Private moFolder As CSymbolListFolder
    Private mnCheckBoxState As enuCheckBoxState = enuCheckBoxState.enuNone

    Public Sub New(ByVal oFolder As CSymbolListFolder)
        MyBase.New(oFolder.FolderName)
        moFolder = oFolder
    End Sub

    Public ReadOnly Property Folder() As CSymbolListFolder
        Get
            Return moFolder
        End Get
    End Property

    Public Property CheckBoxState() As enuCheckBoxState
        Get
            Return mnCheckBoxState
        End Get
        Set(ByVal Value As enuCheckBoxState)
            mnCheckBoxState = Value
        End Set
    End Property

End Class

''' <summary>
''' A tree node holding a symbol list; its text is the list name and, once counted, its count.
''' </summary>
Public Class CNSTreeNodeSymbolList
    Inherits TreeNode

    Private moSymbolList As CSymbolList
    Private mnCheckBoxState As enuCheckBoxState = enuCheckBoxState.enuNone

    Public Sub New(ByVal oSymbolList As CSymbolList)
        MyBase.New(oSymbolList.ListName)
        moSymbolList = oSymbolList
        RefreshText()
    End Sub

    Public ReadOnly Property SymbolList() As CSymbolList
        Get
            Return moSymbolList
        End Get
    End Property

    Public Property CheckBoxState() As enuCheckBoxState
        Get
            Return mnCheckBoxState
        End Get
        Set(ByVal Value As enuCheckBoxState)
            mnCheckBoxState = Value
        End Set
    End Property

    ''' <summary>
    ''' Shows the list name, with the symbol count of an analyzed list.
    ''' </summary>
    Public Sub RefreshText()
        If moSymbolList.IsAnalyzed OrElse moSymbolList.IsStatic Then
            Me.Text = moSymbolList.ListName & " (" & moSymbolList.CountText & ")"
        Else
            Me.Text = moSymbolList.ListName
        End If
    End Sub

End Class

''' <summary>
''' The OmniScan tree of folders and lists, with a check box per list (checked = analyzed).
''' Checking a list node raises CheckBoxStateChange; locked and forced states cannot be changed
''' by the user.
''' </summary>
Public Class ctlNSTreeview
    Inherits UserControl

    Public Event CheckBoxStateChange(ByVal oNodeSymbolList As CNSTreeNodeSymbolList)

    Private WithEvents moTreeView As TreeView
    Private mbLoadingTreeview As Boolean
    Private mbTriStateEnabled As Boolean
    Private mbSettingState As Boolean

    Public Sub New()
        moTreeView = New TreeView
        moTreeView.Dock = DockStyle.Fill
        moTreeView.CheckBoxes = True
        moTreeView.HideSelection = False
        Me.Controls.Add(moTreeView)
    End Sub

    Public ReadOnly Property TreeView() As TreeView
        Get
            Return moTreeView
        End Get
    End Property

    Public ReadOnly Property Nodes() As TreeNodeCollection
        Get
            Return moTreeView.Nodes
        End Get
    End Property

    Public Property LoadingTreeview() As Boolean
        Get
            Return mbLoadingTreeview
        End Get
        Set(ByVal Value As Boolean)
            mbLoadingTreeview = Value
        End Set
    End Property

    Public Property TriStateEnabled() As Boolean
        Get
            Return mbTriStateEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbTriStateEnabled = Value
        End Set
    End Property

    Public Sub ResetTreeview()
        moTreeView.Nodes.Clear()
    End Sub

    Public Sub SetTreeNodeState(ByVal oNode As TreeNode, ByVal nState As enuCheckBoxState)
        mbSettingState = True
        Try
            If TypeOf oNode Is CNSTreeNodeSymbolList Then CType(oNode, CNSTreeNodeSymbolList).CheckBoxState = nState
            If TypeOf oNode Is CNSTreeNodeFolder Then CType(oNode, CNSTreeNodeFolder).CheckBoxState = nState
            oNode.Checked = (nState = enuCheckBoxState.enuChecked OrElse nState = enuCheckBoxState.enuForceChecked OrElse nState = enuCheckBoxState.enuMixed)
        Finally
            mbSettingState = False
        End Try
    End Sub

    Private Sub moTreeView_BeforeCheck(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles moTreeView.BeforeCheck
        If mbSettingState Then Exit Sub
        Dim oListNode As CNSTreeNodeSymbolList = TryCast(e.Node, CNSTreeNodeSymbolList)
        If oListNode Is Nothing OrElse oListNode.CheckBoxState = enuCheckBoxState.enuLocked OrElse _
           oListNode.CheckBoxState = enuCheckBoxState.enuForceChecked Then e.Cancel = True
    End Sub

    Private Sub moTreeView_AfterCheck(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles moTreeView.AfterCheck
        If mbSettingState OrElse mbLoadingTreeview Then Exit Sub
        Dim oListNode As CNSTreeNodeSymbolList = TryCast(e.Node, CNSTreeNodeSymbolList)
        If oListNode Is Nothing Then Exit Sub
        oListNode.CheckBoxState = CType(IIf(e.Node.Checked, enuCheckBoxState.enuChecked, enuCheckBoxState.enuUnchecked), enuCheckBoxState)
        RaiseEvent CheckBoxStateChange(oListNode)
    End Sub

    ''' <summary>
    ''' Updates the text of the list nodes: all of them with bAll, else the selected one.
    ''' </summary>
    Public Sub RefreshSymbolCount(ByVal bAll As Boolean)
        If mbLoadingTreeview Then Exit Sub
        If bAll Then
            RefreshNodes(moTreeView.Nodes)
        Else
            RefreshSelectedSymbolCount()
        End If
    End Sub

    Private Sub RefreshNodes(ByVal colNodes As TreeNodeCollection)
        For Each oNode As TreeNode In colNodes
            If TypeOf oNode Is CNSTreeNodeSymbolList Then CType(oNode, CNSTreeNodeSymbolList).RefreshText()
            RefreshNodes(oNode.Nodes)
        Next
    End Sub

    Public Sub RefreshSelectedSymbolCount()
        RefreshSelectedSymbolCount(False, False)
    End Sub

    ''' <summary>
    ''' Updates the selected list node; bChildren also its child list nodes, bEnsureVisible
    ''' scrolls it into view.
    ''' </summary>
    Public Sub RefreshSelectedSymbolCount(ByVal bChildren As Boolean, ByVal bEnsureVisible As Boolean)
        Dim oListNode As CNSTreeNodeSymbolList = TryCast(moTreeView.SelectedNode, CNSTreeNodeSymbolList)
        If oListNode Is Nothing Then Exit Sub
        oListNode.RefreshText()
        If bChildren Then RefreshNodes(oListNode.Nodes)
        If bEnsureVisible Then oListNode.EnsureVisible()
    End Sub

    Public Sub RemoveSelectedNode()
        If moTreeView.SelectedNode IsNot Nothing Then moTreeView.SelectedNode.Remove()
    End Sub

    ''' <summary>
    ''' Scrolls the selected node into view with nMargin nodes of room below it.
    ''' </summary>
    Public Sub EnsureSelectedNodeVisible(ByVal nMargin As Integer)
        Dim oNode As TreeNode = moTreeView.SelectedNode
        If oNode Is Nothing Then Exit Sub
        Dim oLast As TreeNode = oNode
        For i As Integer = 1 To nMargin
            If oLast.NextVisibleNode Is Nothing Then Exit For
            oLast = oLast.NextVisibleNode
        Next
        oLast.EnsureVisible()
        oNode.EnsureVisible()
    End Sub

End Class

''' <summary>
''' The range picker of the fundamental rule editor's field values (placed on the OmniScan
''' control).
''' </summary>
Public Class ctlRangeFinder
    Inherits UserControl
End Class
