Option Explicit On

Imports AlbeTix

''' <summary>Shows a virtual stop's current levels (CTradePlanManager.ShowStopDetails). Built in code.</summary>
Friend Class frmVirtualStopDetails
    Inherits System.Windows.Forms.Form

    Private lblDetails As New Label
    Private cmdClose As New Button

    Public Sub New()
        Me.Text = TL("Virtual Stop Details")
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(260, 110)
        lblDetails.SetBounds(8, 8, 244, 64)
        cmdClose.Text = TL("&Close")
        cmdClose.SetBounds(177, 78, 75, 24)
        ' Clicking Close closes the form, and CancelButton makes the Escape key do the same.
        AddHandler cmdClose.Click, Sub() Me.Close()
        Me.Controls.AddRange(New Control() {lblDetails, cmdClose})
        Me.CancelButton = cmdClose
    End Sub

    Friend Sub ShowStopDetails(ByVal sStopName As String, ByVal dCurrentStop As Double, ByVal dNextStop As Double, ByVal fThreshold As Single)
        ' "0.00##" shows two to four decimals. For example, 12.5 shows as "12.50" and 12.34567
        ' shows as "12.3457".
        lblDetails.Text = TL("Stop") & ": " & sStopName & vbCrLf & _
                          TL("Current level") & ": " & Format(dCurrentStop, "0.00##") & vbCrLf & _
                          TL("Next level") & ": " & Format(dNextStop, "0.00##") & vbCrLf & _
                          TL("Threshold") & ": " & Format(fThreshold, "0.00##")
        Me.Show()
        ' Brings the window forward when it is already open behind others.
        Me.BringToFront()
    End Sub

End Class
