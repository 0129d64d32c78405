' Keeps the rule grid tdbPanes, backed by the table mdtPanes, in step with the color chart in
' moTemplate. Each moTemplate rule event is handled by finding the matching mdtPanes row by chart
' zone, area and priority, then copying the changed value into that row. A delete request from the
' user only calls the template's DeleteColorChartRule and does not touch mdtPanes; rows are
' removed and renumbered in the ColorChartRuleDeleted handler. tdbPanes is owner-drawn so that
' pane-title rows, area-title rows and rule rows are indented by zero, one and two row heights,
' and the color column shows as a swatch. Rules can be inserted from a dropdown of named formulas
' or from the criteria library dialog, and both routes end in InsertLibraryRule.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Runtime.InteropServices
Imports C1.Win.C1TrueDBGrid
Imports AlbeTix.modOTError
Imports AlbeTix.modOTFunctions
Imports AlbeTix.enuCOLORCHARTeffects
Imports AlbeTix.enuPCDChartZone
Imports OTUtility2008.modDBUtils
Imports OTUtility2008.modMath
Imports System.ComponentModel
Imports AlbeTix
Imports OTSharedSource2008

Partial Friend Class frmChartOptions
    Inherits AlbeTix.frmBase

#Region " Windows Form Designer generated code "

