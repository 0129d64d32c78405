Imports System.Windows.Forms

''' <summary>
''' Edits a fundamental criteria rule: a formula (SQL on the Symbols fields) or a range on one
''' field. OK writes the edit into the rule and raises UpdateCriteriaRule (unless
''' SuspendUpdateEvent); "Save to Library" raises SaveToLibraryClick.
''' </summary>
Public Class frmFundamentalRuleEditor
    Inherits Form

    ''' <summary>
    ''' Raised by OK only after ApplyToRule has succeeded, and not at all while SuspendUpdateEvent
    ''' is True.
    ''' </summary>
    Public Event UpdateCriteriaRule(ByRef oCriteriaRule As CCriteriaRule)
    ''' <summary>
    ''' Raised after the same write into the rule, whatever SuspendUpdateEvent is set to, and the
    ''' dialog stays open.
    ''' </summary>
    Public Event SaveToLibraryClick(ByRef oCriteriaRule As CCriteriaRule)

    Private moCriteriaRule As CCriteriaRule
    ''' <summary>
    ''' When True, OK still writes into the rule and closes with DialogResult.OK but raises no
    ''' UpdateCriteriaRule, so the caller sees the change only in the rule and the dialog result.
    ''' </summary>
    Private mbSuspendUpdateEvent As Boolean
    Private mbReadOnly As Boolean
    Private WithEvents txtField As New TextBox
    Private WithEvents txtLower As New TextBox
    Private WithEvents txtUpper As New TextBox
    Private WithEvents txtFormula As New TextBox
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdCancel As New Button
    Private WithEvents cmdSaveToLibrary As New Button

    Public Sub New()
        Me.Text = "Fundamental Rule"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(420, 200)
        Dim lblField As New Label With {.Text = "Field", .Left = 10, .Top = 12, .Width = 90}
        Dim lblLower As New Label With {.Text = "From", .Left = 10, .Top = 42, .Width = 90}
        Dim lblUpper As New Label With {.Text = "To", .Left = 10, .Top = 72, .Width = 90}
        Dim lblFormula As New Label With {.Text = "Formula", .Left = 10, .Top = 102, .Width = 90}
        txtField.SetBounds(105, 10, 300, 22)
        txtLower.SetBounds(105, 40, 120, 22)
        txtUpper.SetBounds(105, 70, 120, 22)
        txtFormula.SetBounds(105, 100, 300, 22)
        cmdSaveToLibrary.SetBounds(10, 160, 120, 28) : cmdSaveToLibrary.Text = "Save to Library"
        cmdOK.SetBounds(250, 160, 75, 28) : cmdOK.Text = "OK"
        cmdCancel.SetBounds(330, 160, 75, 28) : cmdCancel.Text = "Cancel"
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        Me.Controls.AddRange(New Control() {lblField, lblLower, lblUpper, lblFormula, txtField, txtLower, txtUpper, txtFormula, cmdSaveToLibrary, cmdOK, cmdCancel})
    End Sub

    Public Property SuspendUpdateEvent() As Boolean
        Get
            Return mbSuspendUpdateEvent
        End Get
        Set(ByVal Value As Boolean)
            mbSuspendUpdateEvent = Value
        End Set
    End Property

    ''' <summary>
    ''' Fills the boxes from the rule. The formula box is filled only for a formula rule, and each
    ''' bound only when the rule type includes it, so a lower-only rule shows an empty To box.
    ''' Read-only mode disables only OK.
    ''' </summary>
    Public Sub Initialize(ByVal oCriteriaRule As CCriteriaRule, ByVal bReadOnly As Boolean)
        moCriteriaRule = oCriteriaRule
        mbReadOnly = bReadOnly
        txtField.Text = oCriteriaRule.FieldShortName
        ' IIf evaluates both of its branches, so RuleText, LowerValue and UpperValue are read
        ' whatever the rule type is.
        txtFormula.Text = CStr(IIf(oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalFormula, oCriteriaRule.RuleText, ""))
        txtLower.Text = CStr(IIf(oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeLowerOnly OrElse oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeBoth, oCriteriaRule.LowerValue.ToString, ""))
        txtUpper.Text = CStr(IIf(oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeUpperOnly OrElse oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeBoth, oCriteriaRule.UpperValue.ToString, ""))
        cmdOK.Enabled = Not bReadOnly
    End Sub

    ''' <summary>
    ''' Writes the dialog into the rule: a formula when one is given, else a range on the field
    ''' with the bounds that are filled in.
    ''' </summary>
    Private Function ApplyToRule() As Boolean
        Dim decLower, decUpper As Decimal
        ' A failed TryParse leaves 0, so an empty bound is still passed on as 0 and only the rule
        ' type says which bounds count. For example, From "5" with To empty gives
        ' enuFundamentalRangeLowerOnly with 5 and 0.
        Dim bLower As Boolean = Decimal.TryParse(txtLower.Text, decLower)
        Dim bUpper As Boolean = Decimal.TryParse(txtUpper.Text, decUpper)
        ' A non-blank formula takes priority: the field and range boxes are ignored, and the
        ' trimmed formula becomes both the rule text and its SQLText.
        If txtFormula.Text.Trim.Length > 0 Then
            goSymbolListManager.UpdateRule_Text(moCriteriaRule, enuCriteriaRuleType.enuFundamentalFormula, txtFormula.Text.Trim)
            moCriteriaRule.SQLText = txtFormula.Text.Trim
            Return True
        End If
        ' Without a formula, the field must be non-blank and at least one bound must parse.
        ' Otherwise the rule is left untouched and False is returned.
        If txtField.Text.Trim.Length = 0 OrElse Not (bLower OrElse bUpper) Then Return False
        Dim nType As enuCriteriaRuleType
        If bLower AndAlso bUpper Then
            nType = enuCriteriaRuleType.enuFundamentalRangeBoth
        ElseIf bLower Then
            nType = enuCriteriaRuleType.enuFundamentalRangeLowerOnly
        Else
            nType = enuCriteriaRuleType.enuFundamentalRangeUpperOnly
        End If
        ' The trimmed field text is passed for both of the two name arguments.
        goSymbolListManager.UpdateRule_Range(moCriteriaRule, nType, txtField.Text.Trim, txtField.Text.Trim, decLower, decUpper)
        Return True
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' On failure the dialog stays open behind the message, so the user can correct the
        ' entries.
        If Not ApplyToRule() Then
            NSMsgBox("Enter a formula, or a field with at least one bound.", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        If Not mbSuspendUpdateEvent Then RaiseEvent UpdateCriteriaRule(moCriteriaRule)
        ' Setting DialogResult before Close makes ShowDialog return OK to the caller.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdSaveToLibrary_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSaveToLibrary.Click
        ' When ApplyToRule fails, no message is shown and no event is raised. On success the rule
        ' has already been changed, so a later Cancel does not undo it.
        If ApplyToRule() Then RaiseEvent SaveToLibraryClick(moCriteriaRule)
    End Sub

End Class
