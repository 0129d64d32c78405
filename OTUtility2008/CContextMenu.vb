Option Strict Off
Option Explicit On

''' <summary>
''' A context menu built from a CMenuItem tree. Menu(id) reaches any item of the tree by its id;
''' a click on an item raises Click(parent id, item id).
''' </summary>
Public Class CContextMenu
    Implements IDisposable

    Public Event Click(ByVal sParentId As String, ByVal sItemId As String)

    Private moStrip As ContextMenuStrip
    Private ReadOnly mcolItems As New Dictionary(Of String, ToolStripItem)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Builds the menu from oMenu's items (oMenu itself is the root, not shown).</summary>
    Public Sub Initialize(ByVal oMenu As CMenuItem)
        Dispose()
        moStrip = New ContextMenuStrip
        AddItems(moStrip.Items, oMenu)
    End Sub

    Private Sub AddItems(ByVal colTarget As ToolStripItemCollection, ByVal oMenu As CMenuItem)
        For i As Integer = 0 To oMenu.Count - 1
            Dim oItem As CMenuItem = oMenu(i)
            Dim oTool As ToolStripItem
            If oItem.Caption = "-" And Not oItem.IsMenu Then
                oTool = New ToolStripSeparator
            Else
                Dim oMenuTool As New ToolStripMenuItem(oItem.Caption)
                oMenuTool.Checked = oItem.Checked
                If oItem.IsMenu Then
                    AddItems(oMenuTool.DropDownItems, oItem)
                Else
                    oMenuTool.Tag = New String() {oMenu.Id, oItem.Id}
                    AddHandler oMenuTool.Click, AddressOf Item_Click
                End If
                oTool = oMenuTool
            End If
            oTool.Name = oItem.Id
            If oItem.Id.Length > 0 AndAlso Not mcolItems.ContainsKey(oItem.Id) Then mcolItems.Add(oItem.Id, oTool)
            colTarget.Add(oTool)
        Next
    End Sub

    Private Sub Item_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim asIds() As String = CType(CType(sender, ToolStripItem).Tag, String())
        RaiseEvent Click(asIds(0), asIds(1))
    End Sub

    ''' <summary>The items of the menu by id.</summary>
    Public ReadOnly Property Menu() As Dictionary(Of String, ToolStripItem)
        Get
            Return mcolItems
        End Get
    End Property

    ''' <summary>Shows the menu at client point (x, y) of the window hWnd.</summary>
    Public Sub Show(ByVal hWnd As IntPtr, ByVal x As Integer, ByVal y As Integer)
        If moStrip Is Nothing Then Exit Sub
        Dim oControl As Control = Control.FromHandle(hWnd)
        If oControl Is Nothing Then
            moStrip.Show(New Point(x, y))
        Else
            moStrip.Show(oControl, New Point(x, y))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mcolItems.Clear()
        If moStrip IsNot Nothing Then
            moStrip.Dispose()
            moStrip = Nothing
        End If
    End Sub

End Class
