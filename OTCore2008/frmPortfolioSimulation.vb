' Hosts a portfolio equity simulation with one tab per simulation method plus a Summary tab. Each
' tab has its own equity-curve chart, and side panels list the run parameters and the chosen
' method's statistics. Every per-method array is indexed by method position, and the extra slot at
' SimulationMethods.Count belongs to the Summary chart, picture box, grid wrapper and statistics
' object. The caller may hand in an engine through SetEquity and must then call Initialize, which
' loads INI settings, builds tabs and grids, and loads any prior results. RunAnalysis,
' UpdateChart, DisplaySummaryStats and DisplayStatistics push results into charts and grids, while
' SaveUI writes layout and parameters back on close, after edits and before each calculation.
Imports System.ComponentModel

Partial Friend Class frmPortfolioSimulation
    Implements AlbeTix.INSChartMenuEvents

    ''' <summary>
    ''' INI section under which CEquity loads and saves the simulation parameters and the parameter
    ''' table; Initialize and SaveUI both pass it, so the two must stay in step.
    ''' </summary>
    Public Const INISECTEQUITY As String = "EquityParameters"

    ''' <summary>
    ''' Drawing settings object built once in CreateTabs, sized to the method count, and handed by
    ''' InitializeChart to every equity-curve graph it creates.
    ''' </summary>
    Private moSettings As OTGraphs2008.CDrawSettingsEquityCurve

    ''' <summary>
    ''' Drawing surface per picture box, Count+1 entries with the Summary at index Count; each
    ''' picture box Tag stores its index so the event handlers can find the matching entry.
    ''' </summary>
    Private maoGDI() As AlbeTix.IOTPicture
    ''' <summary>
    ''' Charts supplied by the caller; CreateTabs swaps entries 0 and Count, so the chart passed
    ''' first ends up in the Summary slot.
    ''' </summary>
    Private maoChart() As AlbeTix.IOTGraph
    ''' <summary>
    ''' Equity-curve graph attached to each chart; InitializeChart replaces the entry on every
    ''' UpdateChart pass.
    ''' </summary>
    Private maoGraph() As AlbeTix.CGraphBase
    ''' <summary>
    ''' Results per method from the last calculation or load; CreateTabs creates Count+1 entries but
    ''' names only the method entries.
    ''' </summary>
    Private maoStats() As AlbeTix.CEquityStatistics
    ''' <summary>
    ''' Grid wrappers: entries below Count wrap the parameter grids, entry Count wraps the Summary
    ''' grid whose SelectionChanged event LoadUI hooks.
    ''' </summary>
    Private maoGrid() As OTUtility2008.CGrid

    'UI elements are generated in code
    Private matdbParam() As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    ''' <summary>
    ''' Chart host per tab; index Count is the designer's picSummary, the others are created in
    ''' CreateTabUI.
    ''' </summary>
    Private mapicPictureBox() As PictureBox
    ''' <summary>
    ''' Enabled check box per method, Count entries only; SaveUI copies their state into each
    ''' method's Enabled flag.
    ''' </summary>
    Private machkEnabled() As System.Windows.Forms.CheckBox

    'engine objects
    Private moEquity As OTReportingEngine2008.CEquity
    ''' <summary>
    ''' Parameters loaded from the INI file in Initialize and updated by the settings dialog;
    ''' display, test boundaries, printing and calculation all read this object.
    ''' </summary>
    Private moParameters As AlbeTix.CEquityParameters
    ''' <summary>
    ''' Table of per-method simulation parameters; each parameter grid shows a DataView filtered to
    ''' one method's Name, so edits in any grid land in this one table, which SaveUI writes back.
    ''' </summary>
    Private mdtSimulationParameters As New DataTable
    ''' <summary>
    ''' Backing table of the Summary grid: column 0 holds the method index, column 1 the pass flag,
    ''' columns 2 to 40 one statistic each; InitSummaryGrid creates it and DisplaySummaryStats
    ''' refills it.
    ''' </summary>
    Private mdtStats As DataTable

    'External engine references
    Private moDPManager As AlbeTix.IOTDPMgr
    ''' <summary>
    ''' Signal source passed to CPortfolioSimulation.SetTestBoundaries and to the equity
    ''' calculation.
    ''' </summary>
    Private moSignalWatch As AlbeTix.IOTSignalWatch

    'Trades that have executed based on a instantiated strategy
    'where simulation methods stay FLAT but still need
    'Actual strategy results are calculated on this
    Private mdsEquityData As DataSet

    ''' <summary>
    ''' Visibility flag per Summary grid column, 41 entries indexed by statistic value; loaded from
    ''' and saved to the StatisticsMenu INI section.
    ''' </summary>
    Private mabColumnStats() As Boolean

    ''' <summary>
    ''' Set only at the end of Initialize; tab and mouse handlers exit while it is False, so events
    ''' raised during setup (such as LoadUI selecting a tab) do not reach half-built arrays.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Kept so SaveUI and StatisticsMenuHandler can open their own CIni instances after Initialize
    ''' has disposed its one.
    ''' </summary>
    Private msIniPath As String

    'Currently selected tab
    Private mnTab As Integer

    'Parameters for this form
    Private matSymbols() As AlbeTix.tSymbol
    ''' <summary>
    ''' Account, strategy and list names are only forwarded to the settings dialog.
    ''' </summary>
    Private masAccounts() As String
    Private masStrategies() As String
    Private masLists() As String
    ''' <summary>
    ''' Available time frames; Initialize falls back to the first one when the saved periodicity and
    ''' compression pair is not among them, and the settings dialog receives the list.
    ''' </summary>
    Private maoPeriods() As OTUtility2008.CPeriod

    'Generic object for callbacks
    Private momdiMain As AlbeTix.INSGenericCallback

    ''' <summary>
    ''' Forwarded to CalculateEquityCurve only.
    ''' </summary>
    Private mbDebug As Boolean

    ''' <summary>
    ''' True when the shown results were loaded from a prior run rather than calculated in this
    ''' session; ViewTrades then asks for a new analysis instead of opening the trade report.
    ''' </summary>
    Private mbReAnalyze As Boolean

    '-----------------------------------------------------------------------
    Private mfMouseX As Single
    ''' <summary>
    ''' Last pointer position from a down, move or up event; the DoubleClick event carries no
    ''' coordinates, so picDoubleClickHandler uses these.
    ''' </summary>
    Private mfMouseY As Single
    '-----------------------------------------------------------------------

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' Keeps the right-hand panel of SplitRight at least 202 pixels wide however the splitter
        ' is dragged.
        SplitRight.Panel2MinSize = 202
    End Sub

    ''' <summary>
    ''' Sizes the two owner-drawn lists to their placeholder labels; column 0 holds captions and
    ''' column 1 values, and the 1000-pixel value column keeps long values from being cut.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlParameters.SetControlSize(lblParameters)
        ctlParameters.ColumnWidth(0) = 120
        ctlParameters.ColumnWidth(1) = 1000

        ctlStatistics.SetControlSize(lblStatistics)
        ctlStatistics.ColumnWidth(0) = 130
        ctlStatistics.ColumnWidth(1) = 1000
    End Sub

    ''' <summary>
    ''' Persists layout and parameters before the engine is disposed, so SaveUI still has a live
    ''' moEquity to read methods from.
    ''' </summary>
    Private Sub frmPortfolioSimulation_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Const sPROC As String = "frmPortfolioSimulation_Closing"
        Dim sNativeStack As String = String.Empty

        Try
            SaveUI()

            'clean up the COM destruction
            If Not moEquity Is Nothing Then
                ' The form disposes the engine here whether Initialize created it or SetEquity
                ' supplied it.
                moEquity.Dispose()
                moEquity = Nothing
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            ' sNativeStack was filled by FilterNativeException in the When clause, which runs
            ' before the stack unwinds; only exceptions the filter accepts reach this log call,
            ' the rest propagate.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the settings dialog; the work happens in DisplayEditSettings.
    ''' </summary>
    Private Sub cmdEditSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditSettings.Click
        Const sPROC As String = "cmdEditSettings_Click"
        Dim sNativeStack As String = String.Empty

        Try
            DisplayEditSettings()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the optimization ranges of enabled methods and, only if they pass, runs a full
    ''' calculation.
    ''' </summary>
    Private Sub cmdRunAnalysis_Click_(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRunAnalysis.Click
        Const sPROC As String = "cmdRunAnalysis_Click"
        Dim sNativeStack As String = String.Empty

        Try
            ' The Static flag survives between clicks, so a second click that arrives while an
            ' analysis is still running is ignored instead of starting a nested run.
            Static mbCommandExecuting As Boolean

            If mbCommandExecuting Then
                Exit Sub
            End If
            Try
                mbCommandExecuting = True
                ' The edit, statistics and trades buttons are disabled for the run; the Finally
                ' block clears the flag and re-enables them even if the analysis throws.
                EnableButtons(False)

                If ValidateOptimizationParameters() Then
                    RunAnalysis(True, False)
                End If
            Finally
                mbCommandExecuting = False
                EnableButtons(True)
            End Try
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only the edit, statistics and trades buttons change; the Run button stays enabled and relies
    ''' on its static flag against re-entry.
    ''' </summary>
    Private Sub EnableButtons(ByVal bEnable As Boolean)
        cmdEditSettings.Enabled = bEnable
        cmdViewStatistics.Enabled = bEnable
        cmdViewTrades.Enabled = bEnable
    End Sub

#Region "Screen Traversal"

    ''' <summary>
    ''' Switching tabs commits pending grid edits and refreshes the statistics panel, either for the
    ''' method on the new tab or for the selected Summary row.
    ''' </summary>
    Private Sub tabsMain_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabsMain.SelectedIndexChanged
        Const sPROC As String = "tabsMain_SelectedIndexChanged"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nTab As Integer
            Dim i As Integer

            If Not mbInitialized Then Exit Sub

            'Make sure to get data from previous tab
            For i = 0 To moEquity.SimulationMethods.Count - 1
                ' UpdateData pushes a cell still being edited into mdtSimulationParameters, so an
                ' edit on the tab being left is not lost before SaveUI or a calculation reads the
                ' table.
                matdbParam(i).UpdateData()
            Next

            'Check which tab is selected
            nTab = ActiveMethod()

            ' ActiveMethod maps the first tab to Count; with 3 methods, tab 0 gives 3 (Summary)
            ' and tab 2 gives method 1.
            If nTab = moEquity.SimulationMethods.Count Then
                'Summary
                SummarySelectionChange()
            Else
                '2nd tab onwards
                'Graph Simulation, want to see the results of the current active method
                DisplayStatistics(nTab)
            End If

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

#End Region

#Region "Grid Handlers"

    ''' <summary>
    ''' Same logic as tdbBeforeColUpdateHandler: the typed text is checked against the DataType of
    ''' the matching mdtSimulationParameters column and the old value is put back when it does not
    ''' fit.
    ''' </summary>
    Private Sub Grid_BeforeColUpdate(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs)
        Const sPROC As String = "Grid_BeforeColUpdate"
        Dim sNativeStack As String = String.Empty

        Try
            Dim tdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid
            Dim sColumn As String

            sColumn = e.Column.DataColumn.DataField

            'grab the grid and FORCE VALIDATION, to be safe
            tdbGrid = CType(sender, C1.Win.C1TrueDBGrid.C1TrueDBGrid)
            ' The column is found by the grid's DataField, so grid field names must match the
            ' parameter table's column names.
            If Not OTUtility2008.CGrid.ValidateGridData(e, mdtSimulationParameters.Columns(sColumn).DataType, tdbGrid.Columns(e.ColIndex).Text) Then
                tdbGrid.Columns(e.ColIndex).Text = CStr(e.OldValue)
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the right split container inside the form after the left splitter moves.
    ''' </summary>
    Private Sub SplitLeft_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SplitLeft.SplitterMoved
        Const sPROC As String = "SplitLeft_SplitterMoved"
        Dim sNativeStack As String = String.Empty

        Try
            'Make tabs bigger if the combo boxes overlap the drawing
            If (SplitRight.Panel1.Width + SplitRight.Panel2.Width) > SplitRight.Width AndAlso Me.Width - SplitRight.Width - 200 > 0 Then
                SplitLeft.SplitterDistance = Me.Width - SplitRight.Width - 200
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows statistics for the picked Summary row; with zero or several rows selected it forces a
    ''' single selection on the first row.
    ''' </summary>
    Private Sub SummarySelectionChange()
        Const sPROC As String = "SummarySelectionChange"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nSelectedMethod As Integer
            Dim sSelectedIndex As String
            If tdbSummary.SelectedRows.Count = 1 Then
                ' MethodID holds the method index written by DisplaySummaryStats, so a sorted grid
                ' still maps back to the right method.
                sSelectedIndex = tdbSummary.Columns("MethodID").CellText(tdbSummary.SelectedRows(0))
                If IsNumeric(sSelectedIndex) Then
                    nSelectedMethod = CInt(sSelectedIndex)
                    DisplayStatistics(nSelectedMethod)
                End If
            Else
                ' Row 0 is the first row of the sorted DataView, and GetSelectedMethod reads its
                ' MethodID from that same view.
                tdbSummary.SelectedRows.Clear()
                tdbSummary.SelectedRows.Add(0)

                DisplayStatistics(GetSelectedMethod(tdbSummary.SelectedRows(0)))

            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

#End Region

#Region "Command Buttons"


    ''' <summary>
    ''' Button entry point; ViewTrades does the work with messages enabled.
    ''' </summary>
    Private Sub cmdViewTrades_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewTrades.Click
        Const sPROC As String = "cmdShowTradesForTabs_Click"
        Dim sNativeStack As String = String.Empty

        Try
            ViewTrades(False)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the trade report for the method on the current tab, or for the single selected Summary
    ''' row; with bTesting set, the information messages are suppressed.
    ''' </summary>
    Friend Sub ViewTrades(ByVal bTesting As Boolean)

        Dim nTab As Integer
        Dim sTab As String
        Dim sSelectedIndex As String

        AlbeTix.modMain.goMouse.Busy()
        AlbeTix.modMain.goProcess.ProcessMajor = "Generating Equity Trades Report"

        cmdViewTrades.Enabled = False


        nTab = ActiveMethod()
        ' On the Summary tab exactly one row must be selected; its MethodID cell picks the method,
        ' and a non-numeric cell falls back to method 0.
        If nTab = moEquity.SimulationMethods.Count Then
            If tdbSummary.SelectedRows.Count = 1 Then
                sSelectedIndex = tdbSummary.Columns("MethodID").CellText(tdbSummary.SelectedRows(0))
                If IsNumeric(sSelectedIndex) Then
                    nTab = CInt(sSelectedIndex)
                Else
                    nTab = 0
                End If

                If Not maoStats(nTab) Is Nothing Then
                    sTab = maoStats(nTab).sMethodName
                    'Show the active tab
                    If Not mbReAnalyze Then
                        moEquity.ViewTradeReport(nTab, moParameters, bTesting, mdsEquityData)
                    Else
                        If Not bTesting OrElse mdsEquityData Is Nothing Then
                            MsgBox(AlbeTix.modLocalize.TL("Please run analysis again."), MsgBoxStyle.Information, AlbeTix.modLocalize.TL("Portfolio Simulation"))
                        End If
                    End If
                Else
                    If Not bTesting Then
                        MsgBox(AlbeTix.modLocalize.TL("There are no results to view trades for."), MsgBoxStyle.Information, AlbeTix.modLocalize.TL("Portfolio Simulation"))
                    End If
                End If
            Else
                If Not bTesting Then
                    MsgBox("Please select one method to view the equity trades report.", MsgBoxStyle.Information, AlbeTix.modLocalize.TL("Portfolio Simulation"))
                End If
            End If

        Else
            If Not maoStats(nTab) Is Nothing Then
                sTab = maoStats(nTab).sMethodName
                'Show the active tab
                If Not mbReAnalyze Then
                    moEquity.ViewTradeReport(nTab, moParameters, bTesting, mdsEquityData)
                Else
                    If Not bTesting OrElse mdsEquityData Is Nothing Then
                        MsgBox(AlbeTix.modLocalize.TL("Please run analysis again."), MsgBoxStyle.Information, AlbeTix.modLocalize.TL("Portfolio Simulation"))
                    End If
                End If
            Else
                If Not bTesting Then
                    MsgBox(AlbeTix.modLocalize.TL("There are no results to view trades for."), MsgBoxStyle.Information, AlbeTix.modLocalize.TL("Portfolio Simulation"))
                End If
            End If
        End If

        AlbeTix.modMain.goMouse.Done()
        AlbeTix.modMain.goProcess.ProcessMajor = "Done"

        cmdViewTrades.Enabled = True
    End Sub

    Private Sub cmdViewStatistics_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewStatistics.Click
        Const sPROC As String = "cmdShowStatsForTabs_Click"
        Dim sNativeStack As String = String.Empty

        Try
            ViewStatistics(False)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the statistics report across all methods; it needs maoStats to exist with its first
    ''' entry set, which holds once CreateTabs has run.
    ''' </summary>
    Friend Sub ViewStatistics(ByVal bTesting As Boolean)

        AlbeTix.modMain.goMouse.Busy()
        AlbeTix.modMain.goProcess.ProcessMajor = "Generating Equity Trades Statistics Report"

        cmdViewStatistics.Enabled = False

        ' Short-circuit checks keep an uninitialized or empty array from being indexed.
        If Not maoStats Is Nothing AndAlso maoStats.Length > 0 AndAlso Not maoStats(0) Is Nothing Then
            moEquity.GenerateStatsReport(maoStats, False, bTesting, moParameters)
        Else
            If Not bTesting Then
                MsgBox(AlbeTix.modLocalize.TL("No statistics available!"), MsgBoxStyle.Information, AlbeTix.modLocalize.TL("Portfolio Simulation"))
            End If
        End If


        AlbeTix.modMain.goMouse.Done()
        AlbeTix.modMain.goProcess.ProcessMajor = "Done"

        cmdViewStatistics.Enabled = True
    End Sub

#End Region

#Region "Charting"

    'A right click has been issued
    'Note the calling DP was passed, since many charts can already be on this form!
    Public Sub RightClick(ByVal nMenu As AlbeTix.INSChartMenuEvents.enuChartRightClick, ByVal fX As Single, ByVal fY As Single) Implements AlbeTix.INSChartMenuEvents.RightClick
        ' Menus open 2 pixels left and 3 pixels above the reported point, relative to the active
        ' tab's picture box.
        Dim p As Point = New Point(CInt(fX) - 2, CInt(fY) - 3)
        Select Case nMenu
            Case AlbeTix.INSChartMenuEvents.enuChartRightClick.enuScale
                ' The scale menu's two items mirror the active chart's AutoScale flag, so exactly
                ' one of them appears checked.
                mnuAutoScale.Checked = CType(maoChart(ActiveMethod()), AlbeTix.INSChart).AutoScale
                mnuCustomScale.Checked = Not (CType(maoChart(ActiveMethod()), AlbeTix.INSChart).AutoScale)
                ContextMenuScale.Show(mapicPictureBox(ActiveMethod()), p)
            Case AlbeTix.INSChartMenuEvents.enuChartRightClick.enuMain
                ContextMenuChartMain.Show(mapicPictureBox(ActiveMethod()), p)
            Case AlbeTix.INSChartMenuEvents.enuChartRightClick.enuTemplate
                ' The template menu is rebuilt on each right click so it lists the current
                ' templates, and picking one routes to mnuTemplate_Click.
                modMain.goChartTemplateMgr.InitContextMenu(ContextMenuTemplates, "", AddressOf mnuTemplate_Click)
                ContextMenuTemplates.Show(mapicPictureBox(ActiveMethod()), p)
            ' Pane, axis, zone and palette clicks open no menu on this form.
            Case AlbeTix.INSChartMenuEvents.enuChartRightClick.enuPane
            Case AlbeTix.INSChartMenuEvents.enuChartRightClick.enuXAxis
            Case AlbeTix.INSChartMenuEvents.enuChartRightClick.enuZone
            Case AlbeTix.INSChartMenuEvents.enuChartRightClick.enuPalette
            Case AlbeTix.INSChartMenuEvents.enuChartRightClick.enuYAxis
        End Select
    End Sub

    ''' <summary>
    ''' Fixes the scale of the chart on the current tab only, then repaints it.
    ''' </summary>
    Private Sub mnuCustomScale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCustomScale.Click
        Const sPROC As String = "mnuCustomScale_Click"
        Dim sNativeStack As String = String.Empty

        Try
            CType(maoChart(ActiveMethod()), AlbeTix.INSChart).AutoScale = False
            InvalidatePicBox()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the chart on the current tab to automatic scaling and repaints it.
    ''' </summary>
    Private Sub mnuAutoScale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutoScale.Click
        Const sPROC As String = "mnuAutoScale_Click"
        Dim sNativeStack As String = String.Empty

        Try
            CType(maoChart(ActiveMethod()), AlbeTix.INSChart).AutoScale = True
            InvalidatePicBox()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the picked template to every chart and saves straight away, so the name is stored
    ''' under ChartTemplate.
    ''' </summary>
    Private Sub mnuTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Const sPROC As String = "mnuTemplate_Click"
        Dim sNativeStack As String = String.Empty

        Try
            Dim opItem As MenuItem = CType(sender, MenuItem)

            ' The menu item text is the template name looked up by GetTemplate.
            SwitchChartTemplate(opItem.Text)
            SaveUI()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the named template and applies it to all Count+1 charts; an unknown name leaves every
    ''' chart unchanged.
    ''' </summary>
    Private Sub SwitchChartTemplate(ByVal sTemplate As String)
        Dim oTemplate As CChartTemplate
        oTemplate = modMain.goChartTemplateMgr.GetTemplate(sTemplate, False)
        'Update the objects AFTER the UI is set

        If Not oTemplate Is Nothing Then
            Dim i As Integer
            ' The loop runs to Count inclusive so the Summary chart gets the same template; SaveUI
            ' relies on this when it reads the name from chart 0.
            For i = 0 To moEquity.SimulationMethods.Count
                Dim oChart As CChart = CType(maoChart(i), CChart)
                oChart.Template = oTemplate
                oChart.ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Prints the active tab's chart on one landscape page using a printer-friendly copy of its
    ''' template, then restores the chart's on-screen template, size and lock marker.
    ''' </summary>
    Private Sub mnuChartPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChartPrint.Click
        Const sPROC As String = "mnuChartPrint_Click"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nMethod As Integer
            Dim oChart As AlbeTix.INSChart
            Dim oPicBox As PictureBox
            Dim poPrintDocument As New System.Drawing.Printing.PrintDocument
            Dim poEquityCurveTemplate As CChartTemplate
            Dim poCurTheme As CChartTemplate = Nothing

            nMethod = ActiveMethod()

            'Force landscape for EquityCurve
            poPrintDocument.DefaultPageSettings.Landscape = True

            poPrintDocument.DocumentName = "OmniTrader EquityCurve"
            ' PrintEquityCurve draws the page; the Finally block detaches it again.
            AddHandler poPrintDocument.PrintPage, AddressOf PrintEquityCurve

            'update reference
            mapicPictureBox(nMethod).Invalidate()
            oChart = CType(maoChart(nMethod), AlbeTix.INSChart)

            ' Hides the autoscale lock marker for the printout; the Finally block shows it again.
            oChart.AutoScaleLockVisible = False

            Try
                'Remember current theme, make new one based on Default
                poCurTheme = CType(oChart.Template, CChartTemplate)

                ' A clone is edited so the chart's own template is left untouched and can be
                ' reassigned afterward.
                poEquityCurveTemplate = poCurTheme.Clone
                'if no color define a pallette
                If poPrintDocument.PrinterSettings.SupportsColor Then
                    poEquityCurveTemplate.ColorBackground = RGB(255, 255, 255)
                Else
                    poEquityCurveTemplate.SetColorScheme(AlbeTix.enuChartColorScheme.enuTraditional)
                    poEquityCurveTemplate.ColorGrid = RGB(192, 192, 192)
                    poEquityCurveTemplate.ColorDivider = RGB(128, 128, 128)
                End If

                'set new theme
                oChart.Template = poEquityCurveTemplate
                poEquityCurveTemplate.Refresh()

                'print the document
                Try
                    ' Print raises PrintPage on this thread, so the chart still holds the print
                    ' template while PrintEquityCurve runs.
                    poPrintDocument.Print()
                Catch ipe As System.Drawing.Printing.InvalidPrinterException
                    ' Printer errors are shown to the user instead of reaching the outer logger.
                    MsgBox("Printer error: " & ipe.Message, MsgBoxStyle.Exclamation, "Printing EquityCurve")
                Catch w32ex As Win32Exception
                    MsgBox("Printer error: " & w32ex.Message, MsgBoxStyle.Exclamation, "Printing EquityCurve")
                End Try

            Finally
                'unassign handler
                RemoveHandler poPrintDocument.PrintPage, AddressOf PrintEquityCurve

                If Not oChart Is Nothing Then
                    'Always restore the original template and original monitor!
                    'If after the print you select ***not*** to print (Cancel)
                    'the chart preference won't be there

                    'Move this up to happen before the setting of the template
                    'Apparently, assigning the template causes and will not let the
                    'AutoScaleLockVisible flag to be set True
                    oChart.AutoScaleLockVisible = True

                    If Not poCurTheme Is Nothing Then
                        oChart.Template = poCurTheme
                        poCurTheme.Refresh()
                    End If

                    'RESTORE THE CHART TO THE CORRECT FORM
                    oPicBox = mapicPictureBox(nMethod)
                    ' PrintEquityCurve moved the chart to the page margins, so it is moved back to
                    ' the picture box size, one pixel short each way as in picResizeHandler.
                    CType(oChart, AlbeTix.IOTGraph).Move(0, 0, oPicBox.Width - 1, oPicBox.Height - 1)
                    oPicBox.Invalidate()
                End If
            End Try
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' PrintPage handler: renders the active chart into the page margin box, frames it, writes
    ''' three header rows above it and a footer below.
    ''' </summary>
    Private Sub PrintEquityCurve(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Const sPROC As String = "PrintEquityCurve"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nMethod As Integer
            Dim oPaint As Windows.Forms.PaintEventArgs
            Dim oPrintFormat As Drawing.StringFormat
            Dim oChart As AlbeTix.INSChart
            Dim oFont As Drawing.Font
            Dim nX As Integer
            Dim nX2 As Integer
            Dim sText As String
            Dim sStartDate As String
            Dim sEndDate As String
            Dim sPeriod As String
            Dim oMethod As AlbeTix.CSimulationMethodBase

            'Create the paint event arguments required for the paint handler.
            oPaint = New PaintEventArgs(e.Graphics, e.MarginBounds)

            'Get the active method
            nMethod = ActiveMethod()

            'Create the print format.
            oPrintFormat = New StringFormat

            'update reference
            oChart = CType(maoChart(nMethod), AlbeTix.INSChart)
            ' The chart is laid out to the margin rectangle before painting; the printing menu
            ' handler moves it back afterwards.
            CType(oChart, AlbeTix.IOTGraph).Move(e.MarginBounds.Left, e.MarginBounds.Top, e.MarginBounds.Width, e.MarginBounds.Height)
            ' The whole printout fits on a single page.
            e.HasMorePages = False

            'Render the page.
            picPaintHandler(mapicPictureBox(nMethod), oPaint)
            ' The frame is drawn after the chart so it lies on top of it.
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds)

            ' Far alignment makes text end at the given X; only the right column values and the
            ' footer label pass this format.
            oPrintFormat.Alignment = StringAlignment.Far
            oFont = New Font(Me.Font, FontStyle.Bold)
            nX = e.MarginBounds.Left
            ' Left column: captions at the left margin and values 90 pixels further right; the
            ' three rows sit 39, 27 and 15 pixels above the top margin, 12 pixels apart.
            nX2 = nX + 90
            e.Graphics.DrawString("Profile:", oFont, Brushes.Black, nX, e.MarginBounds.Top - 39)
            e.Graphics.DrawString(moParameters.sProfile, oFont, Brushes.Black, nX2, e.MarginBounds.Top - 39)
            e.Graphics.DrawString("Strategy:", oFont, Brushes.Black, nX, e.MarginBounds.Top - 27)
            e.Graphics.DrawString(moParameters.sStrategy, oFont, Brushes.Black, nX2, e.MarginBounds.Top - 27)
            e.Graphics.DrawString("Trade Source:", oFont, Brushes.Black, nX, e.MarginBounds.Top - 15)
            ' Only the field that matches the trade source is printed; any other source leaves the
            ' value blank.
            Select Case moParameters.nTradeSource
                Case AlbeTix.enuSymbolSource.eAccount
                    e.Graphics.DrawString("Portfolio: " & moParameters.sAccount, oFont, Brushes.Black, nX2, e.MarginBounds.Top - 15)
                Case AlbeTix.enuSymbolSource.eSingleStock
                    e.Graphics.DrawString(moParameters.sSymbol, oFont, Brushes.Black, nX2, e.MarginBounds.Top - 15)
                Case AlbeTix.enuSymbolSource.eList
                    e.Graphics.DrawString(moParameters.sList, oFont, Brushes.Black, nX2, e.MarginBounds.Top - 15)
            End Select

            'print stats
            If nMethod < moEquity.SimulationMethods.Count Then

                ' Middle column, method tabs only: values start 15 pixels right of the page centre
                ' and captions 120 pixels left of that; margins 100 to 1100 put values at 615 and
                ' captions at 495.
                nX2 = e.MarginBounds.Left + CInt(e.MarginBounds.Width / 2) + 15
                nX = nX2 - 120
                'ending equity
                e.Graphics.DrawString(AlbeTix.CSimulationMethodBase.GetStatName(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssEndingEquity) & ":", oFont, Brushes.Black, nX, e.MarginBounds.Top - 39)
                e.Graphics.DrawString(AlbeTix.CSimulationMethodBase.GetStatValue(maoStats(nMethod), AlbeTix.CSimulationMethodBase.enuSimulationStat.ssEndingEquity), oFont, Brushes.Black, nX2, e.MarginBounds.Top - 39)

                'return
                e.Graphics.DrawString(AlbeTix.CSimulationMethodBase.GetStatName(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssTotalReturnPerc) & ":", oFont, Brushes.Black, nX, e.MarginBounds.Top - 27)
                e.Graphics.DrawString(AlbeTix.CSimulationMethodBase.GetStatValue(maoStats(nMethod), AlbeTix.CSimulationMethodBase.enuSimulationStat.ssTotalReturnPerc), oFont, Brushes.Black, nX2, e.MarginBounds.Top - 27)
                'return/drawdown
                e.Graphics.DrawString(AlbeTix.CSimulationMethodBase.GetStatName(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssReturnDrawdownRatio) & ":", oFont, Brushes.Black, nX, e.MarginBounds.Top - 15)
                e.Graphics.DrawString(AlbeTix.CSimulationMethodBase.GetStatValue(maoStats(nMethod), AlbeTix.CSimulationMethodBase.enuSimulationStat.ssReturnDrawdownRatio), oFont, Brushes.Black, nX2, e.MarginBounds.Top - 15)
            End If

            '   Print BTFT sim period
            Select Case moParameters.nTestPeriod
                ' Forward-test periods start at the back-test end date, so FT-only prints
                ' dBTEndDate as its start.
                Case AlbeTix.enuSimulationPeriod.eBTOnly
                    sPeriod = AlbeTix.modLocalize.TL("BackTest")
                    sStartDate = moParameters.dBTStartDate.ToShortDateString
                    sEndDate = moParameters.dBTEndDate.ToShortDateString
                Case AlbeTix.enuSimulationPeriod.eFTOnly
                    sPeriod = AlbeTix.modLocalize.TL("ForwardTest")
                    sStartDate = moParameters.dBTEndDate.ToShortDateString
                    sEndDate = moParameters.dFTEndDate.ToShortDateString
                Case AlbeTix.enuSimulationPeriod.eBTandFT
                    sPeriod = AlbeTix.modLocalize.TL("BackTest+ForwardTest")
                    sStartDate = moParameters.dBTStartDate.ToShortDateString
                    sEndDate = moParameters.dFTEndDate.ToShortDateString
                Case AlbeTix.enuSimulationPeriod.eDateRange
                    sPeriod = AlbeTix.modLocalize.TL("Date Range")
                    sStartDate = moParameters.dStartDate.ToShortDateString
                    sEndDate = moParameters.dEndDate.ToShortDateString
                ' Unmatched period values print placeholders rather than failing.
                Case Else
                    sPeriod = "Unknown period"
                    sStartDate = "?"
                    sEndDate = "?"
            End Select
            sText = sStartDate & " - " & sEndDate

            nX2 = e.MarginBounds.Right
            ' Right column captions sit 90 pixels left of the wider of the date text and period
            ' name; a right margin of 1050 and a widest text of 150 pixels put captions at 810,
            ' while values end at 1050.
            nX = nX2 - 90 - CInt(System.Math.Max(e.Graphics.MeasureString(sText, oFont).Width, e.Graphics.MeasureString(sPeriod, oFont).Width))

            ' The method row is skipped on the Summary tab, which has no single method.
            If nMethod < moEquity.SimulationMethods.Count Then
                'method
                oMethod = moEquity.SimulationMethods.Item(nMethod)
                e.Graphics.DrawString("Method:", oFont, Brushes.Black, nX, e.MarginBounds.Top - 39)
                e.Graphics.DrawString(oMethod.Name, oFont, Brushes.Black, nX2, e.MarginBounds.Top - 39, oPrintFormat)
            End If
            'period
            e.Graphics.DrawString("Test Period:", oFont, Brushes.Black, nX, e.MarginBounds.Top - 27)
            e.Graphics.DrawString(sPeriod, oFont, Brushes.Black, nX2, e.MarginBounds.Top - 27, oPrintFormat)
            'dates
            e.Graphics.DrawString("Dates:", oFont, Brushes.Black, nX, e.MarginBounds.Top - 15)
            e.Graphics.DrawString(sText, oFont, Brushes.Black, nX2, e.MarginBounds.Top - 15, oPrintFormat)

            ' Footer two pixels below the frame: print time on the left, product label
            ' right-aligned at the right margin.
            e.Graphics.DrawString(Now.ToString, oFont, Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Bottom + 2)
            e.Graphics.DrawString("OmniTrader 2008", oFont, Brushes.Black, e.MarginBounds.Right, e.MarginBounds.Bottom + 2, oPrintFormat)

            'Dispose variables
            oPaint.Dispose()
            ' Releases the bold font created for this page.
            oFont.Dispose()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Paints a chart by handing the picture box's Graphics to its CGDIPlus surface for one Refresh
    ''' and clearing it afterwards so no stale Graphics is kept; PrintEquityCurve also calls it
    ''' directly with printer Graphics.
    ''' </summary>
    Private Sub picPaintHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Const sPROC As String = "picPaintHandler"
        Dim sNativeStack As String = String.Empty

        Try
            Dim picBox As System.Windows.Forms.PictureBox
            Dim oGDI As AlbeTix.IOTPicture
            Static bNoReenter As Boolean

            picBox = CType(sender, PictureBox)

            ' Tag holds the array index set in CreateTabs.
            oGDI = maoGDI(CInt(picBox.Tag))
            If oGDI Is Nothing Then Exit Sub

            ' bNoReenter is a Static local shared by every picture box of this form, so a paint
            ' raised while another refresh is running is skipped.
            If bNoReenter = True Then Exit Sub

            Try
                bNoReenter = True

                CType(oGDI, OTUtility2008.CGDIPlus).GraphicsObject = e.Graphics
                oGDI.Refresh()
                CType(oGDI, OTUtility2008.CGDIPlus).GraphicsObject = Nothing

            Finally
                bNoReenter = False
            End Try
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the chart sized to its picture box, one pixel short of its width and height as in
    ''' CreateTabs, then repaints.
    ''' </summary>
    Private Sub picResizeHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Const sPROC As String = "picResizeHandler"
        Dim sNativeStack As String = String.Empty

        Try
            Dim picBox As System.Windows.Forms.PictureBox
            Dim oGraph As AlbeTix.IOTGraph

            picBox = CType(sender, PictureBox)

            oGraph = maoChart(CInt(picBox.Tag))
            If oGraph Is Nothing Then Exit Sub

            ' Zero or missing charts are skipped by the Nothing check above.
            oGraph.Move(0, 0, picBox.Width - 1, picBox.Height - 1)

            picBox.Invalidate()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a mouse press to the chart's graph manager with translated button and modifier
    ''' keys, after recording the position for double clicks.
    ''' </summary>
    Private Sub picMouseDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Const sPROC As String = "picMouseDownHandler"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nKeys As AlbeTix.enuKeyMasks
            Dim nButton As AlbeTix.enuMouseButtons
            Dim nGraph As Integer

            ' Keys and button are read before the initialization check, but nothing is forwarded
            ' until Initialize has finished.
            nKeys = OTUtility2008.CUtility.GetModifierKeys
            nButton = OTUtility2008.CUtility.GetMouseButton(e.Button)

            If Not mbInitialized Then Exit Sub

            'save these
            mfMouseX = e.X
            ' Stored for picDoubleClickHandler.
            mfMouseY = e.Y

            nGraph = CInt(CType(sender, PictureBox).Tag)
            CType(maoGDI(nGraph), AlbeTix.IOTGraphManager).MouseDown(nButton, nKeys, e.X, e.Y)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards pointer moves to the chart's graph manager, recording the position as a press does.
    ''' </summary>
    Private Sub picMouseMoveHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Const sPROC As String = "picMouseMoveHandler"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nKeys As AlbeTix.enuKeyMasks
            Dim nButton As AlbeTix.enuMouseButtons
            Dim nGraph As Integer

            nKeys = OTUtility2008.CUtility.GetModifierKeys
            nButton = OTUtility2008.CUtility.GetMouseButton(e.Button)

            If Not mbInitialized Then Exit Sub

            'save these
            mfMouseX = e.X
            mfMouseY = e.Y

            nGraph = CInt(CType(sender, PictureBox).Tag)
            CType(maoGDI(nGraph), AlbeTix.IOTGraphManager).MouseMove(nButton, nKeys, e.X, e.Y)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards button releases to the chart's graph manager, recording the position as a press
    ''' does.
    ''' </summary>
    Private Sub picMouseUpHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Const sPROC As String = "picMouseUpHandler"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nKeys As AlbeTix.enuKeyMasks
            Dim nButton As AlbeTix.enuMouseButtons
            Dim nGraph As Integer

            nKeys = OTUtility2008.CUtility.GetModifierKeys
            nButton = OTUtility2008.CUtility.GetMouseButton(e.Button)

            If Not mbInitialized Then Exit Sub

            'save these
            mfMouseX = e.X
            mfMouseY = e.Y

            nGraph = CInt(CType(sender, PictureBox).Tag)
            CType(maoGDI(nGraph), AlbeTix.IOTGraphManager).MouseUp(nButton, nKeys, e.X, e.Y)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the arrow pointer when leaving a chart unless a drag is in progress, so an ongoing
    ''' drag keeps its pointer.
    ''' </summary>
    Private Sub picMouseLeaveHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Const sPROC As String = "picMouseLeaveHandler"
        Dim sNativeStack As String = String.Empty

        Try
            If Not mbInitialized Then Exit Sub

            'reset to default pointer, since the user left the chart control area
            If Not AlbeTix.modMain.goMouse Is Nothing AndAlso Not AlbeTix.modMain.goMouse.Dragging Then
                AlbeTix.modMain.goMouse.DefaultMousePointer = AlbeTix.enuMousePointers.enuArrow
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub picDoubleClickHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Const sPROC As String = "picDoubleClickHandler"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nGraph As Integer

            If Not mbInitialized Then Exit Sub

            nGraph = CInt(CType(sender, PictureBox).Tag)
            ' Uses the position saved by the last down, move or up event.
            CType(maoGDI(nGraph), AlbeTix.IOTGraphManager).DoubleClick(mfMouseX, mfMouseY)

            ' All charts, not only the clicked one, are marked dirty and repainted; the reason
            ' string names the graph index.
            RepaintAllCharts("frmPortfolioSimulation.picDoubleClickHandler: " & nGraph.ToString)
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Greys out Summary rows of methods that did not pass.
    ''' </summary>
    Private Sub tdbSummary_FetchRowStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) Handles tdbSummary.FetchRowStyle
        Const sPROC As String = "tdbSummary_FetchRowStyle"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nRow As Integer
            Dim bPass As Boolean

            'Get the current line number
            nRow = e.Row
            'Make sure a valid row
            If nRow < 0 Or nRow > (mdtStats.Rows.Count - 1) Then Exit Sub

            ' The Passed cell comes from the grid row being styled; the row number was bounded
            ' against mdtStats first.
            bPass = CBool(tdbSummary.Columns("Passed").CellValue(nRow))

            If Not bPass Then e.CellStyle.ForeColor = Color.DarkGray
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Wired to each parameter grid in LoadGrid: a typed value that does not fit the column's
    ''' DataType in mdtSimulationParameters is replaced by the previous value.
    ''' </summary>
    Private Sub tdbBeforeColUpdateHandler(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs)
        Const sPROC As String = "tdbBeforeColUpdateHandler"
        Dim sNativeStack As String = String.Empty

        Try
            Dim tdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid
            Dim sColumn As String

            sColumn = e.Column.DataColumn.DataField

            'grab the grid and FORCE VALIDATION, to be safe
            tdbGrid = CType(sender, C1.Win.C1TrueDBGrid.C1TrueDBGrid)
            If Not OTUtility2008.CGrid.ValidateGridData(e, mdtSimulationParameters.Columns(sColumn).DataType, tdbGrid.Columns(e.ColIndex).Text) Then
                tdbGrid.Columns(e.ColIndex).Text = CStr(e.OldValue)
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the advanced settings of the method on the active tab.
    ''' </summary>
    Private Sub mnuEditAdvancedSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditAdvancedSettings.Click
        Const sPROC As String = "mnuEditAdvancedSettings_Click"
        Dim sNativeStack As String = String.Empty

        Try
            Dim oMethod As AlbeTix.CSimulationMethodBase
            oMethod = moEquity.SimulationMethods(ActiveMethod())
            oMethod.EditAdvancedSettings()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

#Region "Initialization"

    ''' <summary>
    ''' Lets the caller supply the engine before Initialize; otherwise Initialize creates its own.
    ''' </summary>
    Public Sub SetEquity(ByVal oEquity As OTReportingEngine2008.CEquity)
        moEquity = oEquity
    End Sub

    ''' <summary>
    ''' Wires the form to its data sources and builds it; the steps run in a fixed order because
    ''' each uses state the previous one creates, and the final RunAnalysis only loads prior
    ''' results.
    ''' </summary>
    Friend Sub Initialize(ByVal sIniPath As String, ByVal sProfileName As String, ByVal atSymbols() As AlbeTix.tSymbol, ByVal asAccounts() As String, ByVal asStrategies() As String, ByVal asLists() As String, ByVal aoPeriods() As OTUtility2008.CPeriod, ByVal oDPManager As AlbeTix.IOTDPMgr, ByVal oSignalWatch As AlbeTix.IOTSignalWatch, ByVal aoChart() As AlbeTix.IOTGraph, ByVal anSettings() As Byte, ByVal omdiMain As AlbeTix.INSGenericCallback, ByVal bDebug As Boolean)

        Dim oIni As OTUtility2008.CIni
        Dim i As Integer
        Dim bFoundPeriod As Boolean = False

        ' This CIni serves every setup step below and is disposed once they finish.
        oIni = New OTUtility2008.CIni(sIniPath, "Ini")

        If moEquity Is Nothing Then
            moEquity = New OTReportingEngine2008.CEquity
        End If

        msIniPath = sIniPath
        moDPManager = oDPManager
        moSignalWatch = oSignalWatch
        maoChart = aoChart
        matSymbols = atSymbols
        masAccounts = asAccounts
        masStrategies = asStrategies
        masLists = asLists
        maoPeriods = aoPeriods

        momdiMain = omdiMain
        mbDebug = bDebug

        'load parameters
        moParameters = moEquity.LoadEquityParameters(oIni, INISECTEQUITY, mdtSimulationParameters)
        ' The profile name always comes from the caller, overriding whatever LoadEquityParameters
        ' set.
        moParameters.sProfile = sProfileName

        ' Checks that the saved periodicity and compression pair is one of the available periods.
        For i = 0 To maoPeriods.Length - 1
            If maoPeriods(i).Periodicity = moParameters.nPeriodicity And maoPeriods(i).Compression = moParameters.nCompression Then
                bFoundPeriod = True
            End If
        Next
        ' Falls back to the first available period, or to daily with compression 1 when the list
        ' is empty.
        If Not bFoundPeriod Then
            If maoPeriods.Length >= 1 Then
                moParameters.nPeriodicity = maoPeriods(0).Periodicity
                moParameters.nCompression = maoPeriods(0).Compression
            Else
                moParameters.nPeriodicity = AlbeTix.enuPeriodicity.ePeriodDaily
                moParameters.nCompression = 1
            End If
        End If

        ' Test dates are set from the data provider of the chart at index Count for the chosen
        ' time frame, before any tab is built.
        CPortfolioSimulation.SetTestBoundaries(oSignalWatch, CType(DirectCast(maoChart(moEquity.SimulationMethods.Count), AlbeTix.INSChart).DPEx(moParameters.nPeriodicity, moParameters.nCompression), OTVotingEngine2008.CDP), moParameters)

        ' CreateTabs must come first: it sizes maoGrid, maoStats and the picture box array that
        ' InitSummaryGrid and LoadUI fill and hook.
        CreateTabs(oIni, anSettings)

        ' InitSummaryGrid also loads mabColumnStats, which InitStatisticsMenu reads to check its
        ' items.
        InitSummaryGrid(oIni)

        ' LoadUI selects the saved tab while mbInitialized is still False, so the tab handler does
        ' nothing yet.
        LoadUI(oIni)

        InitStatisticsMenu()

        tdbSummary.ContextMenu = ContextMenuStats
        ctlStatistics.ContextMenu = ContextMenuSimStats
        ctlParameters.ContextMenu = ContextMenuSimParameters

        ' Disposed before RunAnalysis; SaveUI opens its own CIni when needed.
        oIni.Dispose()
        oIni = Nothing

        'Done initializing
        mbInitialized = True

        'Finally, run the equity module
        'Do NOT calculate results now
        RunAnalysis(False, False)
    End Sub

#End Region

#Region "Termination"

    'Initiated by the parent to clean up the object upon destruction
    Friend Sub Terminate()
        'Set momdiMain to nothing so form will not be affected
        momdiMain = Nothing

        Dim i As Integer

        ' Removes each chart, the Summary included, from its drawing surface and drops the form's
        ' reference; momdiMain is cleared first so RunAnalysis stops updating charts.
        For i = 0 To moEquity.SimulationMethods.Count
            If Not maoGDI Is Nothing Then
                If Not maoGDI(i) Is Nothing Then CType(maoGDI(i), AlbeTix.IOTGraphManager).DeleteGraph(maoChart(i))
            End If
            maoChart(i) = Nothing
        Next
    End Sub

#End Region

#Region "Setup UI"

    'simulation code for a simulation method was added
    'there is a new index to add everything
    'and to add the Summary grid
    Private Sub CreateTabs(ByVal oIni As OTUtility2008.CIni, ByVal anSettings() As Byte)
        ' Builds one tab, check box, parameter grid and chart surface per simulation method and
        ' wires the Summary chart into the extra slot at index Count.
        Dim i As Integer
        ' Tab order for the generated check boxes continues after the Run Analysis button;
        ' CreateTabUI advances it by one per method.
        Dim nIndex As Integer = cmdRunAnalysis.TabIndex + 1
        Dim nSimulationMethods As Integer

        'this is based on the number of strategies, some of the available simulations
        'could produce no results without any strategies to test against
        nSimulationMethods = moEquity.SimulationMethods.Count

        'done on demand, based on the simulation method
        ReDim maoGDI(nSimulationMethods)
        ' ReDim x(n) gives n+1 slots, so these arrays hold one entry per method plus the Summary
        ' at index Count.
        ReDim maoGraph(nSimulationMethods)
        ReDim mapicPictureBox(nSimulationMethods)
        ReDim maoGrid(nSimulationMethods)
        ReDim maoStats(nSimulationMethods)

        ' Check boxes and parameter grids exist only for methods, so these get exactly Count
        ' slots.
        ReDim machkEnabled(nSimulationMethods - 1)
        ReDim matdbParam(nSimulationMethods - 1)

        ' One settings object sized to the method count serves all graphs.
        moSettings = New OTGraphs2008.CDrawSettingsEquityCurve(moEquity.SimulationMethods.Count)

        'add the Summary tab
        mapicPictureBox(moEquity.SimulationMethods.Count) = picSummary

        'Move the Summary for the first position
        '----------------------------------------
        Dim g As AlbeTix.IOTGraph
        ' The swap puts the chart passed at index 0 into the Summary slot and the last chart at 0;
        ' with 3 methods, charts A, B, C, D become D, B, C, A.
        g = maoChart(0)
        maoChart(0) = maoChart(moEquity.SimulationMethods.Count)
        maoChart(moEquity.SimulationMethods.Count) = g

        ' Runs Count+1 times: method entries also get a tab, check box and grid, while the final
        ' pass only wires the Summary chart.
        For i = 0 To moEquity.SimulationMethods.Count
            Dim oMethod As AlbeTix.CSimulationMethodBase

            'create an object for the method's data in order to show the results
            'of other methods without actually re-running the simulation, used for charting
            maoStats(i) = New AlbeTix.CEquityStatistics

            If i < moEquity.SimulationMethods.Count Then
                oMethod = moEquity.SimulationMethods.Item(i)

                '   initialize with the sMethodName
                maoStats(i).sMethodName = oMethod.Name

                ' CreateTabUI creates the picture box used below, so it must run before the
                ' drawing surface is bound to it.
                CreateTabUI(oMethod, i, nIndex)

                ' LoadGrid needs the grid control CreateTabUI has just created.
                LoadGrid(matdbParam(i), oIni, i, oMethod.Name)
            End If

            ' Each chart gets its own CGDIPlus surface bound to its picture box.
            maoGDI(i) = New OTUtility2008.CGDIPlus

            ' Tag holds the index every picture box handler uses to find its surface and chart.
            mapicPictureBox(i).Tag = i

            CType(maoGDI(i), OTUtility2008.CGDIPlus).Initialize(mapicPictureBox(i))
            ' The chart goes into the surface's main zone and is then sized to the box.
            CType(maoGDI(i), AlbeTix.IOTGraphManager).AddGraph(maoChart(i), AlbeTix.enuPCDChartZone.enuMainChart)
            'reset the picture box
            maoChart(i).Move(0, 0, mapicPictureBox(i).Width - 1, mapicPictureBox(i).Height - 1)

            'chart menu events
            CType(maoChart(i), AlbeTix.INSChart).SetMenuEvent(Me)

            ' Builds this index's equity-curve graph with the shared settings.
            InitializeChart(i, moSettings)

            If i = 0 Then
                'only set the graph color preferences for all EquityCurves on screen on the first one
                maoGraph(i).SetSettings(anSettings)
            End If

            'Regardless of pane type, attach event handlers for
            'chart rendering and interactions
            AddHandler mapicPictureBox(i).Paint, AddressOf picPaintHandler
            AddHandler mapicPictureBox(i).Resize, AddressOf picResizeHandler
            AddHandler mapicPictureBox(i).MouseDown, AddressOf picMouseDownHandler
            AddHandler mapicPictureBox(i).MouseMove, AddressOf picMouseMoveHandler
            AddHandler mapicPictureBox(i).MouseUp, AddressOf picMouseUpHandler
            AddHandler mapicPictureBox(i).MouseLeave, AddressOf picMouseLeaveHandler
            AddHandler mapicPictureBox(i).DoubleClick, AddressOf picDoubleClickHandler
        Next

    End Sub

    ''' <summary>
    ''' Applies the time frame and back-test dates to one chart and attaches a new equity-curve
    ''' graph to it; UpdateChart calls this for every chart on each run.
    ''' </summary>
    Private Sub InitializeChart(ByVal nMethod As Integer, ByVal oSettings As OTGraphs2008.CDrawSettingsEquityCurve)
        CType(maoChart(nMethod), AlbeTix.INSChart).PeriodicityCompression(CType(moParameters.nPeriodicity, AlbeTix.enuPeriodicity), moParameters.nCompression)

        CType(maoChart(nMethod), AlbeTix.INSChart).BTStartDate = moParameters.dBTStartDate
        CType(maoChart(nMethod), AlbeTix.INSChart).BTEndDate = moParameters.dBTEndDate

        'Create pane and graph objects to draw to the chart
        maoGraph(nMethod) = New OTGraphs2008.CDrawEquityCurve(moEquity.SimulationMethods.Count, oSettings)
        ' The graph's enuCAT1 property carries the chart index, which is Count for the Summary
        ' chart.
        maoGraph(nMethod).SetProperties(AlbeTix.enuGraphProp.enuCAT1, nMethod)
        ' The graph's time frame matches the one just set on the chart.
        maoGraph(nMethod).SetProperties(AlbeTix.enuGraphProp.enuMapPeriodicity, moParameters.nPeriodicity)
        maoGraph(nMethod).SetProperties(AlbeTix.enuGraphProp.enuMapCompression, moParameters.nCompression)
        ' The graph is added to the chart's main zone.
        CType(maoChart(nMethod), AlbeTix.IOTGraphManager).AddGraph(maoGraph(nMethod), AlbeTix.enuPCDChartZone.enuMainChart)

    End Sub

    'add a new tab for the specific method
    Private Sub CreateTabUI(ByVal oMethod As AlbeTix.CSimulationMethodBase, ByVal nMethod As Integer, ByRef nTabIndex As Integer)
        Dim poTab As TabPage

        ' Tab text is the method name, and tabs are appended after the Summary tab, so tab
        ' position k+1 belongs to method k as ActiveMethod assumes.
        poTab = New TabPage(oMethod.Name)

        'Save the simulation method object to this tab
        poTab.Tag = oMethod

        '   Hard code the right tab size
        poTab.Size = tabSummary.Size
        ' Geometry copied from the Summary tab so generated tabs match the designer layout.
        poTab.Location = tabSummary.Location
        poTab.Anchor = tabSummary.Anchor

        Me.tabsMain.Controls.Add(poTab)

        '   Pic Box for Chart
        mapicPictureBox(nMethod) = New PictureBox
        poTab.Controls.Add(mapicPictureBox(nMethod))
        ' Spaces are removed because the method name becomes a control name.
        mapicPictureBox(nMethod).Name = oMethod.Name.Replace(" ", "")
        mapicPictureBox(nMethod).Anchor = picSummary.Anchor
        mapicPictureBox(nMethod).Location = picSummary.Location
        mapicPictureBox(nMethod).Size = picSummary.Size
        mapicPictureBox(nMethod).BorderStyle = BorderStyle.FixedSingle
        mapicPictureBox(nMethod).TabStop = False

        machkEnabled(nMethod) = New System.Windows.Forms.CheckBox
        poTab.Controls.Add(machkEnabled(nMethod))
        machkEnabled(nMethod).Checked = oMethod.Enabled
        machkEnabled(nMethod).Location = New System.Drawing.Point(4, 4)
        machkEnabled(nMethod).Name = "chkEnabled" & nMethod.ToString
        machkEnabled(nMethod).Size = New System.Drawing.Size(160, 16)
        ' Methods without authorization get a disabled check box; ValidateOptimizationParameters
        ' also skips them.
        If goSecurity.AuthorizedSystem(oMethod.LibraryID) Then
            machkEnabled(nMethod).Text = AlbeTix.modLocalize.TL("Enabled")
        Else
            machkEnabled(nMethod).Text = AlbeTix.modLocalize.TL("(NOT AUTHORIZED)")
            machkEnabled(nMethod).Enabled = False

        End If

        '   Done, increment tab order for next control
        machkEnabled(nMethod).TabIndex = nTabIndex
        nTabIndex = nTabIndex + 1

        ToolTip1.SetToolTip(machkEnabled(nMethod), AlbeTix.modLocalize.TL("Enables or disables this method to be run."))

        matdbParam(nMethod) = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        poTab.Controls.Add(matdbParam(nMethod))
        matdbParam(nMethod).Tag = nMethod
        ' Every generated grid receives this same Name.
        matdbParam(nMethod).Name = "tdbParamKelly"
        matdbParam(nMethod).Anchor = Me.tdbSummary.Anchor
        ' The grid starts at y 24, below the check box at y 4 with height 16, and its height keeps
        ' its bottom level with the Summary grid; a Summary grid at top 8 and height 300 gives
        ' 284.
        matdbParam(nMethod).Location = New System.Drawing.Point(Me.tdbSummary.Left, 24)
        matdbParam(nMethod).Size = New System.Drawing.Size(Me.tdbSummary.Width, Me.tdbSummary.Height - (matdbParam(nMethod).Top - Me.tdbSummary.Top))
        matdbParam(nMethod).AllowArrows = False
        matdbParam(nMethod).AllowColMove = False
        matdbParam(nMethod).AllowColSelect = False
        matdbParam(nMethod).AllowFilter = False
        matdbParam(nMethod).AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        matdbParam(nMethod).AllowSort = False
        matdbParam(nMethod).CaptionHeight = 17
        matdbParam(nMethod).CollapseColor = System.Drawing.Color.Black
        matdbParam(nMethod).DataChanged = False
        matdbParam(nMethod).BackColor = System.Drawing.Color.Empty
        matdbParam(nMethod).ExpandColor = System.Drawing.Color.Black
        matdbParam(nMethod).MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.DottedCellBorder
        matdbParam(nMethod).PreviewInfo.Location = New System.Drawing.Point(0, 0)
        matdbParam(nMethod).PreviewInfo.Size = New System.Drawing.Size(0, 0)
        matdbParam(nMethod).PreviewInfo.ZoomFactor = 75
        matdbParam(nMethod).PrintInfo.ShowOptionsDialog = False
        matdbParam(nMethod).RecordSelectorWidth = 17
        matdbParam(nMethod).RowHeight = 15
        matdbParam(nMethod).RowSubDividerColor = System.Drawing.Color.DarkGray
        matdbParam(nMethod).ScrollTips = False
        matdbParam(nMethod).TabIndex = 8
        matdbParam(nMethod).Text = "C1TrueDBGrid1"
        matdbParam(nMethod).VScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.Automatic

    End Sub

    '   Load the UI values to the members
    'Load values to UI
    Private Sub LoadUI(ByVal oIni As OTUtility2008.CIni)
        ' The saved tab index is bounded by the tab count; a saved 5 with only 4 tabs selects tab
        ' 0, the Summary.
        If oIni.LoadData("EquitySettings", "frmPortfolioSimulation.TabsMain", 0) >= Me.tabsMain.TabCount Then
            tabsMain.SelectedIndex = 0
        Else
            tabsMain.SelectedIndex = oIni.LoadData("EquitySettings", "frmPortfolioSimulation.TabsMain", 0)
        End If

        '   Remember which tab was open in the settings previously
        mnTab = oIni.LoadData("EquitySettings", "frmPortfolioSimulationSettings.TabsMain", 0)

        ' Falls back to the designer distance when nothing is saved.
        SplitLeft.SplitterDistance = oIni.LoadData("EquitySettings", "SplitLeft.SplitterDistance", SplitLeft.SplitterDistance)
        ' The saved value is the right panel's width, so the distance is the container width minus
        ' it; width 900 and a saved 250 give 650, and a negative result resets to 200.
        Dim nRight As Integer = SplitRight.Width - oIni.LoadData("EquitySettings", "SplitRight.SplitterDistance", 200)
        If nRight < 0 Then nRight = 200
        SplitRight.SplitterDistance = nRight

        Dim stemplate As String = oIni.LoadData("EquitySettings", "ChartTemplate", modMain.goChartTemplateMgr.DefaultTemplate)

        ' Applies the saved template, or the manager's default, to all charts.
        SwitchChartTemplate(stemplate)

        'Display
        DisplayParameters()

        ' Selection changes on the Summary grid drive the statistics panel; maoGrid(Count) was
        ' created in InitSummaryGrid.
        AddHandler maoGrid(moEquity.SimulationMethods.Count).SelectionChanged, AddressOf SummarySelectionChange
    End Sub

    ''' <summary>
    ''' Creates the Summary table and its sorted view, binds it to tdbSummary, restores layout and
    ''' applies the stored column visibility and right alignment.
    ''' </summary>
    Private Sub InitSummaryGrid(ByVal oIni As OTUtility2008.CIni)
        Dim eStat As AlbeTix.CSimulationMethodBase.enuSimulationStat
        Dim dv As DataView

        mdtStats = New DataTable
        mdtStats.Columns.Add("MethodID", GetType(Integer))
        mdtStats.Columns.Add("Passed", GetType(Boolean))

        'Workaround to sort properly
        For eStat = 2 To 40
            ' Each column ordinal equals its statistic value, as the visibility loop and
            ' StatisticsMenuHandler index by; values are text except ending equity, kept Double so
            ' a descending sort puts 10000 above 9000, which text order would reverse.
            If eStat <> AlbeTix.CSimulationMethodBase.enuSimulationStat.ssEndingEquity Then
                mdtStats.Columns.Add(AlbeTix.CSimulationMethodBase.GetStatName(eStat), GetType(String))
            Else
                '   add a numeric data column (issue #13430: sort does not work on right aligned grid column)
                mdtStats.Columns.Add(AlbeTix.CSimulationMethodBase.GetStatName(eStat), GetType(Double))
            End If
        Next eStat

        'Summary grid sorted by Passed and Ending Equity
        dv = New DataView(mdtStats)
        ' Brackets allow spaces and punctuation in statistic names used as column names.
        dv.Sort = "[" & AlbeTix.CSimulationMethodBase.GetStatName(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssPassed) & "] DESC, [" & AlbeTix.CSimulationMethodBase.GetStatName(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssEndingEquity) & "] DESC"

        'Issue 13434: The datasource will not be a native one any more for the summary grid
        tdbSummary.DataSource = dv

        ' Shared grid setup comes before the INI layout is restored.
        OTUtility2008.CGrid.InitGrid(tdbSummary)
        ' Column layout is restored from the INI file before the stored visibility flags are
        ' applied.
        OTUtility2008.CGrid.LoadGrid(oIni, tdbSummary, 100)
        ' Must run before the loop below, which reads mabColumnStats.
        LoadStatisticsGridColumns(oIni)

        ' Enables the FetchRowStyle event that greys failed methods.
        tdbSummary.FetchRowStyles = True

        '   Show stats tracked on this grid only
        For eStat = 0 To 40
            tdbSummary.Splits(0).DisplayColumns(eStat).Visible = mabColumnStats(eStat)

            '   UI suggestion, make grid statistics to the right align
            If eStat <> AlbeTix.CSimulationMethodBase.enuSimulationStat.ssMethodName Then
                ' Every statistic column except the method name is right-aligned.
                tdbSummary.Splits(0).DisplayColumns(eStat).Style.HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Far
            End If

        Next eStat

        '   Add the currency symbol to the ending equity column
        tdbSummary.Splits(0).DisplayColumns(AlbeTix.CSimulationMethodBase.GetStatName(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssEndingEquity)).DataColumn.NumberFormat = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol & "0"

        ' The Summary grid wrapper goes in the extra slot at index Count, which CreateTabs has
        ' already sized.
        maoGrid(moEquity.SimulationMethods.Count) = New OTUtility2008.CGrid(tdbSummary, OTUtility2008.CGrid.enuMultiSelect.enuMulti, False)
    End Sub

    ''' <summary>
    ''' Sets up one method's parameter grid: restores its layout, wraps it, hooks value checks and
    ''' binds it to that method's rows of the shared parameter table.
    ''' </summary>
    Private Sub LoadGrid(ByVal oGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid, ByVal oIni As OTUtility2008.CIni, ByVal nMethod As Integer, ByVal sMethod As String)
        Dim oMethod As AlbeTix.CSimulationMethodBase

        ' Shared grid setup before the saved layout is applied.
        OTUtility2008.CGrid.InitGrid(oGrid)
        OTUtility2008.CGrid.LoadGrid(oIni, oGrid, 200, 50, 100, 100, 100, 100)
        maoGrid(nMethod) = New OTUtility2008.CGrid(oGrid, OTUtility2008.CGrid.enuMultiSelect.enuMulti, False)

        'when the grid is populated with simulation parameters
        'validate changes just before a column is updated
        AddHandler oGrid.BeforeColUpdate, AddressOf tdbBeforeColUpdateHandler

        ' Only methods that report advanced settings get the grid context menu.
        oMethod = moEquity.SimulationMethods(nMethod)
        'if the selected method has any advanced settings
        If oMethod.HasAdvancedSettings Then
            '   set the grid to have the advanced settings menu available
            oGrid.ContextMenu = ContextMenuGrid
        End If

        '   Populate the grid
        oGrid.DataSource = New DataView(mdtSimulationParameters, "Name='" & OTUtility2008.modDBUtils.SQLFixup(sMethod) & "'", "Parameter ASC", DataViewRowState.CurrentRows)

        'hide all unnecessary columns
        oGrid.Splits(0).DisplayColumns("Name").Visible = False
        oGrid.Splits(0).DisplayColumns("Parameter").Visible = False
        '   Lock the descriptive parameter name column
        oGrid.Splits(0).DisplayColumns("ParameterName").Locked = True
        ' The last column keeps its width instead of stretching to the grid edge.
        oGrid.ExtendRightColumn = False
        'change the UI details for the column Optimize
        oGrid.Splits(0).DisplayColumns("Optimize").DataColumn.ValueItems.Translate = True
        ' Optimize values are shown as check boxes.
        oGrid.Splits(0).DisplayColumns("Optimize").DataColumn.ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.CheckBox

    End Sub

    ''' <summary>
    ''' Writes layout, template, per-method enabled flags, simulation parameters and grid layouts to
    ''' the INI file; called on close, after template and settings changes and before each
    ''' calculation.
    ''' </summary>
    Private Sub SaveUI()
        Dim nMethod As Integer
        Dim oMethod As AlbeTix.CSimulationMethodBase
        Dim oIni As OTUtility2008.CIni

        oIni = New OTUtility2008.CIni(msIniPath, "Ini")

        'Save main tab setting
        '---------- ---- ----------
        oIni.SaveData("EquitySettings", "frmPortfolioSimulation.TabsMain", tabsMain.SelectedIndex)
        'Which tab was open
        oIni.SaveData("EquitySettings", "frmPortfolioSimulationSettings.TabsMain", mnTab)

        oIni.SaveData("EquitySettings", "SplitLeft.SplitterDistance", SplitLeft.SplitterDistance)
        ' Stores the right panel width, not the splitter distance; LoadUI converts it back.
        oIni.SaveData("EquitySettings", "SplitRight.SplitterDistance", SplitRight.Panel2.Width)

        ' After SwitchChartTemplate every chart has the same template, so chart 0's name stands
        ' for all of them.
        If maoChart(0) IsNot Nothing Then oIni.SaveData("EquitySettings", "ChartTemplate", CType(maoChart(0), CChart).Template.Name)

        'Save each simulation method tab settings
        '---- ---------- ------ -------- ----------
        For nMethod = 0 To moEquity.SimulationMethods.Count - 1
            ' Check box states become the methods' Enabled flags before SaveEquityParameters runs,
            ' so the saved parameters include them.
            oMethod = moEquity.SimulationMethods(nMethod)
            oMethod.Enabled = machkEnabled(nMethod).Checked
        Next
        ' Writes moParameters and the parameter table under the same section Initialize loads
        ' from.
        moEquity.SaveEquityParameters(oIni, INISECTEQUITY, moParameters, mdtSimulationParameters)
        For nMethod = 0 To moEquity.SimulationMethods.Count - 1
            ' Saves the layout of each parameter grid.
            OTUtility2008.CGrid.SaveGrid(oIni, matdbParam(nMethod))
        Next

        oIni.Dispose()
        oIni = Nothing
    End Sub

    'Display the UI of settings
    Private Sub DisplayEditSettings()
        'Display UI
        Dim oEdit As New frmPortfolioSimulationSettings

        Try
            ' The dialog receives the current parameters, the settings tab shown last and the
            ' lists of symbols, accounts, strategies, lists and periods.
            oEdit.Initialize(moParameters, mnTab, matSymbols, masAccounts, masStrategies, masLists, maoPeriods)

            If oEdit.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                'Save current UI variables to the class
                oEdit.GetParameters(moParameters, mnTab)
                ' Time frame or dates may have changed, so test boundaries are set again; shown
                ' results stay as they were until the next analysis.
                CPortfolioSimulation.SetTestBoundaries(moSignalWatch, CType(DirectCast(maoChart(moEquity.SimulationMethods.Count), AlbeTix.INSChart).DPEx(moParameters.nPeriodicity, moParameters.nCompression), OTVotingEngine2008.CDP), moParameters)
                SaveUI()
                DisplayParameters()

                'Refresh UI
                Me.Refresh()
            End If
        Finally
            ' The dialog is disposed whether or not OK was pressed.
            oEdit.Dispose()
        End Try
    End Sub

    'Purpose:   displays the status of each method
    'Inputs:    bCalculate - indicates whether to start running the calculations; otherwise, prior results are loaded
    '           bTesting - indicates whether the call is made for testing purposes (no messages are shown if True)
    'Returns:   calculations are triggered
    'Modifies:  graph display
    Friend Sub RunAnalysis(ByVal bCalculate As Boolean, ByVal bTesting As Boolean)
        ' The calculation object for each method is fetched from the data provider of the chart at
        ' index Count for the current time frame.
        Dim vCalcs() As AlbeTix.CCalculationsBase
        Dim bFound As Boolean
        Dim nEngine As Integer
        Dim bDataLoaded As Boolean
        Dim oDP As OTVotingEngine2008.CDP


        'display the hour glass icon
        AlbeTix.modMain.goMouse.Busy()

        'Moved this ahead of the engine calculation so that the settings are saved
        'prior to doing all of the work
        If bCalculate Then
            SaveUI()
        End If

        'Run the active method on the active DP
        oDP = DirectCast(DirectCast(maoChart(moEquity.SimulationMethods.Count), AlbeTix.INSChart).DPEx(moParameters.nPeriodicity, moParameters.nCompression), OTVotingEngine2008.CDP)

        ' One calculation object per method; StringValue(0) carries the method name and
        ' BooleanValue(0) its enabled flag into the engine.
        ReDim vCalcs(moEquity.SimulationMethods.Count - 1)

        For nEngine = 0 To moEquity.SimulationMethods.Count - 1
            Dim oMethod As AlbeTix.CSimulationMethodBase

            oMethod = moEquity.SimulationMethods(nEngine)

            ' The method index is passed as the single parameter that selects which method's
            ' calculation is returned.
            vCalcs(nEngine) = oDP.GetDPCalculation(AlbeTix.enuDPCalculationType.eCalcEquityVS, -1, New Single() {nEngine})
            vCalcs(nEngine).StringValue(0) = oMethod.Name
            vCalcs(nEngine).BooleanValue(0) = oMethod.Enabled

            ' bFound ends True when at least one method is enabled.
            bFound = bFound Or oMethod.Enabled
        Next nEngine

        If bCalculate Then
            ' Only a real calculation needs an enabled method; loading prior results goes ahead
            ' regardless.
            If bFound = False Then
                AlbeTix.modMain.goMouse.Done()

                MsgBox(AlbeTix.modLocalize.TL("No methods have been enabled! Enable at least one method to run with."), MsgBoxStyle.Exclamation, "No enabled method!")
                Exit Sub
            End If

            ' The previous trade data set is discarded before the new run.
            mdsEquityData = Nothing
            ' maoStats is passed in and receives each method's results.
            bDataLoaded = moEquity.CalculateEquityCurve(moParameters, moDPManager, oDP.TradePeriodPC, moSignalWatch, vCalcs, Nothing, maoStats, mbDebug)
            ' Fresh results, so trade reports may be opened.
            mbReAnalyze = False

        Else
            'Do NOT naively calculate the equity, load into document all variables
            bDataLoaded = moEquity.LoadPriorEquityCurve(vCalcs, maoStats)

            ' Nothing loaded: the busy cursor is cleared and the method returns without a message.
            If Not bDataLoaded Then
                AlbeTix.modMain.goMouse.Done()
                Exit Sub
            Else
                ' Loaded results can be viewed, but trade reports require a new calculation.
                mbReAnalyze = True
            End If
        End If

        If bDataLoaded Then
            ' Charts are updated only while the parent callback is set; Terminate clears it.
            If Not momdiMain Is Nothing Then
                UpdateChart()

                If Not momdiMain Is Nothing Then momdiMain.MyCallback(1)

                'Now that the charts are created
                'Add stats to the graphs because they are already created
                'and/or to add the summary statistics if this is the
                'first time the charts are generated
                DisplaySummaryStats(maoStats, vCalcs)
                ' On the Summary tab the statistics panel follows the single selected row, or row
                ' 0 after a forced selection; on a method tab it shows that method.
                If ActiveMethod() = moEquity.SimulationMethods.Count Then
                    'On summary
                    If tdbSummary.SelectedRows.Count = 1 Then
                        DisplayStatistics(GetSelectedMethod(tdbSummary.SelectedRows(0)))
                    Else
                        tdbSummary.SelectedRows.Clear()
                        tdbSummary.SelectedRows.Add(0)
                        DisplayStatistics(GetSelectedMethod(tdbSummary.SelectedRows(0)))
                    End If
                Else
                    '   only refresh the active method stats if an active method is selected
                    DisplayStatistics(ActiveMethod())
                End If

                AlbeTix.modMain.goMouse.Done()
            End If
        Else
            ' Reached only when a calculation returned no data, since a failed load has already
            ' returned.
            AlbeTix.modMain.goMouse.Done()

            ' Suppressed during testing.
            If Not bTesting Then
                MsgBox(AlbeTix.modLocalize.TL("There were no orders obtained to run a simulation, try a different source."), MsgBoxStyle.Information, AlbeTix.modLocalize.TL("No Orders!"))
            End If
        End If
    End Sub

    'each chart pane should be impacted by change done based on the type of equity simulation method
    '(Equity Curve, 60/40 Equity, etc...) That is, it (the pane) should adjust for the positions
    'held at the time (Bullish, Bearish, Safety, etc..)
    Private Sub UpdateChart()
        ' Rebuilds every chart and copies each method's equity arrays into its chart's data
        ' provider; the Summary chart gets a per-bar envelope spanning all enabled, passed
        ' methods.
        Dim vCalcs() As AlbeTix.CCalculationsBase
        Dim i As Integer, j As Integer

        'Obtain baseline calculation prototype from DP and set prior to cloning
        Dim oBase As AlbeTix.CCalculationsBase
        Dim oDP As OTVotingEngine2008.CDP

        ' Supplies element-wise minimum and maximum for the Summary envelope.
        Dim oIndicator As New OTIndi2008.CIndicatorLib

        'Now we need to refetch all of the data from the DP since we now have PV data
        For i = 0 To moEquity.SimulationMethods.Count
            'Regenerate all calculations to make sure they are using the PV data
            InitializeChart(i, moSettings)
            ' SetDirty makes each chart recompute at its next ProcessDP.
            CType(maoChart(i), AlbeTix.INSChart).SetDirty("frmPortfolioSimulation.RunAnalysis:TimeFrame change")
        Next i

        ' Method results are read through the data provider of the chart at index Count.
        oDP = CType(CType(maoChart(moEquity.SimulationMethods.Count), AlbeTix.INSChart).DP, OTVotingEngine2008.CDP)
        ReDim vCalcs(moEquity.SimulationMethods.Count - 1)
        For i = 0 To moEquity.SimulationMethods.Count - 1
            ' From the uses below, series 0 is the date array and series 1 and 2 two value arrays
            ' per method.
            vCalcs(i) = oDP.GetDPCalculation(AlbeTix.enuDPCalculationType.eCalcEquityVS, -1, New Single() {i})
        Next i
        For i = 0 To moEquity.SimulationMethods.Count

            ' Each chart's own provider receives the data it will draw.
            oDP = DirectCast(CType(maoChart(i), AlbeTix.INSChart).DP, OTVotingEngine2008.CDP)
            If i <> moEquity.SimulationMethods.Count Then
                '   display current method
                Dim dates() As Date
                Dim op() As Single
                Dim hi() As Single
                'Set new calculation object equal to baseline
                oBase = oDP.GetDPCalculation(AlbeTix.enuDPCalculationType.eCalcEquityVS, -1, New Single() {i})
                dates = vCalcs(i).ArrayDateData(0)
                op = vCalcs(i).ArraySingleData(1)
                hi = vCalcs(i).ArraySingleData(2)

                ' If the three arrays differ in length all are emptied, so the chart gets zero
                ' records instead of mismatched data.
                If dates.Length <> op.Length Or dates.Length <> hi.Length Then
                    ReDim dates(-1)
                    ReDim op(-1)
                    ReDim hi(-1)
                End If

                oBase.SetArraySingleData(1, op)
                oBase.SetArraySingleData(2, hi)
                oBase.StringValue(0) = vCalcs(i).StringValue(0)
                oBase.BooleanValue(0) = vCalcs(i).BooleanValue(0)
                oBase.BooleanValue(1) = vCalcs(i).BooleanValue(1)
                ' Series 1 fills every price slot except the sixth, which takes series 2; the
                ' record count is the date count.
                oDP.SetPriceArr(dates.Length, op, op, op, op, hi, dates, op)
            Else
                '   display summary
                Dim nDates() As Date
                Dim nPrices() As Single
                Dim afPrices() As Single
                Dim df() As Single
                Dim dp() As Single

                'get dates and prices from first enabled calculation object
                nDates = Nothing
                nPrices = Nothing
                ' The first method with BooleanValue(0) (enabled, set in RunAnalysis) and
                ' BooleanValue(1) (shown as Passed in the Summary grid) supplies the date axis.
                For j = 0 To moEquity.SimulationMethods.Count - 1
                    If vCalcs(j).BooleanValue(0) And vCalcs(j).BooleanValue(1) Then
                        nDates = vCalcs(j).ArrayDateData(0)
                        nPrices = vCalcs(j).ArraySingleData(1)
                        Exit For
                    End If
                Next j
                ' With no qualifying method the Summary chart receives no new prices.
                If Not (nDates Is Nothing) Then
                    ' ReDim leaves df and dp zero-filled and one element longer than the dates, so
                    ' the running maximums start at 0.
                    ReDim df(nDates.Length)
                    ReDim dp(nDates.Length)
                    'use combined array instead of name and enabled to determine min and max
                    For j = 0 To moEquity.SimulationMethods.Count - 1
                        If vCalcs(j).BooleanValue(0) And vCalcs(j).BooleanValue(1) Then
                            afPrices = vCalcs(j).ArraySingleData(1)
                            ' Over qualifying methods nPrices keeps the lowest value per bar and
                            ' df the highest; methods at 100 and 120 on a bar give 100 and 120,
                            ' while a bar where every method is negative gets 0 as its high
                            ' because df starts at 0.
                            nPrices = oIndicator.indMinArray(0, nDates.Length, nPrices, afPrices)
                            df = oIndicator.indMaxArray(0, nDates.Length, df, afPrices)
                            dp = oIndicator.indMaxArray(0, nDates.Length, dp, vCalcs(j).ArraySingleData(2))
                        End If
                    Next j
                    ' The minimum goes into the first, third and last price slots and the maximum
                    ' into the second and fourth, so each bar spans the methods' range.
                    oDP.SetPriceArr(nDates.Length, nPrices, df, nPrices, df, dp, nDates, nPrices)
                End If

            End If

            'reCalc only when dirty
            oDP.ProcessDP(True, False, 0, False)
            'Set number of records
            CType(maoChart(i), AlbeTix.INSChart).NumRec = oDP.NumRec
            ' The right edge is set to the last date only when records exist, avoiding index -1.
            If oDP.NumRec > 0 Then CType(maoChart(i), AlbeTix.INSChart).RightDate = oDP.Date(oDP.NumRec - 1)

            ' Template refresh and invalidation redraw the chart with the new data.
            CType(CType(maoChart(i), AlbeTix.INSChart).Template, CChartTemplate).Refresh()

            mapicPictureBox(i).Invalidate()
        Next i

    End Sub

