' Handles the OmniScan control's criteria-rule and start-list menus and buttons, all acting on the
' currently selected symbol list, and saves named technical formulas from the formula editor.
' Nearly every event handler wraps its work in a Try whose exception filter calls
' FilterNativeException, and the matching exception is logged and not rethrown, so the control
' keeps running after a failure. Adding or deleting start lists follows a fixed order: change
' SelectedList, re-analyze it with goSymbolListManager.AnalyzeList, refresh the tree's symbol
' counts and the criteria rule display, then raise ListRecalculated. The criteria-rule context
' menu rebuilds its Add submenu every time it opens, including a sorted entry for each library
' rule.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTEditor2008
Imports OTIndicators2008
Imports OTUtility2008
Imports OTVBA2008

Partial Public Class ctlOmniScans
    Inherits ctlVB6UserControlBase

#Region " Windows Form Designer generated code "

#End Region

#Region " Private Member Variables "

    ''' <summary>
    ''' Raised with the selected list's ListID, and only after the start lists have changed and the
    ''' list has been re-analyzed and redisplayed, so listeners see the updated result.
    ''' </summary>
    Public Event ListRecalculated As ListRecalculatedEventHandler

#End Region

#Region " TechFormula Editor Events "

    ''' <summary>
    ''' Stores the editor's formula text and description under the selected rule's name, compiles
    ''' it, and closes the editor unless the user chooses to keep editing after compile errors. The
    ''' named formula is added or edited before compiling, so the stored text already holds the new
    ''' formula whichever button the user then picks.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_SaveButtonClick(ByVal sender As Object, ByVal e As OTVBA2008.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.SaveButtonClick

        Dim sNativeCallStack As String = String.Empty

        Dim oCriteriaLibrary As CCriteriaRuleLibrary
        Dim oNamedFormulaMgr As CNamedFormulaMgr
        Dim oCurrentRule As CCriteriaRule
        Dim oNamedFormula As CNamedFormula
        Dim sMessage As String

        Dim msgResult As MsgBoxResult
        Dim sResult As String

        Try
            oCriteriaLibrary = CCriteriaRuleLibrary.GetInstance
            oNamedFormulaMgr = CNamedFormulaMgr.GetInstance
            oCurrentRule = Me.SelectedRule

            ' Only named rules are stored through the named formula manager; with no selection or
            ' an unnamed rule the editor just closes and nothing is saved.
            If oCurrentRule Is Nothing OrElse oCurrentRule.IsNamed = False Then
                Me.mfrmTechFormulaEditor.Close()
                Exit Sub
            End If

            'try to save the changes 
            oNamedFormula = oNamedFormulaMgr.GetNamedFormula(oCurrentRule.Name)

            ' The first save of a rule creates its named formula with an empty fourth argument and
            ' re-fetches it; later saves edit the existing entry in place.
            If oNamedFormula Is Nothing Then
                If oNamedFormulaMgr.AddNamedFormula(oCurrentRule.Name, e.FormulaText, e.Description, "") Then
                    oNamedFormula = oNamedFormulaMgr.GetNamedFormula(oCurrentRule.Name)
                Else
                    ' On a failed add the editor stays open and the cursor has not yet been
                    ' changed, so returning here leaves nothing to restore.
                    NSMsgBox("Unable to save changes to the current Criteria Rule.", MsgBoxStyle.Information, "Criteria Library")
                    Exit Sub
                End If
            Else
                oNamedFormulaMgr.EditNamedFormula(oCurrentRule.Name, e.FormulaText, e.Description)
            End If

            'display wait cursor
            Cursor.Current = Cursors.WaitCursor

            ' A False result means compilation failed; the prompts below treat sMessage as errors
            ' in this formula and sResult as errors found elsewhere.
            If oNamedFormulaMgr.CompileNamedFormula(oCurrentRule.Name, sMessage, sResult) = False Then

                ' Turns sResult into a ready-to-append block: the outside errors with an
                ' explanatory preamble and trailing blank lines, or an empty string when there
                ' were none.
                sResult = CStr(IIf(sResult.Length > 0, "The following compile errors occured outside of the current" & vbNewLine & _
                        "formula, but will need to be fixed to successfully compile:" & vbNewLine & vbNewLine & _
                        sResult & vbNewLine & vbNewLine, ""))

                ' Errors in this formula make the user choose; when only outside errors exist the
                ' user is just told, and the code goes on to close the editor.
                If sMessage.Length > 0 Then
                    msgResult = NSMsgBox("The Criteria Rule had the following compile errors:" & vbNewLine & vbNewLine & _
                            sMessage & vbNewLine & vbNewLine & sResult & _
                            "Do you want to save the Criteria Rule anyways?", _
                            CType(MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, MsgBoxStyle), "Compile Error")

                    ' No keeps the editor open in save mode, titled with the rule name, and still
                    ' calls CriteriaRuleUpdated because the formula was already stored above.
                    If msgResult = MsgBoxResult.No Then
                        Me.mfrmTechFormulaEditor.SkipMessageOnClose = True
                        Me.mfrmTechFormulaEditor.Text = "Formula Builder - " & oCurrentRule.Name
                        Me.mfrmTechFormulaEditor.ChangeToSaveUI("Save", "Select to save changes.")

                        Me.CriteriaRuleUpdated(oCurrentRule)

                        Me.mfrmTechFormulaEditor.Focus()
                        Cursor.Current = Cursors.Default

                        Exit Sub
                    End If
                Else
                    NSMsgBox(sResult, MsgBoxStyle.Information, "Compile Errors")
                End If

            End If

            ' Reached on a clean compile, on Yes, or after the outside-errors notice; the editor
            ' is hidden before CriteriaRuleUpdated so the display refreshes behind it, then
            ' closed.
            Me.mfrmTechFormulaEditor.SkipMessageOnClose = True
            Me.mfrmTechFormulaEditor.Hide()
            Me.CriteriaRuleUpdated(oCurrentRule)
            Me.mfrmTechFormulaEditor.Close()

            'restore cursor
            Cursor.Current = Cursors.Default

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

#End Region

#Region "Criteria Rule Menu Item Click Functions"

    ''' <summary>
    ''' Acts only when exactly one row is selected, and uses the row index directly as the index
    ''' into CriteriaRules, so the list view must show the rules in collection order.
    ''' </summary>
    Private Sub mnuEditCriteriaRule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditCriteriaRule.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            Dim oSymbolList As CSymbolList = Me.SelectedList
            Dim oCritRule As CCriteriaRule
            Dim iIndex As Integer

            If Not oSymbolList Is Nothing Then
                If lvCriteriaRules.SelectedIndices.Count = 1 Then
                    iIndex = lvCriteriaRules.SelectedIndices(0)
                    oCritRule = oSymbolList.CriteriaRules.Item(iIndex)
                    Me.OnEditCriteriaRule(oCritRule)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletion itself, including which rule is affected, is done by OnDeleteCriteriaRule; this
    ''' handler adds only the logging wrapper.
    ''' </summary>
    Private Sub mnuDeleteCriteriaRule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteCriteriaRule.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            Me.OnDeleteCriteriaRule()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to OnMoveCriteriaRuleUp; any filtered exception is logged and the menu action
    ''' simply ends.
    ''' </summary>
    Private Sub mnuMoveCriteriaRuleUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMoveCriteriaRuleUp.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            Me.OnMoveCriteriaRuleUp()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the editor on the last rule in CriteriaRules, which relies on OnAddCriteriaRule
    ''' appending the new rule; with three rules before the add, the new one is found at index 3,
    ''' that is Count - 1.
    ''' </summary>
    Private Sub mnuAddFundamentalRangeRule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddFundamentalRangeRule.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            Me.OnAddCriteriaRule(enuCriteriaRuleType.enuFundamentalRangeBoth)
            Me.OnEditFundamentalRule(Me.SelectedList.CriteriaRules.Item(Me.SelectedList.CriteriaRules.Count - 1))

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the fundamental range rule: add a technical formula rule, then open the
    ''' technical editor on the last rule in the collection.
    ''' </summary>
    Private Sub mnuAddTechFormulaRule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddTechFormulaRule.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            OnAddCriteriaRule(enuCriteriaRuleType.enuTechnicalFormula)
            Me.OnEditTechnicalRule(Me.SelectedList.CriteriaRules.Item(Me.SelectedList.CriteriaRules.Count - 1))

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to OnMoveCriteriaRuleDown with the same log-and-continue wrapper as the other menu
    ''' handlers.
    ''' </summary>
    Private Sub mnuMoveCriteriaRuleDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMoveCriteriaRuleDown.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            Me.OnMoveCriteriaRuleDown()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

