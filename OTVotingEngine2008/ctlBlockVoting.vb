Imports System.Windows.Forms

''' <summary>Settings of a voting block: the vote method and the tolerance in bars.</summary>
Public Class ctlBlockVoting
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The list position is the enuVoteMethod value. SetValues and GetValues convert between them
    ''' by index.
    ''' </summary>
    Friend WithEvents cboMethod As New ComboBox
    Friend WithEvents numTolerance As New NumericUpDown
    ''' <summary>
    ''' OK and Cancel do not close anything themselves. They set the DialogResult of the form that
    ''' hosts this control.
    ''' </summary>
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    Public Sub New()
        Dim lblMethod As New Label With {.Text = AlbeTix.modLocalize.TL("Vote method"), .Location = New Drawing.Point(8, 11), .AutoSize = True}
        Dim lblTolerance As New Label With {.Text = AlbeTix.modLocalize.TL("Tolerance (bars)"), .Location = New Drawing.Point(8, 41), .AutoSize = True}
        cboMethod.DropDownStyle = ComboBoxStyle.DropDownList
        cboMethod.Items.AddRange(New Object() {AlbeTix.modLocalize.TL("Majority"), AlbeTix.modLocalize.TL("Any"), AlbeTix.modLocalize.TL("All"), AlbeTix.modLocalize.TL("Best rank")})
        cboMethod.SetBounds(120, 8, 140, 21)
        numTolerance.SetBounds(120, 38, 60, 21)
        numTolerance.Maximum = 1000
        cmdOK.Text = AlbeTix.modLocalize.TL("OK") : cmdOK.SetBounds(104, 72, 75, 23)
        cmdCancel.Text = AlbeTix.modLocalize.TL("Cancel") : cmdCancel.SetBounds(185, 72, 75, 23)
        Me.Controls.AddRange(New Control() {lblMethod, cboMethod, lblTolerance, numTolerance, cmdOK, cmdCancel})
        Me.Size = New Drawing.Size(270, 104)
    End Sub

    Friend Sub SetValues(ByVal nMethod As CBlockVoting.enuVoteMethod, ByVal nTolerance As Integer, ByVal bShowMethod As Boolean, ByVal bShowTolerance As Boolean, ByVal bShowButtons As Boolean)
        ' Any value outside -1 to 3 makes SelectedIndex throw ArgumentOutOfRangeException.
        cboMethod.SelectedIndex = CInt(nMethod)
        ' Negative tolerances become 0. Values above the 1000 maximum are rejected by
        ' NumericUpDown.
        numTolerance.Value = Math.Max(0, nTolerance)
        ' The show flags only enable or disable these controls; they stay visible either way.
        cboMethod.Enabled = bShowMethod
        numTolerance.Enabled = bShowTolerance
        ' Only the buttons are actually hidden, for hosts that provide their own OK and Cancel.
        cmdOK.Visible = bShowButtons
        cmdCancel.Visible = bShowButtons
    End Sub

    Friend Sub GetValues(ByRef nMethod As CBlockVoting.enuVoteMethod, ByRef nTolerance As Integer)
        ' An index of -1 (nothing selected) is read as method 0.
        nMethod = CType(Math.Max(0, cboMethod.SelectedIndex), CBlockVoting.enuVoteMethod)
        nTolerance = CInt(numTolerance.Value)
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim oForm As Form = Me.FindForm()
        ' FindForm returns Nothing when the control is not on a form, and then the click does
        ' nothing. Setting DialogResult on a modal form closes it.
        If oForm IsNot Nothing Then oForm.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Dim oForm As Form = Me.FindForm()
        If oForm IsNot Nothing Then oForm.DialogResult = DialogResult.Cancel
    End Sub

End Class
