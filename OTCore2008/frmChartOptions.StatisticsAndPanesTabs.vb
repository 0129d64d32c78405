' Keeps two tabs of the chart options form in step with the chart template moTemplate. The
' statistics tab reads fourteen field combo boxes, packs the chosen fields into a list, hands it
' to the template with SetRTStats and refreshes the template when it is dirty. Two converters turn
' fields into combo text and back. The panes tab fills the DataTable mdtPanes from the template's
' colour chart as ordered blocks of pane title, area title and rule rows, binds it to the grid
' tdbPanes, and enables the rule buttons and menu items from the selected row's type. Adding or
' editing a rule opens frmColorChartRule with pane labels built the same way as the grid's Pane
' column, then refreshes the template.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports AlbeTix
Imports OTUtility2008.CGrid
Imports OTUtility2008.modDBUtils
Imports OTUtility2008.Utils_Declarations

Partial Friend Class frmChartOptions
    Inherits AlbeTix.frmBase

    ''' <summary>
    ''' Reads all fourteen statistics combos and gives the template the chosen fields in combo
    ''' order, with blank combos dropped. It runs again on every selection change in any of those
    ''' combos.
    ''' </summary>
    Private Sub UpdateStatisticsTab()
        Dim i As Integer
        Dim anFields(0 To 13) As enuChartField
        Dim anFieldsList(0 To 13) As enuChartField
        Dim nNumStats As Integer

        ' While the form is still initialising, combo changes must not reach the template, so
        ' nothing is read or sent.
        If mbInit Then Exit Sub
        goMouse.Busy()

        ' Combo text that matches no field's display text, including a blank combo, comes back as
        ' eNone.
        anFields(0) = enuChartFieldFromString(cmbField01.Text)
        anFields(1) = enuChartFieldFromString(cmbField02.Text)
        anFields(2) = enuChartFieldFromString(cmbField03.Text)
        anFields(3) = enuChartFieldFromString(cmbField04.Text)
        anFields(4) = enuChartFieldFromString(cmbField05.Text)
        anFields(5) = enuChartFieldFromString(cmbField06.Text)
        anFields(6) = enuChartFieldFromString(cmbField07.Text)
        anFields(7) = enuChartFieldFromString(cmbField08.Text)
        anFields(8) = enuChartFieldFromString(cmbField09.Text)
        anFields(9) = enuChartFieldFromString(cmbField10.Text)
        anFields(10) = enuChartFieldFromString(cmbField11.Text)
        anFields(11) = enuChartFieldFromString(cmbField12.Text)
        anFields(12) = enuChartFieldFromString(cmbField13.Text)
        anFields(13) = enuChartFieldFromString(cmbField14.Text)

        ' Packs the chosen fields at the front of anFieldsList. For example, Open in combo 1,
        ' blank in combo 2, Volume in combo 3 and the rest blank gives {eOpen, eVolume} and
        ' nNumStats 2.
        nNumStats = 0
        For i = 0 To 13
            If anFields(i) <> enuChartField.eNone Then
                anFieldsList(nNumStats) = anFields(i)
                nNumStats = nNumStats + 1
            End If
        Next

        ' resize to the number of selected statistics
        ReDim Preserve anFieldsList(0 To nNumStats - 1)

        ' The count and the array agree because the array was just resized to nNumStats entries.
        ' With nothing chosen, the bounds 0 To -1 leave a zero-length array and the count is 0.
        moTemplate.SetRTStats(nNumStats, anFieldsList)

        ' The template is redrawn only while it reports itself dirty.
        If moTemplate.Dirty Then moTemplate.Refresh()
        goMouse.Done()
    End Sub

    ''' <summary>
    ''' Fills one statistics combo with the selectable fields. It then shows the entry at zero-based
    ''' position nIndex of anFields, or the blank entry when nIndex is not among the first nNumStats
    ''' entries. The blank entry is listed first so that a combo can be cleared.
    ''' </summary>
    Private Sub InitStatisticsComboBox(oCombo As ComboBox, anFields As enuChartField(), nIndex As Integer, nNumStats As Integer)

        oCombo.Items.Clear()
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eNone))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eSymbol))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eCountry))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eMarketCenter))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eSecurityType))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eOpen))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eHigh))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eLow))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eClose))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eClose52))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eVolume))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eOpenInterest))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eNetChange))
        oCombo.Items.Add(enuChartFieldToString(enuChartField.eNetPctChg))

        ' The fields from the 52 week high onward are offered only when goSecurity.AuthorizedRT is
        ' set. The list then holds 25 entries instead of 14.
        If goSecurity.AuthorizedRT Then
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eHigh52))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eLow52))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eLastTradeTime))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eLastTradeSize))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eBidPrice))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eBidSize))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eBidMarketMaker))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eBidIndicator))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eAskPrice))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eAskSize))
            oCombo.Items.Add(enuChartFieldToString(enuChartField.eAskMarketMaker))
        End If

        If nIndex < nNumStats Then
            oCombo.Text = enuChartFieldToString(anFields(nIndex))
        Else
            oCombo.Text = enuChartFieldToString(enuChartField.eNone)
        End If

    End Sub

    ''' <summary>
    ''' Gives the display text of a field, passed through TL. eNone maps to an empty string, and
    ''' that is how enuChartFieldFromString recognises a blank combo as eNone.
    ''' </summary>
    Private Function enuChartFieldToString(nField As enuChartField) As String

        Select Case nField
            Case enuChartField.eNone
                Return ""
            Case enuChartField.eOpen
                Return TL("Open price")
            Case enuChartField.eHigh
                Return TL("High price")
            Case enuChartField.eLow
                Return TL("Low price")
            Case enuChartField.eClose
                Return TL("Close price")
            Case enuChartField.eClose52
                Return TL("Previous Close price")
            Case enuChartField.eVolume
                Return TL("Volume")
            Case enuChartField.eOpenInterest
                Return TL("Open Interest")
            Case enuChartField.eNetChange
                Return TL("Net change")
            Case enuChartField.eNetPctChg
                Return TL("Net Percent change")
            Case enuChartField.eHigh52
                Return TL("52 Week high price")
            Case enuChartField.eLow52
                Return TL("52 Week low price")
            Case enuChartField.eLastTradeTime
                Return TL("Last Trade time")
            Case enuChartField.eLastTradeSize
                Return TL("Last Trade size")
            Case enuChartField.eBidIndicator
                Return TL("Bid indicator")
            Case enuChartField.eBidPrice
                Return TL("Bid price")
            Case enuChartField.eAskPrice
                Return TL("Ask price")
            Case enuChartField.eBidSize
                Return TL("Bid Size")
            Case enuChartField.eAskSize
                Return TL("Ask Size")
            Case enuChartField.eBidMarketMaker
                Return TL("Bid Exchange")
            Case enuChartField.eAskMarketMaker
                Return TL("Ask Exchange")
            Case enuChartField.eSymbol
                Return TL("Symbol")
            Case enuChartField.eCountry
                Return TL("Country")
            Case enuChartField.eMarketCenter
                Return TL("Exchange")
            Case enuChartField.eSecurityType
                Return TL("Symbol Type")
        End Select

        ' Reached only by values with no Case above, which then show as their enum member name, or
        ' as the number for an undefined value.
        Return nField.ToString
    End Function

    ''' <summary>
    ''' Maps combo text back to a field by trying each value from eNone to eSecurityType and
    ''' comparing its display text case-insensitively. The first match wins, and text that matches
    ''' nothing yields eNone. A field whose value lies outside that range is never tried, so it
    ''' could not be mapped back.
    ''' </summary>
    Private Function enuChartFieldFromString(sField As String) As enuChartField
        Dim nField As enuChartField

        ' Default result, kept when the loop finds no match.
        enuChartFieldFromString = enuChartField.eNone
        For nField = enuChartField.eNone To enuChartField.eSecurityType
            If StrComp(sField, enuChartFieldToString(nField), CompareMethod.Text) = 0 Then
                enuChartFieldFromString = nField
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' One handler serves all fourteen combos, so any change recomputes the whole list rather than
    ''' a single slot.
    ''' </summary>
    Private Sub Statistics_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbField01.SelectedIndexChanged, cmbField02.SelectedIndexChanged, cmbField03.SelectedIndexChanged, cmbField04.SelectedIndexChanged, cmbField05.SelectedIndexChanged, cmbField06.SelectedIndexChanged, cmbField07.SelectedIndexChanged, cmbField08.SelectedIndexChanged, cmbField09.SelectedIndexChanged, cmbField10.SelectedIndexChanged, cmbField11.SelectedIndexChanged, cmbField12.SelectedIndexChanged, cmbField13.SelectedIndexChanged, cmbField14.SelectedIndexChanged
        Dim sCorrective As String = String.Empty
        ' Exceptions are caught only when FilterNativeException returns True for them, and are
        ' then logged. Otherwise they propagate to the caller.
        Try

            UpdateStatisticsTab()

            Exit Sub
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sCorrective) = True
            'Check for .NET stack overflow:
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sCorrective, True)

        End Try
    End Sub

    ''' <summary>
    ''' Sets the tab, label and tooltip texts through TL. Labels 1 to 14 pair with cmbField01 to
    ''' cmbField14.
    ''' </summary>
    Private Sub TranslateForm_StatisticsTab()
        tabStatistics.Text = TL("Statistics")
        lblRTStat1.Text = TL("Statistics Field 1:")
        lblRTStat2.Text = TL("Statistics Field 2:")
        lblRTStat3.Text = TL("Statistics Field 3:")
        lblRTStat4.Text = TL("Statistics Field 4:")
        lblRTStat5.Text = TL("Statistics Field 5:")
        lblRTStat6.Text = TL("Statistics Field 6:")
        lblRTStat7.Text = TL("Statistics Field 7:")
        lblRTStat8.Text = TL("Statistics Field 8:")
        lblRTStat9.Text = TL("Statistics Field 9:")
        lblRTStat10.Text = TL("Statistics Field 10:")
        lblRTStat11.Text = TL("Statistics Field 11:")
        lblRTStat12.Text = TL("Statistics Field 12:")
        lblRTStat13.Text = TL("Statistics Field 13:")
        lblRTStat14.Text = TL("Statistics Field 14:")
        ToolTip1.SetToolTip(tabStatistics, TL("Statistics displaued in the chart."))
        ToolTip1.SetToolTip(cmbField01, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField02, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField03, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField04, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField05, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField06, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField07, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField08, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField09, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField10, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField11, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField12, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField13, TL("Select the statistic to display in the chart"))
        ToolTip1.SetToolTip(cmbField14, TL("Select the statistic to display in the chart"))

    End Sub


    ''' <summary>
    ''' Rebuilds the rule grid from the template's colour chart. On a repeated call the existing
    ''' table is emptied but keeps its columns; only the first call creates the table.
    ''' </summary>
    Private Sub InitPanesTab()
        If mdtPanes IsNot Nothing Then
            mdtPanes.Clear()
        Else
            mdtPanes = New DataTable
            ' Column order matters: the Setup methods below write rows by position 0 to 7 (row
            ' type, pane label, zone, area, priority, rule, symbol, colour), while the grid and
            ' the handlers read them by name.
            mdtPanes.Columns.Add("Row Type", GetType(String))
            mdtPanes.Columns.Add("Pane", GetType(String))
            mdtPanes.Columns.Add("Chart Zone", GetType(Integer))
            mdtPanes.Columns.Add("Area", GetType(String))
            mdtPanes.Columns.Add("Priority", GetType(Integer))
            mdtPanes.Columns.Add("Criteria Rule", GetType(String))
            mdtPanes.Columns.Add("Symbol", GetType(String))
            mdtPanes.Columns.Add("Color", GetType(String))
        End If


        moTemplate.ColorChart.BeginUpdate()
        PopulateChartOptionColorChartPanes(moTemplate.ColorChart)
        moTemplate.ColorChart.EndUpdate()

        ' The grid is bound only after all rows exist, and the key columns are hidden after
        ' binding.
        OTUtility2008.CGrid.InitGrid(tdbPanes)
        tdbPanes.SetDataBinding(mdtPanes, "", True)
        ' The grid shows priority, rule, symbol and colour (tdbPanes_OwnerDrawCell draws those); the other columns only key the rows.
        For Each sColumn As String In New String() {"Row Type", "Pane", "Chart Zone", "Area"}
            tdbPanes.Splits(0).DisplayColumns(sColumn).Visible = False
        Next sColumn

        ' When the table has rows, the first one is always a pane title row, because every pane
        ' block starts with one.
        moGridPanes.SelectRow(0)

    End Sub

    ''' <summary>
    ''' Appends to oList each colour pane whose zone is neither the top nor the bottom chart zone.
    ''' It then sorts the whole list with NamesCompare, so any entries already in oList are sorted
    ''' together with the new ones.
    ''' </summary>
    Private Sub AddColorPanesToList(ByRef oList As ArrayList, oChart As CColorChart)

        Dim nPane As Integer
        Dim oCompare As New NamesCompare

        For nPane = 0 To oChart.NumColorPanes - 1
            Dim oPane As CColorPane = oChart.ColorPane(nPane)
            If oPane.ChartZone <> enuPCDChartZone.ePCDChartTop And oPane.ChartZone <> enuPCDChartZone.ePCDChartBottom Then
                oList.Add(oPane)
            End If
        Next

        ' sort the list on pane name
        oList.Sort(CType(oCompare, IComparer))
        oCompare = Nothing

    End Sub

    ''' <summary>
    ''' Builds the grid rows in a fixed order: the first top-zone pane, then the sorted middle
    ''' panes, then the first bottom-zone pane. GetColorPaneNamesList lists the pane labels in this
    ''' same order for the rule dialog.
    ''' </summary>
    Private Sub PopulateChartOptionColorChartPanes(oChart As CColorChart)

        Dim nPane As Integer
        Dim nPaneIndex As Integer
        Dim oColorPane As CColorPane

        Dim oSortedList As New ArrayList
        AddColorPanesToList(oSortedList, oChart)

        ' Exit For keeps to one top pane even if several panes report the top zone. A chart
        ' without a top-zone pane gets no top block.
        For nPane = 0 To moTemplate.ColorChart.NumColorPanes - 1
            If moTemplate.ColorChart.ColorPane(nPane).ChartZone = enuPCDChartZone.ePCDChartTop Then
                SetupColorChartPane(moTemplate.ColorChart.ColorPane(nPane))
                Exit For
            End If
        Next

        'set up the middle panes
        For nPaneIndex = 0 To oSortedList.Count - 1
            oColorPane = CType(oSortedList(nPaneIndex), CColorPane)
            SetupColorChartPane(oColorPane)
        Next

        ' Same search for the bottom zone, placed after all middle panes so that the bottom block
        ' ends the table.
        For nPane = 0 To moTemplate.ColorChart.NumColorPanes - 1
            If moTemplate.ColorChart.ColorPane(nPane).ChartZone = enuPCDChartZone.ePCDChartBottom Then
                SetupColorChartPane(moTemplate.ColorChart.ColorPane(nPane))
                Exit For
            End If
        Next

        oSortedList.Clear()
        oSortedList = Nothing

    End Sub

    ''' <summary>
    ''' Emits one pane block: a pane title row, then for each area an area title row followed by
    ''' that area's rules in stored order. Every row is appended at the end of mdtPanes (bInsert
    ''' False).
    ''' </summary>
    Private Sub SetupColorChartPane(oPane As CColorPane)

        SetupColorChartPaneTitle(oPane.ChartZone)

        For nArea As Integer = 0 To oPane.NumColorPaneAreas - 1

            SetupColorChartAreaTitle(oPane.ChartZone, oPane.ColorPaneArea(nArea).Area)

            For nRule As Integer = 0 To oPane.ColorPaneArea(nArea).NumCriteriaRules - 1
                ' Priority(nRule) is stored exactly as given. AddEditRule later treats it as
                ' one-based, passing nPriority - 1 as the rule's position.
                SetupColorChartRule(oPane.ChartZone, oPane.ColorPaneArea(nArea).Area, oPane.ColorPaneArea(nArea).Priority(nRule), oPane.ColorPaneArea(nArea).Rule(nRule), oPane.ColorPaneArea(nArea).Symbol(nRule), oPane.ColorPaneArea(nArea).Color(nRule), False)
            Next

        Next

    End Sub

    ''' <summary>
    ''' Adds the pane title row in the rule tab
    ''' </summary>
    ''' <param name="nChartZone">The plot area</param>
    Private Sub SetupColorChartPaneTitle(nChartZone As enuPCDChartZone)

        Dim sIndicators As String
        Dim oRow As DataRow

        ' The label stored in the Pane column is the same text GetColorPaneNamesList gives the
        ' rule dialog, so AddEditRule can pass it back as the pane name.
        GetIndicatorNamesInChartZone(nChartZone, sIndicators)

        ' Title rows fill only the row type, pane label and zone. The other columns stay DBNull.
        oRow = mdtPanes.NewRow()
        oRow.Item(0) = ROW_TYPE_PANE_TITLE
        oRow.Item(1) = sIndicators
        oRow.Item(2) = nChartZone
        mdtPanes.Rows.Add(oRow)
    End Sub

    ''' <summary>
    ''' Returns the pane name followed by the short names of the indicators in the chart zone
    ''' </summary>
    Private Sub GetIndicatorNamesInChartZone(nChartZone As enuPCDChartZone, ByRef sIndicators As String)
        Dim oPlot As OTUtility2008.CPlotTemplate
        Dim oPlots As CPlotTemplateCollectionCore
        Dim nPlot As Integer
        Dim nPlotNum As Integer
        Dim sPaneNameTemp As String

        oPlots = New CPlotTemplateCollectionCore
        moTemplate.GetPlots(oPlots)

        nPlotNum = oPlots.Count
        ' Worked example: with indicators RSI and MACD in the zone, the loop builds " RSI, MACD,
        ' ". The two TrimEnd calls cut that to " RSI, MACD", and the final label is the pane name,
        ' then " - ", then that text, so two spaces come before RSI. With no indicators, " " trims
        ' to "" and the label is the pane name alone.
        sIndicators = " "
        For nPlot = 0 To nPlotNum - 1
            oPlot = oPlots(nPlot)
            ' Only plots whose PlotArea equals the zone and that have a Plottable contribute a
            ' short name.
            If oPlot.PlotArea = nChartZone And oPlot.Plottable IsNot Nothing Then
                sIndicators = sIndicators & oPlot.Plottable.ShortNameParam
                sIndicators = sIndicators & ", "
            End If
        Next

        sIndicators = sIndicators.TrimEnd()
        ' Order matters: spaces are trimmed first, so that the trailing comma becomes the last
        ' character and can be removed.
        sIndicators = sIndicators.TrimEnd(CType(",", Char))

        sPaneNameTemp = CColorPane.GetChartZonePane(nChartZone)

        If sIndicators.Length > 0 Then
            sPaneNameTemp = sPaneNameTemp & " - "
            sIndicators = sPaneNameTemp & sIndicators
        Else
            sIndicators = sPaneNameTemp
        End If

        ' The plot collection is created in this method, so it is disposed here. sIndicators is
        ' the only output.
        If oPlots IsNot Nothing Then oPlots.Dispose()
    End Sub


    ''' <summary>
    ''' Adds the Area row in the rule tab
    ''' </summary>
    ''' <param name="nChartZone">The plot area</param>
    ''' <param name="sArea">The plot sub-area</param>
    ''' <remarks>Area is "Title", "Main", "Extra1", "Extra2", etc</remarks>
    Private Sub SetupColorChartAreaTitle(nChartZone As enuPCDChartZone, sArea As String)

        Dim sIndicators As String
        Dim oRow As DataRow

        ' Area title rows carry the same pane label as their pane's title row, plus the area name
        ' in column 3.
        GetIndicatorNamesInChartZone(nChartZone, sIndicators)

        oRow = mdtPanes.NewRow()
        oRow.Item(0) = ROW_TYPE_AREA_TITLE
        oRow.Item(1) = sIndicators
        oRow.Item(2) = nChartZone
        oRow.Item(3) = sArea
        mdtPanes.Rows.Add(oRow)
    End Sub

    ''' <summary>
    ''' Writes one rule row. With bInsert False the new row is simply appended. With bInsert True a
    ''' row is appended, and the table is walked upward from the end, each row taking the contents
    ''' of the row above, until a row is met with the same zone and area and priority nPriority - 1.
    ''' For priority 1, zone and area alone decide. The row just below the match, whose old contents
    ''' have already moved down one, receives the new rule.
    ''' </summary>
    Private Sub SetupColorChartRule(nChartZone As enuPCDChartZone, sArea As String, nPriority As Integer, sRule As String, sSymbol As String, tColor As Color, bInsert As Boolean)

        'create the data
        Dim oRow As DataRow = mdtPanes.NewRow()
        Dim oRowToReturn As DataRow
        mdtPanes.Rows.Add(oRow)
        oRowToReturn = Nothing

        If bInsert Then

            'deal with the insertion of the rules
            For nIndex As Integer = mdtPanes.Rows.Count - 1 To 0 Step -1
                Dim oNewRow As DataRow = mdtPanes.Rows(nIndex)

                If CType(ScreenForNull(oNewRow.Item("Chart Zone"), 0), Integer) = nChartZone And CType(ScreenForNull(oNewRow.Item("Area"), ""), String) = sArea And (CType(ScreenForNull(oNewRow.Item("Priority"), 0), Integer) = nPriority - 1 Or nPriority = 1) Then
                    oRowToReturn = mdtPanes.Rows(nIndex + 1)
                    Exit For
                End If
                'shift; so that its easier to identify where to insert the new phase
                oNewRow.Item(0) = mdtPanes.Rows(nIndex - 1).Item(0)
                oNewRow.Item(1) = mdtPanes.Rows(nIndex - 1).Item(1)
                oNewRow.Item(2) = mdtPanes.Rows(nIndex - 1).Item(2)
                oNewRow.Item(3) = mdtPanes.Rows(nIndex - 1).Item(3)
                oNewRow.Item(4) = mdtPanes.Rows(nIndex - 1).Item(4)
                oNewRow.Item(5) = mdtPanes.Rows(nIndex - 1).Item(5)
                oNewRow.Item(6) = mdtPanes.Rows(nIndex - 1).Item(6)
                oNewRow.Item(7) = mdtPanes.Rows(nIndex - 1).Item(7)
            Next
        Else
            ' Without insertion, the rule goes into the row just appended.
            oRowToReturn = oRow
        End If

        Dim sPanes As String
        ' The pane label is computed afresh for every rule row, which fetches the template's plots
        ' again each time.
        GetIndicatorNamesInChartZone(nChartZone, sPanes)

        oRowToReturn.Item(0) = ROW_TYPE_DATA
        oRowToReturn.Item(1) = sPanes
        oRowToReturn.Item(2) = nChartZone
        oRowToReturn.Item(3) = sArea
        oRowToReturn.Item(4) = nPriority
        oRowToReturn.Item(5) = sRule
        oRowToReturn.Item(6) = sSymbol
        ' The colour is stored as its OLE colour value, an integer, in the String column Color.
        oRowToReturn.Item(7) = ColorTranslator.ToOle(tColor)
    End Sub

    'get the currently selected row (0-based) row in the list of area ranges
    'in the toolbar style with the move up, move down, delete buttons
    Private Sub moGridPanes_SelectionChanged() Handles moGridPanes.SelectionChanged
        ' Enables edit and delete only for data rows. Move up and move down are enabled only when
        ' the neighbouring row is also a data row; since title rows separate areas, a rule can
        ' move only within its own area. The menu items then copy the button states.
        Dim sCorrective As String = String.Empty
        Try
            Dim oSplitPanes As C1.Win.C1TrueDBGrid.Split
            Dim nRow As Integer

            oSplitPanes = tdbPanes.Splits(0)

            ' A selected index at or beyond the split's row count is treated the same as no
            ' selection.
            If tdbPanes.SelectedRows.Count > 0 AndAlso tdbPanes.SelectedRows.Item(0) < tdbPanes.Splits(0).Rows.Count Then
                nRow = tdbPanes.SelectedRows.Item(0)

                Dim sBubbleName As String = tdbPanes.Columns("Row Type").CellText(nRow)
                Dim bEnabled As Boolean

                bEnabled = (sBubbleName = ROW_TYPE_DATA)
                cmdPaneEditRule.Enabled = bEnabled
                cmdPaneDeleteRule.Enabled = bEnabled

                If bEnabled And nRow > 0 Then
                    cmdPaneMoveUpRule.Enabled = (tdbPanes.Columns("Row Type").CellText(nRow - 1) = ROW_TYPE_DATA)
                Else
                    cmdPaneMoveUpRule.Enabled = False
                End If

                If bEnabled And nRow < oSplitPanes.Rows.Count - 1 Then
                    cmdPaneMoveDownRule.Enabled = (tdbPanes.Columns("Row Type").CellText(nRow + 1) = ROW_TYPE_DATA)
                Else
                    cmdPaneMoveDownRule.Enabled = False
                End If
            Else
                cmdPaneEditRule.Enabled = False
                cmdPaneDeleteRule.Enabled = False
                cmdPaneMoveDownRule.Enabled = False
                cmdPaneMoveUpRule.Enabled = False
            End If

            muiEditColorChartRule.Enabled = cmdPaneEditRule.Enabled
            muiDeleteColorChartRule.Enabled = cmdPaneDeleteRule.Enabled
            muiMoveUpColorChartRule.Enabled = cmdPaneMoveUpRule.Enabled
            muiMoveDownColorChartRule.Enabled = cmdPaneMoveDownRule.Enabled

            Exit Sub
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sCorrective) = True
            'Check for .NET stack overflow:
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sCorrective, True)

        End Try

    End Sub

    'add or edit the area criteria from the toolbar
    Private Sub AddEditRule_Click(sender As System.Object, e As System.EventArgs) Handles cmdPaneAddRule.Click, cmdPaneEditRule.Click, muiAddColorChartRule.Click, muiEditColorChartRule.Click
        Dim sCorrective As String = String.Empty
        Try
            Dim bAdd As Boolean
            Dim nRow As Integer

            ' Add or edit is chosen by which control raised the event, since the button pair and
            ' the menu item pair share this handler. Only the first selected row is used.
            bAdd = (sender Is cmdPaneAddRule) Or (sender Is muiAddColorChartRule)
            nRow = tdbPanes.SelectedRows.Item(0)
            AddEditRule(nRow, bAdd, "")
            Exit Sub

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sCorrective) = True
            'Check for .NET stack overflow:
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sCorrective, True)

        End Try
    End Sub

    ''' <summary>
    ''' A double-click on a title row adds a rule for that pane and area, and on a data row edits
    ''' that rule. A point over no row gives an index of -1 and does nothing.
    ''' </summary>
    Private Sub tdbPanes_DoubleClick(sender As System.Object, e As System.EventArgs) _
         Handles tdbPanes.DoubleClick
        Dim sCorrective As String = String.Empty
        Try
            Dim bAdd As Boolean
            Dim nRow As Integer

            Dim oMouseClick As Point = tdbPanes.PointToClient(MousePosition)
            nRow = tdbPanes.RowContaining(oMouseClick.Y)

            If nRow > -1 Then
                bAdd = tdbPanes.Columns("Row Type").CellText(nRow) <> ROW_TYPE_DATA
                AddEditRule(nRow, bAdd, "")
            End If

            Exit Sub
        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sCorrective) = True
            'Check for .NET stack overflow:
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sCorrective, True)

        End Try
    End Sub

    ''' <summary>
    ''' Get the list of pane available for custom color
    ''' </summary>
    ''' <param name="oNamesList">The list of pane by ChartZone names</param>
    Private Sub GetColorPaneNamesList(ByRef oNamesList As System.Collections.ArrayList)
        Dim nIndex As Integer
        Dim oSortedList As New ArrayList
        ' Without a template the list is left as it was passed in. Otherwise labels are appended
        ' in grid order: top, then the sorted middle panes, then bottom. The top and bottom labels
        ' are added even when the chart has no pane in those zones, because they are built from
        ' the zone alone.
        If moTemplate Is Nothing Then Exit Sub

        Dim oColorChart As CColorChart = moTemplate.ColorChart

        AddColorPanesToList(oSortedList, oColorChart)

        Dim sPaneName As String = ""
        Dim nPane As enuPCDChartZone
        ' always add the top and the bottom panes
        nPane = enuPCDChartZone.ePCDChartTop
        GetIndicatorNamesInChartZone(nPane, sPaneName)
        oNamesList.Add(sPaneName)

        Dim oPane As CColorPane
        For nIndex = 0 To oSortedList.Count - 1
            sPaneName = ""
            oPane = CType(oSortedList(nIndex), CColorPane)
            nPane = oPane.ChartZone
            GetIndicatorNamesInChartZone(nPane, sPaneName)
            oNamesList.Add(sPaneName)
        Next

        ' always add the top and the bottom panes
        sPaneName = ""
        nPane = enuPCDChartZone.ePCDChartBottom
        GetIndicatorNamesInChartZone(nPane, sPaneName)
        oNamesList.Add(sPaneName)

    End Sub

    ''' <summary>
    ''' Strips the indicator part from a pane label. It cuts at the first hyphen unless that hyphen
    ''' is the first character, then trims trailing spaces, so "P -  RSI, MACD" gives "P". A pane
    ''' name that itself contains a hyphen is cut at that hyphen too, and empty text is returned
    ''' unchanged.
    ''' </summary>
    Private Function ExtractPaneName(sPane As String) As String
        Dim nPos As Integer
        Dim nLen As Integer
        Dim sPaneTemp As String

        If sPane.Length <= 0 Then Return sPane

        sPaneTemp = sPane
        nPos = sPaneTemp.IndexOf(CStr("-"))
        If nPos > 0 Then
            nLen = sPaneTemp.Length - nPos
            sPaneTemp = sPaneTemp.Remove(nPos, nLen)
        End If

        sPaneTemp = sPaneTemp.TrimEnd(CType(" ", Char))
        Return sPaneTemp

    End Function

    ''' <summary>
    ''' Opens frmColorChartRule for row nRow. For an add it passes the row's pane label and area
    ''' text, both empty when nRow is -1, together with sRule. For an edit it finds the pane by the
    ''' row's zone and the area by its name, and passes the rule's zero-based position, which is its
    ''' priority minus one. In both cases the dialog is disposed, and the template is stamped as
    ''' modified and refreshed whether or not anything changed. mdtPanes is not rebuilt here.
    ''' </summary>
    Private Sub AddEditRule(nRow As Integer, bAdd As Boolean, sRule As String)

        'bring up the area criteria dialog
        Dim frmColorChart As frmColorChartRule
        Dim oSortedList As New ArrayList
        Dim nChartZone As enuPCDChartZone
        Dim nPriority As Integer
        Dim oPane As CColorPane
        Dim oArea As CColorPaneArea


        GetColorPaneNamesList(oSortedList)

        frmColorChart = New frmColorChartRule(moTemplate.Name, moTemplate.ColorChart)

        Dim sPane As String = ""
        Dim sArea As String = ""
        If nRow <> -1 Then
            sPane = tdbPanes.Columns("Pane").CellText(nRow)
            sArea = tdbPanes.Columns("Area").CellText(nRow)
        End If

        If bAdd Then
            frmColorChart.ShowMe(sPane, sArea, sRule, oSortedList)
        Else
            ' Zone and priority are read back from the grid's cell text and converted with CType,
            ' so those cells must hold the integers that SetupColorChartRule stored.
            nChartZone = CType(tdbPanes.Columns("Chart Zone").CellText(nRow), enuPCDChartZone)
            nPriority = CType(tdbPanes.Columns("Priority").CellText(nRow), Integer)
            oPane = moTemplate.ColorChart.ColorPane(moTemplate.ColorChart.GetPaneIndex(nChartZone))
            oArea = oPane.ColorPaneArea(oPane.GetAreaIndex(sArea))
            frmColorChart.ShowMe(oPane, oArea, nPriority - 1, oSortedList)
        End If

        frmColorChart.Dispose()
        moTemplate.ColorChartLastModified = Now
        ' The template's open charts draw again with its rules as they are now compiled.
        moTemplate.Refresh()

    End Sub

End Class