#Region "Statistics Menu"

    'Statistics menu initialization, based on CSimulationMethodBase.GetStatName

    'Loads the grid's visible columns from the given INI section
    'Assumes: oIni is an open CIni object
    'Modifies: mabColumnStats
    '-------------------------------------------------------------------------
    Private Sub LoadStatisticsGridColumns(ByVal oIni As OTUtility2008.CIni)
        ' Rebuilds mabColumnStats from the INI file, with defaults for missing keys and three
        ' fixed entries.
        Dim eStat As AlbeTix.CSimulationMethodBase.enuSimulationStat
        Dim bDefaultChecked As Boolean

        '   Remember arrays for the columns displayed
        ReDim mabColumnStats(40)

        For eStat = 0 To 40
            ' Defaults when the INI holds nothing: ending equity, total orders, winning orders and
            ' win percent are shown.
            bDefaultChecked = eStat = AlbeTix.CSimulationMethodBase.enuSimulationStat.ssEndingEquity Or eStat = AlbeTix.CSimulationMethodBase.enuSimulationStat.ssTotalOrders Or eStat = AlbeTix.CSimulationMethodBase.enuSimulationStat.ssWinningOrders Or eStat = AlbeTix.CSimulationMethodBase.enuSimulationStat.ssWinPercent
            ' Keys are the enum member names from ToString.
            mabColumnStats(eStat) = oIni.LoadData("StatisticsMenu", eStat.ToString, bDefaultChecked)
        Next eStat

        'hide 2 columns, always show the method name
        mabColumnStats(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssIsNegotiation) = False
        mabColumnStats(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssPassed) = False
        mabColumnStats(AlbeTix.CSimulationMethodBase.enuSimulationStat.ssMethodName) = True
    End Sub

    'Saves the grid's visible columns in the given INI section
    'Assumes: oIni is an open CIni object
    '-------------------------------------------------------------------------
    Private Sub SaveStatisticsGridColumns(ByVal oIni As OTUtility2008.CIni)
        Dim eStat As AlbeTix.CSimulationMethodBase.enuSimulationStat

        ' Writes all 41 flags, the fixed ones included, keyed by enum member name.
        For eStat = 0 To 40
            oIni.SaveData("StatisticsMenu", eStat.ToString, mabColumnStats(eStat))
        Next eStat
    End Sub

    'Defines the context menu in the statistics grid for selecting grid columns
    '-------------------------------------------------------------------------
    Private Sub InitStatisticsMenu()
        Dim opItem As MenuItem
        Dim eStat As AlbeTix.CSimulationMethodBase.enuSimulationStat

        '   Fill in the menu
        For eStat = 0 To 40
            ' One menu item per statistic in enum order, so an item's Index equals its statistic
            ' value and grid column ordinal.
            opItem = ContextMenuStats.MenuItems.Add(AlbeTix.CSimulationMethodBase.GetStatName(eStat), New System.EventHandler(AddressOf StatisticsMenuHandler))
            ' The three fixed statistics still get items, hidden, so later items keep that index
            ' alignment.
            opItem.Visible = eStat <> AlbeTix.CSimulationMethodBase.enuSimulationStat.ssIsNegotiation And eStat <> AlbeTix.CSimulationMethodBase.enuSimulationStat.ssPassed And eStat <> AlbeTix.CSimulationMethodBase.enuSimulationStat.ssMethodName
            opItem.Checked = mabColumnStats(eStat)
        Next eStat
    End Sub

    Private Sub StatisticsMenuHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Const sPROC As String = "StatisticsMenuHandler"
        Dim sNativeStack As String = String.Empty

        Try
            Dim opItem As MenuItem
            Dim oIni As OTUtility2008.CIni

            opItem = CType(sender, MenuItem)

            'Mask the visible columns in the grid and in the context menu. Save the current settings.
            opItem.Checked = Not (opItem.Checked)
            ' The item Index serves as both the statistic value and the column ordinal, relying on
            ' the order InitStatisticsMenu added items in.
            mabColumnStats(opItem.Index) = opItem.Checked
            tdbSummary.Splits(0).DisplayColumns(opItem.Index).Visible = opItem.Checked

            ' SaveUI does not write these flags, so they are saved here immediately through a
            ' short-lived CIni.
            oIni = New OTUtility2008.CIni(msIniPath, "Ini")
            SaveStatisticsGridColumns(oIni)
            oIni.Dispose()
            oIni = Nothing
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

