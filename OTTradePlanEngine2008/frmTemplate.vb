Option Explicit On

Imports AlbeTix

''' <summary>Asks the name of a new trade plan template (Save As). Built in code.</summary>
Friend Class frmTemplate
    Inherits System.Windows.Forms.Form

    Private txtName As New TextBox
    Private WithEvents cmdOK As New Button
    Private cmdCancel As New Button

    Public Sub New()
        Me.Text = TL("Save Template As")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(300, 90)
        Dim oLabel As New Label
        oLabel.Text = TL("Template name:")
        oLabel.SetBounds(8, 10, 280, 16)
        txtName.SetBounds(8, 28, 284, 20)
        cmdOK.Text = TL("&OK")
        ' OK has no DialogResult of its own; cmdOK_Click sets it only after the name passes both
        ' checks, so a rejected name keeps the dialog open.
        cmdOK.SetBounds(136, 58, 75, 24)
        cmdCancel.Text = TL("&Cancel")
        cmdCancel.SetBounds(217, 58, 75, 24)
        ' Cancel, or Escape through CancelButton, ends the dialog with Cancel and no checks.
        cmdCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New Control() {oLabel, txtName, cmdOK, cmdCancel})
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
    End Sub

    Friend Sub GetValues(ByRef sName As String)
        ' Trims the name the same way cmdOK_Click does, so the caller gets the name that was
        ' checked.
        sName = Trim(txtName.Text)
    End Sub

    ''' <summary>The name becomes a file name (TradePlans\name.ott): it must be given, hold no path characters and be no template's yet.</summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim sName As String = Trim(txtName.Text)
        ' An empty or blank name fails. So does a name with any character that is not allowed in a
        ' file name, for example "a/b" or "x:y".
        If sName = "" OrElse sName.IndexOfAny(IO.Path.GetInvalidFileNameChars) >= 0 Then
            MessageBox.Show(Me, TL("Enter a valid template name."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The full file name is TemplatePath, then the name, then TemplateExtension. An existing
        ' file with that name blocks the dialog rather than being overwritten.
        If IO.File.Exists(CTradePlanUtils.TemplatePath & sName & CTradePlanUtils.TemplateExtension) Then
            MessageBox.Show(Me, TL("The template '%1' already exists!", sName), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
