Imports System.Windows.Forms

''' <summary>Vote probe of the ARM2R2 voting block: the voting probe above the ARM2R2 probe.</summary>
Public Class frmBlockClassicARM2R2Probe
    Inherits System.Windows.Forms.Form

    ''' <summary>Creates both probe controls and hands them back for filling.</summary>
    Public Sub New(ByRef oVoteProbe As ctlBlockVotingProbe, ByRef oARM2Probe As ctlBlockARM2R2Probe)
        oVoteProbe = New ctlBlockVotingProbe
        oARM2Probe = New ctlBlockARM2R2Probe
        Me.Text = AlbeTix.modLocalize.TL("Vote probe")
        oVoteProbe.Dock = DockStyle.Top
        oARM2Probe.Dock = DockStyle.Fill
        Me.Controls.Add(oARM2Probe)
        Me.Controls.Add(oVoteProbe)
        Me.ClientSize = New Drawing.Size(260, 400)
    End Sub

End Class
