Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports AlbeTix.modLocalize
Imports OTUtility2008.modMain

''' <summary>
''' File > New Profile: the new profile's name, type and mode, as CProfile reads them (the types and modes in the
''' order of enuProfileType and enuProfileMode).
''' </summary>
<ComClass(frmProfileNewClassID, frmProfileNewInterfaceID)> Public Class frmProfileNew
    Inherits AlbeTix.frmBase

    ''' <summary>
    ''' These strings become the combo items, and DisplayForm hands back the selected item's text,
    ''' so changing a spelling here changes what callers receive.
    ''' </summary>
    Public Shared ReadOnly PROFILE_TYPES() As String = {"Stocks", "Futures", "Funds"}
    Public Shared ReadOnly PROFILE_MODES() As String = {"EOD", "RT", "TEST"}

    Private ReadOnly txtName As New TextBox
    Private ReadOnly cmbType As New ComboBox
    Private ReadOnly cmbMode As New ComboBox

    Public Sub New()
        Dim oOK As New Button, oCancel As New Button
        Text = TL("New Profile")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New System.Drawing.Size(300, 130)
        ' Each row sits 28 pixels below the one before it. Row 2 therefore ends at y 86, which
        ' leaves room for the buttons placed at y 98.
        AddRow(0, TL("Name:"), txtName)
        AddRow(1, TL("Type:"), cmbType)
        AddRow(2, TL("Mode:"), cmbMode)
        txtName.MaxLength = MAX_PROFILE_LEN
        cmbType.DropDownStyle = ComboBoxStyle.DropDownList
        cmbType.Items.AddRange(PROFILE_TYPES)
        ' Selecting index 0 of a DropDownList means the Text of each combo is always one of the
        ' list entries and is never empty.
        cmbType.SelectedIndex = 0
        cmbMode.DropDownStyle = ComboBoxStyle.DropDownList
        cmbMode.Items.AddRange(PROFILE_MODES)
        cmbMode.SelectedIndex = 0
        oOK.Text = TL("&OK")
        ' Setting DialogResult on each button closes the modal dialog without a click handler.
        ' AcceptButton and CancelButton map Enter and Esc to these buttons.
        oOK.DialogResult = DialogResult.OK
        oOK.SetBounds(130, 98, 75, 24)
        oCancel.Text = TL("&Cancel")
        oCancel.DialogResult = DialogResult.Cancel
        oCancel.SetBounds(215, 98, 75, 24)
        Controls.AddRange(New Control() {oOK, oCancel})
        AcceptButton = oOK
        CancelButton = oCancel
    End Sub

    Private Sub AddRow(ByVal nRow As Integer, ByVal sLabel As String, ByVal oControl As Control)
        Dim oLabel As New Label
        oLabel.Text = sLabel
        ' The label is set 3 pixels lower than its control so their text lines up. For row 2, the
        ' label is at y 69 and the control at y 66.
        oLabel.SetBounds(10, 13 + nRow * 28, 60, 20)
        oControl.SetBounds(75, 10 + nRow * 28, 215, 20)
        Controls.AddRange(New Control() {oLabel, oControl})
    End Sub

    ''' <summary>Shows the dialog; True on OK, with the name, type and mode chosen.</summary>
    Public Function DisplayForm(ByRef sName As String, ByRef sType As String, ByRef sMode As String) As Boolean
        ' Any result other than OK, including the window's close box, returns False and leaves the
        ' ByRef arguments unchanged.
        If ShowDialog() <> DialogResult.OK Then Return False
        ' Trim strips the surrounding spaces, so an all-space name comes back as an empty string.
        sName = Trim(txtName.Text)
        sType = cmbType.Text
        sMode = cmbMode.Text
        Return True
    End Function

End Class
