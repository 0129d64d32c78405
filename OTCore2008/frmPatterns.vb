Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modLocalize
Imports OTToolbars2008.modMain

''' <summary>
''' Edit > Patterns: whether the analysis looks for patterns, which of the engine's patterns it looks for, and the power
''' the charts and the focus list show them at. OK keeps them (CToolbarExecute.SavePatternSettings, PatternsSetPower).
''' </summary>
Friend Class frmPatterns
    Inherits System.Windows.Forms.Form

    Friend WithEvents chkEnabled As New System.Windows.Forms.CheckBox
    Friend WithEvents lstPatterns As New System.Windows.Forms.CheckedListBox
    Friend WithEvents cboPower As New System.Windows.Forms.ComboBox
    Friend WithEvents cmdOK As New System.Windows.Forms.Button
    Friend WithEvents cmdCancel As New System.Windows.Forms.Button

    Public Sub New()
        Dim lblPower As New System.Windows.Forms.Label
        Text = TL("Patterns")
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        ClientSize = New System.Drawing.Size(300, 230)
        chkEnabled.SetBounds(12, 12, 276, 20)
        chkEnabled.Text = TL("Find patterns")
        lstPatterns.SetBounds(12, 40, 276, 100)
        lstPatterns.CheckOnClick = True
        lblPower.SetBounds(12, 152, 100, 20)
        lblPower.Text = TL("Power:")
        cboPower.SetBounds(120, 150, 168, 21)
        cboPower.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        ' The item index is the power: "Off" is 0 and "1" to "5" are 1 to 5. cmdOK casts the index
        ' to enuPatternPower, and the constructor clamps the stored power into 0..5.
        cboPower.Items.AddRange(New Object() {TL("Off"), "1", "2", "3", "4", "5"})
        cmdOK.SetBounds(132, 192, 75, 25)
        cmdOK.Text = TL("OK")
        cmdCancel.SetBounds(213, 192, 75, 25)
        cmdCancel.Text = TL("Cancel")
        cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        Controls.AddRange(New System.Windows.Forms.Control() {chkEnabled, lstPatterns, lblPower, cboPower, cmdOK, cmdCancel})

        ' The form reads the current pattern state in its constructor, so each new instance shows
        ' the settings as they are at that moment.
        chkEnabled.Checked = goPatternMgr.PatternsEnabled
        ' There is one item per name in CToolbarExecute.PatternNames. The item text is the very
        ' name that cmdOK_Click writes back to.
        For Each sName As String In CToolbarExecute.PatternNames
            lstPatterns.Items.Add(sName, goPatternMgr.PatternEnabled(sName))
        Next sName
        ' When there are no toolbars, the power shows as Off.
        cboPower.SelectedIndex = If(goToolBars Is Nothing, 0, Math.Max(0, Math.Min(5, CInt(goToolBars.TB.PatternPower))))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' All the flags are set before SavePatternSettings runs, so the saved settings include
        ' this dialog's choices. Cancel writes nothing.
        goPatternMgr.PatternsEnabled = chkEnabled.Checked
        For nIndex As Integer = 0 To lstPatterns.Items.Count - 1
            goPatternMgr.PatternEnabled(CStr(lstPatterns.Items(nIndex))) = lstPatterns.GetItemChecked(nIndex)
        Next nIndex
        CToolbarExecute.SavePatternSettings()
        goToolbarExecute.PatternsSetPower(CType(cboPower.SelectedIndex, enuPatternPower))
        ' Setting DialogResult closes the dialog when it is shown modally.
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
