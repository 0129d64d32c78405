Imports System.Windows.Forms

''' <summary>Probe view: one line of text per finding on the probed bar.</summary>
Public Class ctlBlockConfirmationProbe
    Inherits AlbeTix.ctlBase

    Friend lstLines As New ListBox

    Public Sub New()
        lstLines.Dock = DockStyle.Fill
        Me.Controls.Add(lstLines)
        Me.Size = New Drawing.Size(250, 160)
    End Sub

End Class
