Imports System.Windows.Forms

''' <summary>Settings of the confirmation part of the Confirm block.</summary>
Public Class ctlBlockConfirmation
    Inherits AlbeTix.ctlBase

    Public Sub New()
        Me.Size = New Drawing.Size(360, 36)
    End Sub

End Class
