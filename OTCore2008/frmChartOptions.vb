' Edits a chart template and shows its settings on several tabs, with a tree-backed combo for
' picking which template to edit. Init must run first: it builds the grid wrappers, fills the
' template tree, restores the saved layout, loads the template into every tab and selects a
' starting tab. The current template, the custom template and the mbInit flag are shared by the
' load, selection and closing handlers. A dirty template is saved before another is loaded and
' again when the form closes. The color-dialog custom colors and the layout are kept in the ini
' file at msSettingsPath.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel
Imports AlbeTix

Partial Friend Class frmChartOptions
	Inherits AlbeTix.frmBase

#Region "Class Variables"

    ''' <summary>
    ''' Template whose settings the tabs currently show. It is replaced on each load and released on
    ''' close.
    ''' </summary>
    Private WithEvents moTemplate As CChartTemplate

    ''' <summary>
    ''' Grid wrappers over the indicator, system, stop and pane grid controls, created fresh in
    ''' Init.
    ''' </summary>
    Private WithEvents moGridIndicators As OTUtility2008.CGrid
    Private WithEvents moGridSystems As OTUtility2008.CGrid
    Private WithEvents moGridStops As OTUtility2008.CGrid
    Private WithEvents moGridPanes As OTUtility2008.CGrid

#End Region

