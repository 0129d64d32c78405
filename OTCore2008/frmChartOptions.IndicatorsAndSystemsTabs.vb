' Manages the chart options form's indicator and system grids, reorders colour-chart pane rules
' and fills the statistics field combo boxes. User actions such as checkbox edits, key presses,
' selection changes and button clicks go to shared helpers (ProcessBeforeColEdit, ProcessKeyUp,
' SetupGridRow, PopulatePlotsIndexToDataTable). Those helpers then call UpdateIndicatorsTab or
' UpdateSystemsTab to push the grid state to the plots through UpdatePlots. The template
' moTemplate and the two tables mdtIndicators and mdtSystems are shared state, and both update
' methods do nothing while mbInit is set. The Edit and Duplicate buttons of each tab follow the
' Enabled checkbox of the selected row.
#Region "imports"
Imports OTUtility2008
Imports AlbeTix
Imports OTProcess2008
Imports OTVotingEngine2008
Imports OTPatternEngine2008
Imports System.IO
Imports OTLoadSave2008

Imports C1.Win.C1TrueDBGrid
#End Region

Partial Friend Class frmChartOptions
    Inherits AlbeTix.frmBase

#Region "Controls"
#End Region

#Region "Class level variables"

#Region "Primary Data Objects"

#End Region

#Region "Forms"

#End Region

#Region "Grids"
#End Region

#Region "Collections"

#End Region

#Region "Data tables"
#End Region

#End Region

#Region "Pane functions"

    '----------------------------------------------------------------------------------
    Private Sub cmdPaneMoveUpRule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPaneMoveUpRule.Click, cmdPaneMoveDownRule.Click, muiMoveUpColorChartRule.Click, muiMoveDownColorChartRule.Click

        'Method to move a pane rule up or down one place.
        '-----
        'The row in the grid will change but the order of the dates doesn't - we just reverse
        'the names and priorities.


        Const csFUNCTION_NAME As String = "cmdPaneMoveUpRule_Click"

        ' Passed to the exception filter and appended to the logged stack text under the native
        ' exception heading; it starts empty.
        Dim sProgID As String = String.Empty

        Try

            ' True when the sender is either up control, the button or the menu item; both down
            ' controls share this handler and give False.
            Dim bMoveUp As Boolean
            Dim nPaneIndex, nAreaIndex As Integer
            Dim nPaneType As enuPCDChartZone
            Dim nRow, nBookmark As Integer
            Dim sArea As String
            Dim nPriority As Integer

            'Get current grid information
            '--
            nRow = tdbPanes.SelectedRows(0)
            ' CellText takes a bookmark, not a visible row index, so the selected row is converted
            ' first.
            nBookmark = tdbPanes.RowBookmark(nRow)
            sArea = tdbPanes.Columns.Item("Area").CellText(nBookmark)
            ' The Chart Zone cell holds the numeric zone, which is cast to enuPCDChartZone to find
            ' the pane.
            nPaneType = CType(CInt(tdbPanes.Columns.Item("Chart Zone").CellText(nBookmark)), enuPCDChartZone)
            ' The grid priority is passed to ChangePriority minus one; for example, grid priority
            ' 3 is passed as 2.
            nPriority = CInt(tdbPanes.Columns.Item("Priority").CellText(nBookmark))

            bMoveUp = ((sender Is cmdPaneMoveUpRule) Or (sender Is muiMoveUpColorChartRule))
            ' The pane is found by its chart zone, then the area is found by name within that
            ' pane.
            nPaneIndex = moTemplate.ColorChart.GetPaneIndex(nPaneType)
            nAreaIndex = moTemplate.ColorChart(nPaneIndex).GetAreaIndex((sArea))

            ' Changes only the rule order in the template; the grid selection is moved below to
            ' follow the rule.
            moTemplate.ColorChart(nPaneIndex).Item(nAreaIndex).ChangePriority(nPriority - 1, bMoveUp)

            ' Moving up from row 3 selects row 2; on the top row (0) the selection is left where
            ' it is.
            If nRow > 0 And bMoveUp Then
                moGridPanes.SelectRow(nRow - 1)
            End If
            ' Moving down selects the next row, unless the rule is already on the last row of the
            ' first split.
            If nRow < tdbPanes.Splits(0).Rows.Count - 1 And Not bMoveUp Then
                moGridPanes.SelectRow(nRow + 1)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            ' Runs only when the filter returns True; otherwise the exception is not caught here.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

