Option Strict Off
Option Explicit On

''' <summary>
''' The settings of a line drawn on the chart (CDrawTrendline and the figures drawn like it): its
''' colour, line style and width, the trendline properties that enuTrendlineProp names.
''' </summary>
Public Class frmTrendlineSettings
    Inherits System.Windows.Forms.Form

    Private WithEvents cmdColor As New System.Windows.Forms.Button
    Private cmbStyle As New System.Windows.Forms.ComboBox
    Private numWidth As New System.Windows.Forms.NumericUpDown
    Private cmdOK As New System.Windows.Forms.Button
    Private cmdCancel As New System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        Call InitializeComponent()
    End Sub

    ''' <summary>The dialog's controls: colour, style, width, OK and Cancel.</summary>
    Private Sub InitializeComponent()
        Dim asLabels() As String = {TL("Color"), TL("Style"), TL("Width")}
        Dim aoControls() As System.Windows.Forms.Control = {cmdColor, cmbStyle, numWidth}
        Dim nTop As Integer = 8
        Me.Text = TL("Trendline Properties")
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ClientSize = New System.Drawing.Size(260, 130)
        cmbStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        cmbStyle.Items.AddRange(New Object() {TL("Solid"), TL("Dash"), TL("Dot"), TL("Dash Dot"), TL("Dash Dot Dot")})
        numWidth.Minimum = 1
        numWidth.Maximum = 10
        For nIndex As Integer = 0 To aoControls.Length - 1
            Dim lblCaption As New System.Windows.Forms.Label
            lblCaption.Text = asLabels(nIndex)
            lblCaption.SetBounds(8, nTop + 3, 60, 20)
            aoControls(nIndex).SetBounds(70, nTop, 180, 22)
            Me.Controls.Add(lblCaption)
            Me.Controls.Add(aoControls(nIndex))
            nTop = aoControls(nIndex).Bottom + 6
        Next nIndex
        cmdOK.Text = TL("OK")
        cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        cmdOK.SetBounds(90, nTop + 6, 75, 24)
        cmdCancel.Text = TL("Cancel")
        cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        cmdCancel.SetBounds(175, nTop + 6, 75, 24)
        Me.Controls.Add(cmdOK)
        Me.Controls.Add(cmdCancel)
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
    End Sub

    Private Sub cmdColor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdColor.Click
        Using dlgColor As New System.Windows.Forms.ColorDialog
            dlgColor.Color = cmdColor.BackColor
            If dlgColor.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then cmdColor.BackColor = dlgColor.Color
        End Using
    End Sub

    ''' <summary>Shows the line's colour (ARGB, as the chart draws it), style and width; OK gives back the chosen ones (True).</summary>
    Public Function ShowMe(ByRef nColor As Integer, ByRef nLineStyle As enuLineStyle, ByRef nLineWidth As Short) As Boolean
        cmdColor.BackColor = System.Drawing.Color.FromArgb(nColor Or &HFF000000)
        cmbStyle.SelectedIndex = Math.Max(0, Math.Min(CInt(nLineStyle), cmbStyle.Items.Count - 1))
        numWidth.Value = Math.Max(numWidth.Minimum, Math.Min(numWidth.Maximum, nLineWidth))
        If ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
        nColor = cmdColor.BackColor.ToArgb()
        nLineStyle = CType(cmbStyle.SelectedIndex, enuLineStyle)
        nLineWidth = CShort(numWidth.Value)
        Return True
    End Function

End Class