#End Region

    Private Sub moTemplate_ColorChartRuleAdded(oChartTemplate As CChartTemplate, _
                    nPaneIndex As Integer, nAreaIndex As Integer, nRuleIndex As Integer) Handles moTemplate.ColorChartRuleAdded
        Const sPROC As String = "moTemplate_ColorChartRuleAdded"

        Dim sMsg As String = String.Empty

        Try

            Dim oPane As CColorPane
            Dim oArea As CColorPaneArea

            ' Resolve the pane and area from the event's indexes so that their chart zone and area
            ' name can be passed on or used as a row key.
            oPane = oChartTemplate.ColorChart.Item(nPaneIndex)
            oArea = oPane.Item(nAreaIndex)

            ' The pane's zone, the area name and the rule's priority, text, symbol and color are
            ' all read from the template, so the added row reflects the template's state rather
            ' than the grid's.
            SetupColorChartRule(oPane.ChartZone, oArea.Area, oArea.Item(nRuleIndex), oArea.Rule(nRuleIndex), oArea.Symbol(nRuleIndex), oArea.Color(nRuleIndex), True)

            'Refresh selection
            moGridPanes_SelectionChanged()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try

    End Sub

    Private Sub moTemplate_ColorChartRuleChanged(oChartTemplate As CChartTemplate, _
                    nPaneIndex As Integer, nAreaIndex As Integer, nRuleIndex As Integer, sOldRule As String) Handles moTemplate.ColorChartRuleChanged
        Const sPROC As String = "moTemplate_ColorChartRuleChanged"

        Dim sMsg As String = String.Empty

        Try


            Dim oPane As CColorPane
            Dim oArea As CColorPaneArea
            Dim oRow As DataRow

            oPane = oChartTemplate.ColorChart.Item(nPaneIndex)
            oArea = oPane.Item(nAreaIndex)

            ' A row is matched on zone, area and priority, where the priority is the value
            ' oArea.Item returns for the rule index. A null Area is read as "" and a null Priority
            ' as 0. Only the first matching row is updated.
            For Each oRow In mdtPanes.Rows
                If CInt(oRow.Item("Chart Zone")) = oPane.ChartZone And _
                        CStr(ScreenForNull(oRow.Item("Area"), "")) = oArea.Area And _
                        CInt(ScreenForNull(oRow.Item("Priority"), 0)) = oArea.Item(nRuleIndex) Then
                    oRow.Item("Criteria Rule") = oArea.Rule(nRuleIndex)
                    Exit For
                End If
            Next oRow


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try

    End Sub

    Private Sub moTemplate_ColorChartColorChanged(oChartTemplate As CChartTemplate, _
                    nPaneIndex As Integer, nAreaIndex As Integer, nRuleIndex As Integer, nOldColor As Integer) Handles moTemplate.ColorChartColorChanged
        Const sPROC As String = "moTemplate_ColorChartColorChanged"

        Dim sMsg As String = String.Empty

        Try

            Dim oPane As CColorPane
            Dim oArea As CColorPaneArea
            Dim oRow As DataRow

            oPane = oChartTemplate.ColorChart.Item(nPaneIndex)
            oArea = oPane.Item(nAreaIndex)

            For Each oRow In mdtPanes.Rows
                If CInt(oRow.Item("Chart Zone")) = oPane.ChartZone And _
                        CStr(ScreenForNull(oRow.Item("Area"), "")) = oArea.Area And _
                        CInt(ScreenForNull(oRow.Item("Priority"), 0)) = oArea.Item(nRuleIndex) Then
                    ' Color is stored as the string form of the OLE color integer.
                    ' tdbPanes_OwnerDrawCell parses it back with CInt and ColorTranslator.FromOle,
                    ' so both sides must keep this format.
                    oRow.Item("Color") = CStr(ColorTranslator.ToOle(oArea.Color(nRuleIndex)))
                    Exit For
                End If
            Next oRow


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try

    End Sub

    Private Sub moTemplate_ColorChartSymbolChanged(oChartTemplate As CChartTemplate, _
                    nPaneIndex As Integer, nAreaIndex As Integer, nRuleIndex As Integer, sOldSymbol As String) Handles moTemplate.ColorChartSymbolChanged
        Const sPROC As String = "moTemplate_ColorChartSymbolChanged"

        Dim sMsg As String = String.Empty

        Try

            Dim oPane As CColorPane
            Dim oArea As CColorPaneArea
            Dim oRow As DataRow

            oPane = oChartTemplate.ColorChart.Item(nPaneIndex)
            oArea = oPane.Item(nAreaIndex)

            For Each oRow In mdtPanes.Rows
                If CInt(oRow.Item("Chart Zone")) = oPane.ChartZone And _
                        CStr(ScreenForNull(oRow.Item("Area"), "")) = oArea.Area And _
                        CInt(ScreenForNull(oRow.Item("Priority"), 0)) = oArea.Item(nRuleIndex) Then
                    ' The symbol is copied as is. The owner-draw code shows it as plain text in
                    ' the Symbol column.
                    oRow.Item("Symbol") = oArea.Symbol(nRuleIndex)
                    Exit For
                End If
            Next oRow

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try
    End Sub

    Private Sub moTemplate_ColorChartPriorityChanged(oChartTemplate As CChartTemplate, _
                    nPaneIndex As Integer, nAreaIndex As Integer, nRuleIndex As Integer, nNewRuleIndex As Integer) Handles moTemplate.ColorChartPriorityChanged
        Const sPROC As String = "moTemplate_ColorChartPriorityChanged"

        Dim sMsg As String = String.Empty

        Try

            Dim oPane As CColorPane
            Dim oArea As CColorPaneArea
            Dim oRowA As DataRow = Nothing
            Dim oRowB As DataRow = Nothing
            Dim oRow As DataRow

            oPane = oChartTemplate.ColorChart.Item(nPaneIndex)
            oArea = oPane.Item(nAreaIndex)

            ' A single pass looks for two rows: oRowB holds the rule's current priority and oRowA
            ' holds the priority at the new index. Nothing is swapped until both have been found,
            ' so if either priority has no row, the table stays as it was.
            For Each oRow In mdtPanes.Rows
                If CInt(oRow.Item("Chart Zone")) = oPane.ChartZone And _
                        CStr(ScreenForNull(oRow.Item("Area"), "")) = oArea.Area And _
                        CInt(ScreenForNull(oRow.Item("Priority"), 0)) = oArea.Item(nRuleIndex) Then
                    oRowB = oRow
                End If
                If CInt(oRow.Item("Chart Zone")) = oPane.ChartZone And _
                        CStr(ScreenForNull(oRow.Item("Area"), "")) = oArea.Area And _
                        CInt(ScreenForNull(oRow.Item("Priority"), 0)) = oArea.Item(nNewRuleIndex) Then
                    oRowA = oRow
                End If

                ' The Priority cells are left alone and the other three columns are exchanged, so
                ' the two rows swap contents while keeping their positions in order. For example,
                ' if rows with priorities 2 and 3 hold rules X and Y, afterwards 2 holds Y and 3
                ' holds X.
                If (oRowB IsNot Nothing) AndAlso (oRowA IsNot Nothing) Then
                    ' Row A's values are saved first because they are overwritten before they are
                    ' written into row B. If both indexes match the same row, the swap writes back
                    ' the same values.
                    Dim priorColor As String = CStr(oRowA.Item("Color"))
                    Dim priorCriteria As String = CStr(oRowA.Item("Criteria Rule"))
                    Dim priorSymbol As String = CStr(oRowA.Item("Symbol"))

                    oRowA.Item("Criteria Rule") = oRowB.Item("Criteria Rule")
                    oRowA.Item("Color") = oRowB.Item("Color")
                    oRowA.Item("Symbol") = oRowB.Item("Symbol")

                    oRowB.Item("Criteria Rule") = priorCriteria
                    oRowB.Item("Color") = priorColor
                    oRowB.Item("Symbol") = priorSymbol
                    Exit For
                End If
            Next oRow

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try
    End Sub

    Private Sub moTemplate_ColorChartRuleDeleted(oChartTemplate As CChartTemplate, nPaneIndex As Integer, nAreaIndex As Integer, nRuleIndex As Integer, _
                    nOldPriority As Integer, sOldRule As String, nOldColor As Integer) Handles moTemplate.ColorChartRuleDeleted
        Const sPROC As String = "moTemplate_ColorChartRuleDeleted"

        Dim sMsg As String = String.Empty

        Try

            Dim lIndex As Integer

            Dim oPane As CColorPane
            Dim oArea As CColorPaneArea

            oPane = oChartTemplate.ColorChart.Item(nPaneIndex)
            oArea = oPane.Item(nAreaIndex)

            Dim oRow As DataRow

            lIndex = 0
            ' A While loop with an explicit index is used instead of For Each because the loop
            ' deletes rows and changes Priority values as it walks.
            While lIndex < mdtPanes.Rows.Count
                oRow = mdtPanes.Rows.Item(lIndex)
                ' The deleted rule is matched by nOldPriority from the event and not through
                ' oArea.Item.
                If CInt(oRow.Item("Chart Zone")) = oPane.ChartZone And _
                        CStr(ScreenForNull(oRow.Item("Area"), "")) = oArea.Area And _
                        CInt(ScreenForNull(oRow.Item("Priority"), 0)) = nOldPriority Then

                    oRow.Delete()
                    'Select Another Row if Rule is deleted
                    moGridPanes.SelectRow(lIndex - 1)

                    ' The template is refreshed right after the row is deleted and before the
                    ' later rows are renumbered.
                    moTemplate.Refresh()

                    ' The index is stepped back so that, after the increment below, the same
                    ' position is checked again, because a row removed from Rows shifts every
                    ' later row down by one.
                    lIndex = lIndex - 1
                ElseIf CInt(oRow.Item("Chart Zone")) = oPane.ChartZone And _
                        CStr(ScreenForNull(oRow.Item("Area"), "")) = oArea.Area And _
                        CInt(ScreenForNull(oRow.Item("Priority"), 0)) > nOldPriority Then

                    ' Each later rule in the same zone and area moves up by one, so priorities
                    ' stay contiguous. For example, deleting priority 2 from 1, 2, 3, 4 leaves 1,
                    ' 2, 3, with the old 3 and 4 renumbered to 2 and 3.
                    oRow.Item("Priority") = CInt(oRow.Item("Priority")) - 1
                End If
                lIndex = lIndex + 1
            End While


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                   ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try
    End Sub

    ''' <summary>
    ''' Also handles the delete item on the menu. It needs at least one selected row and uses only
    ''' the first one.
    ''' </summary>
    Private Sub cmdPaneDeleteRule_Click(sender As Object, e As EventArgs) Handles cmdPaneDeleteRule.Click, muiDeleteColorChartRule.Click
        Const sPROC As String = "cmdPaneDeleteRule_Click"

        Dim sMsg As String = String.Empty
        Dim nRowIndex As Integer
        Dim sArea As String
        Dim ePane As enuPCDChartZone
        Dim nPriority As Integer

        Try

            ' RowBookmark turns the selection entry into the row index that CellText expects.
            nRowIndex = tdbPanes.RowBookmark(tdbPanes.SelectedRows(0))

            sArea = tdbPanes.Columns.Item("Area").CellText(nRowIndex)
            ePane = CType(CInt(tdbPanes.Columns.Item("Chart Zone").CellText(nRowIndex)), enuPCDChartZone)
            nPriority = CInt(tdbPanes.Columns.Item("Priority").CellText(nRowIndex))

            ' Zone, area and priority are the same key the event handlers use to find rows. The
            ' grid's row is removed only when ColorChartRuleDeleted is handled.
            moTemplate.ColorChart.DeleteColorChartRule(ePane, sArea, nPriority)


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try
    End Sub

    Private Sub tdbPanes_OwnerDrawCell(sender As Object, e As OwnerDrawCellEventArgs) Handles tdbPanes.OwnerDrawCell
        Const sPROC As String = "tdbPanes_OwnerDrawCell"

        Dim sMsg As String = String.Empty

        Try

            Dim nRowIndex As Integer
            Dim sText As String
            Dim bPane As Boolean
            Dim bArea As Boolean
            Dim nFirstTextPoint As Integer
            Dim oBackBrush As SolidBrush = Nothing
            Dim oTextBrush As SolidBrush
            Dim oSplit As C1.Win.C1TrueDBGrid.Split
            Dim oFont As Font
            Dim oColorBrush As SolidBrush
            Dim oPen As Pen
            oPen = New Pen(tdbPanes.RowDivider.Color)

            oSplit = tdbPanes.Splits(e.Split)

            ' The hidden Row Type column decides the layout. Pane titles and area titles are drawn
            ' across the row, while rule rows get per-column cells.
            bPane = (tdbPanes.Columns.Item("Row Type").CellText(e.Row) = ROW_TYPE_PANE_TITLE)
            bArea = (tdbPanes.Columns.Item("Row Type").CellText(e.Row) = ROW_TYPE_AREA_TITLE)

            ' The selected style is used only if e.Row appears in SelectedRows. Otherwise the
            ' split's normal style is used below, and a null oBackBrush is the sign that no match
            ' was found.
            For nRowIndex = 0 To tdbPanes.SelectedRows.Count - 1
                If tdbPanes.SelectedRows(nRowIndex) = e.Row Then
                    oBackBrush = New SolidBrush(oSplit.SelectedStyle.BackColor)
                    oTextBrush = New SolidBrush(oSplit.SelectedStyle.ForeColor)
                    oFont = oSplit.SelectedStyle.Font
                    Exit For
                End If
            Next
            If oBackBrush Is Nothing Then
                oBackBrush = New SolidBrush(oSplit.Style.BackColor)
                oTextBrush = New SolidBrush(oSplit.Style.ForeColor)
                oFont = oSplit.Style.Font
            End If

            ' The indent is a multiple of the cell height. With an 18-pixel row, pane text starts
            ' at 0, area text at 18 and rule text at 36.
            If bPane Then
                sText = tdbPanes.Columns.Item("Pane").CellText(e.Row)
                nFirstTextPoint = 0
            ElseIf bArea Then
                sText = tdbPanes.Columns("Area").CellText(e.Row)
                nFirstTextPoint = e.CellRect.Height
            Else
                sText = e.Text
                nFirstTextPoint = e.CellRect.Height * 2
            End If

            ' The Priority column carries the indent. Its background rectangle starts at Left plus
            ' the indent but keeps the full cell width, so the fill runs past the cell's right
            ' edge by the indent.
            If e.Column.Name = "Priority" Then
                e.Graphics.FillRectangle(oBackBrush, e.CellRect.Left + nFirstTextPoint, e.CellRect.Top, _
                                          e.CellRect.Width, e.CellRect.Height)
                If Not bPane And Not bArea Then
                    e.Graphics.DrawString(sText, oFont, oTextBrush, e.CellRect.Left + nFirstTextPoint, e.CellRect.Y)
                Else
                    ' For title rows the x position is the raw indent, not offset by
                    ' CellRect.Left, so the title is placed from the grid's left side instead of
                    ' from within the cell.
                    e.Graphics.DrawString(sText, oFont, oTextBrush, nFirstTextPoint, e.CellRect.Y)
                End If

                e.Graphics.DrawLine(oPen, e.CellRect.Left + nFirstTextPoint, e.CellRect.Bottom - 1, e.CellRect.Right + nFirstTextPoint, e.CellRect.Bottom - 1)
            ElseIf e.Column.Name = "Criteria Rule" Then
                e.Graphics.FillRectangle(oBackBrush, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
                If bPane Or bArea Then
                    ' Title rows are drawn the same way in the Criteria Rule column. Rule rows get
                    ' their text at the cell's left edge and a vertical divider line on the left.
                    e.Graphics.DrawString(sText, oFont, oTextBrush, nFirstTextPoint, e.CellRect.Y)
                Else
                    e.Graphics.DrawString(sText, oFont, oTextBrush, e.CellRect.Left, e.CellRect.Y)
                    e.Graphics.DrawLine(oPen, e.CellRect.Left, e.CellRect.Top, e.CellRect.Left, e.CellRect.Bottom - 1)
                End If
                e.Graphics.DrawLine(oPen, e.CellRect.Left, e.CellRect.Bottom - 1, e.CellRect.Right, e.CellRect.Bottom - 1)
            Else
                ' In the remaining columns, title rows get only a background fill, so nothing but
                ' the title text from the earlier columns shows on those rows.
                If bPane Or bArea Then
                    e.Graphics.FillRectangle(oBackBrush, e.CellRect)
                Else
                    If e.Column.Name = "Symbol" Then
                        e.Graphics.FillRectangle(oBackBrush, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
                        e.Graphics.DrawString(sText, oFont, oTextBrush, e.CellRect.Left, e.CellRect.Top)
                    Else
                        ' Any column that is not Symbol is painted as a color swatch, which
                        ' requires its text to be an integer OLE color in the format written by
                        ' moTemplate_ColorChartColorChanged.
                        oColorBrush = New SolidBrush(ColorTranslator.FromOle(CInt(e.Text)))
                        e.Graphics.FillRectangle(oColorBrush, e.CellRect)
                        oColorBrush.Dispose()
                    End If


                    e.Graphics.DrawLine(oPen, e.CellRect.Left, e.CellRect.Top, e.CellRect.Left, e.CellRect.Bottom - 1)
                End If
                e.Graphics.DrawLine(oPen, e.CellRect.Left, e.CellRect.Bottom - 1, e.CellRect.Right, e.CellRect.Bottom - 1)
            End If

            oTextBrush.Dispose()
            oBackBrush.Dispose()
            oPen.Dispose()
            ' Setting Handled stops the grid from painting its default content over this drawing.
            e.Handled = True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try
    End Sub

    Private Sub ctlLibrary_Click(sender As Object, e As EventArgs) Handles ctlLibrary.Click
        Const sPROC As String = "ctlLibrary_Click"

        Dim sMsg As String = String.Empty

        Try

            Dim frmCrit As OTVBA2008.frmCriteriaLibrary

            frmCrit = New OTVBA2008.frmCriteriaLibrary
            ' The handler is attached before ShowDialog, so rules can be inserted while the modal
            ' library dialog is still open. It is detached once the dialog has been closed and
            ' disposed.
            AddHandler frmCrit.InsertButtonClick, AddressOf InsertLibraryRuleClick
            ' Also wired to the "Open Criteria Library..." item that ctlLibrary_DropdownClick adds
            ' to the dropdown.
            frmCrit.Initialize(False)
            frmCrit.ShowDialog()
            frmCrit.Dispose()
            RemoveHandler frmCrit.InsertButtonClick, AddressOf InsertLibraryRuleClick

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
               ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try
    End Sub

    Private Sub ctlLibrary_DropdownClick(sender As Object, e As EventArgs) Handles ctlLibrary.DropdownClick
        Const sPROC As String = "ctlLibrary_DropdownClick"

        Dim sMsg As String = String.Empty

        Try

            Dim lIndex As Integer
            Dim oMenuItem As MenuItem
            Dim oNFMgr As OTVBA2008.CNamedFormulaMgr = OTVBA2008.CNamedFormulaMgr.GetInstance
            Dim cNFs As SortedList

            ' The menu is rebuilt on every dropdown from the named formula manager's technical
            ' formulas. Because they come from a SortedList, the items appear in key order.
            oNFMgr.Initialize()
            cNFs = oNFMgr.TechnicalFormulaCollection
            If cNFs IsNot Nothing Then
                For lIndex = 0 To cNFs.Count - 1
                    oMenuItem = mnuLibrary.MenuItems.Add(DirectCast(cNFs.GetByIndex(lIndex), OTVBA2008.CNamedFormula).FormulaName)
                    AddHandler oMenuItem.Click, AddressOf ClickLibraryItem
                Next
            End If
            ' The separator is added only when at least one formula item exists. With no formulas
            ' the menu holds just the library item.
            If mnuLibrary.MenuItems.Count > 0 Then
                mnuLibrary.MenuItems.Add("-")
            End If
            oMenuItem = mnuLibrary.MenuItems.Add("Open Criteria Library...")
            AddHandler oMenuItem.Click, AddressOf ctlLibrary_Click

            ctlLibrary.ShowContextMenu()

            ' Every item except the last two has ClickLibraryItem attached, so the loop ends at
            ' Count - 3. For example, 5 formulas give 7 items and handlers are removed from items
            ' 0 to 4. With no formulas the count is 1, and the loop does not run.
            For lIndex = 0 To mnuLibrary.MenuItems.Count - 3
                oMenuItem = mnuLibrary.MenuItems.Item(lIndex)
                RemoveHandler oMenuItem.Click, AddressOf ClickLibraryItem
            Next

            ' The last item is always "Open Criteria Library...". Its handler is removed before
            ' the menu is cleared, so handlers do not pile up across repeated dropdowns.
            RemoveHandler mnuLibrary.MenuItems.Item(mnuLibrary.MenuItems.Count - 1).Click, AddressOf ctlLibrary_Click
            mnuLibrary.MenuItems.Clear()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                   ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try
    End Sub

    Private Sub ClickLibraryItem(sender As Object, e As EventArgs)
        Const sPROC As String = "ClickLibraryItem"

        Dim sMsg As String = String.Empty

        Try

            Dim oMenu As MenuItem

            ' The menu item's text is the formula name, because the items were created from
            ' FormulaName.
            oMenu = DirectCast(sender, MenuItem)
            InsertLibraryRule(oMenu.Text)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try
    End Sub

    Private Sub InsertLibraryRuleClick(ByVal sender As Object, e As OTVBA2008.NamedFormulaEventArgs)
        Const sPROC As String = "InsertLibraryRuleClick"

        Dim sMsg As String = String.Empty

        Try
            ' Called from the library dialog. It passes the selected formula's name on the same
            ' path as a dropdown click.
            InsertLibraryRule(e.NamedFormula.FormulaName)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, _
                 ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)

        End Try
    End Sub

    Private Sub InsertLibraryRule(sRule As String)

        Dim lRow As Integer

        ' The first selected grid row becomes the position passed to AddEditRule, or -1 when
        ' nothing is selected.
        If tdbPanes.SelectedRows.Count > 0 Then
            lRow = tdbPanes.SelectedRows.Item(0)
        Else
            lRow = -1
        End If

        ' The formula name is made into a call by adding empty parentheses, so "MyRule" becomes
        ' "MyRule()".
        AddEditRule(lRow, True, sRule & "()")

    End Sub

End Class
