Imports System.Windows.Forms

''' <summary>Settings of the Confirm block: its systems and its confirmation part.</summary>
Public Class frmBlockClassicConfirmation
    Inherits System.Windows.Forms.Form

    Friend ctlBlockSystemTesting1 As New ctlBlockSystemTesting
    Friend ctlBlockConfirmation1 As New ctlBlockConfirmation
    Friend cmdOK As New Button
    Friend cmdCancel As New Button

    Public Sub New()
        Me.Text = AlbeTix.modLocalize.TL("Confirmation")
        ' The systems control at y 8 is 260 pixels tall and ends at y 268. The confirmation
        ' control at y 276 is 36 tall and ends at y 312, and the buttons start at y 320.
        ctlBlockSystemTesting1.Location = New Drawing.Point(8, 8)
        ctlBlockConfirmation1.Location = New Drawing.Point(8, 276)
        ' With DialogResult set on the buttons, a click closes the modal dialog, and ShowDialog
        ' returns OK or Cancel.
        cmdOK.Text = AlbeTix.modLocalize.TL("OK") : cmdOK.SetBounds(212, 320, 75, 23) : cmdOK.DialogResult = DialogResult.OK
        cmdCancel.Text = AlbeTix.modLocalize.TL("Cancel") : cmdCancel.SetBounds(293, 320, 75, 23) : cmdCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New Control() {ctlBlockSystemTesting1, ctlBlockConfirmation1, cmdOK, cmdCancel})
        ' Enter presses OK and Escape presses Cancel.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        Me.ClientSize = New Drawing.Size(380, 352)
    End Sub

End Class
