' Drives the Trades tab and the indicator and system plot grids of the chart options form, moving
' settings between the form controls and the chart template moTemplate. Trade checkboxes are
' copied into the template on each change, and the stops grid is enabled only while stops are
' plotted. Plot grids are rebuilt from the template's plot collection plus every remaining
' plottable ProgID. Each row's Index column holds the plot's position in that collection, or -1
' when it is not plotted. Adding, removing, duplicating and editing a plot each get a fresh
' collection from the template, change it, then write it back with SetPlots, Save and Refresh.
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008

Partial Friend Class frmChartOptions
    Inherits AlbeTix.frmBase

#Region " Init, Update, Translate "

    ''' <summary>
    ''' Fills the Trades tab from the template and rebuilds mdtStops with one row per entry of
    ''' mcolAllStops, with the name in Stop and the ProgID in ProgID; rows follow the SortedList's
    ''' key order. The stops grid and Edit button state come from ShowStops, the same rule
    ''' UpdateTradesTab and the selection handler apply.
    ''' </summary>
    Private Sub InitTradesTab(ByVal oIni As OTUtility2008.CIni)
        chkPlotVotedSignals.Checked = moTemplate.PlotVotedSignals
        chkShowAllReinforcedSignals.Checked = moTemplate.ShowReinforcedSignals
        chkShowEntryDelays.Checked = moTemplate.ShowEntryDelays
        chkShowExitDelays.Checked = moTemplate.ShowExitDelays
        chkShowExitCodes.Checked = moTemplate.ShowExitCodes
        chkShowStops.Checked = moTemplate.ShowStops

        OTUtility2008.CGrid.InitGrid(tdbStops)

        ' Locking both columns keeps the stop list read-only; the grid is used only to select a
        ' stop.
        tdbStops.Splits(0).DisplayColumns.Item("Stop").Locked = True
        tdbStops.Splits(0).DisplayColumns.Item("ProgID").Locked = True
        ' Disposing the previous table lets this method run again without leaving the old table
        ' behind.
        If Not mdtStops Is Nothing Then mdtStops.Dispose()
        mdtStops = New DataTable
        mdtStops.Columns.Add("Stop", Type.GetType("System.String"))
        mdtStops.Columns.Add("ProgID", Type.GetType("System.String"))
        ' BeginLoadData and EndLoadData bracket the bulk add so notifications and constraint
        ' checks are deferred until all rows are in.
        mdtStops.BeginLoadData()

        Dim nPtr As Integer
        Dim sName As String
        Dim sProgID As String
        For nPtr = 0 To mcolAllStops.Count - 1
            ' GetByIndex holds the ProgID and GetKey the display name, so each row pairs a name
            ' with the ProgID that EditStop later reads back.
            sProgID = CStr(mcolAllStops.GetByIndex(nPtr))
            sName = CStr(mcolAllStops.GetKey(nPtr))
            mdtStops.Rows.Add(New String() {sName, sProgID})
        Next
        mdtStops.EndLoadData()

        StopsGridEnabled(moTemplate.ShowStops)
        ' Edit is usable only when stops are plotted and exactly one stop is selected, matching
        ' the early returns in EditStop.
        cmdEditStop.Enabled = (moTemplate.ShowStops AndAlso tdbStops.SelectedRows.Count = 1)
    End Sub

    ''' <summary>
    ''' Copies the six checkbox states into the template and refreshes the chart when the template
    ''' then reports itself dirty.
    ''' </summary>
    Friend Sub UpdateTradesTab()

        ' mbInit stops CheckedChanged events raised while InitTradesTab sets the checkboxes from
        ' writing half-loaded values back and refreshing the chart.
        If mbInit Then Return
        goMouse.Busy()

        moTemplate.PlotVotedSignals = chkPlotVotedSignals.Checked
        moTemplate.ShowReinforcedSignals = chkShowAllReinforcedSignals.Checked
        moTemplate.ShowEntryDelays = chkShowEntryDelays.Checked
        moTemplate.ShowExitDelays = chkShowExitDelays.Checked
        moTemplate.ShowExitCodes = chkShowExitCodes.Checked
        moTemplate.ShowStops = chkShowStops.Checked

        StopsGridEnabled(moTemplate.ShowStops)
        cmdEditStop.Enabled = (moTemplate.ShowStops AndAlso tdbStops.SelectedRows.Count = 1)

        ' Refresh runs only when the template reports itself dirty, so an unchanged template is
        ' not redrawn.
        If moTemplate.Dirty Then moTemplate.Refresh()
        goMouse.Done()
    End Sub

    ''' <summary>
    ''' Sets the tab, checkbox and button captions and tooltips through TL so they follow the
    ''' current language.
    ''' </summary>
    Private Sub TranslateForm_TradesTab()
        tabTrades.Text = TL("Trades")
        chkPlotVotedSignals.Text = TL("Plot Voted Signals in Chart")
        chkShowAllReinforcedSignals.Text = TL("Show All Reinforced Signals")
        chkShowEntryDelays.Text = TL("Show Entry Delays")
        chkShowExitDelays.Text = TL("Show Exit Delays")
        chkShowExitCodes.Text = TL("Show Exit Codes")
        chkShowStops.Text = TL("Plot Stops on Chart")
        ' The ampersand makes E the access key of the Edit button.
        cmdEditStop.Text = TL("&Edit")

        ToolTip1.SetToolTip(tabTrades, TL("Trade information displayed in the chart."))
        ToolTip1.SetToolTip(chkPlotVotedSignals, TL("Plot the signals from the voteline in the chart."))
        ToolTip1.SetToolTip(chkShowAllReinforcedSignals, TL("Display all reinforced signals."))
        ToolTip1.SetToolTip(chkShowEntryDelays, TL("Show entry delays in the voteline."))
        ToolTip1.SetToolTip(chkShowExitDelays, TL("Show exit delays in the voteline."))
        ToolTip1.SetToolTip(chkShowExitCodes, TL("Show exit codes in the voteline."))
        ToolTip1.SetToolTip(chkShowStops, TL("Plot stops on the chart. "))

    End Sub


