Option Strict Off
Option Explicit On

''' <summary>
''' A message window that does not stop the caller: ShowAlert shows the title and message on top of
''' the other windows and closes it by itself after the given number of seconds (0: stays until
''' closed).
''' </summary>
Public Class frmAlert
    Inherits frmBase

    Friend WithEvents lblMessage As New Label
    Friend WithEvents cmdClose As New Button
    Friend WithEvents tmrClose As New Timer

    Public Sub New()
        MyBase.New()
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ShowInTaskbar = False
        ClientSize = New Drawing.Size(360, 150)
        lblMessage.SetBounds(12, 12, 336, 90)
        cmdClose.Text = TL("Close")
        cmdClose.SetBounds(268, 112, 80, 26)
        Controls.Add(lblMessage) : Controls.Add(cmdClose)
        CancelButton = cmdClose
    End Sub

    Public Sub ShowAlert(ByVal sTitle As String, ByVal sMessage As String, ByVal nSeconds As Integer)
        Text = sTitle
        lblMessage.Text = sMessage
        If nSeconds > 0 Then
            tmrClose.Interval = nSeconds * 1000
            tmrClose.Start()
        End If
        Show()
    End Sub

    Private Sub tmrClose_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrClose.Tick
        tmrClose.Stop()
        Close()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        tmrClose.Stop()
        Close()
    End Sub

End Class
