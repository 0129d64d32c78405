' Runs the criteria-rule part of the OmniScan control. It turns the rule buttons and menu items on
' or off from the selected list and the list-view selection, and handles add, delete and move
' clicks. It also takes back edits from the fundamental and technical formula editor forms and
' keeps the panels from shrinking below fixed minimum sizes. Edited rules go through
' CriteriaRuleUpdated, and selected indices in lvCriteriaRules are used directly as indices into
' SelectedList.CriteriaRules, so the two must stay in the same order. Each event handler catches
' only exceptions accepted by FilterNativeException and logs them with the native details gathered
' in sErrors.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports AlbeTix.modLocalize
Imports AlbeTix.modOTError
Imports OTUtility2008.modFormat
Imports OTUtility2008.modUtils
Imports OTUtility2008.frmDates
Imports AlbeTix.frmFileWizard
Imports OTIndicators2008.modLogicalSubDoubleFolder
Imports AlbeTix.frmStartLists
Imports OTVBA2008
Imports OTVBA2008.VBACollections
Imports AlbeTix
Imports AlbeTix.frmABILISTLite

Partial Public Class ctlOmniScans
    Inherits AlbeTix.ctlVB6UserControlBase

#Region " Windows Form Designer generated code "


#End Region


    ''' <summary>
    ''' Sets every rule button and its matching menu item from the current state. Call it again
    ''' after the selection or the list changes, because nothing here runs on its own.
    ''' </summary>
    Private Sub EnableCriteriaRuleButtons()
        ' All rule actions are off when there is no list, when the list is read-only, or when it
        ' has no start lists. This covers the empty case before any index into CriteriaRules is
        ' read.
        If SelectedList Is Nothing OrElse Not SelectedList.IsEditable OrElse SelectedList.StartLists.Count = 0 Then
            cmdAddFundRule.Enabled = False
            cmdAddTechRule.Enabled = False
            ctlLibrary.Enabled = False
            cmdEditRule.Enabled = False
            cmdDeleteRule.Enabled = False
            cmdMoveCriteriaUp.Enabled = False
            cmdMoveCriteriaDown.Enabled = False

            mnuAddCriteriaRule.Enabled = False
            mnuEditCriteriaRule.Enabled = False
            mnuDeleteCriteriaRule.Enabled = False
            mnuMoveCriteriaRuleUp.Enabled = False
            mnuMoveCriteriaRuleDown.Enabled = False
        Else
            cmdAddFundRule.Enabled = True
            cmdAddTechRule.Enabled = True
            ctlLibrary.Enabled = True

            mnuAddCriteriaRule.Enabled = True

            ' Editing needs exactly one selected row, and that rule must not be named. The row
            ' index reads SelectedList.CriteriaRules at the same position, so a list view out of
            ' step with the collection would check the wrong rule.
            cmdEditRule.Enabled = (lvCriteriaRules.SelectedIndices.Count = 1) AndAlso (Not SelectedList.CriteriaRules(lvCriteriaRules.SelectedIndices(0)).IsNamed)
            mnuEditCriteriaRule.Enabled = cmdEditRule.Enabled

            ' Deleting allows any non-zero number of selected rows, unlike editing.
            cmdDeleteRule.Enabled = lvCriteriaRules.SelectedIndices.Count > 0
            mnuDeleteCriteriaRule.Enabled = cmdDeleteRule.Enabled

            ' Each menu item copies its button's state, so the buttons are set first and the menus
            ' read them back.
            cmdMoveCriteriaUp.Enabled = EnableMoveUp()
            mnuMoveCriteriaRuleUp.Enabled = cmdMoveCriteriaUp.Enabled

            cmdMoveCriteriaDown.Enabled = EnableMoveDown()
            mnuMoveCriteriaRuleDown.Enabled = cmdMoveCriteriaDown.Enabled
        End If
    End Sub

    ''' <summary>
    ''' Returns True only if some selected row can still move up. With N rows selected, it checks
    ''' the top N rows. If all of them are selected, the selection is already a solid block at the
    ''' top. Example with 5 rows: selecting {0,1} gives False, and selecting {0,2} gives True
    ''' because row 1 is unselected.
    ''' </summary>
    Private Function EnableMoveUp() As Boolean

        ' An empty selection skips the loop and returns False.
        If lvCriteriaRules.SelectedIndices.Count > 0 Then
            For lCtr As Integer = 0 To lvCriteriaRules.SelectedIndices.Count - 1
                If Not lvCriteriaRules.Items(lCtr).Selected Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Mirror of EnableMoveUp for the bottom N rows. Example with 5 rows: selecting {3,4} checks
    ''' rows 4 and 3, both selected, so it returns False. Selecting {2,4} finds row 3 unselected and
    ''' returns True.
    ''' </summary>
    Private Function EnableMoveDown() As Boolean

        If lvCriteriaRules.SelectedIndices.Count > 0 Then
            For lCtr As Integer = 0 To lvCriteriaRules.SelectedIndices.Count - 1
                ' Counting lCtr from the end walks Items.Count-1, Items.Count-2 and so on, as many
                ' rows as are selected.
                If Not lvCriteriaRules.Items(lvCriteriaRules.Items.Count - lCtr - 1).Selected Then
                    Return True
                End If
            Next
        End If
        Return False

    End Function

    ''' <summary>
    ''' Handles the fundamental editor's save-to-library event by handing the rule, passed ByRef, to
    ''' CriteriaRuleUpdated.
    ''' </summary>
    Private Sub mfrmFundamentalEditor_SaveToLibraryClick(ByRef oCriteriaRule As CCriteriaRule) Handles mfrmFundamentalEditor.SaveToLibraryClick
        Dim sErrors As String = String.Empty


        Try

            ' Pass the current rule to the Library
            CriteriaRuleUpdated(oCriteriaRule)

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            ' If the filter rejects an exception, this handler does not catch it and it travels up
            ' to the caller. Caught ones are logged with the managed stack followed by the native
            ' text the filter put in sErrors.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the library submenu each time it opens, so it lists what GetLibraryMenuItems
    ''' returns at that moment.
    ''' </summary>
    Private Sub mnuLibrary_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLibrary.Popup
        Dim sErrors As String = String.Empty
        Try

            ' Clearing first stops items from earlier pop-ups from piling up as duplicates.
            mnuLibrary.MenuItems.Clear()
            mnuLibrary.MenuItems.AddRange(GetLibraryMenuItems())

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try
    End Sub

    ''' <summary>
    ''' Click handler for library menu items; it has no Handles clause. It finds the library rule
    ''' whose Name equals the clicked item's text and adds it to the selected list.
    ''' </summary>
    Private Sub CriteriaLibraryRuleAdded(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sErrors As String = String.Empty
        Try
            ' Throws InvalidCastException, which then goes through the exception filter, if the
            ' sender is not a MenuItem.
            Dim oLibraryItem As MenuItem = CType(sender, MenuItem)

            ' Matching is by exact name text. If several rules share a name, only the first is
            ' used because of Exit For. If none matches, nothing is added.
            For Each oCriteriaRule As CCriteriaRule In moCriteriaLibrary
                If oCriteriaRule.Name = oLibraryItem.Text Then
                    ' Add the blank criteria rule
                    ' Update the CriteriaRules with blank one
                    OnAddCriteriaRule(enuCriteriaRuleType.enuBlank)

                    ' A blank rule is added first so that CriteriaRuleUpdated has a slot to
                    ' receive the library rule.
                    CriteriaRuleUpdated(oCriteriaRule)
                    Exit For
                End If
            Next

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps pnlListDefinition at least 312 wide by taking the shortfall from pnlTreeViewControls.
    ''' </summary>
    Private Sub pnlListDefinition_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlListDefinition.Resize
        Dim sErrors As String = String.Empty

        Try

            ' Must run before the clamp below, because it uses the width before clamping. Example:
            ' a panel width of 300 shrinks the tree panel by 12; a width of 312 or more leaves it
            ' unchanged.
            pnlTreeViewControls.Width = CInt(IIf(pnlListDefinition.Width < 312, pnlTreeViewControls.Width - (312 - pnlListDefinition.Width), pnlTreeViewControls.Width))
            ' Setting the width again can raise Resize again. On that second pass the width is
            ' 312, so neither line changes anything.
            pnlListDefinition.Width = Math.Max(pnlListDefinition.Width, 312)

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' The first column fills the width left after 150 pixels are held back, and the other two
    ''' columns get 80 and 50. Example: a list width of 400 gives columns of 250, 80 and 50.
    ''' </summary>
    Private Sub lvCriteriaRules_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCriteriaRules.Resize
        Dim sErrors As String = String.Empty

        Try

            lvCriteriaRules.Columns(0).Width = lvCriteriaRules.Width - 150
            lvCriteriaRules.Columns(1).Width = 80
            lvCriteriaRules.Columns(2).Width = 50

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' Hides the move buttons when the group is short and keeps the group at least 150 high by
    ''' taking the shortfall from grpStartLists.
    ''' </summary>
    Private Sub grpCriteriaRules_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpCriteriaRules.Resize
        Dim sErrors As String = String.Empty

        Try

            ' Visibility uses the height before clamping. Because clamping only raises it to 150,
            ' which is still not above 200, the buttons stay hidden either way.
            cmdMoveCriteriaDown.Visible = grpCriteriaRules.Height > 200
            cmdMoveCriteriaUp.Visible = grpCriteriaRules.Height > 200

            ' Example: a height of 140 shrinks grpStartLists by 10 before the group is set back to
            ' 150. That shrink fires grpStartLists_Resize, which applies its own minimum of 100.
            grpStartLists.Height = CInt(IIf(grpCriteriaRules.Height < 150, grpStartLists.Height - (150 - grpCriteriaRules.Height), grpStartLists.Height))
            grpCriteriaRules.Height = Math.Max(150, grpCriteriaRules.Height)

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps grpStartLists at least 100 high. This also limits the shrinking done by
    ''' grpCriteriaRules_Resize.
    ''' </summary>
    Private Sub grpStartLists_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles grpStartLists.Resize
        Dim sErrors As String = String.Empty

        Try

            ' Setting the height again re-raises Resize, but the second pass finds at least 100
            ' and changes nothing.
            grpStartLists.Height = Math.Max(100, grpStartLists.Height)

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a technical-formula rule and opens the editor on it at once. The cleanup after the
    ''' editor returns removes the rule again if it is still blank.
    ''' </summary>
    Private Sub cmdAddTechRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddTechRule.Click
        Dim sErrors As String = String.Empty

        Try

            ' Handles a click that arrives with no list, even though EnableCriteriaRuleButtons
            ' normally disables this button then.
            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            Else
                ' Update the CriteriaRules with blank one
                OnAddCriteriaRule(enuCriteriaRuleType.enuTechnicalFormula)

                ' Launch the editor
                OnEditTechnicalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))

                'Must have added & edited the blank rule let's delete it from the listbox
                'incase the user cancelled out of the dialog as OnEditTechRule looks for a blank rule.
                If SelectedRule IsNot Nothing AndAlso SelectedRule.IsBlankRule = True Then
                    ' The rule is removed from the collection and from the list view together, so
                    ' that indices keep matching between them.
                    SelectedList.CriteriaRules.Remove(SelectedRule)
                    ' Assumes the blank rule is the selected row; the row at SelectedIndices(0) is
                    ' the one removed.
                    lvCriteriaRules.Items.RemoveAt(lvCriteriaRules.SelectedIndices(0))
                End If

            End If

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same add, edit, then discard-if-blank flow as cmdAddTechRule_Click, using the fundamental
    ''' range type and the fundamental editor.
    ''' </summary>
    Private Sub cmdAddFundRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddFundRule.Click
        Dim sErrors As String = String.Empty

        Try

            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            Else
                ' Update the CriteriaRules with blank one
                OnAddCriteriaRule(enuCriteriaRuleType.enuFundamentalRangeBoth)

                ' Launch the editor
                OnEditFundamentalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))

                'Must have added & edited the blank rule let's delete it from the listbox
                'incase the user cancelled out of the dialog as OnEditTechRule looks for a blank rule.
                If SelectedRule IsNot Nothing AndAlso SelectedRule.IsBlankRule = True Then
                    ' Removing from both the collection and the list view keeps their indices
                    ' matched.
                    SelectedList.CriteriaRules.Remove(SelectedRule)
                    lvCriteriaRules.Items.RemoveAt(lvCriteriaRules.SelectedIndices(0))
                End If

            End If

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only checks that a list exists; which rules to delete is left to OnDeleteCriteriaRule.
    ''' </summary>
    Private Sub cmdDeleteRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeleteRule.Click
        Dim sErrors As String = String.Empty

        Try

            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            Else
                ' Runs only when a list is selected, after the guard above.
                OnDeleteCriteriaRule()
            End If

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' The guard is only for a missing list. Whether a move is possible is checked in EnableMoveUp
    ''' when the buttons are set.
    ''' </summary>
    Private Sub cmdMoveCriteriaUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMoveCriteriaUp.Click
        Dim sErrors As String = String.Empty

        Try

            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            Else
                OnMoveCriteriaRuleUp()
            End If

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' Mirror of cmdMoveCriteriaUp_Click, delegating to OnMoveCriteriaRuleDown.
    ''' </summary>
    Private Sub cmdMoveCriteriaDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMoveCriteriaDown.Click
        Dim sErrors As String = String.Empty

        Try

            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            Else
                OnMoveCriteriaRuleDown()
            End If

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the fundamental editor's UpdateCriteriaRule event by passing the rule on, then
    ''' clearing the editor's SuspendUpdateEvent flag.
    ''' </summary>
    Private Sub FundamentalRuleUpdated(ByRef oCriteriaRule As CCriteriaRule) Handles mfrmFundamentalEditor.UpdateCriteriaRule
        Dim sErrors As String = String.Empty
        Try

            ' Pass the current rule to the Library
            CriteriaRuleUpdated(oCriteriaRule)
            ' Cleared only after CriteriaRuleUpdated returns normally. If it throws, execution
            ' goes to the catch and the flag is left as it was.
            mfrmFundamentalEditor.SuspendUpdateEvent = False

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the formula to the single selected rule and leaves the editor open. With zero or
    ''' several rows selected it does nothing.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_ApplyButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.ApplyButtonClick
        Dim sErrors As String = String.Empty
        Try

            ' Requires exactly one selected row, whereas OK accepts one or more and uses the
            ' first.
            If lvCriteriaRules.SelectedIndices.Count = 1 Then
                Dim oCriteriaRule As CCriteriaRule = SelectedList.CriteriaRules(lvCriteriaRules.SelectedIndices(0))

                ' A formula that is only whitespace counts as empty. The rule stays unchanged and
                ' the editor stays open.
                If e.FormulaText.Trim().Length = 0 Then
                    NSMsgBox(TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), MsgBoxStyle.Exclamation, AlbeTix.modLocalize.TL("OmniScan Criteria Rule Update"))
                    Exit Sub
                End If

                ' A blank placeholder created by cmdAddTechRule_Click becomes a technical formula
                ' here. Any other type is kept.
                If oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
                End If

                ' Both the display text and the SQL text get the raw formula. Unlike OK, Apply
                ' does not copy the description.
                oCriteriaRule.RuleText = e.FormulaText
                oCriteriaRule.SQLText = e.FormulaText
                oCriteriaRule.Symbol = e.Symbol
                CriteriaRuleUpdated(oCriteriaRule)
            End If

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the editor's formula into the first selected rule and decides from the result of
    ''' CriteriaRuleUpdated whether the editor closes.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_OKButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.OKButtonClick
        Dim sErrors As String = String.Empty
        ' Stays False when no row is selected, so in that case the editor simply closes.
        Dim bFailCompile As Boolean

        Try

            ' With more than one row selected, only the first selected rule gets the formula.
            If lvCriteriaRules.SelectedIndices.Count > 0 Then
                Dim oCriteriaRule As CCriteriaRule = SelectedList.CriteriaRules(lvCriteriaRules.SelectedIndices(0))

                ' Exits before any close call, so an empty formula keeps the editor open with its
                ' contents.
                If e.FormulaText.Trim().Length = 0 Then
                    NSMsgBox(TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), MsgBoxStyle.Question, AlbeTix.modLocalize.TL("OmniScan Criteria Rule Update"))
                    Exit Sub
                End If

                If oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
                End If

                oCriteriaRule.Description = e.Description
                oCriteriaRule.Symbol = e.Symbol
                oCriteriaRule.RuleText = e.FormulaText
                oCriteriaRule.SQLText = e.FormulaText

                ' A True result is taken as a failed compile and leads to the prompt below.
                bFailCompile = CriteriaRuleUpdated(oCriteriaRule)
            End If

            ' Yes keeps the editor open for changes, and No closes it with the failed rule already
            ' updated.
            If bFailCompile Then

                Dim lResult As MsgBoxResult = NSMsgBox("The current Criteria Rule failed to compile.  Would you like to make changes before closing the form?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "OmniScan Formula Builder")

                If lResult = MsgBoxResult.Yes Then
                    ' Setting DialogResult back to None keeps a modally shown form from closing
                    ' after the button event.
                    mfrmTechFormulaEditor.DialogResult = Windows.Forms.DialogResult.None
                Else
                    mfrmTechFormulaEditor.Close()
                End If
            Else
                mfrmTechFormulaEditor.Close()
            End If

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the editor without touching any rule. Blank rules are cleaned up by the add handlers
    ''' once the editor returns.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_CancelButtonClick(ByVal sender As Object, ByVal e As OTVBA2008.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.CancelButtonClick
        Dim sErrors As String = String.Empty

        Try

            mfrmTechFormulaEditor.Close()

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the editor's formula as a named library rule. It checks that the named formula
    ''' compiles, then either returns to the editor in save mode or hands the rule on and closes the
    ''' editor.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_SaveToLibraryClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.SaveToLibraryClick
        Dim sErrors As String = String.Empty
        Dim sErrors1 As String
        Dim sErrors2 As String
        Try
            ' The library and the named-formula manager are obtained through GetInstance, and both
            ' are used together below.
            Dim oCritLib As CCriteriaRuleLibrary = CCriteriaRuleLibrary.GetInstance
            Dim oMgr As CNamedFormulaMgr = CNamedFormulaMgr.GetInstance
            Dim mfrmSaveToLibrary As New frmSaveToLibrary
            ' The rule is new, not the selected one. Its formula text is given for both of the
            ' constructor's first two arguments.
            Dim oCriteriaRule As CCriteriaRule = New CCriteriaRule(e.FormulaText, e.FormulaText, enuCriteriaRuleType.enuTechnicalFormula)
            oCriteriaRule.Description = e.Description
            oCriteriaRule.Symbol = e.Symbol

            'Launch the saveas dialog for the user to name the rule..
            'validate the initial name for the rule
            'Need to make sure that the validation pattern does not already exist somewhere in the library
            mfrmSaveAsDlg = New frmSaveAs
            ' The default name is built from "NewCriteria", and the dialog receives every existing
            ' name so it can detect overrides.
            mfrmSaveAsDlg.Initialize(oMgr.GetDefaultName("NewCriteria"), oMgr.GetAllNames)
            mfrmSaveAsDlg.AddValidationSettings(oMgr.ValidationPattern, "The new name must consist of one letter followed by alphanumeric characters (no spaces).")
            If mfrmSaveAsDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                oCriteriaRule.Name = mfrmSaveAsDlg.SelectedName
                ' After naming, the rule's text becomes a call to the named formula, for example
                ' "MyRule()", while its SQL text keeps the formula.
                oCriteriaRule.RuleText = mfrmSaveAsDlg.SelectedName & "()"
                Dim oExistingRule As CCriteriaRule = oCritLib.GetRuleByName(mfrmSaveAsDlg.SelectedName)
                ' And evaluates both sides. The existing rule matters only when the user chose to
                ' override.
                If mfrmSaveAsDlg.IsOverriding And (Not oExistingRule Is Nothing) Then
                    ' A non-technical rule of the same name is replaced outright. A technical one
                    ' keeps its entry and only has its named formula's text and description
                    ' edited.
                    If Not oExistingRule.IsTechnicalRule Then
                        oCritLib.DeleteRule(mfrmSaveAsDlg.SelectedName)
                        oCritLib.AddSavedRule(mfrmSaveAsDlg.SelectedName, oCriteriaRule, e.FormulaText)
                    Else
                        ' In this branch oCriteriaRule itself is not added to the library.
                        oMgr.EditNamedFormula(mfrmSaveAsDlg.SelectedName, e.FormulaText, e.Description)
                    End If
                Else
                    oCritLib.AddSavedRule(mfrmSaveAsDlg.SelectedName, oCriteriaRule, e.FormulaText)
                End If

                'verify the new rule compiled
                If Not oMgr.CompileNamedFormula(oCriteriaRule.Name, sErrors1, sErrors2) Then
                    ' sErrors2 holds errors outside this formula. It gets an explanatory header
                    ' when non-empty and is otherwise replaced with an empty string, so it can be
                    ' joined into the prompt below.
                    sErrors2 = CStr(IIf(sErrors2.Length > 0, "The following compile errors occured outside of the current" & vbCrLf & _
                            "formula, but will need to be fixed to successfully compile:" & vbCrLf & vbCrLf & sErrors2 & vbCrLf & vbCrLf, ""))
                    ' Errors in this formula ask the user whether to keep the rule anyway. Errors
                    ' only elsewhere are shown for information, and the save goes on.
                    If sErrors1.Length > 0 Then
                        ' DefaultButton2 makes No the default answer.
                        If NSMsgBox("The Criteria Rule had the following compile errors:" & vbCrLf & vbCrLf & sErrors1 & vbCrLf & vbCrLf & sErrors2 & "Do you want to save the Criteria Rule anyways?", _
                                    MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Compile Error") = MsgBoxResult.No Then
                            ' Answering No leaves the rule saved in the library but keeps the
                            ' editor open, renamed and switched to a Save button, so the user can
                            ' fix the formula.
                            mfrmSaveAsDlg.Close()
                            mfrmSaveAsDlg.Dispose()
                            mfrmTechFormulaEditor.Text = "Formula Builder - " & oCriteriaRule.Name
                            mfrmTechFormulaEditor.ChangeToSaveUI("Save", "Select to save changes.")
                            mfrmTechFormulaEditor.ShowSymbolButton = False
                            ' The second argument, False, is passed only on this path. Every other
                            ' call here uses the single-argument form.
                            CriteriaRuleUpdated(oCriteriaRule, False)
                            mfrmTechFormulaEditor.Focus()
                            Exit Sub
                        End If
                    Else
                        ' Only errors outside the current formula remain here, so the save goes on
                        ' after this message.
                        NSMsgBox(sErrors2, MsgBoxStyle.Information, "Compile Errors")
                    End If
                End If
                ' The editor is hidden before CriteriaRuleUpdated and closed after it.
                ' SkipMessageOnClose is set first, before either step.
                mfrmTechFormulaEditor.SkipMessageOnClose = True
                mfrmTechFormulaEditor.Hide()
                CriteriaRuleUpdated(oCriteriaRule)
                mfrmTechFormulaEditor.Close()
            End If
            ' Reached after a successful save and also after a cancelled Save As dialog. The
            ' early-exit path above closes and disposes the dialog itself.
            mfrmSaveAsDlg.Close()
            mfrmSaveAsDlg.Dispose()
            mfrmSaveAsDlg = Nothing
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sErrors)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sErrors, True)
        End Try
    End Sub

End Class
