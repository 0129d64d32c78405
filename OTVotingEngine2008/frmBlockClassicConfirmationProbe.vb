Imports System.Windows.Forms

''' <summary>Vote probe of the Confirm block.</summary>
Public Class frmBlockClassicConfirmationProbe
    Inherits System.Windows.Forms.Form

    ''' <summary>Creates the probe control and hands it back for filling.</summary>
    Public Sub New(ByRef oProbe As ctlBlockConfirmationProbe)
        oProbe = New ctlBlockConfirmationProbe
        Me.Text = AlbeTix.modLocalize.TL("Vote probe")
        oProbe.Dock = DockStyle.Fill
        Me.Controls.Add(oProbe)
        Me.ClientSize = New Drawing.Size(260, 240)
    End Sub

End Class
