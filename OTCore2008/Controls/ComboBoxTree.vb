' Makes a user control that works as a drop-down combo whose list is a tree, built around an inner
' member named ComboBox that exposes a TreeView. Appearance properties are stored on the control
' and passed on to that inner combo or its tree, and the control's height is always snapped to the
' combo's height. The tree is given the same parent as this control and placed just below it on
' every resize. Its width follows the control unless DropDownWidth holds a positive value, with
' p_DropDownWidth shared by Size, Width, Resize and DropDownWidth. Events from the inner combo are
' raised again with this control as sender, and each handler logs only the exceptions that
' modOTError.FilterNativeException accepts.
Option Explicit On 

Imports System.Windows.Forms
Imports AlbeTix

Namespace Controls
''' <summary>
''' AfterSelect is the event the designer wires up when the control is double-clicked, and the
''' toolbox icon is taken from the ComboBox type.
''' </summary>
<System.ComponentModel.DefaultEvent("AfterSelect"), System.Drawing.ToolboxBitmap(GetType(ComboBox))>
Friend Class ComboBoxTree

    Public Sub New()
        ' InitializeComponent must run before any property here is used, because every forwarding
        ' property dereferences the inner ComboBox.
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Events Specific to this class "

    Public Event DropDown(ByVal sender As Object)
    Public Event CloseUp(ByVal sender As Object)
    ''' <summary>
    ''' Cancel is ByRef, so a handler can set it to True and the value returns through
    ''' ComboBox_BeforeSelect to the inner combo.
    ''' </summary>
    Public Event BeforeSelect(ByVal sender As Object, ByVal Node As TreeNode, ByRef Cancel As Boolean)
    Public Event AfterSelect(ByVal sender As Object)

#End Region

#Region " Properties to Override from UserControl "

    Public Overloads Property Size() As System.Drawing.Size
        Get
            Return MyBase.Size
        End Get
        Set(ByVal Value As System.Drawing.Size)
            ' The requested height is dropped in favour of the combo's height, so setting 200x50
            ' with a 21-pixel combo gives 200x21; the tree's width follows only while no explicit
            ' drop-down width is set.
            MyBase.Size = New System.Drawing.Size(Value.Width, ComboBox.Height)
            If p_DropDownWidth <= 0 Then
                ComboBox.TreeView.Width = Value.Width
            End If
        End Set
    End Property

    Public Overloads Property Height() As Integer
        Get
            Return MyBase.Height
        End Get
        Set(ByVal Value As Integer)
            ' The height is set on the combo first and then read back, so the control takes
            ' whatever height the combo actually settled on rather than the value that was asked
            ' for.
            ComboBox.Height = Value
            MyBase.Height = ComboBox.Height
        End Set
    End Property

    Public Overloads Property Width() As Integer
        Get
            Return MyBase.Width
        End Get
        Set(ByVal Value As Integer)
            MyBase.Width = Value
            ' The same sentinel check as in Size and the Resize handler: a positive DropDownWidth
            ' keeps the tree at its own width.
            If p_DropDownWidth <= 0 Then
                ComboBox.TreeView.Width = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The default value Window matches the colour that OnCreateControl assigns.
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(System.Drawing.Color), "Window")>
    Public Overloads Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
            ComboBox.BackColor = Value
        End Set
    End Property

    Public Overloads Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
            ComboBox.ForeColor = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Overloads Property BackgroundImage() As System.Drawing.Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set(ByVal Value As System.Drawing.Image)
            MyBase.BackgroundImage = Value
            ' The image is sent to the drop-down tree, not the combo, and the property is hidden
            ' from the property grid.
            ComboBox.TreeView.BackgroundImage = Value
        End Set
    End Property

    Public Overloads Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            MyBase.Font = Value
            ComboBox.Font = Value
        End Set
    End Property

    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
            ComboBox.Enabled = Value
        End Set
    End Property

    Public Overloads Property ContextMenu() As ContextMenu
        Get
            Return MyBase.ContextMenu
        End Get
        Set(ByVal Value As ContextMenu)
            MyBase.ContextMenu = Value
            ComboBox.ContextMenu = Value
        End Set
    End Property

#End Region