#End Region

    'Loops through all the available statistics (stat name and value) and populates mdtStats

    'Purpose:   displays results of each equity simulation method for each case
    'Inputs:    aoStats; an array of CEquityStatistics objects sized to the number of methods to be analyzed
    'Returns:   the respective grid in the tabs will be updated with the information
    'Modifies:  mdtStats
    Private Sub DisplaySummaryStats(ByVal aoStats() As AlbeTix.CEquityStatistics, ByVal aoCalc() As AlbeTix.CCalculationsBase)
        ' Binding is suspended while the table is emptied and refilled; Finally resumes it even on
        ' errors.
        tdbSummary.SuspendBinding()
        Try
            ' Rows are deleted from the front until the table is empty.
            While mdtStats.Rows.Count > 0
                mdtStats.Rows(0).Delete()
            End While

            For nMethod As Integer = 0 To moEquity.SimulationMethods.Count - 1
                ' 41 values matching the table's columns: 0 the method index, 1 the pass flag, 2
                ' to 40 the statistics.
                Dim anStat(40) As Object

                anStat(0) = nMethod
                '   Store if the method passed the thresshold test
                anStat(1) = aoCalc(nMethod).BooleanValue(1)

                For eStat As AlbeTix.CSimulationMethodBase.enuSimulationStat = 2 To 40
                    '   Issue 13434 The datasource will not be a native one any more. Sort needs a datatype depending on each column
                    If eStat = AlbeTix.CSimulationMethodBase.enuSimulationStat.ssEndingEquity Then
                        ' Ending equity stays a raw Double for its numeric column; other
                        ' statistics go in as the value GetStatValue returns.
                        anStat(eStat) = aoStats(nMethod).dblEndingEquity
                    Else
                        anStat(eStat) = AlbeTix.CSimulationMethodBase.GetStatValue(aoStats(nMethod), eStat)
                    End If
                Next eStat

                mdtStats.Rows.Add(anStat)
            Next nMethod

        Finally
            ' The grid picks up all new rows once binding resumes.
            tdbSummary.ResumeBinding()
        End Try
    End Sub

    'Purpose:   displays the statistics of the current case and sub-case
    Private Sub DisplayStatistics(ByVal nMethod As Integer)
        ' Renders one method's statistics into the statistics list from that method's chart data
        ' and stored results.
        Dim vCalc As AlbeTix.CCalculationsBase
        Dim oDP As OTVotingEngine2008.CDP

        Dim oMethod As AlbeTix.CSimulationMethodBase

        ' nMethod indexes SimulationMethods directly, so it must be a method index below Count.
        oMethod = moEquity.SimulationMethods(nMethod)

        ' Reads from the method's own chart provider for the current time frame, where UpdateChart
        ' stored its arrays.
        oDP = CType(CType(maoChart(nMethod), AlbeTix.INSChart).DPEx(moParameters.nPeriodicity, moParameters.nCompression), OTVotingEngine2008.CDP)
        vCalc = oDP.GetDPCalculation(AlbeTix.enuDPCalculationType.eCalcEquityVS, -1, New Single() {nMethod})

        '   display results
        oMethod.DisplayStatistics(ctlStatistics, oDP, vCalc, maoStats(nMethod))

    End Sub

    '   click on the Copy mnuCopy in the Statistics menu
    Private Sub mnuCopySimStats_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopySimStats.Click
        Const sPROC As String = "mnuCopySimStats_Click"
        Dim sNativeStack As String = String.Empty

        Try
            ' Copies the statistics list to the clipboard as comma-separated text.
            Clipboard.SetDataObject(ctlStatistics.ToString(","))
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub mnuCopySimParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopySimParameters.Click
        Const sPROC As String = "mnuCopySimParameters_Click"
        Dim sNativeStack As String = String.Empty

        Try
            ' Copies the parameters list to the clipboard as comma-separated text.
            Clipboard.SetDataObject(ctlParameters.ToString(","))
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeStack)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Refills the parameters list from moParameters; called at setup and after the settings
    ''' dialog.
    ''' </summary>
    Private Sub DisplayParameters()
        ' Sections appear in this order: trade source, account, trading parameters, test period,
        ' constraints, commissions.
        ctlParameters.Clear()

        ctlParameters.BeginUpdate()
        Try
            DisplayParametersTradeSource()
            DisplayAccountSettings()
            DisplayParametersTradingParameters()
            DisplayParametersTestPeriod()
            DisplayParametersConstraints()
            DisplayParametersCommissions()
        Finally
            ctlParameters.EndUpdate()
        End Try
    End Sub

    Private Sub DisplayParametersTestPeriod()
        ' Each section starts with a separator, a bold blue heading and a blank row.
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eHR)
        ctlParameters.Add(AlbeTix.modLocalize.TL("Test Period"), "", FontStyle.Bold, Drawing.Color.DarkBlue)
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eNone)

        Select Case moParameters.nTestPeriod
            ' Same period-to-date mapping as the printout: FT-only starts at the back-test end
            ' date.
            Case AlbeTix.enuSimulationPeriod.eBTOnly
                ctlParameters.Add(AlbeTix.modLocalize.TL("Simulation period:"), AlbeTix.modLocalize.TL("Back test"))
                ctlParameters.Add(AlbeTix.modLocalize.TL("Start Date:"), moParameters.dBTStartDate.ToShortDateString)
                ctlParameters.Add(AlbeTix.modLocalize.TL("End Date:"), moParameters.dBTEndDate.ToShortDateString)
            Case AlbeTix.enuSimulationPeriod.eFTOnly
                ctlParameters.Add(AlbeTix.modLocalize.TL("Simulation period:"), AlbeTix.modLocalize.TL("Forward test"))
                ctlParameters.Add(AlbeTix.modLocalize.TL("Start Date:"), moParameters.dBTEndDate.ToShortDateString)
                ctlParameters.Add(AlbeTix.modLocalize.TL("End Date:"), moParameters.dFTEndDate.ToShortDateString)
            Case AlbeTix.enuSimulationPeriod.eBTandFT
                ctlParameters.Add(AlbeTix.modLocalize.TL("Simulation period:"), AlbeTix.modLocalize.TL("BT and FT test"))
                ctlParameters.Add(AlbeTix.modLocalize.TL("Start Date:"), moParameters.dBTStartDate.ToShortDateString)
                ctlParameters.Add(AlbeTix.modLocalize.TL("End Date:"), moParameters.dFTEndDate.ToShortDateString)
            Case AlbeTix.enuSimulationPeriod.eDateRange
                ctlParameters.Add(AlbeTix.modLocalize.TL("Simulation period:"), AlbeTix.modLocalize.TL("Date Range"))
                ctlParameters.Add(AlbeTix.modLocalize.TL("Start Date:"), moParameters.dStartDate.ToShortDateString)
                ctlParameters.Add(AlbeTix.modLocalize.TL("End Date:"), moParameters.dEndDate.ToShortDateString)
        End Select
    End Sub

    Private Sub DisplayParametersTradeSource()
        ' The trade source section comes first, so it uses the top-style separator.
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eHRTop)
        ctlParameters.Add(AlbeTix.modLocalize.TL("Trade Source"), "", FontStyle.Bold, Drawing.Color.DarkBlue)
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eNone)

        Select Case moParameters.nTradeSource
            Case AlbeTix.enuSymbolSource.eAccount
                ctlParameters.Add(AlbeTix.modLocalize.TL("Portfolio account:"), moParameters.sAccount)
            Case AlbeTix.enuSymbolSource.eList
                ctlParameters.Add(AlbeTix.modLocalize.TL("FocusList:"), moParameters.sList)
                ' Only list sources show the strategy.
                ctlParameters.Add(AlbeTix.modLocalize.TL("Strategy:"), moParameters.sStrategy)
            Case AlbeTix.enuSymbolSource.eSingleStock
                ctlParameters.Add(AlbeTix.modLocalize.TL("Symbol:"), moParameters.sSymbol)
        End Select

        Dim oPeriod As New OTUtility2008.CPeriod(moParameters.nPeriodicity, moParameters.nCompression)
        ' Time frame text from CPeriod, converted to proper case.
        ctlParameters.Add(AlbeTix.modLocalize.TL("TimeFrame:"), StrConv(oPeriod.DescriptionTL, VbStrConv.ProperCase))
    End Sub

    Private Sub DisplayParametersConstraints()
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eHR)
        ctlParameters.Add(AlbeTix.modLocalize.TL("Constraints"), "", FontStyle.Bold, Drawing.Color.DarkBlue)
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eNone)

        If moParameters.bWorstDrawdown Then
            ' Stored as a percent number; dividing by 100 offsets the percent format's own
            ' multiplication, so 12.5 prints as 12.5%.
            ctlParameters.Add(AlbeTix.modLocalize.TL("Worst Drawdown:"), Format(moParameters.fWorstDrawdown / 100, "0.####%"))
        End If
        If moParameters.bWorstTrade Then
            ctlParameters.Add(AlbeTix.modLocalize.TL("Worst Trade:"), Format(moParameters.fWorstTrade / 100, "0.####%"))
        End If
        If moParameters.bProfitFactor Then
            ' At most one decimal; 2 prints as 2 and 1.5 as 1.5.
            ctlParameters.Add(AlbeTix.modLocalize.TL("Profit Factor:"), Format(moParameters.fProfitFactor, "0.#"))
        End If
        If moParameters.bReturnDrawdownRatio Then
            ctlParameters.Add(AlbeTix.modLocalize.TL("Return:Drawdown:"), Format(moParameters.fReturnDrawdownRatio, "0.#"))
        End If
        ' '(none)' appears only when all four constraints are off.
        If Not (moParameters.bWorstDrawdown Or moParameters.bWorstTrade Or moParameters.bProfitFactor Or moParameters.bReturnDrawdownRatio) Then
            ctlParameters.Add("(none)", "")
        End If
    End Sub

    Private Sub DisplayAccountSettings()
        Dim sLocalCurrency As String
        sLocalCurrency = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol

        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eHR)
        ctlParameters.Add(AlbeTix.modLocalize.TL("Account Settings"), "", FontStyle.Bold, Drawing.Color.DarkBlue)
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eNone)
        ' Current culture's currency symbol plus up to two decimals; 2500.5 prints as 2500.5 after
        ' the symbol.
        ctlParameters.Add(AlbeTix.modLocalize.TL("Starting Balance:"), sLocalCurrency & Format(moParameters.dblStartingBalance, "0.##"))
        ' A leverage of 2 prints as 2x.
        ctlParameters.Add(AlbeTix.modLocalize.TL("Leverage:"), moParameters.nLeverage.ToString & "x")

        If moParameters.bAdvisorFilter Then
            ' The advisor cutoff line appears only when that filter is on.
            ctlParameters.Add(AlbeTix.modLocalize.TL("Advisor Rating Cutoff:"), moParameters.fAdvisorFilter.ToString)
        End If
    End Sub

    Private Sub DisplayParametersTradingParameters()
        Dim sLocalCurrency As String
        sLocalCurrency = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol

        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eHR)
        ctlParameters.Add(AlbeTix.modLocalize.TL("Trading Parameters"), "", FontStyle.Bold, Drawing.Color.DarkBlue)
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eNone)

        If moParameters.bMinPercent Then
            ' Same percent scaling as the constraints: 20 prints as 20%.
            ctlParameters.Add(AlbeTix.modLocalize.TL("Min Allocation %:"), Format(moParameters.fMinPercent / 100, "0.####%"))
        End If
        If moParameters.bMaxPercent Then
            ctlParameters.Add(AlbeTix.modLocalize.TL("Max Allocation %:"), Format(moParameters.fMaxPercent / 100, "0.####%"))
        End If
        If moParameters.bMinShares Then
            ctlParameters.Add(AlbeTix.modLocalize.TL("Min Shares:"), moParameters.nMinShares.ToString)
        End If
        If moParameters.bMaxShares Then
            ctlParameters.Add(AlbeTix.modLocalize.TL("Max Shares:"), moParameters.nMaxShares.ToString)
        End If
        If moParameters.bMinAmount Then
            ctlParameters.Add(AlbeTix.modLocalize.TL("Min Amount:"), sLocalCurrency & Format(moParameters.dblMinAmount, "0.##"))
        End If
        If moParameters.bMaxAmount Then
            ctlParameters.Add(AlbeTix.modLocalize.TL("Max Amount:"), sLocalCurrency & Format(moParameters.dblMaxAmount, "0.##"))
        End If
        If moParameters.bTradeinIncrementsOf Then
            ctlParameters.Add(AlbeTix.modLocalize.TL("Trade in Increments of:"), moParameters.nTradeinIncrementsOf.ToString)
        End If

        ' Other allocation modes add no line.
        Select Case moParameters.nAllocationMode
            Case AlbeTix.enuAllocationMode.eTotalAllocation
                ctlParameters.Add(AlbeTix.modLocalize.TL("Allocation Mode:"), AlbeTix.modLocalize.TL("Total Allocation"))
            Case AlbeTix.enuAllocationMode.ePerTradeAllocation
                ctlParameters.Add(AlbeTix.modLocalize.TL("Allocation Mode:"), AlbeTix.modLocalize.TL("Per Trade Allocation"))
        End Select
    End Sub

    Private Sub DisplayParametersCommissions()
        Dim sLocalCurrency As String
        sLocalCurrency = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol

        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eHR)
        ctlParameters.Add(AlbeTix.modLocalize.TL("Commissions"), "", FontStyle.Bold, Drawing.Color.DarkBlue)
        ctlParameters.Add(AlbeTix.IOTListBoxOwnerDrawn.enuOwnerDrawn.eNone)

        ' Amount commissions print the currency and at least two decimals (0.005 as 0.005, 5 as
        ' 5.00); percent commissions print the stored number plus a percent sign, e.g. 0.25% per
        ' Trade, with no scaling.
        Select Case moParameters.tCommissions.nCommissionTypeStocks
            Case AlbeTix.enuCalculationMethod.eCalculationByAmount
                Select Case moParameters.tCommissions.nCommissionReferenceStocks
                    Case AlbeTix.IAccount.enuCommissionReference.eReferenceByShare
                        ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks:"), AlbeTix.modLocalize.TL("%1 per Share", sLocalCurrency & Format(moParameters.tCommissions.dCommissionStocks, "0.00##")))
                    Case AlbeTix.IAccount.enuCommissionReference.eReferenceByTrade
                        ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks:"), AlbeTix.modLocalize.TL("%1 per Trade", sLocalCurrency & Format(moParameters.tCommissions.dCommissionStocks, "0.00##")))
                End Select
            Case AlbeTix.enuCalculationMethod.eCalculationByPercent
                Select Case moParameters.tCommissions.nCommissionReferenceStocks
                    Case AlbeTix.IAccount.enuCommissionReference.eReferenceByShare
                        ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks:"), AlbeTix.modLocalize.TL("%1% per Share", Format(moParameters.tCommissions.dCommissionStocks, "0.####")))
                    Case AlbeTix.IAccount.enuCommissionReference.eReferenceByTrade
                        ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks:"), AlbeTix.modLocalize.TL("%1% per Trade", Format(moParameters.tCommissions.dCommissionStocks, "0.####")))
                End Select
        End Select

        '   Add "Additional Stock Commission Parameters if Commission increment parameters are used in the equity analysis
        If moParameters.tCommissions.bIncrementalCommissionEnabled Then
            ' The additional commission and its share limit appear only when incremental
            ' commissions are enabled.
            Select Case moParameters.tCommissions.nIncrementalCommissionType
                Case AlbeTix.enuCalculationMethod.eCalculationByAmount
                    ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks additional:"), AlbeTix.modLocalize.TL("%1 per Share", sLocalCurrency & Format(moParameters.tCommissions.dIncrementalCommission, "0.00##")))
                Case AlbeTix.enuCalculationMethod.eCalculationByPercent
                    ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks additional:"), AlbeTix.modLocalize.TL("%1% per Share", Format(moParameters.tCommissions.dIncrementalCommission, "0.####")))
            End Select
            ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks addl limit:"), moParameters.tCommissions.nIncrementalCommissionLimit.ToString)
        End If

        '   Add minimum and maximum commissions if any
        If moParameters.tCommissions.bMinCommissionEnabled Then
            ' The minimum commission is always shown as an amount per trade.
            ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks Min:"), AlbeTix.modLocalize.TL("%1 per Trade", sLocalCurrency & Format(moParameters.tCommissions.dMinCommission, "0.00##")))
        End If
        If moParameters.tCommissions.bMaxCommissionEnabled Then
            Select Case moParameters.tCommissions.nMaxCommissionType
                Case AlbeTix.enuCalculationMethod.eCalculationByAmount
                    ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks Max:"), AlbeTix.modLocalize.TL("%1 per Trade", sLocalCurrency & Format(moParameters.tCommissions.dMaxCommission, "0.00##")))
                Case AlbeTix.enuCalculationMethod.eCalculationByPercent
                    ctlParameters.Add(AlbeTix.modLocalize.TL("Stocks Max:"), AlbeTix.modLocalize.TL("%1% per Trade", Format(moParameters.tCommissions.dMaxCommission, "0.####")))
            End Select
        End If

        '   Funds pane
        Select Case moParameters.tCommissions.nCommissionTypeFunds
            ' Funds have no reference choice and always print per trade.
            Case AlbeTix.enuCalculationMethod.eCalculationByAmount
                ctlParameters.Add(AlbeTix.modLocalize.TL("Funds:"), AlbeTix.modLocalize.TL("%1 per Trade", sLocalCurrency & Format(moParameters.tCommissions.dCommissionFunds, "0.00##")))
            Case AlbeTix.enuCalculationMethod.eCalculationByPercent
                ctlParameters.Add(AlbeTix.modLocalize.TL("Funds:"), AlbeTix.modLocalize.TL("%1% per Trade", Format(moParameters.tCommissions.dCommissionFunds, "0.####")))
        End Select

        '   Futures pane
        Select Case moParameters.tCommissions.nCommissionTypeFutures
            Case AlbeTix.enuCalculationMethod.eCalculationByAmount
                ' For futures the per-share reference is shown as per contract.
                Select Case moParameters.tCommissions.nCommissionReferenceFutures
                    Case AlbeTix.IAccount.enuCommissionReference.eReferenceByShare
                        ctlParameters.Add(AlbeTix.modLocalize.TL("Futures:"), AlbeTix.modLocalize.TL("%1 per Contract", sLocalCurrency & Format(moParameters.tCommissions.dCommissionFutures, "0.00##")))
                    Case AlbeTix.IAccount.enuCommissionReference.eReferenceByTrade
                        ctlParameters.Add(AlbeTix.modLocalize.TL("Futures:"), AlbeTix.modLocalize.TL("%1 per Trade", sLocalCurrency & Format(moParameters.tCommissions.dCommissionFutures, "0.00##")))
                End Select
            Case AlbeTix.enuCalculationMethod.eCalculationByPercent
                Select Case moParameters.tCommissions.nCommissionReferenceFutures
                    Case AlbeTix.IAccount.enuCommissionReference.eReferenceByShare
                        ctlParameters.Add(AlbeTix.modLocalize.TL("Futures:"), AlbeTix.modLocalize.TL("%1% per Contract", Format(moParameters.tCommissions.dCommissionFutures, "0.####")))
                    Case AlbeTix.IAccount.enuCommissionReference.eReferenceByTrade
                        ctlParameters.Add(AlbeTix.modLocalize.TL("Futures:"), AlbeTix.modLocalize.TL("%1% per Trade", Format(moParameters.tCommissions.dCommissionFutures, "0.####")))
                End Select
        End Select
    End Sub

    'Returns true if the parameters for all methods are OK, false if there is a problem; 
    Private Function ValidateOptimizationParameters() As Boolean
        ' Checks each enabled, authorized method's optimization ranges and stops at the first
        ' problem with a message.
        Dim oMethod As AlbeTix.CSimulationMethodBase
        Dim oParameters As DataView
        Dim nIter As Integer
        Dim i As Integer

        For i = 0 To moEquity.SimulationMethods.Count - 1
            '   Calculate the number of iterations only for enabled methods
            If machkEnabled(i).Checked Then
                oMethod = moEquity.SimulationMethods(i)
                ' Unauthorized methods are not checked.
                If goSecurity.AuthorizedSystem(oMethod.LibraryID) Then
                    ' Same name filter as the method's grid, with quotes escaped by SQLFixup.
                    oParameters = New DataView(mdtSimulationParameters, "Name='" & OTUtility2008.modDBUtils.SQLFixup(oMethod.Name) & "'", "", DataViewRowState.CurrentRows)

                    ' NumIterations reports bad min, max or increment values as Integer.MinValue.
                    nIter = OTUtility2008.COptimzation.NumIterations(oParameters)

                    ' Exactly 500 iterations passes; 501 or more is rejected.
                    If nIter = Integer.MinValue Then
                        'Optimization bounds values not set correctly
                        MsgBox(AlbeTix.modLocalize.TL("The min,max and increment value of method '%1' are incorrect.", oMethod.Name), MsgBoxStyle.Exclamation, AlbeTix.modLocalize.TL("Invalid optimization range"))
                        Return False
                    ElseIf nIter > 500 Then
                        'Too slow number of optimization iterations requested
                        MsgBox(AlbeTix.modLocalize.TL("Method '%1' has more than 500 iterations. Reduce the number of iterations!", oMethod.Name), MsgBoxStyle.Exclamation, AlbeTix.modLocalize.TL("Too many optimization iterations"))
                        Return False
                    End If

                    oParameters.Dispose()
                End If
            End If
        Next
        'Returns true optimization bounds correct 
        'Returns false otherwise. 
        Return True
    End Function

