Imports System.Windows.Forms

''' <summary>Settings dialog of the genetic-algorithm blocks (behind the ARM3 licence).</summary>
Public Class frmBlockGASignals
    Inherits System.Windows.Forms.Form

    Friend cmdOK As New Button
    Friend cmdCancel As New Button

    ''' <summary>
    ''' The form holds only OK and Cancel. When it is shown modally, ShowDialog returns whichever of
    ''' the two was clicked.
    ''' </summary>
    Public Sub New()
        Me.Text = AlbeTix.modLocalize.TL("GA Signals")
        ' Each button's DialogResult closes the modal form with that result, without needing a
        ' click handler.
        cmdOK.Text = AlbeTix.modLocalize.TL("OK") : cmdOK.SetBounds(112, 8, 75, 23) : cmdOK.DialogResult = DialogResult.OK
        cmdCancel.Text = AlbeTix.modLocalize.TL("Cancel") : cmdCancel.SetBounds(193, 8, 75, 23) : cmdCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New Control() {cmdOK, cmdCancel})
        Me.ClientSize = New Drawing.Size(280, 40)
    End Sub

End Class
