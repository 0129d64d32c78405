Imports System.Text.RegularExpressions
Imports AlbeTix

''' <summary>
''' Asks for a name to save under: a new one (checked against the validation pattern) or one of
''' the existing names (IsOverriding then tells the caller it replaces that one).
''' </summary>
Public Class frmSaveAs
    Inherits Form

    Private WithEvents mcboName As ComboBox
    Private WithEvents mcmdOK As Button
    Private WithEvents mcmdCancel As Button
    Private masNames() As String = {}
    Private msPattern As String = ""
    Private msPatternMessage As String = ""
    Private msSelectedName As String = ""

    Public Sub New()
        Me.Text = TL("Save As")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(300, 80)
        mcboName = New ComboBox With {.Location = New Point(10, 10), .Width = 280, .DropDownStyle = ComboBoxStyle.DropDown}
        mcmdOK = New Button With {.Text = TL("OK"), .Location = New Point(134, 45)}
        mcmdCancel = New Button With {.Text = TL("Cancel"), .Location = New Point(215, 45), .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange(New Control() {mcboName, mcmdOK, mcmdCancel})
        Me.AcceptButton = mcmdOK
        Me.CancelButton = mcmdCancel
    End Sub

    Public Sub Initialize(ByVal sDefaultName As String, ByVal asNames() As String)
        masNames = If(asNames, New String() {})
        mcboName.Items.Clear()
        mcboName.Items.AddRange(masNames)
        mcboName.Text = If(sDefaultName, "")
    End Sub

    ''' <summary>A new name must match sPattern; sMessage tells the user when it does not.</summary>
    Public Sub AddValidationSettings(ByVal sPattern As String, ByVal sMessage As String)
        msPattern = If(sPattern, "")
        msPatternMessage = If(sMessage, "")
    End Sub

    Public ReadOnly Property SelectedName() As String
        Get
            Return msSelectedName
        End Get
    End Property

    ''' <summary>True when the chosen name is one that exists already.</summary>
    Public ReadOnly Property IsOverriding() As Boolean
        Get
            For Each sName As String In masNames
                If String.Compare(sName, msSelectedName, True) = 0 Then Return True
            Next
            Return False
        End Get
    End Property

    Private Sub mcmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mcmdOK.Click
        Dim sName As String = mcboName.Text.Trim()
        If sName.Length = 0 OrElse (msPattern.Length > 0 AndAlso Not Regex.IsMatch(sName, msPattern)) Then
            MessageBox.Show(If(msPatternMessage.Length > 0, msPatternMessage, TL("Please enter a valid name.")), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        msSelectedName = sName
        Me.DialogResult = DialogResult.OK
    End Sub

End Class

''' <summary>
''' The criteria library: the named formulas with their descriptions; Insert hands the selected
''' one to the caller (InsertButtonClick).
''' </summary>
Public Class frmCriteriaLibrary
    Inherits Form

    Public Event InsertButtonClick(ByVal sender As Object, ByVal e As NamedFormulaEventArgs)

    Private WithEvents mlstFormulas As ListBox
    Private WithEvents mtxtText As TextBox
    Private WithEvents mcmdInsert As Button
    Private WithEvents mcmdClose As Button

    Public Sub New()
        Me.Text = TL("Criteria Library")
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(480, 320)
        mlstFormulas = New ListBox With {.Location = New Point(10, 10), .Size = New Size(180, 260), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom}
        mtxtText = New TextBox With {.Location = New Point(200, 10), .Size = New Size(270, 260), .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, _
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right}
        mcmdInsert = New Button With {.Text = TL("Insert"), .Location = New Point(314, 285), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        mcmdClose = New Button With {.Text = TL("Close"), .Location = New Point(395, 285), .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Me.Controls.AddRange(New Control() {mlstFormulas, mtxtText, mcmdInsert, mcmdClose})
        Me.CancelButton = mcmdClose
    End Sub

    ''' <summary>Lists the library; bEdit is kept for the caller's mode (the list is read-only here).</summary>
    Public Sub Initialize(ByVal bEdit As Boolean)
        Dim oMgr As CNamedFormulaMgr = CNamedFormulaMgr.GetInstance()
        oMgr.Initialize()
        mlstFormulas.Items.Clear()
        For Each sName As String In oMgr.GetAllNames()
            mlstFormulas.Items.Add(sName)
        Next
        mcmdInsert.Enabled = mlstFormulas.Items.Count > 0
    End Sub

    Private Function SelectedFormula() As CNamedFormula
        If mlstFormulas.SelectedItem Is Nothing Then Return Nothing
        Return CNamedFormulaMgr.GetInstance().GetNamedFormula(mlstFormulas.SelectedItem.ToString())
    End Function

    Private Sub mlstFormulas_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mlstFormulas.SelectedIndexChanged
        Dim oFormula As CNamedFormula = SelectedFormula()
        mtxtText.Text = If(oFormula Is Nothing, "", oFormula.Description & vbCrLf & vbCrLf & oFormula.FormulaText)
    End Sub

    Private Sub mcmdInsert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mcmdInsert.Click, mlstFormulas.DoubleClick
        Dim oFormula As CNamedFormula = SelectedFormula()
        If oFormula IsNot Nothing Then RaiseEvent InsertButtonClick(Me, New NamedFormulaEventArgs(oFormula))
    End Sub

End Class
