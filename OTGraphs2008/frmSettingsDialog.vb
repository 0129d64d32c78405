Option Strict Off
Option Explicit On

''' <summary>
''' A small settings dialog built in code (frmTrendlineSettings, OTCore2008 frmColorChartRule): a caption and a control on
''' each row, OK and Cancel below them at the right; cmdColor, as a row's control, picks a colour.
''' </summary>
Public Class frmSettingsDialog
    Inherits System.Windows.Forms.Form

    Protected WithEvents cmdColor As New System.Windows.Forms.Button
    Private cmdOK As New System.Windows.Forms.Button
    Private cmdCancel As New System.Windows.Forms.Button

    ''' <summary>
    ''' The rows of asLabels and aoControls across the dialog's width (a multiline text box keeps its height), then OK
    ''' and Cancel; the caption column is nLabelWidth wide.
    ''' </summary>
    Protected Sub LayoutRows(ByVal nLabelWidth As Integer, ByVal asLabels() As String, ByVal aoControls() As System.Windows.Forms.Control)
        Dim nWidth As Integer = Me.ClientSize.Width
        Dim nTop As Integer = 8
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        For nIndex As Integer = 0 To aoControls.Length - 1
            Dim lblCaption As New System.Windows.Forms.Label
            Dim oText As System.Windows.Forms.TextBox = TryCast(aoControls(nIndex), System.Windows.Forms.TextBox)
            lblCaption.Text = asLabels(nIndex)
            lblCaption.SetBounds(8, nTop + 3, nLabelWidth, 20)
            aoControls(nIndex).SetBounds(nLabelWidth + 10, nTop, nWidth - nLabelWidth - 20, If(oText IsNot Nothing AndAlso oText.Multiline, oText.Height, 22))
            Me.Controls.Add(lblCaption)
            Me.Controls.Add(aoControls(nIndex))
            nTop = aoControls(nIndex).Bottom + 6
        Next nIndex
        cmdOK.Text = TL("OK")
        cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        cmdOK.SetBounds(nWidth - 170, nTop + 6, 75, 24)
        cmdCancel.Text = TL("Cancel")
        cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        cmdCancel.SetBounds(nWidth - 85, nTop + 6, 75, 24)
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

End Class
