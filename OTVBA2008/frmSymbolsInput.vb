Imports AlbeTix
''' <summary>Asks for the symbol a formula is tried on (OK keeps it in Symbol).</summary>
Public Class frmSymbolsInput
    Inherits Form

    Private WithEvents mtxtSymbol As TextBox
    Private WithEvents mcmdOK As Button
    Private WithEvents mcmdCancel As Button
    Private msSymbol As String

    Public Sub New(ByVal sSymbol As String)
        msSymbol = If(sSymbol, "")
        Me.Text = TL("Symbol")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(260, 80)
        mtxtSymbol = New TextBox With {.Location = New Point(10, 10), .Width = 240, .Text = msSymbol}
        mcmdOK = New Button With {.Text = TL("OK"), .Location = New Point(94, 45), .DialogResult = DialogResult.OK}
        mcmdCancel = New Button With {.Text = TL("Cancel"), .Location = New Point(175, 45), .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange(New Control() {mtxtSymbol, mcmdOK, mcmdCancel})
        Me.AcceptButton = mcmdOK
        Me.CancelButton = mcmdCancel
    End Sub

    Public Property Symbol() As String
        Get
            Return msSymbol
        End Get
        Set(ByVal Value As String)
            msSymbol = If(Value, "")
            mtxtSymbol.Text = msSymbol
        End Set
    End Property

    Private Sub mcmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mcmdOK.Click
        msSymbol = mtxtSymbol.Text.Trim().ToUpperInvariant()
    End Sub

End Class
