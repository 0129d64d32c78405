Option Strict Off
Option Explicit On

''' <summary>
''' One menu of a context-menu tree: a caption, an id, and its items (plain items, separators "-"
''' or sub-menus). CContextMenu turns the tree into the menu that is shown.
''' </summary>
Public Class CMenuItem

    Private msCaption As String = ""
    Private msId As String = ""
    Private mbBreak As Boolean
    Private mbChecked As Boolean
    Private ReadOnly mcolItems As New List(Of CMenuItem)
    Private mbIsMenu As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Sets the caption and id of this (sub-)menu; bBreak starts a new column.</summary>
    Public Sub Initialize(ByVal sCaption As String, ByVal sId As String, Optional ByVal bBreak As Boolean = False)
        msCaption = sCaption
        msId = sId
        mbBreak = bBreak
        mbIsMenu = True
        mcolItems.Clear()
    End Sub

    ''' <summary>Adds a plain item ("-" for a separator).</summary>
    Public Sub AddItem(ByVal sCaption As String, ByVal sId As String, Optional ByVal bBreak As Boolean = False)
        Dim oItem As New CMenuItem
        oItem.msCaption = sCaption
        oItem.msId = sId
        oItem.mbBreak = bBreak
        mcolItems.Add(oItem)
    End Sub

    ''' <summary>Adds a sub-menu.</summary>
    Public Sub AddItem(ByVal oSubMenu As CMenuItem)
        If oSubMenu Is Nothing Then Exit Sub
        oSubMenu.mbIsMenu = True
        mcolItems.Add(oSubMenu)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolItems.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CMenuItem
        Get
            Return mcolItems(nIndex)
        End Get
    End Property

    ''' <summary>The item with the Id sId, or Nothing.</summary>
    Default Public ReadOnly Property Item(ByVal sId As String) As CMenuItem
        Get
            Return mcolItems.Find(Function(oItem) oItem.msId = sId)
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            Return msId
        End Get
    End Property

    Public ReadOnly Property Caption() As String
        Get
            Return msCaption
        End Get
    End Property

    ''' <summary>Shows a check mark beside the item.</summary>
    Public Property Checked() As Boolean
        Get
            Return mbChecked
        End Get
        Set(ByVal bValue As Boolean)
            mbChecked = bValue
        End Set
    End Property

    Public ReadOnly Property Break() As Boolean
        Get
            Return mbBreak
        End Get
    End Property

    ''' <summary>True for a menu (Initialize or a sub-menu), False for a plain item.</summary>
    Public ReadOnly Property IsMenu() As Boolean
        Get
            Return mbIsMenu
        End Get
    End Property

End Class
