Option Strict Off
Option Explicit On

''' <summary>
''' A button with a drop-down arrow: a click on the button raises Click, a click on the arrow
''' raises DropdownClick; ShowContextMenu opens the control's context menu under it.
''' </summary>
<System.Runtime.InteropServices.Guid("D17EC218-B450-4267-B9FE-A4C824FCB727")> _
Public Class ctlDropDownButton
    Inherits UserControl

    ''' <summary>
    ''' Raised only by the arrow button, with this control as sender, so handlers need not know
    ''' about the inner buttons.
    ''' </summary>
    Public Event DropdownClick(ByVal sender As Object, ByVal e As EventArgs)

    Private WithEvents cmdButton As New Button
    Private WithEvents cmdDropDown As New Button

    Public Sub New()
        MyBase.New()
        ' The arrow sits in a fixed 18-pixel strip docked right, and the main button fills the
        ' remaining width, so resizing only widens the text part.
        cmdDropDown.Text = ChrW(&H25BC)
        cmdDropDown.Width = 18
        cmdDropDown.Dock = DockStyle.Right
        cmdButton.Dock = DockStyle.Fill
        Me.Controls.Add(cmdButton)
        Me.Controls.Add(cmdDropDown)
    End Sub

    Public Property ButtonText() As String
        Get
            Return cmdButton.Text
        End Get
        Set(ByVal value As String)
            cmdButton.Text = value
        End Set
    End Property

    Public Property TextAlign() As ContentAlignment
        Get
            Return cmdButton.TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            cmdButton.TextAlign = value
        End Set
    End Property

    ''' <summary>
    ''' (0, Height) is in this control's coordinates, just below its bottom-left corner; the older
    ''' ContextMenu wins when both are set, and nothing opens when neither is.
    ''' </summary>
    Public Sub ShowContextMenu()
        If Me.ContextMenu IsNot Nothing Then
            Me.ContextMenu.Show(Me, New Point(0, Me.Height))
        ElseIf Me.ContextMenuStrip IsNot Nothing Then
            Me.ContextMenuStrip.Show(Me, New Point(0, Me.Height))
        End If
    End Sub

    Private Sub cmdButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdButton.Click
        ' Re-raises the press as this control's own Click, so subscribers see this control, not
        ' the inner button, as sender.
        Me.OnClick(e)
    End Sub

    Private Sub cmdDropDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDropDown.Click
        RaiseEvent DropdownClick(Me, e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Both inner buttons follow the control's Enabled state, after the base has raised
        ' EnabledChanged.
        cmdButton.Enabled = Me.Enabled
        cmdDropDown.Enabled = Me.Enabled
    End Sub

End Class
