Imports System.Windows.Forms

''' <summary>Settings of the ARM2R2 voting block: its voting part and its ARM2R2 part.</summary>
Public Class frmBlockClassicARM2R2Voting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The voting control sits at y 8 and is 104 pixels tall, so it ends at y 112. The ARM2R2
    ''' control is placed below it at y 116.
    ''' </summary>
    Friend ctlBlockVoting1 As New ctlBlockVoting
    Friend ctlBlockARM2R21 As New ctlBlockARM2R2
    Friend cmdOK As New Button
    Friend cmdCancel As New Button

    Public Sub New()
        Me.Text = AlbeTix.modLocalize.TL("ARM2R2 Voting")
        ctlBlockVoting1.Location = New Drawing.Point(8, 8)
        ctlBlockARM2R21.Location = New Drawing.Point(8, 116)
        ' With DialogResult set on the buttons, a click closes the dialog when it is shown
        ' modally, and ShowDialog returns that result.
        cmdOK.Text = AlbeTix.modLocalize.TL("OK") : cmdOK.SetBounds(112, 160, 75, 23) : cmdOK.DialogResult = DialogResult.OK
        cmdCancel.Text = AlbeTix.modLocalize.TL("Cancel") : cmdCancel.SetBounds(193, 160, 75, 23) : cmdCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New Control() {ctlBlockVoting1, ctlBlockARM2R21, cmdOK, cmdCancel})
        ' Enter presses OK and Escape presses Cancel.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        Me.ClientSize = New Drawing.Size(290, 192)
    End Sub

End Class