#End Region

    '   Return the selected tab
    Friend Function ActiveMethod() As Integer
        ' Tab 0 is the Summary and maps to TabPages.Count-1, which equals SimulationMethods.Count;
        ' tab k maps to method k-1, so with 3 methods tabs 0 to 3 give 3, 0, 1, 2.
        If tabsMain.SelectedIndex > 0 Then
            Return tabsMain.SelectedIndex - 1
        Else
            Return tabsMain.TabPages.Count - 1
        End If
    End Function

    '----------------------------------------------------------------------------------------------
    Friend Sub InvalidatePicBox()
        ' Repaints only the active tab's chart.
        mapicPictureBox(ActiveMethod).Invalidate()
    End Sub

    '----------------------------------------------------------------------------------------------
    Friend Function GetActiveChartTemplate() As CChartTemplate
        ' Returns Nothing before Initialize has stored the charts.
        If maoChart Is Nothing Then Return Nothing
        Return CType(CType(maoChart(ActiveMethod), AlbeTix.INSChart).Template, CChartTemplate)
    End Function

    'Shows the symbols that were in a trade on the given date for the active method
    Friend Sub DisplayOpenTrades(ByVal dDate As Date)
        ' Lists symbols held on a date by the active method, from its closed-trade and
        ' open-position tables in mdsEquityData.
        Dim dtTrades As DataTable
        Dim i As Integer
        Dim nMethod As Integer
        Dim sSymbols As String = ""

        ' Without the trade data set the user is asked to run the analysis again.
        If mdsEquityData Is Nothing Then
            MsgBox(AlbeTix.modLocalize.TL("Please run analysis again"), MsgBoxStyle.Exclamation, AlbeTix.modLocalize.TL("No Results"))
            Exit Sub
        End If

        nMethod = ActiveMethod()
        ' The Summary tab has no single method to report on.
        If nMethod = moEquity.SimulationMethods.Count Then
            MsgBox(AlbeTix.modLocalize.TL("Switch to a specific method/tab."), MsgBoxStyle.Exclamation, AlbeTix.modLocalize.TL("Select specific method"))
            Exit Sub
        End If

        'Closed trades
        dtTrades = mdsEquityData.Tables(maoStats(ActiveMethod()).sMethodName)
        ' Closed trades count when the date lies between entry and exit inclusive; a trade from
        ' the 3rd to the 10th is listed for the 3rd and the 10th but not the 11th.
        For i = 0 To dtTrades.Rows.Count - 1
            If dDate >= CDate(dtTrades.Rows(i)("EntryDate")) AndAlso dDate <= CDate(dtTrades.Rows(i)("ExitDate")) Then
                sSymbols = sSymbols & CStr(dtTrades.Rows(i)("Symbol")) & vbCrLf
            End If
        Next
        dtTrades.Dispose()

        'Open positions
        dtTrades = mdsEquityData.Tables(maoStats(ActiveMethod()).sMethodName & "_OpenPositions")
        For i = 0 To dtTrades.Rows.Count - 1
            ' Open positions count from their entry date onward.
            If dDate >= CDate(dtTrades.Rows(i)("EntryDate")) Then
                sSymbols = sSymbols & CStr(dtTrades.Rows(i)("Symbol")) & vbCrLf
            End If
        Next
        dtTrades.Dispose()

        ' Symbols are listed one per line with the date as caption; with none found the message
        ' still shows.
        MsgBox(AlbeTix.modLocalize.TL("Symbols in trade:") & vbCrLf & sSymbols, MsgBoxStyle.Information, dDate.ToString)
    End Sub

