Option Strict Off
Option Explicit On

''' <summary>
''' The settings of a line drawn on the chart (CDrawTrendline and the figures drawn like it): its
''' colour, line style and width, the trendline properties that enuTrendlineProp names.
''' </summary>
Public Class frmTrendlineSettings
    Inherits frmSettingsDialog

    Private cmbStyle As New System.Windows.Forms.ComboBox
    Private numWidth As New System.Windows.Forms.NumericUpDown

    Public Sub New()
        MyBase.New()
        Call InitializeComponent()
    End Sub

    ''' <summary>The dialog's controls: colour, style, width, OK and Cancel.</summary>
    Private Sub InitializeComponent()
        Me.Text = TL("Trendline Properties")
        Me.ClientSize = New System.Drawing.Size(260, 130)
        cmbStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        cmbStyle.Items.AddRange(New Object() {TL("Solid"), TL("Dash"), TL("Dot"), TL("Dash Dot"), TL("Dash Dot Dot")})
        numWidth.Minimum = 1
        numWidth.Maximum = 10
        LayoutRows(60, New String() {TL("Color"), TL("Style"), TL("Width")}, New System.Windows.Forms.Control() {cmdColor, cmbStyle, numWidth})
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
