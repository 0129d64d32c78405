Option Strict Off
Option Explicit On

''' <summary>A dialog to pick a start and an end date.</summary>
Public Class frmDates
    Inherits Form

    Public Sub New()
        MyBase.New()
        Me.Text = "Dates"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
    End Sub

End Class