#End Region

#Region "Indicators Tab"

    '----------------------------------------------------------------------------------
    Private Sub InitIndicatorsTab(ByVal oIni As CIni)

        ' Binds the indicator grid to its caption, its collection of all indicators, its CGrid
        ' wrapper and its backing DataTable.
        InitGrid(oIni, tdbIndicators, enuPlotType.ptIndicator, TL("Indicator"), mcolAllIndicators, moGridIndicators, mdtIndicators)

        'Set initial state of edit/duplicate buttons
        cmdEditIndicator.Enabled = tdbIndicators.SelectedRows.Count = 1
        ' Duplicate always starts in the same state as Edit.
        cmdDuplicateIndicator.Enabled = cmdEditIndicator.Enabled

    End Sub

    '----------------------------------------------------------------------------------
    Friend Sub UpdateIndicatorsTab()
        'Call any time the chart is changed such as adding/editing
        'indicators/systems.

        If mbInit Then Exit Sub

        ' Busy cursor is shown while UpdatePlots works; UpdatePlots gets both tables, so
        ' indicators and systems are handled together.
        goMouse.Busy()
        UpdatePlots(enuPlotType.ptIndicator, TL("Indicator"), tdbIndicators, mdtIndicators, mdtSystems)
        goMouse.Done()

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub TranslateForm_IndicatorsTab()

        ' Tab caption and tooltip go through TL so they follow the current language.
        tabIndicators.Text = TL("Indicators")
        ToolTip1.SetToolTip(tabIndicators, TL("Indicators plotted on the chart."))

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub EditIndicator_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditIndicator.Click, tdbIndicators.DoubleClick

        Const csFUNCTION_NAME As String = "EditIndicator_Click"
        Dim sProgID As String = String.Empty

        Try

            ' Reached from either the Edit button or a double-click on the grid; both edit the
            ' selected row of the indicator table.
            EditPlot(tdbIndicators, mdtIndicators, TL("Indicator"))

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Friend Sub TestDuplicateIndicator()

        Const csFUNCTION_NAME As String = "TestDuplicateIndicator"

        Dim oPlots As New CPlotTemplateCollectionCore

        'Force a selected row - always pick the first one we can from the list
        'If this results will create a system that is not enabled, so set the first one to enabled.

        If tdbIndicators.SelectedRows.Count <> 1 Then
            ' When zero or several rows are selected, the selection is forced to row 0 so
            ' DuplicatePlot has exactly one source row.
            tdbIndicators.SelectedRows.Clear()
            tdbIndicators.SelectedRows.Add(0)
        End If

        ' The first row is switched on before duplicating, so the copy is not disabled; the count
        ' check skips an empty table.
        If mdtIndicators.Rows.Count > 0 Then
            mdtIndicators.Rows(0)("Enabled") = True
        End If

        ' Passes True as the last argument, where the Duplicate button handler passes False.
        DuplicatePlot(tdbIndicators, enuPlotType.ptIndicator, TL("Indicator"), mcolAllIndicators, moGridIndicators, mdtIndicators, True)

        ' Saves the template and then reloads it, so the duplicate is stored before it is read
        ' back.
        moTemplate.Save()
        moTemplate.Refresh()

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub cmdDuplicateIndicator_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDuplicateIndicator.Click

        Const csFUNCTION_NAME As String = "cmdDuplicateIndicator_Click"

        Dim sProgID As String = String.Empty

        Try

            ' Duplicates the selected indicator through the shared plot helper.
            DuplicatePlot(tdbIndicators, enuPlotType.ptIndicator, TL("Indicator"), mcolAllIndicators, moGridIndicators, mdtIndicators, False)

            ' Returns focus to the grid, then lines up the CGrid selection with the grid's first
            ' selected row.
            tdbIndicators.Focus()
            Call SetupGridRow(tdbIndicators, moGridIndicators)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub cmdAllIndicatorsOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAllIndicatorsOff.Click

        Const csFUNCTION_NAME As String = "cmdAllIndicatorsOff_Click"
        Dim sProgID As String = String.Empty

        Try

            ' No indicator stays enabled after this, so Edit and Duplicate are switched off at
            ' once.
            cmdEditIndicator.Enabled = False
            cmdDuplicateIndicator.Enabled = False

            AllPlotsOff(enuPlotType.ptIndicator, mdtIndicators)
            ' Switching indicators off changes the template's plot list, so the Index column of
            ' the systems table is rebuilt from the new plot positions.
            PopulatePlotsIndexToDataTable(mdtSystems)

            tdbIndicators.Focus()
            Call SetupGridRow(tdbIndicators, moGridIndicators)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub tdbIndicators_BeforeColEdit(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColEditEventArgs) Handles tdbIndicators.BeforeColEdit

        Const csFUNCTION_NAME As String = "tdbIndicators_BeforeColEdit"

        Dim sProgID As String = String.Empty

        Try

            'Handle enabling/disabling a grid row via the checkbox.

            'Exit if not clicking on checkbox.
            If e.Column.DataColumn.DataField.CompareTo("Enabled") <> 0 Then Exit Sub

            ' The grid's own edit is cancelled; the checkbox is toggled by hand in
            ' ProcessBeforeColEdit, so the value changes only once.
            e.Cancel = True

            ' Shared with the systems grid; the plot type picks which tab is refreshed afterwards.
            ProcessBeforeColEdit(enuPlotType.ptIndicator, e.ColIndex, tdbIndicators, moGridIndicators, cmdEditIndicator, cmdDuplicateIndicator)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub tdbIndicators_AfterUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbIndicators.AfterUpdate

        Const csFUNCTION_NAME As String = "tdbIndicators_AfterUpdate"

        Dim sProgID As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub tdbIndicators_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tdbIndicators.KeyUp

        Const csFUNCTION_NAME As String = "tdbIndicators_KeyUp"

        Dim sProgID As String = String.Empty

        Try

            ' Space and Enter toggle the row, Left narrows the selection; the details are in
            ' ProcessKeyUp.
            ProcessKeyUp(enuPlotType.ptIndicator, e, tdbIndicators, moGridIndicators, cmdEditIndicator, cmdDuplicateIndicator)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub ProcessBeforeColEdit(ByVal nUpdateType As enuPlotType, ByVal ncolIndex As Integer, ByRef otdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByRef oGrid As CGrid, ByRef btnEdit As Button, ByRef btnDup As Button)

        'UPGRADE_WARNING: Couldn't resolve default property of object otdbGrid.Columns(ncolIndex).Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        otdbGrid.Col = 1
        ' Flips the Enabled value of the current row in the clicked column; RefreshRow then shows
        ' the change in the grid.
        otdbGrid.Columns(ncolIndex).Value = Not CBool(otdbGrid.Columns(ncolIndex).Value)
        '----
        'Make sure that the dropped checkbox changes are now updated.
        otdbGrid.RefreshRow()

        'Set state of edit and duplicate buttons
        'UPGRADE_WARNING: Couldn't resolve default property of object otdbGrid.Columns(ncolIndex).Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        btnEdit.Enabled = CBool(otdbGrid.Columns(ncolIndex).Value)
        'UPGRADE_WARNING: Couldn't resolve default property of object otdbGrid.Columns(ncolIndex).Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        btnDup.Enabled = CBool(otdbGrid.Columns(ncolIndex).Value)
        '--

        'Handle the row selection.
        oGrid.UpdateRowSelections(False)

        ' Pushes the toggled state to the chart through the matching tab update, which does
        ' nothing while mbInit is set.
        Select Case nUpdateType
            Case enuPlotType.ptSystem
                UpdateSystemsTab()
            Case enuPlotType.ptIndicator
                UpdateIndicatorsTab()
        End Select

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub moGridIndicators_SelectionChanged() Handles moGridIndicators.SelectionChanged

        Const csFUNCTION_NAME As String = "moGridIndicators_SelectionChanged"

        Dim sProgID As String = String.Empty

        Try

            Dim nRow As Integer

            ' Zero or several selected rows disable both buttons, so Edit and Duplicate act on a
            ' single row only.
            If tdbIndicators.SelectedRows.Count <> 1 Then

                cmdEditIndicator.Enabled = False
                cmdDuplicateIndicator.Enabled = False
                Exit Sub

            End If

            ' The first selected row's Enabled cell decides the buttons; a row that is switched
            ' off cannot be edited or duplicated.
            nRow = tdbIndicators.SelectedRows.Item(0)
            cmdEditIndicator.Enabled = CBool(tdbIndicators.Columns("Enabled").CellValue(nRow))
            cmdDuplicateIndicator.Enabled = cmdEditIndicator.Enabled

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub
#End Region

