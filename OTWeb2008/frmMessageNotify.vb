''' <summary>
''' The small window that tells of new messages in the message center, by kind, shown at the
''' lower right corner of the main window. A click on the link opens the message center page.
''' </summary>
Public Class frmMessageNotify
    Inherits System.Windows.Forms.Form

    Private WithEvents lblMessages As New System.Windows.Forms.Label
    Private WithEvents lnkOpen As New System.Windows.Forms.LinkLabel
    Private msURL As String

    Public Sub New()
        Me.Text = "Message Center"
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.ClientSize = New System.Drawing.Size(240, 110)
        lblMessages.SetBounds(8, 8, 224, 70)
        lnkOpen.SetBounds(8, 82, 224, 20)
        lnkOpen.Text = "Open the message center"
        Me.Controls.Add(lblMessages)
        Me.Controls.Add(lnkOpen)
    End Sub

    ''' <summary>
    ''' Shows the counts, placing the window's lower right corner at (nBottom, nRight) in screen
    ''' coordinates. Kinds without new messages are left out.
    ''' </summary>
    Public Sub ShowNotification(ByVal nBottom As Integer, ByVal nRight As Integer, ByVal nNumSubscriptions As Integer, ByVal nNumAdministrative As Integer, ByVal nNumEducation As Integer, ByVal nNumOffers As Integer, ByVal sURL As String)
        Dim sText As String = ""

        msURL = sURL
        If nNumSubscriptions > 0 Then sText &= nNumSubscriptions & " new subscription message(s)" & vbCrLf
        If nNumAdministrative > 0 Then sText &= nNumAdministrative & " new administrative message(s)" & vbCrLf
        If nNumEducation > 0 Then sText &= nNumEducation & " new education message(s)" & vbCrLf
        If nNumOffers > 0 Then sText &= nNumOffers & " new offer(s)" & vbCrLf
        lblMessages.Text = sText
        Me.Location = New System.Drawing.Point(nRight - Me.Width, nBottom - Me.Height)
        Me.Show()
    End Sub

    Private Sub lnkOpen_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkOpen.LinkClicked
        If Not String.IsNullOrEmpty(msURL) Then System.Diagnostics.Process.Start(msURL)
        Me.Close()
    End Sub

End Class
