Option Strict Off
Option Explicit On

''' <summary>The build settings of the pilot scripts: debug, Option Strict, pretty format, and the references and imports added to the fixed ones.</summary>
Friend Class frmBuildSettings
    Inherits System.Windows.Forms.Form

    Friend WithEvents chkDebug As New CheckBox
    Friend WithEvents chkOptionStrict As New CheckBox
    Friend WithEvents chkPrettyFormat As New CheckBox
    Friend WithEvents txtDefaultReferences As New TextBox
    Friend WithEvents txtReferences As New TextBox
    Friend WithEvents txtDefaultImports As New TextBox
    Friend WithEvents txtImports As New TextBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    Public Sub New()
        MyBase.New()
        Text = "Build Settings"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 330)
        chkDebug.Text = "&Debug information" : chkDebug.SetBounds(12, 10, 200, 22)
        chkOptionStrict.Text = "Option &Strict" : chkOptionStrict.SetBounds(12, 34, 200, 22)
        chkPrettyFormat.Text = "&Pretty format (case)" : chkPrettyFormat.SetBounds(12, 58, 200, 22)
        ' Each label sits at nTop, its box 16 below it, and the next pair 48 lower. The four
        ' labels land at 86, 134, 182 and 230, so the last box ends at 268, above the buttons at
        ' 296.
        Dim nTop As Integer = 86
        ' The array of label/box pairs fixes the top-to-bottom order of the four rows.
        For Each oPair As KeyValuePair(Of String, TextBox) In New KeyValuePair(Of String, TextBox)() { _
                New KeyValuePair(Of String, TextBox)("Default references:", txtDefaultReferences), _
                New KeyValuePair(Of String, TextBox)("&References (comma separated):", txtReferences), _
                New KeyValuePair(Of String, TextBox)("Default imports:", txtDefaultImports), _
                New KeyValuePair(Of String, TextBox)("&Imports (comma separated):", txtImports)}
            Dim oLabel As New Label With {.Text = oPair.Key, .AutoSize = True}
            oLabel.Location = New Point(12, nTop)
            oPair.Value.SetBounds(12, nTop + 16, 496, 22)
            Controls.Add(oLabel)
            Controls.Add(oPair.Value)
            nTop += 48
        Next
        ' The default references and imports are only shown; GetValues never returns them, so only
        ' the two editable boxes can change the settings.
        txtDefaultReferences.ReadOnly = True
        txtDefaultImports.ReadOnly = True
        ' With DialogResult set, either button closes the modal dialog with that result.
        ' AcceptButton and CancelButton map Enter and Escape onto them.
        cmdOK.Text = "OK" : cmdOK.SetBounds(344, 296, 80, 26) : cmdOK.DialogResult = DialogResult.OK
        cmdCancel.Text = "Cancel" : cmdCancel.SetBounds(428, 296, 80, 26) : cmdCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {chkDebug, chkOptionStrict, chkPrettyFormat, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
    End Sub

    ''' <summary>
    ''' Fills all seven controls; call it before showing the dialog, since the constructor leaves
    ''' the boxes empty and the boxes unchecked.
    ''' </summary>
    Friend Sub Initialize(ByVal bDebug As Boolean, ByVal bOptionStrict As Boolean, ByVal bPrettyFormat As Boolean, ByVal sDefaultReferences As String, ByVal sReferences As String, ByVal sDefaultImports As String, ByVal sImports As String)
        chkDebug.Checked = bDebug
        chkOptionStrict.Checked = bOptionStrict
        chkPrettyFormat.Checked = bPrettyFormat
        txtDefaultReferences.Text = sDefaultReferences
        txtReferences.Text = sReferences
        txtDefaultImports.Text = sDefaultImports
        txtImports.Text = sImports
    End Sub

    ''' <summary>
    ''' Returns five of the seven values, the fixed defaults left out.
    ''' </summary>
    Friend Sub GetValues(ByRef bDebug As Boolean, ByRef bOptionStrict As Boolean, ByRef bPrettyFormat As Boolean, ByRef sReferences As String, ByRef sImports As String)
        bDebug = chkDebug.Checked
        bOptionStrict = chkOptionStrict.Checked
        bPrettyFormat = chkPrettyFormat.Checked
        ' Trim removes only the ends of the text; the comma-separated items inside are returned as
        ' typed, with their own spaces.
        sReferences = txtReferences.Text.Trim()
        sImports = txtImports.Text.Trim()
    End Sub

End Class
