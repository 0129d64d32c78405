Option Strict Off
Option Explicit On

''' <summary>A drop-down list of the data periods (periodicity and compression) to choose from.</summary>
Public Class ctlCmbPC
    Inherits AlbeTix.ctlBase

    Public WithEvents cmbPC As New ComboBox

    Public Sub New()
        MyBase.New()
        cmbPC.DropDownStyle = ComboBoxStyle.DropDownList
        cmbPC.Dock = DockStyle.Fill
        Me.Controls.Add(cmbPC)
    End Sub

End Class