#Region "Systems Tab"

    '----------------------------------------------------------------------------------
    Private Sub InitSystemsTab(ByVal oIni As CIni)

        ' Same setup as the indicator grid, using the systems collection, its CGrid wrapper and
        ' its table.
        InitGrid(oIni, tdbSystems, enuPlotType.ptSystem, "System", mcolAllSystems, moGridSystems, mdtSystems)

        'Set initial state of edit/duplicate buttons
        cmdEditSystem.Enabled = tdbSystems.SelectedRows.Count = 1
        cmdDuplicateSystem.Enabled = cmdEditSystem.Enabled

    End Sub

    '----------------------------------------------------------------------------------
    Friend Sub UpdateSystemsTab()
        'Call any time the chart is changed such as adding/editing
        'indicators/systems.

        If mbInit Then Exit Sub

        goMouse.Busy()
        ' Same refresh as the indicator tab with the system plot type; both tables are again
        ' passed together.
        UpdatePlots(enuPlotType.ptSystem, TL("System"), tdbSystems, mdtIndicators, mdtSystems)
        goMouse.Done()

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub TranslateForm_SystemsTab()

        ' Tab caption and tooltip are translated through TL.
        tabSystems.Text = TL("Systems")
        ToolTip1.SetToolTip(tabSystems, TL("Systems plotted on the chart."))

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub EditSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tdbSystems.DoubleClick, cmdEditSystem.Click

        Const csFUNCTION_NAME As String = "EditSystem_Click"
        Dim sProgID As String = String.Empty

        Try

            ' Reached from either the Edit button or a double-click on the systems grid.
            EditPlot(tdbSystems, mdtSystems, TL("System"))

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub SetupGridRow(ByRef otdbGrid As C1TrueDBGrid, ByRef oGrid As CGrid)

        ' With nothing selected, the grid and its wrapper are left unchanged.
        If otdbGrid.SelectedRows.Count > 0 Then
            ' Clears the CGrid selection and selects the first selected grid row; then the current
            ' row and bookmark move to that row. Any other selected rows are dropped.
            oGrid.ClearRowSelections()
            oGrid.SelectRow(otdbGrid.SelectedRows(0)) ' could be an issue here with only the first selected row being selected
            otdbGrid.Row = otdbGrid.SelectedRows(0)
            otdbGrid.Bookmark = otdbGrid.Row
        End If

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub cmdDuplicateSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDuplicateSystem.Click

        Const csFUNCTION_NAME As String = "cmdDuplicateSystem_Click"

        Dim sProgID As String = String.Empty

        Try

            ' Uses the same shared duplicate path as indicators, with the system plot type and
            ' tables.
            DuplicatePlot(tdbSystems, enuPlotType.ptSystem, TL("System"), mcolAllSystems, moGridSystems, mdtSystems, False)

            ' Keeps the CGrid selection in line with the grid after the duplicate is added.
            SetupGridRow(tdbSystems, moGridSystems)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub PopulatePlotsIndexToDataTable(ByVal dtData As DataTable)
        ' Rewrites the Index column of dtData with each plot's position in the template's current
        ' plot list, matched by ProgID.
        Dim i, j As Integer
        Dim oPlots As New CPlotTemplateCollectionCore

        'Get the plot templates
        moTemplate.GetPlots(oPlots)

        For i = 0 To dtData.Rows.Count - 1
            For j = 0 To oPlots.Count - 1
                ' Only enabled rows whose Index is above 0 are updated. Because the test is made
                ' inside the inner loop, a row set to 0 by a match at position 0 is not changed
                ' again. Example: Index 4, with the ProgID found at position 2 of the plot list,
                ' becomes 2.
                If CBool(dtData.Rows(i)("Enabled")) And CInt(dtData.Rows(i)("Index")) > 0 Then
                    ' If the same ProgID appears more than once, a later match overwrites an
                    ' earlier one, unless an earlier match set the Index to 0.
                    If oPlots.Item(j).ProgID = CStr(dtData.Rows(i)("ProgID")) Then dtData.Rows(i)("Index") = j
                End If
            Next
        Next
        ' The temporary plot collection is disposed as soon as the indexes are written.
        oPlots.Dispose()
        oPlots = Nothing

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub cmdAllSystemsOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAllSystemsOff.Click

        Const csFUNCTION_NAME As String = "cmdAllSystemsOff_Click"
        Dim sProgID As String = String.Empty

        Try

            ' Every system is being switched off, so Edit and Duplicate cannot apply and are
            ' disabled first.
            cmdEditSystem.Enabled = False
            cmdDuplicateSystem.Enabled = False

            AllPlotsOff(enuPlotType.ptSystem, mdtSystems)
            ' The indicator table's Index column is rebuilt because the template's plot list
            ' changed.
            PopulatePlotsIndexToDataTable(mdtIndicators)

            tdbSystems.Focus()
            SetupGridRow(tdbSystems, moGridSystems)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub tdbSystems_BeforeColEdit(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColEditEventArgs) Handles tdbSystems.BeforeColEdit

        Const csFUNCTION_NAME As String = "tdbSystems_BeforeColEdit"

        Dim sProgID As String = String.Empty

        Try

            'Handle enabling/disabling a grid row via the checkbox.

            'Exit if not clicking on checkbox.
            If e.Column.DataColumn.DataField.CompareTo("Enabled") <> 0 Then Exit Sub

            ' Cancels the grid's own edit; ProcessBeforeColEdit toggles the value instead.
            e.Cancel = True

            ' Shared toggle routine, passed the systems grid, its wrapper and its buttons.
            ProcessBeforeColEdit(enuPlotType.ptSystem, e.ColIndex, tdbSystems, moGridSystems, cmdEditSystem, cmdDuplicateSystem)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub tdbSystems_AfterUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbSystems.AfterUpdate

        Const csFUNCTION_NAME As String = "tdbSystems_AfterUpdate"

        Dim sProgID As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub ProcessKeyUp(ByVal nUpdateType As enuPlotType, ByVal e As System.Windows.Forms.KeyEventArgs, ByRef otdbGrid As C1TrueDBGrid, ByRef oGrid As CGrid, ByRef btnEdit As Button, ByRef btnDup As Button)

        Const csFUNCTION_NAME As String = "ProcessKeyUp"

        Dim sProgID As String = String.Empty

        Try

            Dim nRow As Integer

            ' Defaults to row 0 when nothing is selected.
            nRow = 0
            If otdbGrid.SelectedRows.Count > 0 Then
                nRow = otdbGrid.SelectedRows.Item(0)
                ' Moves the current row and bookmark to the first selected row, so the Enabled
                ' column value read below belongs to that row.
                otdbGrid.Row = nRow
                otdbGrid.Bookmark = nRow

                ' Space or Enter flips the row's Enabled checkbox, refreshes the row and sets Edit
                ' and Duplicate to the new state. It then updates the CGrid selection and
                ' refreshes the matching tab.
                If e.KeyCode = Keys.Space Or e.KeyCode = Keys.Enter Then
                    'Toggle the current enabled state. Note that the state of the row itself is NOT changed here.
                    'UPGRADE_WARNING: Couldn't resolve default property of object otdbGrid.Columns().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    otdbGrid.Columns("Enabled").Value = Not CBool(otdbGrid.Columns("Enabled").Value)
                    '----
                    'Make sure that the dropped checkbox changes are now updated.
                    otdbGrid.RefreshRow()

                    'Set state of edit and duplicate buttons
                    'UPGRADE_WARNING: Couldn't resolve default property of object otdbGrid.Columns().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    btnEdit.Enabled = CBool(otdbGrid.Columns("Enabled").Value)
                    'UPGRADE_WARNING: Couldn't resolve default property of object otdbGrid.Columns().Value. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    btnDup.Enabled = CBool(otdbGrid.Columns("Enabled").Value)
                    '----

                    'Handle the row selection.
                    oGrid.UpdateRowSelections(False)

                    ' Sends the toggle to the chart through the tab that owns this grid.
                    Select Case nUpdateType
                        Case enuPlotType.ptSystem
                            UpdateSystemsTab()
                        Case enuPlotType.ptIndicator
                            UpdateIndicatorsTab()
                    End Select

                ElseIf e.KeyCode = Keys.Left Then
                    ' Left arrow narrows the selection to the single row at the current bookmark.
                    otdbGrid.SelectedRows.Clear()
                    otdbGrid.SelectedRows.Add(otdbGrid.Bookmark)
                    otdbGrid.RefreshRow()
                End If

            ElseIf otdbGrid.Col = 0 Then ' If no row selected
                ' With no selected row while the cursor is in column 0, the bookmarked row is
                ' selected in the wrapper and the cursor moves to column 1.
                oGrid.ClearRowSelections()
                oGrid.SelectRow(otdbGrid.Bookmark)
                otdbGrid.Col = 1
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub tdbSystems_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tdbSystems.KeyUp

        Const csFUNCTION_NAME As String = "tdbSystems_KeyUp"

        Dim sProgID As String = String.Empty

        Try
            ' Same key handling as the indicator grid, with the systems controls.
            ProcessKeyUp(enuPlotType.ptSystem, e, tdbSystems, moGridSystems, cmdEditSystem, cmdDuplicateSystem)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

    '----------------------------------------------------------------------------------
    Private Sub moGridSystems_SelectionChanged() Handles moGridSystems.SelectionChanged

        Const csFUNCTION_NAME As String = "moGridSystems_SelectionChanged"

        Dim sProgID As String = String.Empty

        Try

            Dim nRow As Integer

            ' Edit and Duplicate stay off unless exactly one row is selected.
            If tdbSystems.SelectedRows.Count <> 1 Then

                cmdEditSystem.Enabled = False
                cmdDuplicateSystem.Enabled = False
                Exit Sub

            End If

            nRow = tdbSystems.SelectedRows.Item(0)
            ' The selected row's Enabled cell decides both buttons; Duplicate always copies Edit's
            ' state.
            cmdEditSystem.Enabled = CBool(tdbSystems.Columns("Enabled").CellValue(nRow))
            cmdDuplicateSystem.Enabled = cmdEditSystem.Enabled

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sProgID)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, True)
        End Try

    End Sub