#Region " Implementation specific methods, properties and events "

    <System.ComponentModel.Browsable(False)>
    Public Property SelectedNode() As TreeNode
        Get
            Return ComboBox.SelectedItem
        End Get
        Set(ByVal Value As TreeNode)
            ' The selection lives on the inner combo, so reading and writing both go to
            ' ComboBox.SelectedItem.
            ComboBox.SelectedItem = Value
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(16)>
    Public Property ItemHeight() As Integer
        Get
            Return ComboBox.ItemHeight
        End Get
        Set(ByVal Value As Integer)
            ' Zero or negative input is replaced by 16, the declared default.
            If Value <= 0 Then Value = 16
            ComboBox.ItemHeight = Value
            ' This assignment goes through this class's Height setter, which sets the combo height
            ' and copies it back, so the control resizes to fit the new item height.
            Height = ComboBox.Height
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(0)>
    Public Property ImageIndex() As Integer
        Get
            Return ComboBox.TreeView.ImageIndex
        End Get
        Set(ByVal Value As Integer)
            ComboBox.TreeView.ImageIndex = Value
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(1)>
    Public Property SelectedImageIndex() As Integer
        Get
            Return ComboBox.TreeView.SelectedImageIndex
        End Get
        Set(ByVal Value As Integer)
            ComboBox.TreeView.SelectedImageIndex = Value
        End Set
    End Property

    <System.ComponentModel.Category("Behavior")>
    Public Property ImageList() As ImageList
        Get
            Return ComboBox.TreeView.ImageList
        End Get
        Set(ByVal Value As ImageList)
            ComboBox.TreeView.ImageList = Value
        End Set
    End Property

    ''' <summary>
    ''' The value -1 means the drop-down tree follows the control's width; any positive value fixes
    ''' the tree's width apart from later resizes.
    ''' </summary>
    Private p_DropDownWidth As Integer = -1
    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(-1)>
    Public Property DropDownWidth() As Integer
        Get
            Return p_DropDownWidth
        End Get
        Set(ByVal Value As Integer)
            ' For example, 0 or -5 stores -1 and sizes the tree to the current Width, while 300
            ' stores 300 and keeps the tree 300 wide even when the control is resized.
            If Value <= 0 Then
                p_DropDownWidth = -1
                ComboBox.TreeView.Width = Width
            Else
                p_DropDownWidth = Value
                ComboBox.TreeView.Width = p_DropDownWidth
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(194)>
    Public Property DropDownHeight() As Integer
        Get
            Return ComboBox.TreeView.Height
        End Get
        Set(ByVal Value As Integer)
            ' Any value that is not positive reverts to 194, which matches the DefaultValue
            ' attribute.
            If Value > 0 Then
                ComboBox.TreeView.Height = Value
            Else
                ComboBox.TreeView.Height = 194
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is a runtime-only state taken directly from the inner combo, so it is hidden from
    ''' the designer.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False), System.ComponentModel.Browsable(False)>
    Public Property DroppedDown() As Boolean
        Get
            Return ComboBox.DroppedDown
        End Get
        Set(ByVal Value As Boolean)
            ComboBox.DroppedDown = Value
        End Set
    End Property

    ''' <summary>
    ''' The tree is exposed through a function rather than a property, so it does not show in the
    ''' property grid.
    ''' </summary>
    Public Function TreeView() As TreeView
        Return ComboBox.TreeView
    End Function

    ''' <summary>
    ''' Only the top-level nodes are checked, and child nodes are never searched; the comparison
    ''' ignores case, so "abc" matches a node whose text is "ABC", and an empty tree returns False.
    ''' </summary>
    Public Function ContainsNode(ByVal sText As String) As Boolean
        For Each oNode As TreeNode In TreeView().Nodes
            If String.Compare(sText, oNode.Text, True) = 0 Then
                Return True
            End If
        Next

        'Not found
        Return False
    End Function

    ''' <summary>
    ''' The class carries a node together with a cancel flag that starts as False.
    ''' </summary>
    Friend Class SelectEventArgs
        Public Node As TreeNode
        Public Cancel As Boolean
        Public Sub New(ByVal Node As TreeNode)
            Me.Node = Node
            Me.Cancel = False
        End Sub
    End Class

    Private Sub UserControl_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        Dim sNativeStack As String = String.Empty

        Try
            ' This assignment goes through the overloaded Height setter to snap the control to the
            ' combo height; when the height is already equal, the size does not change, so no
            ' further Resize is triggered.
            Height = ComboBox.Height
            ' The coordinates are those of the shared parent, because OnParentChanged gives the
            ' tree the same parent; for example, with Top 40 and Height 21 the tree's Top becomes
            ' 61, flush under the control.
            ComboBox.TreeView.Left = Left
            ComboBox.TreeView.Top = Top + Height
            If p_DropDownWidth <= 0 Then
                ComboBox.TreeView.Width = Width
            End If
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub ComboBox_DropDown() Handles ComboBox.DropDown
        Dim sNativeStack As String = String.Empty

        Try
            ' The event is raised again with this control as sender, so subscribers never see the
            ' inner combo.
            RaiseEvent DropDown(Me)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        Dim sNativeStack As String = String.Empty

        ' The base method runs first so that Parent already holds the new container when the tree
        ' is moved into it.
        MyBase.OnParentChanged(e)

        Try
            ' As a sibling of this control, the tree is not clipped to the control's one-row
            ' height and can cover other controls; when Parent becomes Nothing, the tree is
            ' detached as well.
            ComboBox.TreeView.Parent = Parent
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub ComboBox_AfterSelect() Handles ComboBox.AfterSelect
        Dim sNativeStack As String = String.Empty

        Try
            RaiseEvent AfterSelect(Me)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub ComboBox_BeforeSelect(ByVal Node As TreeNode, ByRef Cancel As Boolean) Handles ComboBox.BeforeSelect
        Dim sNativeStack As String = String.Empty

        Try
            ' Any change a subscriber makes to Cancel is copied back into this ByRef parameter, so
            ' the inner combo sees the veto.
            RaiseEvent BeforeSelect(Me, Node, Cancel)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub ComboBox_CloseUp() Handles ComboBox.CloseUp
        Dim sNativeStack As String = String.Empty

        Try
            RaiseEvent CloseUp(Me)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

#End Region

    Protected Overrides Sub OnCreateControl()
        ' Any BackColor assigned before the control is created is replaced here by the system
        ' window colour, and the combo is then given the same colour, all before the base creation
        ' logic runs.
        MyBase.BackColor = System.Drawing.SystemColors.Window
        ComboBox.BackColor = MyBase.BackColor
        MyBase.OnCreateControl()
    End Sub

    Private Sub ComboBoxTree_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim sNativeStack As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub ComboBoxTree_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Dim sNativeStack As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox.SelectedIndexChanged
        Dim sNativeStack As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

End Class
End Namespace
