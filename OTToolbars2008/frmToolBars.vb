Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' View > Toolbars: which toolbars show, where each sits (top, bottom, left, right pad or floating),
''' the button size and the mode bar. OK applies, saves the places and redraws.
''' </summary>
Friend Class frmToolBars
    Inherits AlbeTix.frmBase

    Private WithEvents clbToolbars As New System.Windows.Forms.CheckedListBox
    Private WithEvents cmbAlign As New System.Windows.Forms.ComboBox
    Private lblAlign As New System.Windows.Forms.Label
    Private optIconOnly As New System.Windows.Forms.RadioButton
    Private optIconText As New System.Windows.Forms.RadioButton
    Private chkModeBar As New System.Windows.Forms.CheckBox
    Private WithEvents cmdOK As New System.Windows.Forms.Button
    Private WithEvents cmdCancel As New System.Windows.Forms.Button

    Private moToolBars As CToolBars
    ''' <summary>
    ''' One position per toolbar, in the order of oToolBars.Forms. The dialog edits these, and they
    ''' are written back to the toolbars only on OK.
    ''' </summary>
    Private manAlign() As enuTB_Align

    Public Sub New()
        MyBase.New()
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ClientSize = New System.Drawing.Size(330, 260)
        Me.Name = "frmToolBars"
        clbToolbars.SetBounds(8, 8, 200, 180)
        clbToolbars.CheckOnClick = True
        lblAlign.SetBounds(216, 8, 106, 16)
        cmbAlign.SetBounds(216, 26, 106, 21)
        cmbAlign.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        ' The handlers use a combo index and an enuTB_Align value as the same number. That holds
        ' only while the values run in steps of 1 from TB_FLOATING at 0.
        For nAlign As enuTB_Align = enuTB_Align.TB_FLOATING To enuTB_Align.TB_ALIGN_RIGHT
            cmbAlign.Items.Add(AlignDescription(nAlign))
        Next
        optIconOnly.SetBounds(216, 60, 106, 20)
        optIconText.SetBounds(216, 82, 106, 20)
        chkModeBar.SetBounds(8, 196, 200, 20)
        cmdOK.SetBounds(166, 228, 75, 24)
        cmdCancel.SetBounds(247, 228, 75, 24)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {clbToolbars, lblAlign, cmbAlign, optIconOnly, optIconText, chkModeBar, cmdOK, cmdCancel})
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        ' The captions are set only in TranslateForm, so it runs once here after the controls
        ' exist.
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Toolbars")
        lblAlign.Text = TL("Position:")
        optIconOnly.Text = TL("Small buttons")
        optIconText.Text = TL("Buttons with text")
        chkModeBar.Text = TL("Mode bar")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    Friend Sub Initialize(ByVal oToolBars As CToolBars)
        moToolBars = oToolBars
        clbToolbars.Items.Clear()
        ' Item i of the list, manAlign(i) and Forms(i) all refer to the same toolbar, because both
        ' arrays are filled in list order.
        ReDim manAlign(oToolBars.Forms.Count - 1)
        For Each oForm As frmTBBase In oToolBars.Forms
            clbToolbars.Items.Add(oForm.TBName, oForm.moToolBar.Visible)
            manAlign(clbToolbars.Items.Count - 1) = oForm.moToolBar.Align
        Next
        ' Choosing the first item raises SelectedIndexChanged, which loads that toolbar's position
        ' into cmbAlign.
        If clbToolbars.Items.Count > 0 Then clbToolbars.SelectedIndex = 0
        optIconOnly.Checked = (oToolBars.ButtonSize = enuTB_Size.TB_ICON_ONLY)
        ' Any size other than TB_ICON_ONLY shows as buttons with text.
        optIconText.Checked = Not optIconOnly.Checked
        chkModeBar.Checked = oToolBars.ModeBarVis
    End Sub

    Private Sub clbToolbars_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles clbToolbars.SelectedIndexChanged
        If clbToolbars.SelectedIndex < 0 Then Exit Sub
        ' Setting cmbAlign raises its SelectedIndexChanged, which writes the same value back into
        ' manAlign.
        cmbAlign.SelectedIndex = CInt(manAlign(clbToolbars.SelectedIndex))
    End Sub

    Private Sub cmbAlign_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbAlign.SelectedIndexChanged
        If clbToolbars.SelectedIndex < 0 Or cmbAlign.SelectedIndex < 0 Then Exit Sub
        manAlign(clbToolbars.SelectedIndex) = CType(cmbAlign.SelectedIndex, enuTB_Align)
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim sNative As String = String.Empty
        Dim i As Integer
        Try
            ' This relies on Forms having the same count and order as when Initialize filled the
            ' list.
            For i = 0 To moToolBars.Forms.Count - 1
                moToolBars.Forms(i).moToolBar.Visible = clbToolbars.GetItemChecked(i)
                moToolBars.Forms(i).moToolBar.Align = manAlign(i)
            Next
            ' IIf returns Object; with Option Strict Off the result converts implicitly to
            ' enuTB_Size.
            moToolBars.ButtonSize = IIf(optIconOnly.Checked, enuTB_Size.TB_ICON_ONLY, enuTB_Size.TB_ICON_TEXT)
            moToolBars.SaveSettings()
            moToolBars.ModeBarVis = chkModeBar.Checked
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        ' The edits held in manAlign and the list are dropped; the toolbars were not changed.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
