' A combo box whose dropdown is a separate TreeView: the native list is hidden as soon as it
' appears, and the tree is shown and hidden through the shadowed DroppedDown property. Choosing a
' tree node replaces the combo's items with one wrapper around that node, so the edit area shows
' the chosen node, owner-drawn with its image. Flags set the order of events: IsDroppingDown
' blocks nested opening or closing, FocusOnMouseLeave and FocusOnVisibleChanged defer giving focus
' back to the combo until the tree is left or hidden, and WasDroppedDown lets a click close an
' already open tree. Handlers log exceptions through LogError when FilterNativeException accepts
' them.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports AlbeTix

Namespace Controls
	''' <summary>
	''' A ComboxBox with a TreeView as its dropdown
	''' </summary>
	Friend Class ComboBoxTree_ComboBox
		
		''' <summary>
		''' WithEvents lets the Handles clauses below bind to the tree; its look is set in the
		''' constructor, its size and behaviour in OnCreateControl.
		''' </summary>
		Friend WithEvents TreeView As New ComboBoxTree_TreeView
		
		''' <summary>
		''' Hide, Show and Focus in the DroppedDown setter can raise Leave and VisibleChanged, whose
		''' handlers set DroppedDown again; while this is True such nested sets are ignored.
		''' </summary>
		Private IsDroppingDown As Boolean = False
		
		'Fields for handling showing/hiding the TreeView
		Private FocusOnMouseLeave As Boolean = False 'TreeViewNodeClick - Need to set the focus only when the mouse leaves
		Private FocusOnVisibleChanged As Boolean = False 'KeyDown/Press on Enter or Escape
		
		''' <summary>
		''' Used only by WndProc to hide the combo's own list window.
		''' </summary>
		<Runtime.InteropServices.DllImport("user32", SetLastError:=True)> Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Integer
		End Function
		
		Private Const SW_HIDE As Integer = 0
		''' <summary>
		''' In Win32 the LParam of this message is the handle of the combo's list box, which is how
		''' WndProc finds the window to hide.
		''' </summary>
		Private Const WM_CTLCOLORLISTBOX As Integer = &H134
		
		Public Sub New()
			MyBase.New()
			
			'This call is required by the Windows Form Designer.
			InitializeComponent()
			
			'Add any initialization after the InitializeComponent() call.
			DrawMode = DrawMode.OwnerDrawFixed
			
			TreeView.FullRowSelect = False
			TreeView.HotTracking = True
			TreeView.Indent = 10
			TreeView.ShowPlusMinus = True
		End Sub
		
		''' <summary>
		''' Cancel is ByRef, so a handler that sets it to True writes it back into e.Cancel and the
		''' tree keeps its current node.
		''' </summary>
		Public Event BeforeSelect(ByVal Node As TreeNode, ByRef Cancel As Boolean)
		Public Event AfterSelect()
		Public Event DropDown()
		Public Event CloseUp()
		
		Private Sub TreeView_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView.BeforeSelect
			Dim strNativeStackTrace As String = String.Empty
			Try
				RaiseEvent BeforeSelect(e.Node, e.Cancel)
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		''' <summary>
		''' The combo list always holds exactly one item, the selected node, so SelectedIndex 0
		''' shows it in the edit area. Only mouse picks close the tree; with the keyboard, arrow
		''' keys keep browsing with the tree open. Focus is given back later, in
		''' TreeView_MouseLeave.
		''' </summary>
		Private Sub TreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView.AfterSelect
			Dim strNativeStackTrace As String = String.Empty
			Try
				Items.Clear()
				Items.Add(New TreeNodeEx(e.Node))
				SelectedIndex = 0
				If e.Action = TreeViewAction.ByMouse Then
					FocusOnMouseLeave = True
					DroppedDown = False
				End If
				RaiseEvent AfterSelect()
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		
		''' <summary>
		''' The native list is hidden on every WM_CTLCOLORLISTBOX, before base processing, so only
		''' the TreeView is seen as the dropdown.
		''' </summary>
		Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
			If m.Msg = WM_CTLCOLORLISTBOX Then
				ShowWindow(m.LParam, SW_HIDE)
			End If
			MyBase.WndProc(m)
		End Sub
		
		''' <summary>
		''' Its ToString returns the node's Text, which the combo uses for its text, while the node
		''' stays reachable for SelectedItem.
		''' </summary>
		Private Class TreeNodeEx
			Friend TreeNode As TreeNode
			
			Friend Sub New(ByVal Node As TreeNode)
				TreeNode = Node
			End Sub
			
			Public Overrides Function ToString() As String
				Return TreeNode.Text
			End Function
		End Class
		
		
		''' <summary>
		''' Get returns Nothing when the combo has no item. Set with a node fills the list and then
		''' sets TreeView.SelectedNode; if that node differs from the current one, the tree raises
		''' its own select events and TreeView_AfterSelect rebuilds the list and raises AfterSelect,
		''' without closing the tree. Set with Nothing raises BeforeSelect with a Nothing node, so
		''' handlers can refuse clearing.
		''' </summary>
		Public Shadows Property SelectedItem() As TreeNode
			Get
				Dim TreeNodeEx As TreeNodeEx = CType(MyBase.SelectedItem, TreeNodeEx)
				If TreeNodeEx Is Nothing Then Return Nothing
				Return TreeNodeEx.TreeNode
			End Get
			Set(ByVal Value As TreeNode)
				If Value Is Nothing Then
					Dim Cancel As Boolean
					RaiseEvent BeforeSelect(Nothing, Cancel)
					If Cancel Then Exit Property
					TreeView.SelectedNode = Nothing
					Items.Clear()
					RaiseEvent AfterSelect()
				Else
					Items.Clear()
					Items.Add(New TreeNodeEx(Value))
					SelectedIndex = 0
					TreeView.SelectedNode = Value
				End If
			End Set
		End Property
		
		
		''' <summary>
		''' The value reflects the TreeView's visibility, not the native list. DropDown and CloseUp
		''' are raised only on a real change.
		''' </summary>
		Public Shadows Property DroppedDown() As Boolean
			Get
				Return TreeView.Visible
			End Get
			Set(ByVal Value As Boolean)
				If IsDroppingDown Then Exit Property
				IsDroppingDown = True
				If Value = True Then
					If Not TreeView.Visible Then
						TreeView.BringToFront()
						TreeView.Show()
						' The combo gets focus first and then the tree, so the tree ends up
						' focused while the combo stays the active control.
						Focus()
						TreeView.Focus()
						RaiseEvent DropDown()
					End If
				Else
					If TreeView.Visible Then
						TreeView.Hide()
						RaiseEvent CloseUp()
					End If
				End If
				IsDroppingDown = False
			End Set
		End Property
		
		''' <summary>
		''' Only the edit area (ComboBoxEdit state) is drawn, since the native list is never
		''' visible.
		''' </summary>
		Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
			Dim strNativeStackTrace As String = String.Empty
			Try
				If e.Index = -1 Then Exit Sub
				
				If (e.State And DrawItemState.ComboBoxEdit) <> DrawItemState.ComboBoxEdit Then Exit Sub
				
				Dim TreeNodeEx As TreeNodeEx
				Try
					TreeNodeEx = CType(Items(e.Index), TreeNodeEx)
					
					e.DrawBackground()
					e.DrawFocusRectangle()
					
					Dim Left As Integer = e.Bounds.Left
					If TreeView.ImageList IsNot Nothing Then
						' The node's own SelectedImageIndex wins; if it is negative, the tree's
						' default (1, set in OnCreateControl) is used.
						Dim ImageIndex As Integer = TreeNodeEx.TreeNode.SelectedImageIndex
						If ImageIndex < 0 Then ImageIndex = TreeView.SelectedImageIndex
						If ImageIndex >= 0 Then
							Dim Rect As Rectangle
							' Images taller than the item are squeezed to a square of ItemHeight:
							' with 16x16 images and ItemHeight 13, a 13x13 image is drawn at
							' Left+2 and the text starts at Left+15; with ItemHeight 18 the image
							' stays 16x16 and the text starts at Left+18.
							If TreeView.ImageList.ImageSize.Height > ItemHeight Then
								Rect = New Rectangle(e.Bounds.Left + 2, e.Bounds.Top, ItemHeight, ItemHeight)
							Else
								Rect = New Rectangle(New Point(e.Bounds.Left + 2, e.Bounds.Top), TreeView.ImageList.ImageSize)
							End If
							TreeView.ImageList.Draw(e.Graphics, Rect.Left, Rect.Top, Rect.Width, Rect.Height, ImageIndex)
							Left += Rect.Width + 2
							Rect = Nothing
						End If
					End If
					
					Using TextBrush As New SolidBrush(e.ForeColor)
						e.Graphics.DrawString(TreeNodeEx.TreeNode.Text, Font, TextBrush, Left, e.Bounds.Top + 2)
					End Using
					
				Catch ex As System.Exception
					' Rethrown so the outer filter and LogError handle it; Finally still calls the
					' base so the DrawItem event is raised.
					Throw
				Finally
					TreeNodeEx = Nothing
					MyBase.OnDrawItem(e)
				End Try
				
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		''' <summary>
		''' A native drop request (button click or F4) opens the tree instead.
		''' </summary>
		Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)
			Dim strNativeStackTrace As String = String.Empty
			Try
				If Not DroppedDown Then
					DroppedDown = True
				End If
				' Mono sends no WM_CTLCOLORLISTBOX (see WndProc): its own list, opened before this, is closed once it is up.
				BeginInvoke(New MethodInvoker(Sub() MyBase.DroppedDown = False))
				
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		Protected Overrides Sub OnCreateControl()
			
			' Creates the tree window. can't do it at
			' Constructor time because TabIndex is not
			' yet set which causes the Popup to show
			'  up in the upper Left hand corner of the
			' application.
			TreeView.Visible = False
			' Fixed dropdown height; the image indices give every node default images from any
			' ImageList assigned later.
			TreeView.Height = 194
			TreeView.ImageIndex = 0
			TreeView.SelectedImageIndex = 1
			TreeView.BorderStyle = BorderStyle.FixedSingle
			TreeView.TabIndex = TabIndex
			TreeView.TabStop = False
			' Keeps the chosen node highlighted while the tree has no focus.
			TreeView.HideSelection = False
			
		End Sub
		
		
		''' <summary>
		''' Alt+Up or Alt+Down opens the tree; Modifiers must be exactly Alt, so Alt+Shift+Down does
		''' nothing here.
		''' </summary>
		Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
			Dim strNativeStackTrace As String = String.Empty
			Try
				If (e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down) Then
					If e.Modifiers = Keys.Alt Then
						e.Handled = True
						DroppedDown = True
					End If
				End If
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		''' <summary>Whether the tree was open when the mouse went down: Mono opens it on that press and
		''' raises Click as the button comes up, which then must not close it again.</summary>
		Private WasDroppedDown As Boolean = False
		
		''' <summary>
		''' The state is read before base processing, so OnClick can tell an already open tree from
		''' one opened by this press.
		''' </summary>
		Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
			WasDroppedDown = DroppedDown
			MyBase.OnMouseDown(e)
		End Sub
		
		''' <summary>
		''' The tree closes only if it was open both at the press and now; focus then moves to the
		''' combo, to the form and back to the combo.
		''' </summary>
		Protected Overrides Sub OnClick(ByVal e As EventArgs)
			Dim strNativeStackTrace As String = String.Empty
			Try
				If DroppedDown AndAlso WasDroppedDown Then
					DroppedDown = False
					Focus()
					FindForm.Focus()
					Focus()
				End If
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		''' <summary>
		''' The tree closes when focus leaves it for anything other than the combo itself.
		''' </summary>
		Private Sub TreeView_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView.Leave
			Dim strNativeStackTrace As String = String.Empty
			Try
				If Not Focused Then
					DroppedDown = False
				End If
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		''' <summary>
		''' Completes a mouse pick from TreeView_AfterSelect, giving focus back only once the
		''' pointer is off the tree.
		''' </summary>
		Private Sub TreeView_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView.MouseLeave
			Dim strNativeStackTrace As String = String.Empty
			Try
				If FocusOnMouseLeave Then
					FocusOnMouseLeave = False
					Focus()
					FindForm.Focus()
					Focus()
				End If
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		
		''' <summary>
		''' Runs during Hide inside the DroppedDown setter, so the flag must be set before
		''' DroppedDown = False, as the key handlers do.
		''' </summary>
		Private Sub TreeView_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView.VisibleChanged
			Dim strNativeStackTrace As String = String.Empty
			Try
				If FocusOnVisibleChanged Then
					FocusOnVisibleChanged = False
					Focus()
					FindForm.Focus()
					Focus()
				End If
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		''' <summary>
		''' Enter and Escape get here because ComboBoxTree_TreeView.IsInputKey accepts them. Both
		''' only close the tree; Escape does not undo a node chosen with the arrows.
		''' </summary>
		Private Sub TreeView_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TreeView.KeyPress
			Dim strNativeStackTrace As String = String.Empty
			Try
				If e.KeyChar = ChrW(Keys.Enter) Or e.KeyChar = ChrW(Keys.Escape) Then
					e.Handled = True
					FocusOnVisibleChanged = True
					DroppedDown = False
				End If
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
		
		''' <summary>
		''' Alt+Up or Alt+Down closes the tree, mirroring OnKeyDown on the combo, and then gives
		''' focus back to the combo.
		''' </summary>
		Private Sub TreeView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TreeView.KeyDown
			Dim strNativeStackTrace As String = String.Empty
			Try
				If (e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down) Then
					If e.Modifiers = Keys.Alt Then
						e.Handled = True
						FocusOnVisibleChanged = True
						DroppedDown = False
					End If
				End If
			Catch ex As Exception When FilterNativeException(IntPtr.Zero, strNativeStackTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackTrace, True)
			End Try
		End Sub
	End Class
End Namespace