#End Region

    ''' <summary>
    ''' The exception filter lets FilterNativeException fill sNativeError with native details before
    ''' LogError records them; only exceptions the filter accepts are caught.
    ''' </summary>
    Private Sub cmdEditStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditStop.Click
        Dim sNativeError As String = String.Empty
        Try
            EditStop()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub


    ''' <summary>
    ''' Opens the line style dialog for the selected stop. It builds a fresh plottable from the
    ''' row's ProgID, loads that plottable's saved settings from the template, shows frmPlottable,
    ''' then saves the settings back and refreshes the chart. The plottable is disposed on both the
    ''' early-exit path and the normal path.
    ''' </summary>
    Private Sub EditStop()
        If Not moTemplate.ShowStops Then Return
        If tdbStops.SelectedRows.Count <> 1 Then Return

        ' SelectedRows holds row indexes, so nRow addresses the ProgID cell directly.
        Dim nRow As Integer = tdbStops.SelectedRows.Item(0)
        Dim sProgID As String
        sProgID = tdbStops.Columns("ProgID").CellText(nRow)
        Dim oPlottable As AlbeTix.CPlottableBase = OTVotingEngine2008.CVotingEngineLib.CreatePlottableObject(sProgID)
        ' A stop with zero lines has nothing to style, so the user is told and the temporary
        ' object is disposed before returning.
        If oPlottable.NumLines = 0 Then
            MsgBox(TL("%1 stop doesn't plot, so no line's styles can be edited.", oPlottable.Name), MsgBoxStyle.Information, TL("Edit Stop"))
            oPlottable.Dispose()
            Return
        End If

        ' Loading before the dialog opens makes it show the stop's current template settings
        ' rather than a new object's defaults.
        moTemplate.LoadPlottable(oPlottable)

        Dim oForm As OTUtility2008.frmPlottable
        oForm = New OTUtility2008.frmPlottable
        oForm.Initialize(oPlottable, False, True)
        oForm.ShowDialog()
        oForm.Dispose()

        ' The dialog result is not checked, so the settings are saved and the chart refreshed
        ' however the dialog closes.
        moTemplate.SavePlottable(oPlottable, False, True)
        moTemplate.Refresh()
        oPlottable.Dispose()

    End Sub

    ''' <summary>
    ''' When disabling, row selections are cleared through moGridStops first, so no earlier
    ''' selection is left in the disabled grid.
    ''' </summary>
    Private Sub StopsGridEnabled(ByVal bEnabled As Boolean)
        tdbStops.Enabled = bEnabled
        If bEnabled Then
            OTUtility2008.CGrid.EnableColumn(tdbStops, "Stop", False)
        Else
            moGridStops.ClearRowSelections()
            moGridStops.UpdateRowSelections(False)
            OTUtility2008.CGrid.DisableColumn(tdbStops, "Stop")
        End If
    End Sub

    ''' <summary>
    ''' One handler serves all six Trades checkboxes, because UpdateTradesTab copies every state at
    ''' once.
    ''' </summary>
    Private Sub TradesCheckbox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPlotVotedSignals.CheckedChanged, chkShowAllReinforcedSignals.CheckedChanged, chkShowStops.CheckedChanged, chkShowExitCodes.CheckedChanged, chkShowExitDelays.CheckedChanged, chkShowEntryDelays.CheckedChanged
        Dim sNativeError As String = String.Empty
        Try
            UpdateTradesTab()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads stored column widths for a plot grid from the ini and applies standard grid setup. It
    ''' then locks the caption, ProgID and Index columns so they are read-only, and fills the grid
    ''' through SetupGrid.
    ''' </summary>
    Private Sub InitGrid(ByVal oIni As OTUtility2008.CIni, ByVal otdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByVal nType As AlbeTix.enuPlotType, ByVal sCaption As String, ByVal colAll As SortedList, ByVal oGrid As OTUtility2008.CGrid, ByRef dtData As DataTable)
        Dim nWidths() As Integer = {42, 165, 42, 1, 1}
        OTUtility2008.CGrid.LoadGrid(oIni, otdbGrid, nWidths)
        OTUtility2008.CGrid.InitGrid(otdbGrid)
        otdbGrid.Splits(0).DisplayColumns.Item(sCaption).Locked = True
        otdbGrid.Splits(0).DisplayColumns.Item("ProgID").Locked = True
        otdbGrid.Splits(0).DisplayColumns.Item("Index").Locked = True
        SetupGrid(otdbGrid, nType, sCaption, colAll, oGrid, dtData)
    End Sub

    ''' <summary>
    ''' Rebuilds dtData for one plot type. Plots already in the template come first, ticked, with
    ''' Index set to their position in the full plot collection. Every ProgID in colAll that has no
    ''' plot yet follows, unticked, with ChartZone and Index -1. Rows whose description contains
    ''' "Voted Signals" are left out of both parts, and the table is then bound to the grid.
    ''' </summary>
    Private Sub InitGrid(ByVal otdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByVal nType As AlbeTix.enuPlotType, ByVal sCaption As String, ByVal colAll As SortedList, ByVal oGrid As OTUtility2008.CGrid, ByRef dtData As DataTable)

        Dim nPtr As Integer
        Dim colUsed As New SortedList
        Dim oPlottable As AlbeTix.CPlottableBase
        Dim sDescription As String
        Dim sProgID As String

        ' dtData is ByRef, so the caller's reference ends up on the new table; the old table is
        ' disposed first.
        If Not dtData Is Nothing Then dtData.Dispose()
        dtData = New DataTable
        dtData.BeginLoadData()
        dtData.Columns.Add("Enabled", Type.GetType("System.Boolean"))
        dtData.Columns.Add(sCaption, Type.GetType("System.String"))
        dtData.Columns.Add("ProgID", Type.GetType("System.String"))
        dtData.Columns.Add("ChartZone", Type.GetType("System.Int32"))
        dtData.Columns.Add("Index", Type.GetType("System.Int32"))
        dtData.Columns.Add("PlottableObject", Type.GetType("System.Object"))

        Dim colPlots As New CPlotTemplateCollectionCore
        moTemplate.GetPlots(colPlots)
        For nPtr = 0 To colPlots.Count - 1
            ' nPtr counts across all plot types, so the Index values in one grid skip positions
            ' held by the other grid's rows. UpdateIndexDataTable relies on this shared numbering.
            If colPlots.Item(nPtr).Type = nType Then
                sProgID = colPlots.Item(nPtr).ProgID

                ' A ProgID can appear several times, with duplicates differing by SubProgId;
                ' colUsed records it once so the second loop does not offer it again.
                If Not colUsed.ContainsKey(sProgID) Then
                    colUsed.Add(sProgID, sProgID)
                End If
                ' Only CPlottableBase exposes ParametersDescription; other plottables show their
                ' name alone.
                If TypeOf (colPlots.Item(nPtr).Plottable) Is AlbeTix.CPlottableBase Then
                    oPlottable = CType(colPlots.Item(nPtr).Plottable, AlbeTix.CPlottableBase)
                    sDescription = colPlots.Item(nPtr).Plottable.Name & oPlottable.ParametersDescription
                Else
                    oPlottable = Nothing
                    sDescription = colPlots.Item(nPtr).Plottable.Name
                End If
                If InStr(sDescription, "Voted Signals") = 0 Then
                    ' The PlottableObject column keeps the live object from the collection with
                    ' the row; for plots that are not CPlottableBase it is Nothing.
                    dtData.LoadDataRow(New Object() {True, sDescription, sProgID, colPlots.Item(nPtr).PlotArea, nPtr, oPlottable}, True)
                End If
            End If
        Next

        ' The values in colAll are ProgIDs. Each unused one is created only to read its name,
        ' parameters and Proprietary flag, then disposed.
        For nPtr = 0 To colAll.Count - 1
            sProgID = CStr(colAll.GetByIndex(nPtr))
            If Not colUsed.ContainsKey(sProgID) Then
                oPlottable = OTVotingEngine2008.CVotingEngineLib.CreatePlottableObject(sProgID)
                If TypeOf (oPlottable) Is AlbeTix.CPlottableBase Then
                    sDescription = oPlottable.Name & oPlottable.ParametersDescription
                Else
                    sDescription = CType(oPlottable, AlbeTix.CPlottableBase).Name
                End If
                ' Proprietary plottables are never offered as unplotted rows.
                If Not oPlottable.Proprietary Then
                    If InStr(sDescription, "Voted Signals") = 0 Then
                        ' Only five values are given, so PlottableObject stays empty until AddPlot
                        ' creates or stores an object for the row.
                        dtData.LoadDataRow(New Object() {False, sDescription, sProgID, -1, -1}, True)
                    End If
                End If
                oPlottable.Dispose()
            End If
        Next
        dtData.EndLoadData()
        ' Binding happens after EndLoadData, so the grid sees the finished table.
        otdbGrid.SetDataBinding(dtData, "", True)

        If Not colPlots Is Nothing Then colPlots.Dispose()

    End Sub

    ''' <summary>
    ''' Rebuilds a plot grid while keeping the selection near where it was. Example: bookmark 3 in a
    ''' table that now has 10 rows gives 9 &gt; 4, so row 4 is selected; with 5 rows, 4 &gt; 4 fails
    ''' and row 3 stays. A bookmark of 0, or a first build where dtData is Nothing, selects row 0.
    ''' </summary>
    Private Sub SetupGrid(ByVal otdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByVal nType As AlbeTix.enuPlotType, ByVal sCaption As String, ByVal colAll As SortedList, ByVal oGrid As OTUtility2008.CGrid, ByRef dtData As DataTable)

        Dim nPreviousBookmark As Integer = 0
        Dim nFORWARD_ADJUSTMENT As Integer = 1

        'Refresh the grid and maintain any row selections in the grid
        If Not (dtData Is Nothing) Then nPreviousBookmark = otdbGrid.Bookmark
        ' The rebuild replaces dtData, so the bookmark has to be read before this call.
        InitGrid(otdbGrid, nType, sCaption, colAll, oGrid, dtData)
        If nPreviousBookmark > 0 Then
            If dtData.Rows.Count - 1 > nPreviousBookmark + 1 Then
                nPreviousBookmark = nPreviousBookmark + nFORWARD_ADJUSTMENT
            Else
                nPreviousBookmark = nPreviousBookmark
            End If
        End If
        otdbGrid.Row = nPreviousBookmark
        otdbGrid.SelectedRows.Add(nPreviousBookmark)
    End Sub

    ''' <summary>
    ''' Puts a row's plot into the collection when the row is ticked but not yet plotted, and
    ''' otherwise does nothing. It reuses the row's stored PlottableObject or creates one from the
    ''' ProgID, then appends it with a null chart zone and the next free SubProgId. It records the
    ''' new position in Index and pushes the collection to the template.
    ''' </summary>
    Private Sub AddPlot(ByVal nType As AlbeTix.enuPlotType, ByVal colPlots As CPlotTemplateCollectionCore, ByVal dtData As DataTable, ByVal nIndex As Integer)
        Dim nLabel As Integer
        Dim sProgID As String
        Dim oPlottable As AlbeTix.INSPlottable
        Dim eZone As AlbeTix.enuPCDChartZone
        Dim nSubProgID As Integer
        Try
            ' Enabled True together with Index -1 marks a row the user has just ticked.
            If CInt(dtData.Rows(nIndex).Item("Index")) = -1 And CBool(dtData.Rows(nIndex).Item("Enabled")) = True Then
                ' nLabel records the last step reached, so the log entry written in the Catch
                ' shows where a failure happened.
                nLabel = 1
                sProgID = CStr(dtData.Rows(nIndex).Item("ProgID"))
                oPlottable = CType(ScreenForNull(dtData.Rows(nIndex).Item("PlottableObject"), Nothing), AlbeTix.INSPlottable)
                If oPlottable Is Nothing Then
                    nLabel = 2
                    oPlottable = OTVotingEngine2008.CVotingEngineLib.CreatePlottableObject(sProgID)
                End If
                nLabel = 3
                eZone = AlbeTix.enuPCDChartZone.Null
                nSubProgID = moTemplate.GetNextSubProgId(sProgID, colPlots)
                colPlots.Add(eZone, nType, oPlottable, sProgID, nSubProgID)
                ' The plot was appended, so its position is Count - 1.
                dtData.Rows(nIndex).Item("Index") = colPlots.Count - 1
                dtData.Rows(nIndex).Item("PlottableObject") = oPlottable
                moTemplate.SetPlots(colPlots)
                moTemplate.UpdatePlotArea(sProgID, nSubProgID, eZone)
            End If
        Catch ex As Exception
            ' The exception is rethrown with the original as its inner exception, keeping its
            ' message.
            Log("AddPlot: Label={0}", nLabel)
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes a row's plot out of the collection when the row is unticked but still plotted, and
    ''' returns the removed position; otherwise it returns -1. The removed plottable is disposed,
    ''' the row's PlottableObject is cleared and its Index is set to -1. Every later position is
    ''' then one too high until UpdateIndexDataTable runs.
    ''' </summary>
    Private Function RemovePlot(ByVal nType As AlbeTix.enuPlotType, ByVal colPlots As CPlotTemplateCollectionCore, ByVal dtData As DataTable, ByVal nIndex As Integer) As Integer
        Dim nLabel As Integer
        Dim nPlotIndex As Integer
        Dim bEnabled As Boolean
        Try
            nLabel = 8
            bEnabled = CBool(dtData.Rows(nIndex).Item("Enabled"))
            nLabel = 9
            nPlotIndex = CInt(dtData.Rows(nIndex).Item("Index"))
            nLabel = 10
            If nPlotIndex >= 0 And bEnabled = False Then
                If colPlots.Item(nPlotIndex).Plottable Is Nothing Then
                    dtData.Rows(nIndex).Item("PlottableObject") = DBNull.Value
                Else
                    dtData.Rows(nIndex).Item("PlottableObject") = colPlots.Item(nPlotIndex).Plottable
                End If
                ' After disposal the object is no longer kept in the row, so ticking the row again
                ' makes AddPlot create a new one from the ProgID.
                If Not colPlots.Item(nPlotIndex).Plottable Is Nothing Then
                    colPlots.Item(nPlotIndex).Plottable.Dispose()
                    dtData.Rows(nIndex).Item("PlottableObject") = DBNull.Value
                End If
                nLabel = 11
                ' Removing shifts all later plots down by one, which the caller corrects in both
                ' grids' tables.
                colPlots.Remove(nPlotIndex)
                nLabel = 12
                dtData.Rows(nIndex).Item("Index") = -1
                nLabel = 13
            Else
                nPlotIndex = -1
            End If
            Return nPlotIndex
        Catch ex As Exception
            Log("RemovePlot: Label={0}", nLabel)
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Keeps the row Index values aligned with collection positions after a removal by decrementing
    ''' each Index above the removed one. Example: removing position 2 turns Index 3 and 5 into 2
    ''' and 4, while -1 and values up to 2 stay. An argument of -1 means nothing was removed.
    ''' </summary>
    Private Sub UpdateIndexDataTable(ByVal dtData As DataTable, ByVal nIndexInCollection As Integer)
        Dim nLabel As Integer
        Dim nRow As Integer
        Try
            If nIndexInCollection = -1 Then Return
            nLabel = 1
            For nRow = 0 To dtData.Rows.Count - 1
                nLabel = 2
                If CInt(dtData.Rows(nRow).Item("Index")) > nIndexInCollection Then
                    dtData.Rows(nRow).Item("Index") = CInt(dtData.Rows(nRow).Item("Index")) - 1
                End If
            Next
            nLabel = 3
        Catch ex As Exception
            Log("UpdateIndexDataTable: Label={0}", nLabel)
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Applies a checkbox change in the selected Indicator or System row to the template. AddPlot
    ''' and RemovePlot are both called on the row, but only the one that matches its Enabled and
    ''' Index state acts. Because both grids index the same collection, a removal is corrected in
    ''' both tables before the collection is saved and cleaned up.
    ''' </summary>
    Private Sub UpdatePlots(ByVal nType As AlbeTix.enuPlotType, ByVal sCaption As String, ByVal otdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByVal dtIndicators As DataTable, ByVal dtSystems As DataTable)
        Dim nLabel As Integer
        Dim colPlots As CPlotTemplateCollectionCore
        Dim nIndex As Integer
        Dim nRemoveIndex As Integer
        Try
            nLabel = 1
            colPlots = New CPlotTemplateCollectionCore
            moTemplate.GetPlots(colPlots)
            nLabel = 2
            ' String.Compare here is case-sensitive, so sCaption must be exactly "Indicator" or
            ' "System"; any other value skips the changes but still saves the unchanged
            ' collection.
            If String.Compare(sCaption, "Indicator") = 0 Then
                SyncLock colPlots.SyncRoot
                    If tdbIndicators.SelectedRows.Count = 1 Then
                        nIndex = tdbIndicators.SelectedRows.Item(0)
                        ' AddPlot runs first; when it adds, the row is ticked, so RemovePlot's
                        ' unticked condition cannot also match.
                        AddPlot(nType, colPlots, dtIndicators, nIndex)
                        nRemoveIndex = RemovePlot(nType, colPlots, dtIndicators, nIndex)
                        UpdateIndexDataTable(dtIndicators, nRemoveIndex)
                        UpdateIndexDataTable(dtSystems, nRemoveIndex)
                    End If
                End SyncLock
            ElseIf String.Compare(sCaption, "System") = 0 Then
                SyncLock colPlots.SyncRoot
                    If tdbSystems.SelectedRows.Count = 1 Then
                        nIndex = tdbSystems.SelectedRows.Item(0)
                        AddPlot(nType, colPlots, dtSystems, nIndex)
                        nRemoveIndex = RemovePlot(nType, colPlots, dtSystems, nIndex)
                        UpdateIndexDataTable(dtSystems, nRemoveIndex)
                        UpdateIndexDataTable(dtIndicators, nRemoveIndex)
                    End If
                End SyncLock
            End If
            UpdateTemplateWithPlotCollection(colPlots)
            CleanUpPlotCollection(colPlots)
        Catch ex As Exception
            Log("UpdatePlots: Label={0}", nLabel)
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the selected row's number, ProgID and description through the ByRef parameters, and
    ''' returns its collection Index, or -1 when the row is unticked. The caller must ensure a row
    ''' is selected.
    ''' </summary>
    Private Function GetSelectedPlotInfoInGrid(ByVal otdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByVal sCaption As String, ByRef nRow As Integer, ByRef sProgID As String, ByRef sDescription As String) As Integer
        nRow = CInt(otdbGrid.SelectedRows.Item(0))
        sProgID = CStr(otdbGrid.Columns("ProgID").CellText(nRow))
        sDescription = CStr(otdbGrid.Columns.Item(sCaption).CellText(nRow))
        If CBool(otdbGrid.Columns("Enabled").CellText(nRow)) = False Then
            Return -1
        Else
            Return CInt(otdbGrid.Columns("Index").CellText(nRow))
        End If
    End Function

    ''' <summary>
    ''' Returns the lowest SubProgId not yet used for sProgId, assuming matching plots appear in
    ''' ascending SubProgId order. Example: existing 0, 1, 3 give expected 0, 1, 2, then 3 &gt; 2
    ''' returns 2; existing 0, 1, 2 return 3; no matches return 0. The ProgID comparison is
    ''' case-sensitive.
    ''' </summary>
    Private Function GetNextSubProgId(ByVal sProgId As String, ByVal colPlots As CPlotTemplateCollectionCore) As Integer
        Dim nIndex As Integer
        Dim nSubProgID As Integer
        Dim nSubProgIDExpected As Integer

        nSubProgID = 0
        nSubProgIDExpected = 0
        For nIndex = 0 To colPlots.Count - 1

            If String.Compare(sProgId, colPlots.Item(nIndex).ProgID, False) = 0 Then
                nSubProgID = colPlots.Item(nIndex).SubProgId
                If nSubProgID > nSubProgIDExpected Then
                    Return nSubProgIDExpected
                Else
                    nSubProgIDExpected = nSubProgIDExpected + 1
                End If
            End If
        Next nIndex
        Return nSubProgIDExpected

    End Function

    ''' <summary>
    ''' Clones the selected plotted row's plottable as a new plot with the same type and ProgID and
    ''' the next SubProgId, then saves and redraws. It rebuilds the grid, selects the copy and opens
    ''' its options unless bTesting is set. Unticked rows, which carry Index -1, are ignored.
    ''' </summary>
    Private Sub DuplicatePlot(ByVal otdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByVal nType As AlbeTix.enuPlotType, ByVal sCaption As String, ByVal colAll As SortedList, ByVal oGridSelection As OTUtility2008.CGrid, ByRef dtData As DataTable, ByVal bTesting As Boolean)
        If otdbGrid.SelectedRows.Count <> 1 Then Return

        Dim nRow As Integer
        Dim sProgID As String = Nothing
        Dim sDescription As String = Nothing
        Dim nIndex As Integer
        Dim nLoop As Integer
        Dim colPlots As CPlotTemplateCollectionCore
        Dim oPlottable As AlbeTix.CPlottableBase
        Dim nSubProgID As Integer
        Dim eZone As AlbeTix.enuPCDChartZone

        nIndex = GetSelectedPlotInfoInGrid(otdbGrid, sCaption, nRow, sProgID, sDescription)
        If nIndex = -1 Then Return
        colPlots = New CPlotTemplateCollectionCore
        moTemplate.GetPlots(colPlots)

        ' ClonePlottable gives the copy its own object, separate from the original's plottable.
        oPlottable = CChartTemplate.ClonePlottable(CType(colPlots.Item(nIndex).Plottable, AlbeTix.CPlottableBase), sProgID)
        nSubProgID = moTemplate.GetNextSubProgId(sProgID, colPlots)
        eZone = AlbeTix.enuPCDChartZone.Null
        colPlots.Add(eZone, colPlots.Item(nIndex).Type, oPlottable, colPlots.Item(nIndex).ProgID, nSubProgID)

        moTemplate.SetPlots(colPlots)
        moTemplate.Save()
        moTemplate.Refresh()
        SetupGrid(otdbGrid, nType, sCaption, colAll, oGridSelection, dtData)

        'Look for the duplicated signal inside the grid;
        'when found, set it as the current record, and show up the Options Dialog Box
        otdbGrid.SelectedRows.Clear()
        ' The copy was appended last and has the same description as the original, so searching
        ' from the bottom finds the copy first; the text comparison ignores case.
        For nLoop = dtData.Rows.Count - 1 To 0 Step -1
            If StrComp(otdbGrid.Columns(sCaption).CellText(nLoop), sDescription, CompareMethod.Text) = 0 Then
                otdbGrid.Bookmark = nLoop
                otdbGrid.SelectedRows.Add(nLoop)
                If bTesting = False Then
                    EditPlot(otdbGrid, dtData, sCaption)
                End If
                ' Returning here skips the cleanup below, so colPlots is disposed on this path as
                ' well.
                If Not colPlots Is Nothing Then colPlots.Dispose()
                Return
            End If
        Next nLoop

        'Cleanup
        colPlots.Dispose()

    End Sub


    ''' <summary>
    ''' Pushes a changed collection into the template, then saves and redraws it. SetPlots must come
    ''' before Save and Refresh so both act on the new plots. A Nothing collection is ignored.
    ''' </summary>
    Private Sub UpdateTemplateWithPlotCollection(ByVal colPlots As CPlotTemplateCollectionCore)
        Dim nLabel As Integer
        If colPlots Is Nothing Then Return
        Try
            nLabel = 1
            moTemplate.SetPlots(colPlots)
            nLabel = 2
            moTemplate.Save()
            nLabel = 3
            moTemplate.Refresh()
            nLabel = 4
        Catch ex As Exception
            Log("UpdateTemplateWithPlotCollection: Label={0}", nLabel)
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

#Region " Option Dialog "

    ''' <summary>
    ''' Edits the selected plotted row in frmPlottable, working on a clone held in moEditedPlot
    ''' while mnEditedPlotIndex names its collection slot. After the dialog closes, UpdateEditedPlot
    ''' writes the clone into the template, and the row's caption is rebuilt from the clone's name
    ''' and parameters.
    ''' </summary>
    Private Sub EditPlot(ByVal otdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByVal dtData As DataTable, ByVal sCaption As String)
        If otdbGrid.SelectedRows.Count <> 1 Then Return

        Dim nRow As Integer
        Dim oForm As OTUtility2008.frmPlottable
        Dim colPlots As CPlotTemplateCollectionCore
        Dim oPlottable As AlbeTix.CPlottableBase
        Dim sProgID As String
        Dim sDescription As String

        nRow = CInt(otdbGrid.SelectedRows.Item(0))
        sProgID = CStr(otdbGrid.Columns("ProgID").CellText(nRow))
        mnEditedPlotIndex = CInt(otdbGrid.Columns("Index").CellText(nRow))
        colPlots = New CPlotTemplateCollectionCore
        moTemplate.GetPlots(colPlots)
        ' Unticked rows carry Index -1 and are rejected here, as are indexes past the end of the
        ' collection.
        If mnEditedPlotIndex < 0 Or mnEditedPlotIndex >= colPlots.Count Then
            colPlots.Dispose()
            Return
        End If

        oForm = New OTUtility2008.frmPlottable
        ' Any clone left from an earlier edit is disposed before it is replaced.
        If Not moEditedPlot Is Nothing Then moEditedPlot.Dispose()
        moEditedPlot = CChartTemplate.ClonePlottable(CType(colPlots.Item(mnEditedPlotIndex).Plottable, AlbeTix.CPlottableBase), sProgID)
        oForm.Initialize(moEditedPlot, True, True)
        AddHandler oForm.SettingsChanged, AddressOf frmPlottable_SettingsChanged

        oForm.ShowDialog()
        ' The handler is removed before disposal, so the closed form no longer calls back into
        ' this one.
        RemoveHandler oForm.SettingsChanged, AddressOf frmPlottable_SettingsChanged
        oForm.Dispose()

        goMouse.Busy()

        UpdateEditedPlot()
        If TypeOf (moEditedPlot) Is AlbeTix.CPlottableBase Then
            oPlottable = CType(moEditedPlot, AlbeTix.CPlottableBase)
            sDescription = moEditedPlot.Name & oPlottable.ParametersDescription
        Else
            sDescription = moEditedPlot.Name
        End If

        If otdbGrid.SelectedRows.Count > 0 Then
            otdbGrid.Row = otdbGrid.SelectedRows.Item(0)
            otdbGrid.Columns(sCaption).Value = sDescription
        End If
        ' moEditedPlot is cleared without disposing, because UpdateEditedPlot has placed it in the
        ' plot collection when the index was valid.
        mnEditedPlotIndex = -1
        moEditedPlot = Nothing

        'Cleanup
        If Not colPlots Is Nothing Then colPlots.Dispose()
        goMouse.Done()
    End Sub

    ''' <summary>
    ''' Replaces the plottable at mnEditedPlotIndex with moEditedPlot and saves the collection to
    ''' the template. The old object is disposed first unless it is the very same instance, since
    ''' disposing it would then dispose the plot being installed.
    ''' </summary>
    Private Sub UpdateEditedPlot()
        Dim colPlots As New CPlotTemplateCollectionCore

        moTemplate.GetPlots(colPlots)
        If mnEditedPlotIndex < 0 Or mnEditedPlotIndex > colPlots.Count Then
            colPlots.Dispose()
            Return
        End If
        If Not colPlots.Item(mnEditedPlotIndex).Plottable Is Nothing AndAlso _
           Not moEditedPlot Is colPlots.Item(mnEditedPlotIndex).Plottable Then _
       colPlots.Item(mnEditedPlotIndex).Plottable.Dispose()
        colPlots.Item(mnEditedPlotIndex).Plottable = moEditedPlot

        UpdateTemplateWithPlotCollection(colPlots)

        'Cleanup
        If Not colPlots Is Nothing Then colPlots.Dispose()
    End Sub

#End Region

    ''' <summary>
    ''' Double-clicking a stop follows the same edit path as the Edit button, with the same
    ''' native-exception logging.
    ''' </summary>
    Private Sub tdbStops_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbStops.DoubleClick
        Dim sNativeError As String = String.Empty
        Try
            EditStop()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub


    ''' <summary>
    ''' Works out the Edit button state again whenever the stops selection changes, using the same
    ''' rule as InitTradesTab and UpdateTradesTab.
    ''' </summary>
    Private Sub moGridStops_SelectionChanged() Handles moGridStops.SelectionChanged
        Dim sNativeError As String = String.Empty
        Try
            cmdEditStop.Enabled = (moTemplate.ShowStops AndAlso tdbStops.SelectedRows.Count = 1)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub
End Class
