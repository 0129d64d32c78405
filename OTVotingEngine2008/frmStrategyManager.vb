Imports System.Windows.Forms

''' <summary>Settings of the strategy manager: ranking and voting of the strategies, and the exit options.</summary>
Public Class frmStrategyManager
    Inherits System.Windows.Forms.Form

    Friend ctlBlockSystemRanking1 As New ctlBlockSystemRanking
    Friend ctlBlockVoting1 As New ctlBlockVoting
    Friend chkExitOnReversingSignals As New CheckBox
    Friend chkUseReinforcingSignals As New CheckBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    ''' <summary>
    ''' Lays out every control in code at fixed pixel positions, stacked downward at y 8, 84, 190,
    ''' 214 and 244 inside a 290 by 276 client area. The Cancel button ends at x 268, leaving a 22
    ''' px right margin.
    ''' </summary>
    Public Sub New()
        Me.Text = AlbeTix.modLocalize.TL("Strategy Manager")
        ctlBlockSystemRanking1.Location = New Drawing.Point(8, 8)
        ctlBlockVoting1.Location = New Drawing.Point(8, 84)
        chkExitOnReversingSignals.Text = AlbeTix.modLocalize.TL("Exit on reversing signals")
        chkExitOnReversingSignals.SetBounds(8, 190, 250, 20)
        chkUseReinforcingSignals.Text = AlbeTix.modLocalize.TL("Use reinforcing signals")
        chkUseReinforcingSignals.SetBounds(8, 214, 250, 20)
        ' A button's DialogResult closes the form when it is shown with ShowDialog and becomes the
        ' return value. AcceptButton and CancelButton tie Enter and Esc to the two buttons.
        cmdOK.Text = AlbeTix.modLocalize.TL("OK") : cmdOK.SetBounds(112, 244, 75, 23) : cmdOK.DialogResult = DialogResult.OK
        cmdCancel.Text = AlbeTix.modLocalize.TL("Cancel") : cmdCancel.SetBounds(193, 244, 75, 23) : cmdCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New Control() {ctlBlockSystemRanking1, ctlBlockVoting1, chkExitOnReversingSignals, chkUseReinforcingSignals, cmdOK, cmdCancel})
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ClientSize = New Drawing.Size(290, 276)
    End Sub

    ''' <summary>
    ''' Call before showing the form, so the check boxes start from the caller's settings.
    ''' </summary>
    Friend Sub SetValues(ByVal bExitOnReversingSignals As Boolean, ByVal bUseReinforcingSignals As Boolean)
        chkExitOnReversingSignals.Checked = bExitOnReversingSignals
        chkUseReinforcingSignals.Checked = bUseReinforcingSignals
    End Sub

    ''' <summary>
    ''' Copies the current check states whatever the dialog result, so reading them only after OK
    ''' keeps a cancel from applying edits.
    ''' </summary>
    Friend Sub GetValues(ByRef bExitOnReversingSignals As Boolean, ByRef bUseReinforcingSignals As Boolean)
        bExitOnReversingSignals = chkExitOnReversingSignals.Checked
        bUseReinforcingSignals = chkUseReinforcingSignals.Checked
    End Sub

End Class
