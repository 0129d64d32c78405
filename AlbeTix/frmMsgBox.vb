''' <summary>
''' The message box modOTError.Report shows: the message, an OK button, and a countdown that
''' closes the box after the given number of seconds.
''' </summary>
Friend Class frmMsgBox
    Inherits System.Windows.Forms.Form

    Private WithEvents cmdOK As New System.Windows.Forms.Button
    Private WithEvents tmrElapsed As New System.Windows.Forms.Timer
    Private lblMessage As New System.Windows.Forms.Label
    Private lblElapsed As New System.Windows.Forms.Label
    ''' <summary>
    ''' Seconds still to show; Activate_Form sets it and each timer tick lowers it by one.
    ''' </summary>
    Private mnSecondsLeft As Integer

    Public Sub New()
        MyBase.New()
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ClientSize = New System.Drawing.Size(360, 150)
        lblMessage.SetBounds(12, 12, 336, 90)
        lblElapsed.SetBounds(310, 124, 45, 20)
        cmdOK.Text = "OK"
        cmdOK.SetBounds(140, 110, 80, 26)
        ' Enter presses OK, which closes the box early.
        Me.AcceptButton = cmdOK
        Me.Controls.AddRange(New System.Windows.Forms.Control() {lblMessage, lblElapsed, cmdOK})
        tmrElapsed.Interval = 1000
    End Sub

    ''' <summary>
    ''' Blocks in ShowDialog until OK or the countdown closes the box. With a timeout of 5 the box
    ''' closes on the fifth tick, about five seconds later; a timeout of 0 or less closes it on the
    ''' first tick.
    ''' </summary>
    Public Sub Activate_Form(ByVal sTitle As String, ByVal sCaption As String, ByVal nTimeout As Short)
        Me.Text = sTitle
        lblMessage.Text = sCaption
        mnSecondsLeft = nTimeout
        lblElapsed.Text = CStr(mnSecondsLeft)
        Me.TopMost = True
        tmrElapsed.Enabled = True
        Me.ShowDialog()
        ' The timer is stopped after ShowDialog returns so it does not keep ticking for a closed
        ' form.
        tmrElapsed.Enabled = False
    End Sub

    Private Sub tmrElapsed_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrElapsed.Tick
        mnSecondsLeft -= 1
        lblElapsed.Text = CStr(mnSecondsLeft)
        If mnSecondsLeft <= 0 Then Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub
End Class