#Region "Implementation"


    ''' <summary>
    ''' In the reduced product mode, the trades and systems tabs are removed and the backtest-marks
    ''' color controls are hidden.
    ''' </summary>
    Private Sub frmChartOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sMessage As String = String.Empty
        Try

            If goSecurity.OTXpress() Then
                tabsMain.Controls.Remove(tabTrades)
                tabsMain.Controls.Remove(tabSystems)
                lblBTMarks.Visible = False
                lblColorBTMarks.Visible = False
                cmdColorBTMarks.Visible = False
            End If
            cmbTemplates.TreeView.ShowLines = False

        Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMessage, True)
        End Try

    End Sub

    ''' <summary>
    ''' Sets up the form for one template. nCategory decides the starting tab and whether Save As is
    ''' shown, and nMode disables the statistics and trades tabs for annotations.
    ''' </summary>
    Public Sub Init(ByVal oTemplateMgr As CChartTemplateMgr, ByVal oTemplate As CChartTemplate, ByVal sSettingsPath As String, _
                    ByVal nCategory As CChartTemplateMgr.enuTemplateCategory, ByVal nMode As AlbeTix.enuMode)

        Dim oIni As New OTUtility2008.CIni(sSettingsPath, "Ini")
        Dim oNode As TreeNode
        Dim rectScreen As System.Drawing.Rectangle

        'CODE THAT IS DEPENDENT UPON TAB POSITION
        If tabsMain.TabPages.Item(1) IsNot tabColors Then
            ' Raising here stops Init before the cursor, fields or grids are touched.
            Err.Raise(-1, "frmChartOptions.Init", "tabColors is in the wrong place!")
        End If

        goMouse.Busy()

        msCustomTemplate = TL("Custom (Current Chart)")
        moTemplateMgr = oTemplateMgr
        msSettingsPath = sSettingsPath
        mnCategory = nCategory
        ' Opened to manage the templates (Edit > Templates), the form saves the template under a new name.
        cmdSaveAs.Visible = (nCategory = CChartTemplateMgr.enuTemplateCategory.enuDefault)

        moGridStops = New OTUtility2008.CGrid(tdbStops, OTUtility2008.CGrid.enuMultiSelect.flexMultiSelectRows, False)
        moGridIndicators = New OTUtility2008.CGrid(tdbIndicators, OTUtility2008.CGrid.enuMultiSelect.flexMultiSelectRows, False)
        moGridSystems = New OTUtility2008.CGrid(tdbSystems, OTUtility2008.CGrid.enuMultiSelect.flexMultiSelectRows, False)
		moGridPanes = New OTUtility2008.CGrid(tdbPanes, OTUtility2008.CGrid.enuMultiSelect.flexMultiSelectRows, True)

        Dim tabch As TabPage
        Dim sTabName As String
        Dim sTemplate As String
        ' A custom template has no stored name, so it is listed under the localized custom label
        ' and kept in moCustomTemplate, so that choosing that label later can return to it.
        If oTemplate.Custom Then
            moCustomTemplate = oTemplate
            sTemplate = msCustomTemplate
        Else
            moCustomTemplate = Nothing
            sTemplate = oTemplate.Name
        End If

        cmbTemplates.SuspendLayout()
        ' The tree is made visible only while it is filled, and the node returned in oNode becomes
        ' the combo's selection.
        cmbTemplates.TreeView.Visible = True
        InitializeTemplatesTreeView(cmbTemplates.TreeView, moTemplateMgr.TemplateTree, sTemplate, oNode)
        cmbTemplates.SelectedNode = oNode
        cmbTemplates.TreeView.Visible = False
        cmbTemplates.ResumeLayout()

        ' The default category reopens the tab saved at the last close, falling back to the chart
        ' tab. Any other category opens its own tab, e.g. enuColors gives "tabColors".
        If nCategory = CChartTemplateMgr.enuTemplateCategory.enuDefault Then
            sTabName = oIni.LoadData("frmChartOptions", "CurrentTab", tabChart.Name)
        Else
            sTabName = TabCategoryToName(nCategory)
        End If

        rectScreen = Screen.GetBounds(Me)

        ' The screen's top-left corner and the current size are the defaults when no position was
        ' saved.
        oIni.RestoreFormPosition(Me, New System.Drawing.Point(rectScreen.X, rectScreen.Y), Me.Size)
        LoadColorDialogCustomColors(oIni)
        LoadFormDataChartOptions(oTemplate, oIni)
        oIni.Dispose()

        'UPGRADE_WARNING: Boolean has a new behavior.
        tabStatistics.Enabled = Not ((nMode = AlbeTix.enuMode.eSingleAnnotation) Or (nMode = AlbeTix.enuMode.eMultiAnnotation))
        'UPGRADE_WARNING: Boolean has a new behavior.
        tabTrades.Enabled = Not ((nMode = AlbeTix.enuMode.eSingleAnnotation) Or (nMode = AlbeTix.enuMode.eMultiAnnotation))

        'UPGRADE_WARNING: Boolean has a new behavior.
        If ((nMode = AlbeTix.enuMode.eSingleAnnotation) Or (nMode = AlbeTix.enuMode.eMultiAnnotation)) Then
            OTUtility2008.CGrid.DisableColumn(tdbStops, "Stop")
        End If
        ' Picks the first enabled tab whose name matches, ignoring case. For example,
        ' eSingleAnnotation with a saved "tabTrades" matches a disabled tab, so the selection is
        ' left unchanged. Setting SelectedTab can raise SelectedIndexChanged, which also calls
        ' InitTab; the explicit call covers a tab that was already selected.
        For Each tabch In tabsMain.TabPages
            'B3115
            If _
                (System.String.Compare(tabch.Name, sTabName, True) = 0) And _
                tabch.Enabled Then

                tabsMain.SelectedTab = tabch
                Call InitTab()
                Exit For
            End If
        Next

        goMouse.Done()

    End Sub

    ''' <summary>
    ''' Makes oTemplate the current template and refills every tab from it, using oIni for the grid
    ''' layouts of the indicators, systems and trades tabs.
    ''' </summary>
    Private Sub LoadFormDataChartOptions(ByVal oTemplate As CChartTemplate, ByVal oIni As OTUtility2008.CIni)

        ' While set, cmbTemplates_AfterSelect returns at once, so the selection change below does
        ' not reload the template recursively.
        mbInit = True

        moTemplate = oTemplate
        If oTemplate.Custom Then
            Dim oNode As New System.Windows.Forms.TreeNode(msCustomTemplate)
            'Don't add the node twice
            If Not cmbTemplates.ContainsNode(msCustomTemplate) Then
                cmbTemplates.TreeView.Nodes.Add(oNode)
                oNode.ImageIndex = 1
                oNode.SelectedImageIndex = 1
            End If
            cmbTemplates.SelectedNode = oNode
        End If
        ' Checked when the template's name matches the manager's default, ignoring case. It is
        ' enabled only when unchecked and not custom, so a template can be made the default here
        ' but never un-made.
        chkDefaultTemplate.Checked = (StrComp(moTemplate.Name, moTemplateMgr.DefaultTemplate, CompareMethod.Text) = 0)
        'UPGRADE_WARNING: Boolean has a new behavior.
        chkDefaultTemplate.Enabled = (Not (chkDefaultTemplate.Checked)) And (Not (moTemplate.Custom))

        ' Fills the stop, indicator and system collections that the tab initializers below draw
        ' on.
        goVotingEngineLib.GetSDKCollections(mcolAllStops, mcolAllIndicators, mcolAllSystems)

        InitChartTab()
        InitColorsTab()
        InitIndicatorsTab(oIni)
        InitSystemsTab(oIni)
        InitStatisticsTab()
        InitTradesTab(oIni)
        InitPanesTab()

        mbInit = False

    End Sub

    ''' <summary>
    ''' Seeds the color dialog's custom colors and then lets saved ini values override them.
    ''' </summary>
    Private Sub LoadColorDialogCustomColors(ByVal oIni As OTUtility2008.CIni)

        manCustomColors = ColorDialog1.CustomColors
        ' Only a dialog with at least 16 slots gets the built-in seeds: the form's back color and
        ' the system Info color, converted to Win32 color integers, followed by fixed integers in
        ' the same form.
        If (manCustomColors.Length >= 16) Then
            manCustomColors(0) = System.Drawing.ColorTranslator.ToWin32(Me.BackColor)
            manCustomColors(1) = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Info))
            manCustomColors(2) = 12700079
            manCustomColors(3) = 10660214
            manCustomColors(4) = 11265989
            manCustomColors(5) = 6082445
            manCustomColors(6) = 56576
            manCustomColors(7) = 48896
            manCustomColors(8) = 9089279
            manCustomColors(9) = 4227327
            manCustomColors(10) = 8684737
            manCustomColors(11) = 410244
            manCustomColors(12) = 13213941
            manCustomColors(13) = 10376943
            manCustomColors(14) = 16765595
            manCustomColors(15) = 16288512

        End If
        If (Not (oIni Is Nothing)) Then
            ' Each slot i is read from key "CustomColor_i" in section "ColorDialog", with the
            ' seeded value as the default. A missing key therefore keeps the seed.
            For I As Integer = 0 To manCustomColors.Length - 1
                manCustomColors(I) = oIni.LoadData("ColorDialog", "CustomColor_" & I, manCustomColors(I))
            Next I
        End If
        ' The array is written back so the dialog shows the merged values.
        ColorDialog1.CustomColors = manCustomColors

    End Sub

    ''' <summary>
    ''' Writes the dialog's current custom colors under the same section and key names that
    ''' LoadColorDialogCustomColors reads, so they come back on the next load.
    ''' </summary>
    Private Sub SaveColorDialogCustomColors()

        'Load up values
        Dim oIni As New OTUtility2008.CIni(msSettingsPath, "Ini")
        manCustomColors = ColorDialog1.CustomColors
        For I As Integer = 0 To manCustomColors.Length - 1
            oIni.SaveData("ColorDialog", "CustomColor_" & I, manCustomColors(I))
        Next I
        oIni.Dispose()

    End Sub

    Private Sub cmdSaveAs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveAs.Click
        Dim sMessage As String = String.Empty
        Try
            Dim sNewName As String

            ' With no manager set by Init there is nothing to duplicate.
            If moTemplateMgr Is Nothing Then Exit Sub

            'Get the new name
            sNewName = InputBox("Enter the name for the template", "Duplicating template").Trim()

            'If the name is valid
            If sNewName.Length = 0 Then Exit Sub

            Dim sMsg As String
            ' The manager decides whether the name is usable and fills sMsg with the reason shown
            ' when it is not.
            If (Not moTemplateMgr.ValidNewTemplateName(sNewName, sMsg)) Then
                MessageBox.Show(Me, sMsg, "Can't duplicate", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            'Call the template manager to duplicate the template
            moTemplateMgr.Duplicate(moTemplate, sNewName)
            ' The duplicate is fetched back by its new name, and the form switches to it so
            ' further edits apply to the copy.
            Call ShowTemplate(moTemplateMgr.GetTemplate(sNewName, False))
        Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & _
                                     vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMessage, True)
        End Try
    End Sub

    ''' <summary>The list of templates read again, with oTemplate selected and its settings shown.</summary>
    Private Sub ShowTemplate(ByVal oTemplate As CChartTemplate)
        ' Rebuilds the tree from the manager so that a newly added template appears, then loads
        ' oTemplate into the tabs. Unlike cmbTemplates_AfterSelect, it calls no InitTab and saves
        ' no earlier template.
        Dim oIni As New OTUtility2008.CIni(msSettingsPath, "Ini")
        Dim oNode As TreeNode = Nothing
        InitializeTemplatesTreeView(cmbTemplates.TreeView, moTemplateMgr.TemplateTree, oTemplate.Name, oNode)
        cmbTemplates.SelectedNode = oNode
        Call LoadFormDataChartOptions(oTemplate, oIni)
        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Saves the current template only when it reports unsaved changes. It does nothing when none
    ''' is loaded.
    ''' </summary>
    Private Sub SaveChartOptions()

        If Not moTemplate Is Nothing Then
            If moTemplate.Dirty Then
                moTemplate.Save()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saves a dirty template, then the layout: the selected tab, the form position and the column
    ''' layouts of the indicators, systems and stops grids.
    ''' </summary>
    Private Sub frmChartOptions_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Dim sMessage As String = String.Empty
        Try

            Dim oIni As New OTUtility2008.CIni(msSettingsPath, "Ini")

            Call SaveChartOptions()
            ' Only the default category remembers the tab. A form opened for a category always
            ' starts on that category's tab, so storing it would overwrite the user's saved
            ' choice.
            If mnCategory = CChartTemplateMgr.enuTemplateCategory.enuDefault Then
                oIni.SaveData("frmChartOptions", "CurrentTab", tabsMain.SelectedTab.Name)
            End If
            oIni.SaveFormPosition(Me)
            OTUtility2008.CGrid.SaveGrid(oIni, Me.tdbIndicators)
            OTUtility2008.CGrid.SaveGrid(oIni, Me.tdbSystems)
            OTUtility2008.CGrid.SaveGrid(oIni, Me.tdbStops)
            moTemplate = Nothing
            oIni.Dispose()
        Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & _
                                     vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMessage, True)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the template picked in the combo after saving any unsaved edits to the previous one.
    ''' </summary>
    Private Sub cmbTemplates_AfterSelect(ByVal sender As Object) Handles cmbTemplates.AfterSelect
        Dim sMessage As String = String.Empty
        Try
            Dim oIni As OTUtility2008.CIni
            Dim oTemplate As CChartTemplate

            ' Ignores selections made by the code while a template is being loaded.
            If mbInit Then
                Exit Sub
            End If

            If cmbTemplates.SelectedNode Is Nothing Then
                Exit Sub
            End If

            If Not moTemplate Is Nothing Then
                If moTemplate.Dirty Then
                    moTemplate.Save()
                End If
            End If

            ' The custom label is compared exactly with msCustomTemplate and maps to the template
            ' kept in Init. Every other label is looked up in the manager by name.
            If (cmbTemplates.SelectedNode.Text.CompareTo(msCustomTemplate) = 0) Then
                oTemplate = moCustomTemplate
            Else
                oTemplate = moTemplateMgr.GetTemplate(cmbTemplates.SelectedNode.Text, False)
            End If

            oIni = New OTUtility2008.CIni(msSettingsPath, "Ini")
            LoadFormDataChartOptions(oTemplate, oIni)
            ' Rebinds the grids and panes for the tab on screen, since the load replaced their
            ' data.
            InitTab()
            oIni.Dispose()
        Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & _
                                     vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMessage, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stops folder nodes from being selected, so only template nodes can be chosen.
    ''' </summary>
    Private Sub cmbTemplates_BeforeSelect(ByVal oSender As Object, ByVal oNode As TreeNode, ByRef bCancel As Boolean) Handles cmbTemplates.BeforeSelect
        Dim sMessage As String = String.Empty
        Try

            ' Nodes with no Tag are allowed through, such as the custom node added in
            ' LoadFormDataChartOptions.
            If oNode Is Nothing OrElse oNode.Tag Is Nothing Then Exit Sub
            Dim oTemplateDir As CDirectoryTree = oNode.Tag
            If oTemplateDir.IsDirectory Then bCancel = True
        Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & _
                                               vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMessage, True)
        End Try

    End Sub

    Private Sub tabsMain_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabsMain.SelectedIndexChanged
        Dim sMessage As String = String.Empty
        Try
            InitTab()
        Catch exc As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sMessage)
            AlbeTix.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & _
                                           vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMessage, True)
        End Try

    End Sub

    ''' <summary>
    ''' Binds each grid to its data table the first time a tab holding it is shown. The DataSource
    ''' check makes later visits skip the binding. The panes tab is rebuilt on every visit.
    ''' </summary>
    Private Sub InitTab()

        Dim sTab As TabPage

        sTab = tabsMain.TabPages.Item(tabsMain.SelectedIndex)

        If sTab.Contains(tdbIndicators) Then
            If tdbIndicators.DataSource Is Nothing Then
                tdbIndicators.SetDataBinding(mdtIndicators, "", True)
            End If
        End If

        If sTab.Contains(tdbSystems) Then
            If tdbSystems.DataSource Is Nothing Then
                tdbSystems.SetDataBinding(mdtSystems, "", True)
            End If
        End If

        If sTab.Contains(tdbStops) Then
            If tdbStops.DataSource Is Nothing Then
                tdbStops.SetDataBinding(mdtStops, "", True)
            End If
        End If

        If sTab.Contains(tdbPanes) Then
            InitPanesTab()
        End If

    End Sub

    ''' <summary>
    ''' Sets the localized captions and tooltips through TL, with per-tab helpers for each tab's own
    ''' controls.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Chart Options")
        cmdSaveAs.Text = TL("&Save As")
        Me.cmdClose.Text = TL("&Close")
        ToolTip1.SetToolTip(cmdSaveAs, TL("Save the template under a new name."))
        ToolTip1.SetToolTip(cmdClose, TL("Closes the form."))
        ToolTip1.SetToolTip(Me.cmbTemplates, TL("Select the template to edit."))

        TranslateForm_ChartTab()

        ToolTip1.SetToolTip(Me.chkDisplayGrid, TL("Display Grid"))
        ToolTip1.SetToolTip(Me.chkMarkBacktest, TL("Mark Backtest Period"))
        ToolTip1.SetToolTip(Me.chkPriceScalePosition, TL("Price Scale Position"))
        ToolTip1.SetToolTip(Me.lblFontDisplay, TL("Font"))
        ToolTip1.SetToolTip(Me.lblChevronFontDisplay, TL("Chevron Price Font"))
        ToolTip1.SetToolTip(Me.cmbChartStyle, TL("Chart Styles"))
        ToolTip1.SetToolTip(Me.cmbDateScaleOffset, TL("Set how much the chart is moved to the left."))
        ToolTip1.SetToolTip(Me.chkLogScale, TL("Display the price using a Logarithmic Scale"))

        TranslateForm_ColorTab()
        ToolTip1.SetToolTip(Me.cmbColorScheme, TL("Color Scheme"))
        ToolTip1.SetToolTip(Me.lblColorBackground, TL("Background Color"))
        ToolTip1.SetToolTip(Me.lblColorBackgroundStatistics, TL("Background Statistics Color"))
        ToolTip1.SetToolTip(Me.lblColorBarEdgeDown, TL("Bar Edge Down Color"))
        ToolTip1.SetToolTip(Me.lblColorBarEdgeUp, TL("Bar Edge Up Color"))
        ToolTip1.SetToolTip(Me.lblColorBTMarks, TL("Backtest Marks Color"))
        ToolTip1.SetToolTip(Me.lblColorDataValuesBackground, TL("Data Values Background Color"))
        ToolTip1.SetToolTip(Me.lblColorDataValuesText, TL("Data Values Text Color"))
        ToolTip1.SetToolTip(Me.lblColorDivider, TL("Divider Color"))
        ToolTip1.SetToolTip(Me.lblColorGrid, TL("Grid Color"))
        ToolTip1.SetToolTip(Me.lblColorPriceDownBar, TL("Price Bar Down Color"))
        ToolTip1.SetToolTip(Me.lblColorPriceUpBar, TL("Price Bar Up Color"))
        ToolTip1.SetToolTip(Me.lblColorRTStatsText, TL("Text Statistic Fields Color"))
        ToolTip1.SetToolTip(Me.lblColorText, TL("Text Color"))
        ToolTip1.SetToolTip(Me.lblColorVolumeDown, TL("Volume Down Color"))
        ToolTip1.SetToolTip(Me.lblColorVolumeUp, TL("Volume Up Color"))

        TranslateForm_IndicatorsTab()

        ToolTip1.SetToolTip(Me.cmdAllIndicatorsOff, TL("All Indicators Off"))
        ToolTip1.SetToolTip(Me.cmdEditIndicator, TL("Edit Indicators"))
        ToolTip1.SetToolTip(Me.cmdDuplicateIndicator, TL("Duplicate Indicators"))

        TranslateForm_SystemsTab()

        ToolTip1.SetToolTip(Me.cmdAllSystemsOff, TL("All Systems Off"))
        ToolTip1.SetToolTip(Me.cmdEditSystem, TL("Edit System"))
        ToolTip1.SetToolTip(Me.cmdDuplicateSystem, TL("Duplicate System"))

        TranslateForm_StatisticsTab()

		TranslateForm_TradesTab()
        ToolTip1.SetToolTip(cmdEditStop, TL("Edit Stop"))

    End Sub

    ''' <summary>
    ''' Maps a template category to a tab's Name. Init compares the result with TabPage names
    ''' ignoring case, so these strings must match the designer names.
    ''' </summary>
    Private Function TabCategoryToName(ByVal nCategory As CChartTemplateMgr.enuTemplateCategory) As String
        Select Case nCategory
            Case CChartTemplateMgr.enuTemplateCategory.enuColors
                Return "tabColors"
            Case CChartTemplateMgr.enuTemplateCategory.enuIndicators
                Return "tabIndicators"
            Case CChartTemplateMgr.enuTemplateCategory.enuSystems
                Return "tabSystems"
            Case CChartTemplateMgr.enuTemplateCategory.enuPatterns
                Return "tabPatterns"
            Case CChartTemplateMgr.enuTemplateCategory.enuStatistics
                Return "tabStatistics"
            Case CChartTemplateMgr.enuTemplateCategory.enuTrades
                Return "tabTrades"
            Case CChartTemplateMgr.enuTemplateCategory.enuColorCharts
                Return "tabColorCharts"
            Case CChartTemplateMgr.enuTemplateCategory.enuChart, CChartTemplateMgr.enuTemplateCategory.enuDefault
                Return "tabChart"
            Case Else
                ' Chart and Default both open the chart tab; a value outside the enumeration raises here and
                ' the exception leaves Init.
                Throw New ArgumentOutOfRangeException("nCategory", "Invalid category: " & nCategory)
        End Select
    End Function

#End Region

End Class
