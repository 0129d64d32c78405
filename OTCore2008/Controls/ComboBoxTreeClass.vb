Imports System.ComponentModel
Imports AlbeTix

Namespace Controls
' *** NOTE:
' *** The reason this whole thing is so convoluted is that when handing
' *** the TreeView MouseUp event and trying to set the SelectedNode of the TreeView
' *** to something that was no longer visible, it would disappear when attempting to
' *** draw in the MouseUp handler.  The solution is to Drop TreeView down to the 
' *** lowest level parent possible then use ExpandTo() method to expand the node
' *** to any selection that is not visible.
' *** When setting the .SelectedNode property of the TreeView from the ComboBox,
' *** hiding the .SelectedNode display in the TreeView took some doing.  At first I tried
' *** to set the .SelectedNode.BackColor = .BackColor, but that was terrible.  The 
' *** result of that is when you select the OTNode.Name, then put the mouse on the TreeView
' *** you see it highlight.  If you get a little careful you don't see the .SelectedNode
' *** in the TreeView, but when you click on a node in the TreeView, the .SelectedNode of
' *** the selected node in the ComboboxTreeView is different and that specific node
' *** stays selected even though the ComboboxTreeView may not have the .SelectedNode anymore.
' *** This is fairly hard to explain, but it was a mess.
' *** The solution, as inspired by the source code MS used for the Memu control, is as follows:
' *** When I want to expand the TreeView in the DropDown, press a certain key, etc.,
' *** I just hide the TreeView, move it to that new location and Show it again.  When it
' *** is hidden this hides the .SelectedNode.
' *** In this control, the AfterSelect handler is only a pass through for when they click
' *** on the TreeView.  It sets the ComboBoxTreeView as having a .SelectedItem, closes up
' *** and fires this event again so the user can capture the .SelectedNode property.  This is
' *** exactly how MSCOMCTL.OCX works, the only difference between this and mine is that the
' *** TreeView.Select event does not fire again on mine.  In MS's implementation, when you
' *** first drop down the ComboxTreeView it fires nothing, when you cilck on another OTNode.Name
' *** or press the up/down arrow it fires the Select event, and when you press enter it fires
' *** the Select event again.  At that point OTNode.Name.SelectedNode = OTNode.Name.TreeView.SelectedNode.
' *** The interesting part about MS's implementation is that everything that gets the .SelectedNode
' *** in the comboboxtree occurs in the Select event.
' *** All that being said, using this control is simple.  Creat an instance of this ComboBoxTreeClass.
' *** Create an instance of its' TreeView and set the ComboBoxTreeClass.TreeView = TreeView where
' *** TreeView is the created TreeView.  You have the ability to populate the .TreeView.Nodes until
' *** your heart is content without ever showing the TreeView.  It simply exists as a property of the
' *** ComboBoxTreeClass, but for inherent housekeeping purposes, you set the TreeView handlers I
' *** mentioned above and set a couple initialization properties.
'****
' Inherits used as an interface for easy implementation
Friend Class ComboBoxTreeClass
    Inherits ComboBox
    ''' <summary>
    ''' Created in InitializeComponent and released in Dispose.
    ''' </summary>
    Private components As IContainer
    ' Private variables for control operation
    Private Declare Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Integer
    ''' <summary>
    ''' ShowWindow command value that hides the window it is given.
    ''' </summary>
    Private Const SW_HIDE As Integer = 0
    ''' <summary>
    ''' Windows sends this message just before it draws the native list box of the combo, with that
    ''' list box's handle in LParam. Hiding that window here means the built-in list never appears,
    ''' and the TreeView is shown in its place.
    ''' </summary>
    Private Const WM_CTLCOLORLISTBOX As Integer = &H134
    ''' <summary>
    ''' Guards the DroppedDown setter against re-entry. Show, Hide and the Focus calls inside it can
    ''' raise tree events that set DroppedDown again; any nested call is dropped while this is True.
    ''' </summary>
    Private IsDroppingDown As Boolean = False
    ''' <summary>
    ''' Set only when the user picks a node with the mouse. TreeView_MouseLeave consumes it once and
    ''' then returns focus to the combo.
    ''' </summary>
    Private FocusOnMouseLeave As Boolean = False
    ''' <summary>
    ''' Set by the keyboard close paths (Enter, Esc, Alt+Up/Down in the tree).
    ''' TreeView_VisibleChanged consumes it once and then returns focus to the combo.
    ''' </summary>
    Private FocusOnVisibleChanged As Boolean = False

    ' Handles all initialization internal to the control
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Call InitializeComponent()
        ' Do not remove or modify.
        ' Add any initialization here after InitializeComponent() is called

        ' Only want to handle the drawing of the comboboxitem that is being 'selected'
        ' OnDrawItem will correctly handle this for DrawMode = DrawMode.OwnerDrawFixed (doesn't handle do not set to VariableHeight)
        DrawMode = DrawMode.OwnerDrawFixed
    End Sub

    ' Properly cleans up
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed parts are released only on an explicit Dispose, not during finalization.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If

        ' Cleans up any resources being used.
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        components = New Container
    End Sub

    ' Used to raise event in response to the TreeView event of the same name
    Public Event BeforeSelect(ByVal Node As TreeNode, ByRef Cancel As Boolean)
    ' Used to raise event in response to the TreeView event of the same name
    Public Event AfterSelect()
    ' Used to raise event in response to the TreeView event of the same name
    Public Event DropDown()
    ' Used to raise event in response to the TreeView event of the same name
    Public Event CloseUp()

    ' TreeView displayed when combo box in Dropped down
    ' This is the TreeView that will be displayed in the DropDown portion of the Combo box
    ' After this is shown and the SelectedNode is set, selecting the TreeNode will tie the combo box down with the selected TreeNode
    Friend WithEvents TreeView As New TreeView

    ' Changes the AfterSelect statement as detailed at the top of this class.
    Private Sub TreeView_BeforeSelect(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles TreeView.BeforeSelect
        Const sFunc As String = "TreeView_BeforeSelect()"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        ' The catch filter decides whether the exception is logged here. When
        ' FilterNativeException returns False, the exception is not caught and propagates to the
        ' caller. The same pattern is used in every handler below.
        Try
            ' Not cancelled so raise my custom event
            RaiseEvent BeforeSelect(e.Node, Cancel:=e.Cancel)

            ' Exit gracefully
            Exit Sub
            ' Local error handler
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            ' sWork carries whatever native exception detail the filter wrote while it ran, and it
            ' is appended to the managed stack trace.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Changes the AfterSelect statement as detailed at the top of this class.
    Private Sub TreeView_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TreeView.AfterSelect
        Const sFunc As String = "TreeView_AfterSelect()"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        ' AfterSelect also fires when arrow keys move the selection inside the open tree. Each
        ' move updates the combo text, but only a mouse pick closes the drop-down; keyboard users
        ' close it with Enter, Esc or Alt+arrow.
        Try
            ' Add the tree node to the ComboBox always to allow removal of the displayed value
            Items.Clear()
            ' Items never holds more than the one current node, so index 0 always refers to it.
            ' Clearing first keeps stale wrappers from building up.
            Items.Add(New TreeNodeEx(e.Node))
            ' Selecting index 0 makes the edit portion redraw through OnDrawItem with the new
            ' node's text and icon.
            SelectedIndex = 0

            ' If the event for the change in selection came from the user then inform
            ' VB.Net, ComboBoxTreeView.DroppedDown() to close up the DropDown
            If e.Action = TreeViewAction.ByMouse Then
                ' TreeView_VisibleChanged will cause event to bubble down
                FocusOnMouseLeave = True
                ' Close it down
                ' *** NOTE:
                ' *** Do not get the events confused in VB.Net.  We are ALREADY AFTER the
                ' *** TreeView has been selected.  We just need to close up the drop down,
                ' *** we are not in the DropDown mode here.  Thus VB.Net ComboBoxTreeView.TreeCombo = false
                ' *** Also VB.Net ComboBoxTreeView.DroppedDown() = false keeps the event alive so we can capture
                ' *** the second AfterSelect event which will allow us to set the TreeView.SelectedNode
                DroppedDown = False
            End If

            ' Raise event
            RaiseEvent AfterSelect()

            ' Exit gracefully
            Exit Sub
            ' Local error handler
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Changes the result of clicking the TreeView.  Previously clicking stopped on a non-visible tree node in the ComboBoxTreeView.TreeView
    ' To get around this, I drop down the TreeView all the way and completely expand it to the SelectedNode.
    Private Sub TreeView_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles TreeView.KeyPress
        Const sFunc As String = "TreeView_KeyPress()"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        Try
            ' Enter & Esc key should drop up the tree
            If e.KeyChar = Chr(13) OrElse e.KeyChar = Chr(27) Then
                ' Event handled
                e.Handled = True
                ' TreeView_VisibleChanged will cause event to bubble down
                FocusOnVisibleChanged = True
                ' Close it down
                DroppedDown = False
            End If

            ' Exit gracefully
            Exit Sub
            ' Local error handler
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Changes the TreeView to drop up when you leave the control with focus to the combo or the tree
    Private Sub TreeView_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView.Leave
        Const sFunc As String = "TreeView_Leave()"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        Try
            ' Close it down
            ' Do not close drop down if we lost focus because mouse left the TreeView area, that's handled
            ' by TreeView_MouseLeave and we do not want to suppress the AfterSelect of the TreeView due to
            ' surpressing the event, the TreeView.SelectedNode being out of visual area and FocusOnMouseLeave
            ' ensures the AfterSelect event is fired (we set the text of the ComboBox in AfterSelect).
            If Not Focused Then DroppedDown = False

            ' Exit gracefully
            Exit Sub
            ' Local error handler
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Changes the TreeView to drop up when you leave the tree, expanded to selected node
    Private Sub TreeView_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView.MouseLeave
        Const sFunc As String = "TreeView_MouseLeave()"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        ' MouseLeave fires every time the pointer leaves the tree. It acts only after a mouse
        ' selection, so merely hovering out of the open tree does not move focus.
        Try
            ' Close it down
            If FocusOnMouseLeave Then
                ' Reset
                FocusOnMouseLeave = False
                ' Set focus to this ComboBox 'down
                Focus()
                ' The focus moves to the form and then back, so it ends on this combo and not on
                ' the tree or the form.
                FindForm.Focus()
                Focus()
            End If

            ' Exit gracefully
            Exit Sub
            ' Local error handler
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' This is where we bubble down from Visible = True to Visible = False when hiding it
    Private Sub TreeView_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView.VisibleChanged
        Const sFunc As String = "TreeView_VisibleChanged()"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        ' VisibleChanged fires on both show and hide, but this block runs only after a keyboard
        ' close set the flag. The flag is cleared before the Focus calls, so any event they raise
        ' cannot repeat the block.
        Try
            ' Force event bubble down to drop us down
            If FocusOnVisibleChanged Then
                ' Reset
                FocusOnVisibleChanged = False
                ' Set focus to this ComboBox 'down
                Focus()
                ' Same focus sequence as in MouseLeave; the last call leaves focus on this combo.
                FindForm.Focus()
                Focus()
            End If


            ' Exit gracefully
            Exit Sub
            ' Local error handler
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Changes the TreeView to drop up when you press an Up/Down arrow while the focus is on a TreeNode Text within the TreeView
    Private Sub TreeView_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TreeView.KeyDown
        Const sFunc As String = "TreeView_KeyDown()"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        Try
            ' Catch Up & Down arrow while Alt is pressed
            If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
                ' The comparison is exact, so Alt together with Shift or Ctrl does not match and
                ' leaves the tree open.
                If e.Modifiers = Keys.Alt Then
                    ' Event handled
                    e.Handled = True
                    ' TreeView_VisibleChanged will cause event to bubble down
                    FocusOnVisibleChanged = True
                    ' Close it down
                    DroppedDown = False
                End If
            End If

            ' Exit gracefully
            Exit Sub
            ' Local error handler
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Determines whether to display the ComboBox as a drop down or not
    Protected Overloads Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Ensures CloseUp Event gets fired
        If m.Msg = WM_CTLCOLORLISTBOX Then ShowWindow(m.LParam, SW_HIDE)
        ' Let base object have its way with the result
        MyBase.WndProc(m)
    End Sub

    ' Returns the TreeNode from the special TreeNodeEx ComboBoxTreeClass.Items OTNode.Name class
    Public Shadows Property SelectedItem() As TreeNode
        Get
            ' The only reason this class exists is so we can cast this ComboBoxTree.Items
            ' To the reference we set TreeNode.Text equal to.  Simply a C++ reference, nothing really special.
            Dim tnex As TreeNodeEx = CType(MyBase.SelectedItem, TreeNodeEx)
            ' No item selected
            If tnex Is Nothing Then Return Nothing
            ' Selected item, cast to reference
            Return CType(tnex.TreeNode, TreeNode)
        End Get
        Set(ByVal Value As TreeNode)
            ' TreeNode stuff OTNode.Name, must be done here
            If Value Is Nothing Then
                ' Allow component consumer to cancel selection
                Dim bCancel As Boolean = False
                ' Handlers of BeforeSelect must accept Node = Nothing, which here means a request
                ' to clear the selection.
                RaiseEvent BeforeSelect(Nothing, Cancel:=bCancel)
                ' On cancel, neither the tree nor Items change and AfterSelect is not raised.
                If bCancel Then Exit Property
                ' Tree View
                TreeView.SelectedNode = Nothing
                ' Combo Box
                Items.Clear()
                ' Fire custom Event
                RaiseEvent AfterSelect()
            Else
                ' Ensure new selection is visible
                TreeView.SelectedNode = Value
            End If
        End Set
    End Property

    ' Changes the dropping down of the combobox
    Overloads Property DroppedDown() As Boolean
        Get
            ' Base it on visibility of the tree view
            Return TreeView.Visible
        End Get
        Set(ByVal DropDown As Boolean)
            ' Recursive calls to this property must be trapped
            If IsDroppingDown = True Then Exit Property
            ' Set local variable to eliminate recursion
            IsDroppingDown = True
            ' Showing happens only when the tree is hidden, and hiding only when it is visible.
            ' DropDown and CloseUp are therefore raised once per real change and never for a
            ' redundant request.
            If DropDown Then
                ' Does the ComboBox have the drop down
                If Not TreeView.Visible Then
                    ' If it does the TreeView drop up reduntantly
                    ' Bring Tree to front
                    TreeView.BringToFront()
                    ' Show the tree
                    TreeView.Show()
                    ' Set focus on ComboBox first to ensure
                    Me.Focus()
                    ' Set focus on TreeView
                    TreeView.Focus()
                    ' Fire custom Event
                    RaiseEvent DropDown()
                End If
            Else
                ' Is the drop down closed
                If TreeView.Visible = True Then
                    ' Drops up the Tree View
                    TreeView.Hide()
                    ' Fire custom Event
                    RaiseEvent CloseUp()
                End If
            End If
            ' Reset local variable to eliminate recursion
            IsDroppingDown = False
        End Set
    End Property

    ' Changes to draw the Item in the ComboBox
    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        Const sFunc As String = "OnDrawItem"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        ' Only the edit portion is ever drawn, because the native list is hidden in WndProc. With
        ' index -1, as after Items.Clear, the method returns before drawing anything, including
        ' the background.
        Try
            ' If an event is removed, there is a situation when e.Index is -1
            ' In this case, do not fire an event
            If e.Index = -1 Then Exit Sub

            ' Exit if control is not the editable control or some of code called might throw an exception
            If (e.State And DrawItemState.ComboBoxEdit) <> DrawItemState.ComboBoxEdit Then Exit Sub

            Dim tnex As TreeNodeEx
            ' The Finally block makes MyBase.OnDrawItem run whether the custom drawing succeeds or
            ' fails, and always after it. DrawItem handlers therefore paint on top of the icon and
            ' text.
            Try
                ' X is the left edge for the text. Example: Bounds.Left 3, a 16x16 ImageList and
                ' ItemHeight 18 put the image at x 5 with width 16, and the text at 3 + 16 + 2 =
                ' 21. When the images are taller than ItemHeight, they are squeezed into an
                ' ItemHeight square.
                Dim X As Integer
                ' Y holds an image index, not a coordinate. It is the node's own
                ' SelectedImageIndex, falling back to the tree's; a negative value means no image
                ' is drawn.
                Dim Y As Integer

                ' Get the Tree Node
                tnex = CType(Items(e.Index), TreeNodeEx)
                ' Draw the background of the treenodes
                e.DrawBackground()
                ' Show the drawing area has keyboard focus
                e.DrawFocusRectangle()
                ' First object will be drawn at the tip of the Bounds.Left
                X = e.Bounds.Left
                ' If the tree has a image list associated with it
                If Not (TreeView.ImageList Is Nothing) Then
                    ' First find if the particular treenode has a selected image
                    Y = tnex.TreeNode.SelectedImageIndex
                    ' If not then show the parent's selected icon
                    If Y < 0 Then Y = TreeView.SelectedImageIndex
                    ' If there is a selected image, then draw it
                    If Y >= 0 Then
                        ' Draw and store the rectangle for later placement of the text
                        Dim rect As Rectangle
                        ' Rectange for the image
                        If TreeView.ImageList.ImageSize.Height > ItemHeight Then
                            ' Image is taller than the item, so draw it in a square of the item height
                            rect = New Rectangle(e.Bounds.Left + 2, e.Bounds.Top, ItemHeight, ItemHeight)
                        Else
                            ' Draw a rectangle equal to the imagelist size
                            Dim point1 As Point = New Point(e.Bounds.Left + 2, e.Bounds.Top)
                            ' Rectange for the image
                            rect = New Rectangle(point1, TreeView.ImageList.ImageSize)
                        End If

                        ' Draw the selected image
                        TreeView.ImageList.Draw(e.Graphics, rect.Left, rect.Top, rect.Width, rect.Height, Y)
                        ' Text drawn after the rectangle
                        X = X + rect.Width + 2
                        ' Reset
                        rect = Nothing
                    End If
                End If

                ' Draw the text
                Using br As New SolidBrush(e.ForeColor)
                    e.Graphics.DrawString(tnex.TreeNode.Text, Font, br, X, e.Bounds.Top + 2)
                End Using
            Catch ex As Exception
                ' Sends the failure on to the outer filter and logger once the Finally block has
                ' run.
                Throw
            Finally
                tnex = Nothing
                ' Calls OnDrawItem event
                MyBase.OnDrawItem(e)
            End Try
            ' Local error handler
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Changes the ComboBox AFG usage of MouseOver and Click event naturally inherited from ComboBox.DroppedDown
    Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)
        Const sFunc As String = "ComboBoxTreeClass.OnDropDown"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        ' A click on the drop-down button only opens the tree. Opening is skipped when it is
        ' already open; closing by click goes through OnClick.
        Try
            ' Stops the dropdown from reopening if the dropdown button is clicked
            If Not DroppedDown Then DroppedDown = True
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Changes the ComboBox AFG usage of MouseOver and Click event naturally inherited from ComboBox.DroppedDown
    Protected Overrides Sub OnCreateControl()
        ' Hide the tree until it is dropped down
        TreeView.Visible = False
        ' Set the height of the treecombo box but this can be set from external
        '  procedures to any size desired
        TreeView.Height = 194
        ' define the colorized images
        TreeView.ImageIndex = 0
        ' When the tree has an ImageList, any node without its own selected image is drawn in the
        ' combo with image 1.
        TreeView.SelectedImageIndex = 1
        ' Print a line around the treeview
        TreeView.BorderStyle = BorderStyle.FixedSingle
        ' Set the treeview tabstop to the combo box tab stop
        TreeView.TabIndex = TabIndex
        ' Set tabstop key to false
        TreeView.TabStop = False
        ' Show the current selection at all times
        TreeView.HideSelection = False
    End Sub

    ' Changes the ComboBox AFG usage of KeyDown event naturally inherited from ComboBox.KeyDown
    Protected Overloads Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Const sFunc As String = "OnKeyDown"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        Try
            ' Reset tree combo flag when user hits up or down arrow
            If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
                ' If Alt was pressed with the arrow then drop the Treecombo box
                If e.Modifiers = Keys.Alt Then
                    ' The event was handled
                    e.Handled = True
                    ' drop down the Tree
                    DroppedDown = True
                End If
            End If
            MyBase.OnKeyDown(e)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

    ' Changes the ComboBox AFG usage of Click event normally associated with ComboBox.DroppedDown
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        Const sFunc As String = "OnClick"
        ' Catches error in local code
        Dim sWork As String = String.Empty
        ' Clicking the combo while the tree is open closes it.
        Try
            ' Event remover when clicking the combo box in its DroppedDown mode
            If DroppedDown Then
                ' If this happens, this is probably a TreeView event caused above
                DroppedDown = False
                ' Set focus
                Focus()
                ' Same focus sequence: after closing, focus ends on this combo.
                FindForm.Focus()
                Focus()
            End If
            MyBase.OnClick(e)
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sWork)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sWork, True)
        End Try
    End Sub

#Region "Special Private TreeNodeEx Class to enable visibility to the ComboBoxTree.Items.Add() method"
    ''' <summary>
    ''' Wraps a TreeNode so the node itself can be an item of Items; SelectedItem unwraps it again.
    ''' </summary>
    Private Class TreeNodeEx
        Public TreeNode As TreeNode
        Public Sub New(ByVal Node As TreeNode)
            TreeNode = Node
        End Sub
        ' Just in case some procedure tries to read it as a string - give it a string representation.
        ' Also, ComboBoxTree procedures will retrieve this and set the Sef.Text property in ComboBoxTree
        Public Overrides Function ToString() As String
            ' The combo reads this as the item's display text, so it always shows the wrapped
            ' node's current Text.
            Return TreeNode.Text
        End Function
    End Class
#End Region
End Class
End Namespace