#Region "Right clicks"

    ''' <summary>
    ''' Marks every chart dirty and invalidates its picture box.
    ''' </summary>
    Private Sub RepaintAllCharts(ByVal sReason As String)

        Dim i As Integer

        ' Runs to Count inclusive, so the Summary chart is repainted too.
        For i = 0 To moEquity.SimulationMethods.Count
            CType(maoChart(i), AlbeTix.INSChart).SetDirty(sReason)
            mapicPictureBox(i).Invalidate()
        Next
    End Sub


    '----------------------------------------------------------------------------------------------
    Private Function GetSelectedMethod(ByVal nSelectedRow As Integer) As Integer
        ' Row numbers refer to the sorted DataView bound to tdbSummary, so MethodID recovers the
        ' method index whatever the sort order; an empty view returns 0.
        Dim dv As DataView = CType(tdbSummary.DataSource, DataView)
        If dv.Count <= 0 Then Return 0
        Dim nRetVal As Integer = CInt(dv.Item(nSelectedRow)("MethodID"))
        Return nRetVal
    End Function

#End Region

#Region "Translation"

    ''' <summary>
    ''' Localizes captions and tool tips of designer controls; generated tabs and check boxes get
    ''' translated text in CreateTabUI.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = AlbeTix.modLocalize.TL("Portfolio Simulation")
        tabSummary.Text = AlbeTix.modLocalize.TL("Summary")

        cmdEditSettings.Text = AlbeTix.modLocalize.TL("&Edit Settings")
        cmdRunAnalysis.Text = AlbeTix.modLocalize.TL("&Run Analysis")
        cmdViewStatistics.Text = AlbeTix.modLocalize.TL("View &Statistics")
        cmdViewTrades.Text = AlbeTix.modLocalize.TL("View &Trades")
        ' These labels only give the owner-drawn lists their size through SetControlSize.
        lblParameters.Text = AlbeTix.modLocalize.TL("invisible label")
        lblStatistics.Text = AlbeTix.modLocalize.TL("invisible label")
        lblParameterTitle.Text = AlbeTix.modLocalize.TL("Simulation Parameters")
        lblStatisticsTitle.Text = AlbeTix.modLocalize.TL("Simulation Statistics")

        ToolTip1.SetToolTip(cmdEditSettings, AlbeTix.modLocalize.TL("Edit portfolio simulaiton settings"))
        ToolTip1.SetToolTip(cmdRunAnalysis, AlbeTix.modLocalize.TL("Run the Equity Simulation"))
        ToolTip1.SetToolTip(cmdViewStatistics, AlbeTix.modLocalize.TL("View the statistics"))
        ToolTip1.SetToolTip(cmdViewTrades, AlbeTix.modLocalize.TL("View the individual trades"))
    End Sub

#End Region

End Class
