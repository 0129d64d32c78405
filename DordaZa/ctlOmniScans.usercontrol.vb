' Manages the criteria-rule list view for the currently selected symbol list: adding, editing,
' deleting and reordering rules, and keeping each list view row at the same index as its rule in
' SelectedList.CriteriaRules. After changing the rule collection, the methods ask
' goSymbolListManager to re-analyze the list, and most of them then rebuild its script, refresh
' the tree's symbol count and raise ListRecalculated with the list's ID. mbCriteriaRuleUpdating is
' set to True only around programmatic row selection. gnAppWindow is pointed at a modal editor's
' handle while that editor is shown and restored afterwards. Rule editing goes through
' OnEditCriteriaRule, which picks the formula builder or the fundamental editor from the rule's
' type.
Imports System.Math
Imports AlbeTix
Imports VB = Microsoft.VisualBasic
Imports OTUTILITY2008
Imports Editor.Enums

Partial Public Class ctlOmniScans
    Inherits AlbeTix.ctlVB6UserControlBase


    ''' <summary>
    ''' Does nothing when no list is selected. If the list already ends with a blank rule, that rule
    ''' is reused: it gets the requested pending type and its row is selected, so a second blank
    ''' rule is never appended. Otherwise a new blank rule is created and given a row. The pending
    ''' type goes into CriteriaRuleTypeTemp, which OnEditCriteriaRule reads to choose the editor for
    ''' a blank rule.
    ''' </summary>
    Private Sub OnAddCriteriaRule(ByVal nCriteriaRuleTypeTemp As enuCriteriaRuleType)

        Dim sFileName As String = String.Empty

        Dim oNewItem As ListViewItem
        Dim oCriteriaRule As CCriteriaRule

        Dim oItem As ListViewItem

        Try
            If Me.SelectedList IsNot Nothing Then

                Cursor.Current = Cursors.WaitCursor
                lvCriteriaRules.BeginUpdate()

                ' Clear every selection first, so the new or reused row ends up as the only
                ' selected one.
                For Each oItem In Me.lvCriteriaRules.Items
                    oItem.Selected = False
                Next

                If Me.SelectedList.LastCriteriaRule IsNot Nothing Then
                    If Me.SelectedList.LastCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                        Me.SelectedList.LastCriteriaRule.CriteriaRuleTypeTemp = nCriteriaRuleTypeTemp
                        ' This relies on the last row belonging to the last rule, because rows and
                        ' rules share indexes. EndUpdate and the cursor reset are repeated here
                        ' because Exit Sub skips the ones at the end.
                        Me.lvCriteriaRules.Items(Me.lvCriteriaRules.Items.Count - 1).Selected = True
                        lvCriteriaRules.EndUpdate()
                        Cursor.Current = Cursors.Default
                        Exit Sub
                    End If
                End If


                ' The target list comes from the tree's selected node, cast to
                ' CNSTreeNodeSymbolList, not from SelectedList. The CType cast throws if the
                ' selected node is of another type.
                oCriteriaRule = goSymbolListManager.AddBlankRule(CType(moTreeView.SelectedNode, CNSTreeNodeSymbolList).SymbolList)
                oCriteriaRule.CriteriaRuleTypeTemp = nCriteriaRuleTypeTemp

                oNewItem = Me.lvCriteriaRules.Items.Add(oCriteriaRule.RuleDisplayText)

                oNewItem.SubItems.Add(oCriteriaRule.SymbolDisplay)
                ' A new row shows "0" in the count column until the display is refreshed.
                oNewItem.SubItems.Add("0")

                Me.lvCriteriaRules.Focus()
                Me.lvCriteriaRules.Items(Me.lvCriteriaRules.Items.Count - 1).Selected = True

                lvCriteriaRules.EndUpdate()
                Cursor.Current = Cursors.Default

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            ' Only exceptions accepted by FilterNativeException are caught here; others propagate.
            ' sFileName is passed to the filter and is appended to the logged stack trace under
            ' the native-exception heading.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, False)
        End Try

    End Sub

    ''' <summary>
    ''' Technical formulas go to the formula builder. Blank rules go by their pending type:
    ''' technical goes to the formula builder, and anything else goes to the fundamental editor. The
    ''' three fundamental range types go to the fundamental editor. Any other rule type opens no
    ''' editor.
    ''' </summary>
    Public Sub OnEditCriteriaRule(ByVal oCriteriaRule As CCriteriaRule)

        Dim sFileName As String = String.Empty

        Try
            Select Case oCriteriaRule.CriteriaRuleType
                Case enuCriteriaRuleType.enuTechnicalFormula
                    OnEditTechnicalRule(oCriteriaRule)
                Case enuCriteriaRuleType.enuBlank
                    If oCriteriaRule.CriteriaRuleTypeTemp = enuCriteriaRuleType.enuTechnicalFormula Then
                        OnEditTechnicalRule(oCriteriaRule)
                    Else
                        OnEditFundamentalRule(oCriteriaRule)
                    End If
                Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly, enuCriteriaRuleType.enuFundamentalRangeLowerOnly, enuCriteriaRuleType.enuFundamentalRangeBoth
                    OnEditFundamentalRule(oCriteriaRule)
            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, False)
        End Try

    End Sub


    ''' <summary>
    ''' A new formula builder is created for each call. It is seeded with the rule's formula,
    ''' description and symbol plus the library's technical building blocks, shown modally and then
    ''' disposed. Because the parameter is ByRef, the caller's variable is replaced by SelectedRule
    ''' after the dialog closes, when a rule is selected.
    ''' </summary>
    Public Sub OnEditTechnicalRule(ByRef oCriteriaRule As CCriteriaRule)

        Dim sFileName As String = String.Empty

        Dim nHandle As IntPtr

        Try
            mfrmTechFormulaEditor = New OTVBA2008.frmFormulaBuilder
            mfrmTechFormulaEditor.Initialize("OmniScan Formula Builder", "", True, Editor.Enums.UserType.ProfessionalEdition)

            With mfrmTechFormulaEditor
                .ChangeToRegularUI()
                .ShowSymbolButton = True
                .ShowSaveToLibraryButton = True

                ' A blank rule opens with an empty formula. IIf evaluates both branches, so
                ' RuleText is still read for blank rules.
                .FormulaText = IIf(oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank, "", oCriteriaRule.RuleText)
                .Description = oCriteriaRule.Description
                .Symbol = oCriteriaRule.Symbol
                .AddBuildingBlocks(moCriteriaLibrary.GetTechnicalBlocks)

                Try
                    ' While the modal dialog is open, gnAppWindow holds the dialog's handle. The
                    ' Finally block puts the previous handle back even if ShowDialog throws.
                    nHandle = gnAppWindow
                    gnAppWindow = mfrmTechFormulaEditor.Handle
                    .ShowDialog()
                Finally
                    gnAppWindow = nHandle
                End Try

            End With

            If Me.SelectedRule IsNot Nothing Then
                oCriteriaRule = Me.SelectedRule
            End If

            mfrmTechFormulaEditor.Dispose()
            mfrmTechFormulaEditor = Nothing

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, False)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the formula builder, one fundamental editor form is created lazily and kept in
    ''' mfrmFundamentalEditor for reuse. Initialize reloads it with the given rule on each call
    ''' before it is shown modally.
    ''' </summary>
    Public Sub OnEditFundamentalRule(ByVal oCriteriaRule As CCriteriaRule)

        Dim sFileName As String = String.Empty

        Dim nHandle As IntPtr

        Try
            If Me.mfrmFundamentalEditor Is Nothing Then
                Me.mfrmFundamentalEditor = New frmFundamentalRuleEditor
            End If

            With mfrmFundamentalEditor
                .Initialize(oCriteriaRule, False)

                Try
                    nHandle = gnAppWindow
                    gnAppWindow = Me.mfrmFundamentalEditor.Handle
                    .ShowDialog()
                Finally
                    gnAppWindow = nHandle
                End Try

            End With

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, False)
        End Try

    End Sub

    ''' <summary>
    ''' Rows are walked from last to first, so removing a row does not shift the indexes of rows not
    ''' yet visited. For example, with rows 0 to 4 and rows 1 and 3 selected, row 3 is removed
    ''' before row 1. A forward walk would find the old row 3 at index 2 after row 1 was removed.
    ''' Each selected index is deleted from the rule collection and from the list view, keeping the
    ''' two aligned.
    ''' </summary>
    Private Sub OnDeleteCriteriaRule()

        Dim sFileName As String = String.Empty

        Dim nIndex As Integer
        Dim sErrors As String

        Try
            goMouse.Busy()
            Cursor.Current = Cursors.WaitCursor

            If Me.SelectedList IsNot Nothing Then
                Me.lvCriteriaRules.BeginUpdate()
                For nIndex = lvCriteriaRules.Items.Count - 1 To 0 Step -1
                    If lvCriteriaRules.Items.Item(nIndex).Selected Then
                        goSymbolListManager.DeleteRule(Me.SelectedList, nIndex)
                        lvCriteriaRules.Items(nIndex).Remove()
                    End If
                Next

                ' Compile errors are shown, but they do not stop the refresh that follows.
                If Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, sErrors) Then
                    DisplayCompileErrors(sErrors)
                End If

                ' The rows are rebuilt from the rule collection, then the tree's symbol count is
                ' refreshed and listeners are told the list was recalculated.
                PopulateCriteriaRules()

                Me.ctlNSTreeview.RefreshSymbolCount(False)

                RaiseEvent ListRecalculated(SelectedList.ListID)

                lvCriteriaRules.EndUpdate()
            End If

            Cursor.Current = Cursors.Default
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, False)
        End Try

    End Sub

    ''' <summary>
    ''' The walk starts at index 1 because row 0 cannot move up. Blank rules never move, and a beep
    ''' sounds when the blank rule is the only selection. A selected row moves only if the row above
    ''' is unselected, so a selected block already at the top stays put. A block lower down moves as
    ''' a unit: with rows 2 and 3 selected, row 2 swaps with row 1 (leaving 1 and 3 selected), then
    ''' row 3 swaps with the now unselected row 2, leaving 1 and 2 selected.
    ''' </summary>
    Private Sub OnMoveCriteriaRuleUp()

        Dim sFileName As String = String.Empty


        Dim bChanged As Boolean
        Dim nFirstSelectedIndex As Integer
        Dim nCount As Integer
        Dim nIndex As Integer
        Dim sCurrent As String
        Dim sCurrentSymbol As String

        Dim sErrors As String

        Try
            bChanged = False
            ' nFirstSelectedIndex starts at the row count as a "nothing moved" value, so the
            ' count-clearing loop below runs zero times when no rule moved.
            nFirstSelectedIndex = Me.lvCriteriaRules.Items.Count

            goMouse.Busy()
            Cursor.Current = Cursors.WaitCursor

            If Me.SelectedList IsNot Nothing Then

                If lvCriteriaRules.SelectedItems.Count > 0 Then
                    lvCriteriaRules.BeginUpdate()

                    For nCount = 1 To lvCriteriaRules.Items.Count - 1
                        If Me.SelectedList.CriteriaRules.Item(nCount).CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                            If Me.lvCriteriaRules.SelectedItems.Count = 1 AndAlso lvCriteriaRules.Items(nCount).Selected Then
                                Beep()
                            End If
                        ElseIf lvCriteriaRules.Items(nCount).Selected Then
                            If Not lvCriteriaRules.Items(nCount - 1).Selected Then
                                If goSymbolListManager.MoveRuleUp(Me.SelectedList, nCount) Then
                                    ' The rule collection is swapped first, and the rows are
                                    ' swapped only when MoveRuleUp reports success. Only the first
                                    ' two column texts are exchanged, and both count cells are
                                    ' blanked because they are now stale.
                                    sCurrent = lvCriteriaRules.Items(nCount).SubItems(0).Text
                                    sCurrentSymbol = lvCriteriaRules.Items(nCount).SubItems(1).Text
                                    lvCriteriaRules.Items(nCount).SubItems(0).Text = Me.lvCriteriaRules.Items(nCount - 1).SubItems(0).Text
                                    lvCriteriaRules.Items(nCount).SubItems(1).Text = lvCriteriaRules.Items(nCount - 1).SubItems(1).Text
                                    lvCriteriaRules.Items(nCount - 1).SubItems(0).Text = sCurrent
                                    lvCriteriaRules.Items(nCount - 1).SubItems(1).Text = sCurrentSymbol
                                    lvCriteriaRules.Items(nCount).SubItems(2).Text = ""
                                    lvCriteriaRules.Items(nCount - 1).SubItems(2).Text = ""
                                    lvCriteriaRules.Items(nCount).Selected = False
                                    lvCriteriaRules.Items(nCount - 1).Selected = True

                                    If nCount < nFirstSelectedIndex Then
                                        nFirstSelectedIndex = nCount
                                    End If

                                    bChanged = True
                                End If
                            End If
                        End If
                    Next

                    For nIndex = nFirstSelectedIndex To lvCriteriaRules.Items.Count - 1
                        lvCriteriaRules.Items(nIndex).SubItems(2).Text = ""
                    Next

                    lvCriteriaRules.EndUpdate()

                    ' A move re-analyzes the list, rebuilds its script, refreshes the tree count
                    ' and rewrites every row, including the count column blanked above.
                    If bChanged Then
                        If Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, sErrors) Then
                            DisplayCompileErrors(sErrors)
                        End If
                        goSymbolListManager.UpdateOmniScript(Me.SelectedList)
                        Me.ctlNSTreeview.RefreshSymbolCount(False)
                        RefreshCriteriaRuleDisplay()
                        Me.lvCriteriaRules.Focus()
                    End If
                End If
            End If

            Cursor.Current = Cursors.Default
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, False)
        End Try

    End Sub

    ''' <summary>
    ''' The walk runs bottom-up from the second-to-last row, because the last row cannot move down.
    ''' A selected row moves only if the row below is unselected and the rule below is not blank, so
    ''' a trailing blank rule stays last. For example, with rows 1 and 2 of 5 selected, row 2 swaps
    ''' with row 3 (leaving 1 and 3 selected), then row 1 swaps with the now unselected row 2,
    ''' leaving 2 and 3 selected.
    ''' </summary>
    Private Sub OnMoveCriteriaRuleDown()

        Dim sFileName As String = String.Empty

        Dim bChanged As Boolean
        Dim nFirstSelectedIndex As Integer
        Dim nCount As Integer
        Dim nIndex As Integer
        Dim sCurrent As String
        Dim sCurrentSymbol As String

        Dim sErrors As String

        Try
            bChanged = False
            ' This tracks the smallest index that moved. Here it is the upper row of a swapped
            ' pair, so the clearing loop also covers the row below it.
            nFirstSelectedIndex = Me.lvCriteriaRules.Items.Count

            goMouse.Busy()
            Cursor.Current = Cursors.WaitCursor

            If Me.SelectedList IsNot Nothing Then

                If lvCriteriaRules.SelectedItems.Count > 0 Then
                    lvCriteriaRules.BeginUpdate()

                    For nCount = Me.lvCriteriaRules.Items.Count - 2 To 0 Step -1
                        If Me.lvCriteriaRules.Items(nCount).Selected Then
                            If Not Me.lvCriteriaRules.Items(nCount + 1).Selected Then
                                If Me.SelectedList.CriteriaRules.Item(nCount + 1).CriteriaRuleType <> enuCriteriaRuleType.enuBlank Then
                                    If goSymbolListManager.MoveRuleDown(Me.SelectedList, nCount) Then
                                        sCurrent = Me.lvCriteriaRules.Items(nCount).SubItems(0).Text
                                        sCurrentSymbol = Me.lvCriteriaRules.Items(nCount).SubItems(1).Text
                                        Me.lvCriteriaRules.Items(nCount).SubItems(0).Text = Me.lvCriteriaRules.Items(nCount + 1).SubItems(0).Text
                                        Me.lvCriteriaRules.Items(nCount).SubItems(1).Text = Me.lvCriteriaRules.Items(nCount + 1).SubItems(1).Text
                                        Me.lvCriteriaRules.Items(nCount + 1).SubItems(0).Text = sCurrent
                                        Me.lvCriteriaRules.Items(nCount + 1).SubItems(1).Text = sCurrentSymbol
                                        Me.lvCriteriaRules.Items(nCount).Selected = False
                                        Me.lvCriteriaRules.Items(nCount + 1).Selected = True

                                        If nCount < nFirstSelectedIndex Then
                                            nFirstSelectedIndex = nCount
                                        End If

                                        bChanged = True
                                    End If
                                End If
                            End If
                        End If
                    Next

                    For nIndex = nFirstSelectedIndex To Me.lvCriteriaRules.Items.Count - 1
                        Me.lvCriteriaRules.Items(nIndex).SubItems(2).Text = ""
                    Next

                    Me.lvCriteriaRules.EndUpdate()

                    If bChanged Then
                        If Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, sErrors) Then
                            DisplayCompileErrors(sErrors)
                        End If
                        goSymbolListManager.UpdateOmniScript(Me.SelectedList)
                        Me.ctlNSTreeview.RefreshSymbolCount(False)
                        RefreshCriteriaRuleDisplay()
                        Me.lvCriteriaRules.Focus()
                    End If
                End If
            End If

            Cursor.Current = Cursors.Default
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, False)
        End Try

    End Sub

    ''' <summary>
    ''' The added rule fills a trailing blank slot when there is one; otherwise it is appended. The
    ''' list is then analyzed, its script is rebuilt and reloaded, the rows are repopulated and the
    ''' last row is selected. The Try has no Catch, so exceptions propagate to the caller and the
    ''' code after End Try does not run.
    ''' </summary>
    Private Sub ctlCriteriaEditor_CriteriaRuleAdded(ByVal oCriteriaRule As CCriteriaRule)

        goMouse.Busy()
        Cursor.Current = Cursors.WaitCursor

        Dim nSelectedCriteriaRuleIndex As Integer
        Dim sErrors As String

        Try
            If Me.SelectedList.CriteriaRules.Count > 0 = True Then
                If Me.SelectedList.CriteriaRules.Item(Me.SelectedList.CriteriaRules.Count - 1).CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                    Me.SelectedList.CriteriaRules(Me.SelectedList.CriteriaRules.Count - 1) = oCriteriaRule
                Else
                    Me.SelectedList.CriteriaRules.Add(oCriteriaRule)
                End If
            Else
                Me.SelectedList.CriteriaRules.Add(oCriteriaRule)
            End If

            If Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, sErrors) Then
                DisplayCompileErrors(sErrors)
            End If

            goSymbolListManager.UpdateOmniScript(Me.SelectedList)
            ' The list is reloaded from the script just written back, so the rows are repopulated
            ' from the reloaded rules.
            goSymbolListManager.LoadOmniScript(Me.SelectedList.Script, Me.SelectedList, False)
            PopulateCriteriaRules()

            nSelectedCriteriaRuleIndex = Me.lvCriteriaRules.Items.Count - 1

            ' The flag is raised only for the programmatic selection of the new last row.
            mbCriteriaRuleUpdating = True
            Me.lvCriteriaRules.Items(nSelectedCriteriaRuleIndex).Selected = True
            mbCriteriaRuleUpdating = False

        Finally
        End Try

        Me.ctlNSTreeview.RefreshSymbolCount(False)
        RaiseEvent ListRecalculated(Me.SelectedList.ListID)

        Cursor.Current = Cursors.Default
        goMouse.Done()

    End Sub


    ''' <summary>
    ''' Same as the two-argument overload, with compile errors always displayed.
    ''' </summary>
    Private Function CriteriaRuleUpdated(ByVal oCriteriaRule As CCriteriaRule) As Boolean

        CriteriaRuleUpdated = CriteriaRuleUpdated(oCriteriaRule, True)

    End Function

    ''' <summary>
    ''' Writes the edited rule back into the slot of the first selected row. It returns False when
    ''' no rule is selected or when the rule is blank. Otherwise its own return variable is passed
    ''' as AnalyzeList's last argument, so the result is whatever that call leaves in it (False
    ''' unless it is set).
    ''' </summary>
    Private Function CriteriaRuleUpdated(ByVal oCriteriaRule As CCriteriaRule, ByVal bDisplayErrors As Boolean) As Boolean

        Dim sErrors As String = ""
        Dim nIndex As Integer

        goMouse.Busy()
        Cursor.Current = Cursors.WaitCursor

        Try
            If Me.SelectedRule Is Nothing Then
                goMouse.Done()
                Cursor.Current = Cursors.Default
                CriteriaRuleUpdated = False
                Exit Function
            End If

            ' With no selected row, nIndex stays 0 and the first rule is the one updated.
            If lvCriteriaRules.SelectedIndices.Count > 0 Then
                nIndex = Me.lvCriteriaRules.SelectedIndices(0)
            End If

            ' A blank rule is removed from both the list view and the collection at the same
            ' index. The list is still analyzed, but the early exit below skips the script
            ' rebuild, the tree count refresh and ListRecalculated.
            If oCriteriaRule.IsBlankRule Then
                lvCriteriaRules.Items(nIndex).Remove()
                Me.SelectedList.CriteriaRules.RemoveAt(nIndex)
            Else
                ' Copying into the existing collection item keeps the same object in the list
                ' instead of replacing it with the edited instance.
                oCriteriaRule.CopyTo(Me.SelectedList.CriteriaRules(nIndex), True)

                ' Named rules show their name and others show their display text, the same choice
                ' RefreshCriteriaRuleDisplay makes.
                If oCriteriaRule.IsNamed Then
                    Me.lvCriteriaRules.Items(nIndex).Text = oCriteriaRule.Name
                Else
                    Me.lvCriteriaRules.Items(nIndex).Text = oCriteriaRule.RuleDisplayText
                End If

                Me.lvCriteriaRules.Items(nIndex).SubItems(1).Text = oCriteriaRule.SymbolDisplay
                Me.lvCriteriaRules.Items(nIndex).SubItems(2).Text = "0"

                Me.lvCriteriaRules.Refresh()
            End If

            If Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, sErrors, nIndex, CriteriaRuleUpdated) Then
                If bDisplayErrors Then
                    DisplayCompileErrors(sErrors)
                End If
            End If

            If oCriteriaRule.IsBlankRule Then
                goMouse.Done()
                Cursor.Current = Cursors.Default
                CriteriaRuleUpdated = False
                Exit Function
            End If

            goSymbolListManager.UpdateOmniScript(Me.SelectedList)
            goSymbolListManager.LoadOmniScript(Me.SelectedList.Script, Me.SelectedList, False)
            PopulateCriteriaRules()

            ' The repopulated rows may be fewer than before, so the old index is selected only if
            ' it still exists.
            If Me.lvCriteriaRules.Items.Count > nIndex Then
                mbCriteriaRuleUpdating = True
                Me.lvCriteriaRules.Items(nIndex).Selected = True
                mbCriteriaRuleUpdating = False
            End If

        Finally
        End Try

        Me.ctlNSTreeview.RefreshSymbolCount(False)
        RaiseEvent ListRecalculated(Me.SelectedList.ListID)

        Cursor.Current = Cursors.Default
        goMouse.Done()

    End Function

    ''' <summary>
    ''' Reconciles the rows with the rule collection in place instead of clearing the list. Surplus
    ''' rows are trimmed from the end, existing rows get their three texts rewritten, and missing
    ''' rows are appended. For example, with 5 rows and 3 rules, rows 4 and 3 are removed and rows 0
    ''' to 2 are rewritten. When the list has no start lists, every row is selected. Button state is
    ''' updated even when no list is selected.
    ''' </summary>
    Private Sub RefreshCriteriaRuleDisplay()

        Dim nIndex As Integer
        Dim nCount As Integer
        Dim oCriteriaRule As CCriteriaRule
        Dim oItem As ListViewItem

        Me.lvCriteriaRules.BeginUpdate()

        If Me.SelectedList IsNot Nothing Then

            nCount = Me.SelectedList.CriteriaRules.Count
            For nIndex = Me.lvCriteriaRules.Items.Count - 1 To nCount Step -1
                Me.lvCriteriaRules.Items(nIndex).Remove()
            Next

            For nIndex = 0 To Me.SelectedList.CriteriaRules.Count - 1
                oCriteriaRule = Me.SelectedList.CriteriaRules(nIndex)
                If Me.lvCriteriaRules.Items.Count > nIndex Then
                    If oCriteriaRule.IsNamed Then
                        Me.lvCriteriaRules.Items(nIndex).SubItems(0).Text = oCriteriaRule.Name
                    Else
                        Me.lvCriteriaRules.Items(nIndex).SubItems(0).Text = oCriteriaRule.RuleDisplayText
                    End If
                    Me.lvCriteriaRules.Items(nIndex).SubItems(1).Text = oCriteriaRule.SymbolDisplay
                    Me.lvCriteriaRules.Items(nIndex).SubItems(2).Text = oCriteriaRule.SymbolCountText
                Else
                    If oCriteriaRule.IsNamed Then
                        oItem = Me.lvCriteriaRules.Items.Add(oCriteriaRule.Name)
                    Else
                        oItem = Me.lvCriteriaRules.Items.Add(oCriteriaRule.RuleDisplayText)
                    End If

                    oItem.SubItems.Add(oCriteriaRule.SymbolDisplay)
                    oItem.SubItems.Add(oCriteriaRule.SymbolCountText)
                End If

                If Me.SelectedList.StartLists.Count = 0 Then
                    Me.lvCriteriaRules.Items.Item(nIndex).Selected = True
                End If
            Next
        End If

        Me.EnableCriteriaRuleButtons()
        Me.lvCriteriaRules.EndUpdate()
    End Sub

    ''' <summary>
    ''' Shows the accumulated analysis errors in one critical message box.
    ''' </summary>
    Private Sub DisplayCompileErrors(ByRef sErrors As String)

        NSMsgBox(sErrors, MsgBoxStyle.Critical, "OmniScan Compile Errors")

    End Sub

    ''' <summary>
    ''' All rows are deselected under the updating flag before the section is enabled. Row 0 is then
    ''' selected outside the flag, when any rows exist.
    ''' </summary>
    Private Sub EnableCriteriaSection()

        Dim nIndex As Integer

        mbCriteriaRuleUpdating = True
        For nIndex = 0 To Me.lvCriteriaRules.Items.Count - 1
            lvCriteriaRules.Items(nIndex).Selected = False
        Next
        mbCriteriaRuleUpdating = False

        Me.lvCriteriaRules.Enabled = True

        Me.ctlLibrary.Enabled = True
        Me.grpCriteriaRules.Enabled = True

        If lvCriteriaRules.Items.Count > 0 Then
            lvCriteriaRules.Items(0).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Every row is selected under the updating flag before the library and the rule group are
    ''' disabled. lvCriteriaRules.Enabled itself is left as it is.
    ''' </summary>
    Private Sub DisableCriteriaSection()

        Dim nIndex As Integer

        mbCriteriaRuleUpdating = True
        For nIndex = 0 To Me.lvCriteriaRules.Items.Count - 1
            lvCriteriaRules.Items(nIndex).Selected = True
        Next
        mbCriteriaRuleUpdating = False

        Me.ctlLibrary.Enabled = False
        Me.grpCriteriaRules.Enabled = False
    End Sub

    ''' <summary>
    ''' When the library reports a change, the rows are re-synced from the current list. Event
    ''' handlers pass True as LogError's last argument, while the helper methods above pass False.
    ''' </summary>
    Private Sub moCriteriaLibrary_RefreshCurrentList() Handles moCriteriaLibrary.RefreshCurrentList
        Dim sFileName As String = String.Empty
        Try
            RefreshCriteriaRuleDisplay()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Double-click opens an editor only when a list and a rule are selected, the rule is unnamed
    ''' and the list is editable. Named rules are not opened this way.
    ''' </summary>
    Private Sub lvCriteriaRules_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCriteriaRules.DoubleClick
        Dim sFileName As String = String.Empty
        Try
            If Me.SelectedList IsNot Nothing Then
                Dim oCriteriaRule As CCriteriaRule = Me.SelectedRule
                If oCriteriaRule IsNot Nothing AndAlso Not oCriteriaRule.IsNamed Then
                    If Me.SelectedList.IsEditable Then
                        OnEditCriteriaRule(oCriteriaRule)
                    End If
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exactly one selected row is required; with several, nothing happens. The rule is read from
    ''' the collection by the row's index, relying on rows and rules sharing indexes. Unlike
    ''' double-click, this path does not check IsNamed or IsEditable.
    ''' </summary>
    Private Sub cmdEditRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditRule.Click
        Dim sFileName As String = String.Empty
        Try
            If Me.SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If

            If lvCriteriaRules.SelectedIndices.Count = 1 Then
                Dim oCriteriaRule As CCriteriaRule = Me.SelectedList.CriteriaRules(Me.lvCriteriaRules.SelectedIndices.Item(0))
                If oCriteriaRule IsNot Nothing Then
                    OnEditCriteriaRule(oCriteriaRule)
                End If
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, True)
        End Try
    End Sub


    ''' <summary>
    ''' The enabled state of the rule buttons is recomputed on every selection change, including
    ''' programmatic ones.
    ''' </summary>
    Private Sub lvCriteriaRules_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvCriteriaRules.SelectedIndexChanged
        Dim sFileName As String = String.Empty
        Try
            EnableCriteriaRuleButtons()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sFileName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFileName, True)
        End Try
    End Sub

End Class
