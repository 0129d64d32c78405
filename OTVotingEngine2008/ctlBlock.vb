' Shows one block as a user control with a type label and a description label inside a bordered
' frame, and passes its own and its child controls' clicks, double-clicks and mouse events on as
' this control's own events with Me as sender. Its context menu items become DeleteBlock,
' CopyBlock and PasteBlock events, and Edit becomes DoubleClick. The constructor must run
' InitializeComponent before AddEvents, because the handlers attach to child controls the designer
' creates. Initialize then fills in the name, text, connection offset and level. Each event
' handler catches exceptions that pass FilterNativeException and logs them, with pstrStack
' appended to the stack trace.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports AlbeTix
Imports OTEditor2008

''' <summary>
''' The Public Event declarations below reuse the names of inherited events, so code holding a
''' ctlBlock reference subscribes to these, not to the base events.
''' </summary>
Friend Class ctlBlock
	Inherits System.Windows.Forms.UserControl

	''' <summary>
	''' Backing fields for FirstSignal and SecondSignal, stored and returned unchanged.
	''' </summary>
	Private mnFirstSignal As enuSignals
    Private mnSecondSignal As enuSignals
    ''' <summary>
    ''' Set by Initialize from the X and Y of oConnectTo. Being Friend fields, other code in the
    ''' assembly may read or change them directly.
    ''' </summary>
    Friend ConnectOffsetX As Single
    Friend ConnectOffsetY As Single
    ''' <summary>
    ''' Starts as MouseButtons.None until the first MouseDown, then holds the button of the most
    ''' recent press.
    ''' </summary>
    Private mnLastButton As MouseButtons
    Private mnLevel As Integer

    Public Event Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Event DeleteBlock(ByVal oBlock As ctlBlock)
    Public Event CopyBlock(ByVal oBlock As ctlBlock)
    Public Event PasteBlock()
    Public Event DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Event MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    ''' <summary>
    ''' Order matters: the child controls must exist before AddEvents can attach handlers to them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        AddEvents()
    End Sub

    ''' <summary>
    ''' Keeps the frame filling the control on each repaint. The description label gets a margin
    ''' equal to its Left on both sides plus 2 pixels. Example: control width 200 and label Left 4
    ''' give a label width of 200 - (4*2 + 2) = 190.
    ''' </summary>
    Private Sub ctlBlock_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim pstrStack As String = ""

        ' The height subtraction keeps fraBorder's current Top, so the frame stretches only to the
        ' bottom edge.
        Try
            fraBorder.Height = Me.Height - fraBorder.Top
            fraBorder.Width = Me.Width

            lblDescription.Width = fraBorder.Width - (lblDescription.Left * 2 + 2)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Re-raises the control's own click with Me as sender, matching what HandlesClickEvent does
    ''' for clicks on child controls.
    ''' </summary>
    Private Sub ctlBlock_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        Dim pstrStack As String = ""

        Try

            RaiseEvent Click(Me, e)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    Private Sub ctlBlock_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        Dim pstrStack As String = ""

        Try

            RaiseEvent DoubleClick(Me, e)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Only reports the request; removing the block is left to whoever handles DeleteBlock.
    ''' Initialize may disable this item depending on goSecurity.
    ''' </summary>
    Private Sub HandlesDeleteMenuItemClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Dim pstrStack As String = ""

        Try
            'Return you want to delete me option
            RaiseEvent DeleteBlock(Me)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub


    Private Sub HandlesCopyBlockMenuItemClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Dim pstrStack As String = ""

        Try
            'Return you want to Copy me option
            RaiseEvent CopyBlock(Me)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' No block is passed, since pasting targets whatever the handler chooses rather than this
    ''' block.
    ''' </summary>
    Private Sub HandlespasteBlockMenuItemClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPaste.Click
        Dim pstrStack As String = ""

        Try
            'Return you want to Paste me option
            RaiseEvent PasteBlock()
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Lets the context menu trigger the same handling as a double-click.
    ''' </summary>
    Private Sub mnuEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        Dim pstrStack As String = ""

        Try
            'Same as double-click
            RaiseEvent DoubleClick(Me, e)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub
    ''' <summary>
    ''' Not bound with Handles; AddEvents attaches it to the frame and both labels, so a click on
    ''' any of them reaches listeners with this control as sender instead of the child.
    ''' </summary>
    Private Sub HandlesClickEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim pstrStack As String = ""

        Try
            'Raise the Click event for Me
            RaiseEvent Click(Me, e)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' On the very first press mnLastButton is seeded with the current button. After that, it is
    ''' updated only once listeners return. So a MouseDown listener reading LastMouseButton sees the
    ''' previous press: after Left then Right, it reads Left during the Right press.
    ''' </summary>
    Private Sub HandlesMouseDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Dim pstrStack As String = ""

        Try
            'Raise the MouseDown event for Me
            If mnLastButton = MouseButtons.None Then
                mnLastButton = e.Button
            End If
            RaiseEvent MouseDown(Me, e)
            mnLastButton = e.Button

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' e is passed unchanged, so its coordinates are relative to whichever control raised it (a
    ''' label, the frame or this control).
    ''' </summary>
    Private Sub HandlesMouseUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Dim pstrStack As String = ""

        Try
            'Raise the MouseUp event for Me
            RaiseEvent MouseUp(Me, e)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub


    ''' <summary>
    ''' As with MouseUp, X and Y are relative to the originating child control, not necessarily to
    ''' this block.
    ''' </summary>
    Private Sub HandlesMouseMoveEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Dim pstrStack As String = ""

        Try
            'Raise the MouseMove event for Me
            RaiseEvent MouseMove(Me, e)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    Private Sub HandlesDoubleClickEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim pstrStack As String = ""

        Try


            'Raise the DoubleClick event for Me
            RaiseEvent DoubleClick(Me, e)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, pstrStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & pstrStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Routes the same five mouse events from fraBorder, lblType and lblDescription into the shared
    ''' handlers, so the whole block surface behaves as one target.
    ''' </summary>
    Private Sub AddEvents()
        AddHandler fraBorder.Click, AddressOf HandlesClickEvent
        AddHandler fraBorder.DoubleClick, AddressOf HandlesDoubleClickEvent
        AddHandler fraBorder.MouseDown, AddressOf HandlesMouseDownEvent
        AddHandler fraBorder.MouseUp, AddressOf HandlesMouseUpEvent
        AddHandler fraBorder.MouseMove, AddressOf HandlesMouseMoveEvent

        AddHandler lblType.Click, AddressOf HandlesClickEvent
        AddHandler lblType.DoubleClick, AddressOf HandlesDoubleClickEvent
        AddHandler lblType.MouseDown, AddressOf HandlesMouseDownEvent
        AddHandler lblType.MouseUp, AddressOf HandlesMouseUpEvent
        AddHandler lblType.MouseMove, AddressOf HandlesMouseMoveEvent

        AddHandler lblDescription.Click, AddressOf HandlesClickEvent
        AddHandler lblDescription.DoubleClick, AddressOf HandlesDoubleClickEvent
        AddHandler lblDescription.MouseDown, AddressOf HandlesMouseDownEvent
        AddHandler lblDescription.MouseUp, AddressOf HandlesMouseUpEvent
        AddHandler lblDescription.MouseMove, AddressOf HandlesMouseMoveEvent
    End Sub
    ''' <summary>
    ''' sUniqueID becomes both the control Name and the type label text. When bAllowEdit is False
    ''' the context menu is removed entirely. The Delete item is still enabled or disabled from
    ''' goSecurity, which only matters while the menu remains attached.
    ''' </summary>
    Public Overloads Sub Initialize(ByVal sUniqueID As String, ByVal sDescription As String, ByVal oConnectTo As Point, ByVal nLevel As Integer, ByVal bAllowEdit As Boolean)
        Me.Name = sUniqueID
        If Not bAllowEdit Then Me.ContextMenu = Nothing
        mnuDelete.Enabled = goSecurity.AuthorizedEditFlowchart()
        lblType.Text = sUniqueID
        lblDescription.Text = sDescription
        ConnectOffsetX = oConnectTo.X
        ConnectOffsetY = oConnectTo.Y
        mnLevel = nLevel
    End Sub

    ''' <summary>
    ''' Reads straight from the description label, so it reflects any later change to
    ''' lblDescription.Text.
    ''' </summary>
    Private ReadOnly Property Description() As String
        Get
            Description = lblDescription.Text
        End Get
    End Property

    Friend Property FirstSignal() As enuSignals
        Get
            FirstSignal = mnFirstSignal
        End Get
        Set(ByVal Value As enuSignals)
            mnFirstSignal = Value
        End Set
    End Property


    Friend Property SecondSignal() As enuSignals
        Get
            SecondSignal = mnSecondSignal
        End Get
        Set(ByVal Value As enuSignals)
            mnSecondSignal = Value
        End Set
    End Property

    ''' <summary>
    ''' Used by listeners to learn which button was pressed before the current MouseDown.
    ''' </summary>
    Friend ReadOnly Property LastMouseButton() As MouseButtons
        Get
            Return mnLastButton
        End Get
    End Property

    ''' <summary>
    ''' The level value given to Initialize; nothing else in this control changes it.
    ''' </summary>
    Friend ReadOnly Property Level() As Integer
        Get
            Return mnLevel
        End Get
    End Property

End Class
