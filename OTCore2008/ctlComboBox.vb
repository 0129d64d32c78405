Option Strict Off
Option Explicit On

''' <summary>A combo box that reports the Enter key (EnterEntered): frmProfileCopy's profile list.</summary>
Public Class ctlComboBox
    Inherits System.Windows.Forms.ComboBox

    Public Event EnterEntered(ByVal sender As Object, ByVal e As System.EventArgs)

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = System.Windows.Forms.Keys.Enter Then
            RaiseEvent EnterEntered(Me, System.EventArgs.Empty)
        End If
    End Sub

End Class