#End Region

#Region "Statistics Tab"

    '----------------------------------------------------------------------------------
    Private Sub InitStatisticsTab()

        Dim namChartFields() As enuChartField
        Dim nNumDisplay As Integer

        ' Fills nNumDisplay and the array of chart fields from the template's real-time statistics
        ' settings.
        moTemplate.GetRTStats(nNumDisplay, namChartFields)

        ' Fourteen combo boxes read slots 0 through 13 of the same field array in order; each is
        ' also given the display count.
        InitStatisticsComboBox(cmbField01, namChartFields, 0, nNumDisplay)
        InitStatisticsComboBox(cmbField02, namChartFields, 1, nNumDisplay)
        InitStatisticsComboBox(cmbField03, namChartFields, 2, nNumDisplay)
        InitStatisticsComboBox(cmbField04, namChartFields, 3, nNumDisplay)
        InitStatisticsComboBox(cmbField05, namChartFields, 4, nNumDisplay)
        InitStatisticsComboBox(cmbField06, namChartFields, 5, nNumDisplay)
        InitStatisticsComboBox(cmbField07, namChartFields, 6, nNumDisplay)
        InitStatisticsComboBox(cmbField08, namChartFields, 7, nNumDisplay)
        InitStatisticsComboBox(cmbField09, namChartFields, 8, nNumDisplay)
        InitStatisticsComboBox(cmbField10, namChartFields, 9, nNumDisplay)
        InitStatisticsComboBox(cmbField11, namChartFields, 10, nNumDisplay)
        InitStatisticsComboBox(cmbField12, namChartFields, 11, nNumDisplay)
        InitStatisticsComboBox(cmbField13, namChartFields, 12, nNumDisplay)
        InitStatisticsComboBox(cmbField14, namChartFields, 13, nNumDisplay)

    End Sub

#End Region

End Class