#End Region

#Region "Criteria Library Menu Items Click Functions"

    ''' <summary>
    ''' Refuses to open the library without a selected list, because rules picked there are meant
    ''' for that list.
    ''' </summary>
    Private Sub OpenCriteriaLibrary()

        If Me.SelectedList Is Nothing Then
            NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
            Exit Sub
        End If

        With moCriteriaLibrary
            .ShowCriteriaLibrary()
        End With

    End Sub

    ''' <summary>
    ''' Shows only a message naming the clicked item's text; it has no Handles clause, so it runs
    ''' only where attached with AddHandler.
    ''' </summary>
    Private Sub LibraryContextMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeCallStack As String = String.Empty

        Try
            Dim oMenuItem As System.Windows.Forms.MenuItem
            oMenuItem = CType(sender, System.Windows.Forms.MenuItem)
            NSMsgBox("Rule '" & oMenuItem.Text & "' was clicked.", MsgBoxStyle.Information, "Rule Library")

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Attached with AddHandler to the "Open Criteria Library..." item built in
    ''' GetLibraryMenuItems, not through a Handles clause.
    ''' </summary>
    Private Sub mnuOpenLibraryManger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeCallStack As String = String.Empty

        Try
            Me.OpenCriteriaLibrary()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

#End Region

#Region "Criteria Rule Context Menu Functions"

    ''' <summary>
    ''' Rebuilds the Add submenu on every popup so the library entries match the library's current
    ''' contents, and clears it first so items do not pile up across popups.
    ''' </summary>
    Private Sub mnuCriteriaRules_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCriteriaRules.Popup
        Dim sNativeCallStack As String = String.Empty

        Try
            EnableCriteriaRuleButtons()

            mnuAddCriteriaRule.MenuItems.Clear()
            ' The two fixed add items are the same designer instances each time; only the
            ' "Criteria Library" submenu and its children are newly created on each popup.
            mnuAddCriteriaRule.MenuItems.Add(mnuAddTechFormulaRule)
            mnuAddCriteriaRule.MenuItems.Add(mnuAddFundamentalRangeRule)

            Dim menuItem As System.Windows.Forms.MenuItem
            menuItem = mnuAddCriteriaRule.MenuItems.Add("Criteria Library")
            menuItem.MenuItems.AddRange(GetLibraryMenuItems())

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one menu item per library rule, sorted by name, then a separator when there is at
    ''' least one rule, and always a final "Open Criteria Library..." item. For example, rules named
    ''' "B" and "A" give A, B, -, Open Criteria Library...; an empty library gives only the Open
    ''' item.
    ''' </summary>
    Private Function GetLibraryMenuItems() As System.Windows.Forms.MenuItem()
        Dim aryCriteriaRuleNames As New ArrayList
        ' Starts as an empty array whose GetUpperBound(0) is -1, so the first ReDim Preserve below
        ' grows it to one element at index 0.
        Dim aryCriteriaLibraryMenuItems() As System.Windows.Forms.MenuItem = {}
        Dim oCriteriaRule As CCriteriaRule
        Dim oMenuItem As System.Windows.Forms.MenuItem
        Dim sCriteriaRuleName As String

        For Each oCriteriaRule In Me.moCriteriaLibrary
            aryCriteriaRuleNames.Add(oCriteriaRule.Name)
        Next

        ' ArrayList.Sort uses the default comparer, so names appear in culture-aware string order
        ' rather than library order.
        aryCriteriaRuleNames.Sort()

        For Each sCriteriaRuleName In aryCriteriaRuleNames
            oMenuItem = New System.Windows.Forms.MenuItem(sCriteriaRuleName)
            ' Each rule item's Click goes to CriteriaLibraryRuleAdded; the item carries only the
            ' rule name as its text, with no Tag.
            AddHandler oMenuItem.Click, AddressOf CriteriaLibraryRuleAdded
            ' The array grows by one element per item, copying the existing entries each time; the
            ' new item is then stored at the new upper bound.
            ReDim Preserve aryCriteriaLibraryMenuItems(aryCriteriaLibraryMenuItems.GetUpperBound(0) + 1)
            aryCriteriaLibraryMenuItems(aryCriteriaLibraryMenuItems.GetUpperBound(0)) = oMenuItem
        Next

        If aryCriteriaLibraryMenuItems.GetLength(0) > 0 Then
            oMenuItem = New System.Windows.Forms.MenuItem("-")
            ReDim Preserve aryCriteriaLibraryMenuItems(aryCriteriaLibraryMenuItems.GetUpperBound(0) + 1)
            aryCriteriaLibraryMenuItems(aryCriteriaLibraryMenuItems.GetUpperBound(0)) = oMenuItem
        End If

        oMenuItem = New System.Windows.Forms.MenuItem("Open Criteria Library...")
        AddHandler oMenuItem.Click, AddressOf mnuOpenLibraryManger_Click
        ReDim Preserve aryCriteriaLibraryMenuItems(aryCriteriaLibraryMenuItems.GetUpperBound(0) + 1)
        aryCriteriaLibraryMenuItems(aryCriteriaLibraryMenuItems.GetUpperBound(0)) = oMenuItem

        Return aryCriteriaLibraryMenuItems
    End Function

    ''' <summary>
    ''' Sets the start-list menu each time it opens: Add needs an editable selected list, Delete
    ''' also needs at least one selected row, and the Delete label turns plural when more than one
    ''' row is selected.
    ''' </summary>
    Private Sub mnuStartLists_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuStartLists.Popup
        Dim sNativeCallStack As String = String.Empty

        Try
            Dim bOneSelected As Boolean
            Dim bMultiSelected As Boolean

            ' Despite its name, bOneSelected is True for any non-empty selection, so Delete stays
            ' enabled for multi-selection.
            bOneSelected = lvStartLists.SelectedIndices.Count > 0
            bMultiSelected = lvStartLists.SelectedIndices.Count > 1

            mnuAddStartList.Enabled = Me.SelectedList.IsEditable
            mnuDeleteStartList.Enabled = bOneSelected AndAlso Me.SelectedList.IsEditable

            ' Labels go through TL every time the menu opens rather than being fixed in the
            ' designer.
            mnuAddStartList.Text = TL("Add List")
            mnuDeleteStartList.Text = Convert.ToString(IIf(bMultiSelected, TL("Delete Lists"), TL("Delete List")))

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The toolbar button and the context menu item share the same rule: a start list can only be
    ''' added when a list is selected, and the criteria buttons are re-evaluated afterwards.
    ''' </summary>
    Private Sub cmdAddStartList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddStartList.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            If Not Me.SelectedList Is Nothing Then
                Me.OnAddStartList()
                Me.EnableCriteriaRuleButtons()
            Else
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same behavior as cmdAddStartList_Click, reached from the context menu.
    ''' </summary>
    Private Sub mnuAddStartList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddStartList.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            If Not Me.SelectedList Is Nothing Then
                Me.OnAddStartList()
                Me.EnableCriteriaRuleButtons()
            Else
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick lists in a dialog, adds each as a start list of SelectedList with a
    ''' matching row, then re-analyzes and redisplays the list and raises ListRecalculated. On
    ''' cancel nothing changes except focus and cursor.
    ''' </summary>
    Private Sub OnAddStartList()
        Dim sNativeCallStack As String = String.Empty

        Dim frm As frmSelectSymbolList
        Dim lCount As Integer
        Dim lv As ListViewItem
        Dim sMessage As String
        Dim oList As CSymbolList

        Try
            frm = New frmSelectSymbolList

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            ' The dialog receives every folder from goSymbolListManager together with the list
            ' being edited.
            frm.Initialize(goSymbolListManager.Folders, Me.SelectedList)

            If frm.ShowDialog() = DialogResult.OK Then

                ' Existing rows are deselected first so that afterwards exactly the newly added
                ' rows are selected.
                For lCount = 0 To Me.lvStartLists.Items.Count - 1
                    Me.lvStartLists.Items.Item(lCount).Selected = False
                Next

                ' Iterates by upper bound; an empty SelectedLists array has upper bound -1, so the
                ' loop body never runs.
                For lCount = 0 To frm.SelectedLists.GetUpperBound(0)
                    oList = frm.SelectedLists(lCount)
                    Me.SelectedList.AddStartList(oList)

                    lv = Me.lvStartLists.Items.Add(oList.ListName)
                    lv.SubItems.Add(oList.CountText)
                    ' Tag holds the CSymbolList itself, which OnDeleteStartList later recognizes
                    ' to delete by list object.
                    lv.Tag = oList
                    lv.Selected = True
                Next lCount

                ' A False result only shows the compile messages; the display refresh and
                ' ListRecalculated still follow.
                If Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, sMessage) Then
                    Me.DisplayCompileErrors(sMessage)
                End If

                Me.ctlNSTreeview.RefreshSymbolCount(False)
                Me.RefreshCriteriaRuleDisplay()

                RaiseEvent ListRecalculated(Me.SelectedList.ListID)

                ' Selects the last row, which is already selected when lists were just added, and
                ' enables the criteria section now that the list has start lists.
                If Me.lvStartLists.Items.Count > 0 Then
                    Me.lvStartLists.Items.Item(Me.lvStartLists.Items.Count - 1).Selected = True
                    If Me.lvStartLists.Items.Count > 0 Then
                        Me.EnableCriteriaSection()
                    End If
                End If
            End If

            ' Focus, Dispose and cursor reset run on both OK and cancel.
            Me.lvStartLists.Focus()
            frm.Dispose()
            System.Windows.Forms.Cursor.Current = Cursors.Default

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every selected start list from SelectedList and its row, reporting each failure and
    ''' continuing with the rest, then re-analyzes and redisplays only if at least one deletion
    ''' succeeded.
    ''' </summary>
    Private Sub OnDeleteStartList()
        Dim sNativeCallStack As String = String.Empty

        Dim bListDeleted As Boolean
        Dim bRefreshList As Boolean
        Dim lCount As Integer
        Dim sMessage As String

        Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' BeginUpdate holds off repainting while rows are removed; EndUpdate sits outside the
            ' selection checks so it always pairs with this call.
            Me.lvStartLists.BeginUpdate()

            If Not Me.SelectedList Is Nothing Then
                If Me.lvStartLists.SelectedIndices.Count > 0 Then
                    ' Walks from the last row down so removing a row never shifts rows not yet
                    ' visited. With rows 0 to 3 and rows 1 and 3 selected, row 3 goes first and
                    ' row 1 still has index 1.
                    For lCount = Me.lvStartLists.Items.Count - 1 To 0 Step -1
                        If Me.lvStartLists.Items(lCount).Selected = True Then
                            bListDeleted = False
                            ' A Tag holding a CSymbolList deletes by object and a String deletes
                            ' by that text; any other Tag leaves bListDeleted False and produces
                            ' the error message.
                            If TypeOf Me.lvStartLists.Items(lCount).Tag Is CSymbolList Then
                                bListDeleted = goSymbolListManager.DeleteStartList(Me.SelectedList, CType(Me.lvStartLists.Items(lCount).Tag, CSymbolList))
                            ElseIf TypeOf Me.lvStartLists.Items(lCount).Tag Is String Then
                                bListDeleted = goSymbolListManager.DeleteStartList(Me.SelectedList, Convert.ToString(Me.lvStartLists.Items(lCount).Tag))
                            End If

                            If bListDeleted Then
                                Me.lvStartLists.Items(lCount).Remove()
                                bRefreshList = True
                            Else
                                ' A failed delete leaves the row in place and only informs the
                                ' user, so the loop carries on with the remaining selected rows.
                                NSMsgBox(TL(String.Format("Error trying to delete the list '{0}'.{1}{1}Operation will continue...", Me.lvStartLists.Items(lCount).Text, vbCrLf)), MsgBoxStyle.Information, TL("Deletion Error"))
                            End If
                        End If
                    Next lCount

                    ' Once no start lists remain, the criteria section is disabled, mirroring the
                    ' enable step in OnAddStartList.
                    If Me.lvStartLists.Items.Count = 0 Then
                        Me.DisableCriteriaSection()
                    End If
                End If
            End If

            Me.lvStartLists.EndUpdate()

            ' Skipping analysis when nothing was removed avoids a needless recalculation and
            ' ListRecalculated event.
            If bRefreshList = True Then
                If Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, sMessage) Then
                    Me.DisplayCompileErrors(sMessage)
                End If

                Me.ctlNSTreeview.RefreshSymbolCount(False)

                Me.RefreshCriteriaRuleDisplay()

                RaiseEvent ListRecalculated(Me.SelectedList.ListID)
            End If

            System.Windows.Forms.Cursor.Current = Cursors.Default

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the start-list rows from SelectedList.StartLists, with Tag set to each CSymbolList
    ''' so deletion uses the object path; with no selected list the view is left empty.
    ''' </summary>
    Private Sub PopulateStartLists()

        Dim oStartList As CSymbolList
        Dim oAddedList As CSymbolList
        Dim lv As ListViewItem

        Me.lvStartLists.Items.Clear()

        If Not Me.SelectedList Is Nothing Then

            For Each oStartList In Me.SelectedList.StartLists
                lv = Me.lvStartLists.Items.Add(oStartList.ListName)
                lv.SubItems.Add(oStartList.CountText)
                lv.Tag = oStartList
            Next oStartList

        End If

        oAddedList = Nothing
        lv = Nothing

    End Sub

    ''' <summary>
    ''' The button and the context menu item both route to OnDeleteStartList, which works on the
    ''' rows selected at the time.
    ''' </summary>
    Private Sub cmdDeleteStartList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteStartList.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            Me.OnDeleteStartList()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    Private Sub mnuDeleteStartList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteStartList.Click
        Dim sNativeCallStack As String = String.Empty

        Try
            Me.OnDeleteStartList()

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The name column takes the view width minus 70 and the count column a fixed 50, leaving 20
    ''' pixels unused by columns; a 300-pixel view gives columns of 230 and 50.
    ''' </summary>
    Private Sub lvStartLists_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvStartLists.Resize
        Dim sNativeCallStack As String = String.Empty

        Try
            Me.lvStartLists.Columns.Item(0).Width = Me.lvStartLists.Width - 70
            Me.lvStartLists.Columns.Item(1).Width = 50

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses between adding a static list and a scan list from IsSelectedNodeStatic, passing
    ''' sender and e through unchanged; it has no Handles clause, so it runs only where attached
    ''' with AddHandler.
    ''' </summary>
    Private Sub OnAddList(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeCallStack As String = String.Empty

        Try
            If IsSelectedNodeStatic() Then
                Me.OnAddStaticList(sender, e)
            Else
                Me.OnAddScanList(sender, e)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
            'BZ 7063 - just log and continue
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try
    End Sub

#End Region

End Class
