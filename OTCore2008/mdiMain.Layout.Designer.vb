' mdiMain's designer part: the main window's menus, status strip, animation images, tool-pad picture boxes and timers,
' with every item the handlers in mdiMain.CancelAndError.vb, .ProcessStatus.vb, .Menus.vb, .StatusBarMenu.vb, mdiMain_Tools_File_Edit.vb and frmmain.frm.vb name.
Partial Class mdiMain

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuEditTradeplans As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewFL As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewToDoList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewChartOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewPortfolio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewAlerts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewModeBar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewToolbars As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuModeReal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuModeGame As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsInitRealtime As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsImportPriorSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsRepairDB As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpSystems As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpManualTradeStation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpManualAmazonXML As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpManualDLLKeyMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpManualMetastockMVS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpManualAmibroker As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpOnlineNirvana As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpOnlineSignalWatch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpOnlineNirvanaClub As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpOnlineTechSupport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpOnlineForum As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpOnlineMessageCenter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpQuickStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpRegistration As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sbStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents ImageListAnimation As System.Windows.Forms.ImageList
    Friend WithEvents picToolpadLeft As System.Windows.Forms.PictureBox
    Friend WithEvents picToolpadRight As System.Windows.Forms.PictureBox
    Friend WithEvents picToolpadTop As System.Windows.Forms.PictureBox
    Friend WithEvents picToolpadBottom As System.Windows.Forms.PictureBox
    Friend WithEvents tmrAnimation As System.Windows.Forms.Timer
    Friend WithEvents tmrSimulationMode As System.Windows.Forms.Timer
    Friend WithEvents tmrTesting As System.Windows.Forms.Timer
    Friend WithEvents tmrPeriodicTasks As System.Windows.Forms.Timer
    Friend WithEvents tmrProcessSymbol As System.Windows.Forms.Timer
    Friend WithEvents tmrProcessCmds As System.Windows.Forms.Timer
    Friend WithEvents tmrGame As System.Windows.Forms.Timer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.MenuStripMain = New System.Windows.Forms.MenuStrip
        Me.mnuStatusbar = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.sbStatus = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ImageListAnimation = New System.Windows.Forms.ImageList(Me.components)
        Me.picToolpadLeft = New System.Windows.Forms.PictureBox
        Me.picToolpadRight = New System.Windows.Forms.PictureBox
        Me.picToolpadTop = New System.Windows.Forms.PictureBox
        Me.picToolpadBottom = New System.Windows.Forms.PictureBox
        Me.tmrAnimation = New System.Windows.Forms.Timer(Me.components)
        Me.tmrSimulationMode = New System.Windows.Forms.Timer(Me.components)
        Me.tmrTesting = New System.Windows.Forms.Timer(Me.components)
        Me.tmrPeriodicTasks = New System.Windows.Forms.Timer(Me.components)
        Me.tmrProcessSymbol = New System.Windows.Forms.Timer(Me.components)
        Me.tmrProcessCmds = New System.Windows.Forms.Timer(Me.components)
        Me.tmrGame = New System.Windows.Forms.Timer(Me.components)
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileNew = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileOpen = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileDelete = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileImport = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileImportProfile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileImportSymbolList = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileImportSymbolListBrowse = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileImportDataFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileDivider0 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFilePrintCharts = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFilePrintReports = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileDivider1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileRecentProfile1 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile2 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile3 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile4 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile5 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile6 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile7 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile8 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile9 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileRecentProfile10 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileDivider2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileDivider3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditDataSettings = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditBrokerage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditPatterns = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditStrategy = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditOmniLanguage = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEditDataPeriods = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditExchangeInfo = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditHolidayInfo = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditTemplates = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditTradeplans = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewFL = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewToDoList = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewChartOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewPortfolio = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewAlerts = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewModeBar = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewToolbars = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMode = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuModeReal = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuModeRemote = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuModeGame = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuModeLab = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuModeAuto = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuModeSimulation = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsInitRealtime = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsImportPriorSettings = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsRepairDB = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStrategyFinder = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindows = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowArrangeAutomatically = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowCascade = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowTileHorizontal = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowTileVertical = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowCloseAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpIndex = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpSearch = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuHelpWhatsNew = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpSystems = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpOmniScan = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManuals = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManual = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManualsARM2 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManualTradeStation = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManualAmazonXML = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManualDLLKeyMap = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManualMetastockMVS = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManualAmibroker = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpTutorials = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpOnlineNirvana = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpOnlineSignalWatch = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpOnlineNirvanaClub = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpOnlineTechSupport = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpOnlineForum = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpOnlineMessageCenter = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpQuickStart = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpRegistration = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDebug = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDebugPatternManagerTool = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDebugStrategyModified = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDebugForceGC = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTest = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_InsertPanel = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_RemovePanel = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_Separator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuSB_ProcessMajor = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_ProcessMajorPercent = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_LocalTime = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuSB_TimeSinceLastUpdate = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_SymbolsDone = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_Events = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_EventsProcessed = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_EventsUnprocessed = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_EventsPerSecond = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_EventsPerSymbolSecond = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_EventsQueued = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_Stats = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_AnalyzeTime = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSB_AnalyzeCommandsQueued = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuStripMain.SuspendLayout()
        Me.mnuStatusbar.SuspendLayout()
        Me.sbStatus.SuspendLayout()
        Me.SuspendLayout()
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Text = "&File"
        Me.mnuFileNew.Name = "mnuFileNew"
        Me.mnuFileNew.Text = "&New Profile..."
        Me.mnuFileOpen.Name = "mnuFileOpen"
        Me.mnuFileOpen.Text = "&Open Profile..."
        Me.mnuFileCopy.Name = "mnuFileCopy"
        Me.mnuFileCopy.Text = "&Copy Profile..."
        Me.mnuFileDelete.Name = "mnuFileDelete"
        Me.mnuFileDelete.Text = "&Delete Profile..."
        Me.mnuFileImport.Name = "mnuFileImport"
        Me.mnuFileImport.Text = "&Import"
        Me.mnuFileImportProfile.Name = "mnuFileImportProfile"
        Me.mnuFileImportProfile.Text = "&Profile..."
        Me.mnuFileImportSymbolList.Name = "mnuFileImportSymbolList"
        Me.mnuFileImportSymbolList.Text = "&Symbol List"
        Me.mnuFileImportSymbolListBrowse.Name = "mnuFileImportSymbolListBrowse"
        Me.mnuFileImportSymbolListBrowse.Text = "&Browse..."
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.mnuFileImportSymbolList.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileImportSymbolListBrowse, Me.ToolStripSeparator2})
        Me.mnuFileImportDataFile.Name = "mnuFileImportDataFile"
        Me.mnuFileImportDataFile.Text = "&Data File..."
        Me.mnuFileImport.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileImportProfile, Me.mnuFileImportSymbolList, Me.mnuFileImportDataFile})
        Me.mnuFileDivider0.Name = "mnuFileDivider0"
        Me.mnuFilePrintCharts.Name = "mnuFilePrintCharts"
        Me.mnuFilePrintCharts.Text = "Print &Charts..."
        Me.mnuFilePrintReports.Name = "mnuFilePrintReports"
        Me.mnuFilePrintReports.Text = "Print &Reports..."
        Me.mnuFileDivider1.Name = "mnuFileDivider1"
        Me.mnuFileRecentProfile1.Name = "mnuFileRecentProfile1"
        Me.mnuFileRecentProfile1.Text = "1"
        Me.mnuFileRecentProfile2.Name = "mnuFileRecentProfile2"
        Me.mnuFileRecentProfile2.Text = "2"
        Me.mnuFileRecentProfile3.Name = "mnuFileRecentProfile3"
        Me.mnuFileRecentProfile3.Text = "3"
        Me.mnuFileRecentProfile4.Name = "mnuFileRecentProfile4"
        Me.mnuFileRecentProfile4.Text = "4"
        Me.mnuFileRecentProfile5.Name = "mnuFileRecentProfile5"
        Me.mnuFileRecentProfile5.Text = "5"
        Me.mnuFileRecentProfile6.Name = "mnuFileRecentProfile6"
        Me.mnuFileRecentProfile6.Text = "6"
        Me.mnuFileRecentProfile7.Name = "mnuFileRecentProfile7"
        Me.mnuFileRecentProfile7.Text = "7"
        Me.mnuFileRecentProfile8.Name = "mnuFileRecentProfile8"
        Me.mnuFileRecentProfile8.Text = "8"
        Me.mnuFileRecentProfile9.Name = "mnuFileRecentProfile9"
        Me.mnuFileRecentProfile9.Text = "9"
        Me.mnuFileRecentProfile10.Name = "mnuFileRecentProfile10"
        Me.mnuFileRecentProfile10.Text = "10"
        Me.mnuFileDivider2.Name = "mnuFileDivider2"
        Me.mnuFileDivider3.Name = "mnuFileDivider3"
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Text = "E&xit"
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileNew, Me.mnuFileOpen, Me.mnuFileCopy, Me.mnuFileDelete, Me.mnuFileImport, Me.mnuFileDivider0, Me.mnuFilePrintCharts, Me.mnuFilePrintReports, Me.mnuFileDivider1, Me.mnuFileRecentProfile1, Me.mnuFileRecentProfile2, Me.mnuFileRecentProfile3, Me.mnuFileRecentProfile4, Me.mnuFileRecentProfile5, Me.mnuFileRecentProfile6, Me.mnuFileRecentProfile7, Me.mnuFileRecentProfile8, Me.mnuFileRecentProfile9, Me.mnuFileRecentProfile10, Me.mnuFileDivider2, Me.mnuFileDivider3, Me.mnuFileExit})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Text = "&Edit"
        Me.mnuEditDataSettings.Name = "mnuEditDataSettings"
        Me.mnuEditDataSettings.Text = "&Data Settings..."
        Me.mnuEditBrokerage.Name = "mnuEditBrokerage"
        Me.mnuEditBrokerage.Text = "&Brokerage..."
        Me.mnuEditPatterns.Name = "mnuEditPatterns"
        Me.mnuEditPatterns.Text = "&Patterns..."
        Me.mnuEditStrategy.Name = "mnuEditStrategy"
        Me.mnuEditStrategy.Text = "&Strategy..."
        Me.mnuEditOmniLanguage.Name = "mnuEditOmniLanguage"
        Me.mnuEditOmniLanguage.Text = "&OmniLanguage..."
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.mnuEditDataPeriods.Name = "mnuEditDataPeriods"
        Me.mnuEditDataPeriods.Text = "Data &Periods..."
        Me.mnuEditExchangeInfo.Name = "mnuEditExchangeInfo"
        Me.mnuEditExchangeInfo.Text = "&Exchange Info..."
        Me.mnuEditHolidayInfo.Name = "mnuEditHolidayInfo"
        Me.mnuEditHolidayInfo.Text = "&Holiday Info..."
        Me.mnuEditTemplates.Name = "mnuEditTemplates"
        Me.mnuEditTemplates.Text = "&Templates..."
        Me.mnuEditTradeplans.Name = "mnuEditTradeplans"
        Me.mnuEditTradeplans.Text = "T&radeplans..."
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEditDataSettings, Me.mnuEditBrokerage, Me.mnuEditPatterns, Me.mnuEditStrategy, Me.mnuEditOmniLanguage, Me.ToolStripSeparator6, Me.mnuEditDataPeriods, Me.mnuEditExchangeInfo, Me.mnuEditHolidayInfo, Me.mnuEditTemplates, Me.mnuEditTradeplans})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Text = "&View"
        Me.mnuViewFL.Name = "mnuViewFL"
        Me.mnuViewFL.Text = "&Focus List"
        Me.mnuViewToDoList.Name = "mnuViewToDoList"
        Me.mnuViewToDoList.Text = "&To Do List"
        Me.mnuViewChartOptions.Name = "mnuViewChartOptions"
        Me.mnuViewChartOptions.Text = "&Chart Options..."
        Me.mnuViewPortfolio.Name = "mnuViewPortfolio"
        Me.mnuViewPortfolio.Text = "&Portfolio"
        Me.mnuViewAlerts.Name = "mnuViewAlerts"
        Me.mnuViewAlerts.Text = "&Alerts"
        Me.mnuViewModeBar.Name = "mnuViewModeBar"
        Me.mnuViewModeBar.Text = "&Mode Bar"
        Me.mnuViewToolbars.Name = "mnuViewToolbars"
        Me.mnuViewToolbars.Text = "T&oolbars..."
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewFL, Me.mnuViewToDoList, Me.mnuViewChartOptions, Me.mnuViewPortfolio, Me.mnuViewAlerts, Me.mnuViewModeBar, Me.mnuViewToolbars})
        Me.mnuMode.Name = "mnuMode"
        Me.mnuMode.Text = "&Mode"
        Me.mnuModeReal.Name = "mnuModeReal"
        Me.mnuModeReal.Text = "&Real"
        Me.mnuModeRemote.Name = "mnuModeRemote"
        Me.mnuModeRemote.Text = "R&emote"
        Me.mnuModeGame.Name = "mnuModeGame"
        Me.mnuModeGame.Text = "&Game"
        Me.mnuModeLab.Name = "mnuModeLab"
        Me.mnuModeLab.Text = "&Lab"
        Me.mnuModeAuto.Name = "mnuModeAuto"
        Me.mnuModeAuto.Text = "&Auto"
        Me.mnuModeSimulation.Name = "mnuModeSimulation"
        Me.mnuModeSimulation.Text = "&Simulation"
        Me.mnuMode.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuModeReal, Me.mnuModeRemote, Me.mnuModeGame, Me.mnuModeLab, Me.mnuModeAuto, Me.mnuModeSimulation})
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Text = "&Tools"
        Me.mnuToolsInitRealtime.Name = "mnuToolsInitRealtime"
        Me.mnuToolsInitRealtime.Text = "&Init Realtime"
        Me.mnuToolsImportPriorSettings.Name = "mnuToolsImportPriorSettings"
        Me.mnuToolsImportPriorSettings.Text = "Import &Prior Settings..."
        Me.mnuToolsRepairDB.Name = "mnuToolsRepairDB"
        Me.mnuToolsRepairDB.Text = "&Repair Database..."
        Me.mnuStrategyFinder.Name = "mnuStrategyFinder"
        Me.mnuStrategyFinder.Text = "&Strategy Finder..."
        Me.mnuToolsOptions.Name = "mnuToolsOptions"
        Me.mnuToolsOptions.Text = "&Options..."
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolsInitRealtime, Me.mnuToolsImportPriorSettings, Me.mnuToolsRepairDB, Me.mnuStrategyFinder, Me.mnuToolsOptions})
        Me.mnuWindows.Name = "mnuWindows"
        Me.mnuWindows.Text = "&Window"
        Me.mnuWindowArrangeAutomatically.Name = "mnuWindowArrangeAutomatically"
        Me.mnuWindowArrangeAutomatically.Text = "&Arrange Automatically"
        Me.mnuWindowCascade.Name = "mnuWindowCascade"
        Me.mnuWindowCascade.Text = "&Cascade"
        Me.mnuWindowTileHorizontal.Name = "mnuWindowTileHorizontal"
        Me.mnuWindowTileHorizontal.Text = "Tile &Horizontal"
        Me.mnuWindowTileVertical.Name = "mnuWindowTileVertical"
        Me.mnuWindowTileVertical.Text = "Tile &Vertical"
        Me.mnuWindowCloseAll.Name = "mnuWindowCloseAll"
        Me.mnuWindowCloseAll.Text = "C&lose All"
        Me.mnuWindows.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuWindowArrangeAutomatically, Me.mnuWindowCascade, Me.mnuWindowTileHorizontal, Me.mnuWindowTileVertical, Me.mnuWindowCloseAll})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Text = "&Help"
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Text = "&Contents"
        Me.mnuHelpIndex.Name = "mnuHelpIndex"
        Me.mnuHelpIndex.Text = "&Index"
        Me.mnuHelpSearch.Name = "mnuHelpSearch"
        Me.mnuHelpSearch.Text = "&Search"
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.mnuHelpWhatsNew.Name = "mnuHelpWhatsNew"
        Me.mnuHelpWhatsNew.Text = "&What's New"
        Me.mnuHelpSystems.Name = "mnuHelpSystems"
        Me.mnuHelpSystems.Text = "S&ystems"
        Me.mnuHelpOmniScan.Name = "mnuHelpOmniScan"
        Me.mnuHelpOmniScan.Text = "&OmniScan"
        Me.mnuHelpManuals.Name = "mnuHelpManuals"
        Me.mnuHelpManuals.Text = "&Manuals"
        Me.mnuHelpManual.Name = "mnuHelpManual"
        Me.mnuHelpManual.Text = AlbeTix.modConstants.PRODUCT & " Manual"
        Me.mnuHelpManualsARM2.Name = "mnuHelpManualsARM2"
        Me.mnuHelpManualsARM2.Text = "ARM2 Manual"
        Me.mnuHelpManualTradeStation.Name = "mnuHelpManualTradeStation"
        Me.mnuHelpManualTradeStation.Text = "TradeStation"
        Me.mnuHelpManualAmazonXML.Name = "mnuHelpManualAmazonXML"
        Me.mnuHelpManualAmazonXML.Text = "Amazon XML"
        Me.mnuHelpManualDLLKeyMap.Name = "mnuHelpManualDLLKeyMap"
        Me.mnuHelpManualDLLKeyMap.Text = "DLL Key Map"
        Me.mnuHelpManualMetastockMVS.Name = "mnuHelpManualMetastockMVS"
        Me.mnuHelpManualMetastockMVS.Text = "Metastock MVS"
        Me.mnuHelpManualAmibroker.Name = "mnuHelpManualAmibroker"
        Me.mnuHelpManualAmibroker.Text = "Amibroker"
        Me.mnuHelpManuals.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpManual, Me.mnuHelpManualsARM2, Me.mnuHelpManualTradeStation, Me.mnuHelpManualAmazonXML, Me.mnuHelpManualDLLKeyMap, Me.mnuHelpManualMetastockMVS, Me.mnuHelpManualAmibroker})
        ' Each manual is the PDF named as its item in the program's Manuals folder (mnuHelpManualGeneric opens the Tag).
        For Each oManual As System.Windows.Forms.ToolStripItem In Me.mnuHelpManuals.DropDownItems
            oManual.Tag = OTUtility2008.modAppUtils.AppPath() & "\Manuals\" & oManual.Text & ".pdf"
        Next oManual
        Me.mnuHelpTutorials.Name = "mnuHelpTutorials"
        Me.mnuHelpTutorials.Text = "&Online"
        Me.mnuHelpOnlineNirvana.Name = "mnuHelpOnlineNirvana"
        Me.mnuHelpOnlineNirvana.Text = "Nirvana &Home Page"
        Me.mnuHelpOnlineSignalWatch.Name = "mnuHelpOnlineSignalWatch"
        Me.mnuHelpOnlineSignalWatch.Text = "&SignalWatch"
        Me.mnuHelpOnlineNirvanaClub.Name = "mnuHelpOnlineNirvanaClub"
        Me.mnuHelpOnlineNirvanaClub.Text = "Nirvana &Club"
        Me.mnuHelpOnlineTechSupport.Name = "mnuHelpOnlineTechSupport"
        Me.mnuHelpOnlineTechSupport.Text = "&Technical Support"
        Me.mnuHelpOnlineForum.Name = "mnuHelpOnlineForum"
        Me.mnuHelpOnlineForum.Text = "&Forum"
        Me.mnuHelpOnlineMessageCenter.Name = "mnuHelpOnlineMessageCenter"
        Me.mnuHelpOnlineMessageCenter.Text = "&Message Center"
        Me.mnuHelpTutorials.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpOnlineNirvana, Me.mnuHelpOnlineSignalWatch, Me.mnuHelpOnlineNirvanaClub, Me.mnuHelpOnlineTechSupport, Me.mnuHelpOnlineForum, Me.mnuHelpOnlineMessageCenter})
        Me.mnuHelpQuickStart.Name = "mnuHelpQuickStart"
        Me.mnuHelpQuickStart.Text = "&Quick Start"
        Me.mnuHelpRegistration.Name = "mnuHelpRegistration"
        Me.mnuHelpRegistration.Text = "&Registration..."
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        Me.mnuHelpAbout.Text = "&About..."
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.mnuHelpIndex, Me.mnuHelpSearch, Me.ToolStripSeparator8, Me.mnuHelpWhatsNew, Me.mnuHelpSystems, Me.mnuHelpOmniScan, Me.mnuHelpManuals, Me.mnuHelpTutorials, Me.mnuHelpQuickStart, Me.mnuHelpRegistration, Me.mnuHelpAbout})
        Me.mnuDebug.Name = "mnuDebug"
        Me.mnuDebug.Text = "&Debug"
        Me.mnuDebugPatternManagerTool.Name = "mnuDebugPatternManagerTool"
        Me.mnuDebugPatternManagerTool.Text = "&Pattern Manager Tool"
        Me.mnuDebugStrategyModified.Name = "mnuDebugStrategyModified"
        Me.mnuDebugStrategyModified.Text = "&Strategy Modified"
        Me.mnuDebugForceGC.Name = "mnuDebugForceGC"
        Me.mnuDebugForceGC.Text = "&Force GC"
        Me.mnuTest.Name = "mnuTest"
        Me.mnuTest.Text = "&Test"
        Me.mnuDebug.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDebugPatternManagerTool, Me.mnuDebugStrategyModified, Me.mnuDebugForceGC, Me.mnuTest})
        Me.mnuSB_InsertPanel.Name = "mnuSB_InsertPanel"
        Me.mnuSB_InsertPanel.Text = "&Insert Panel"
        Me.mnuSB_RemovePanel.Name = "mnuSB_RemovePanel"
        Me.mnuSB_RemovePanel.Text = "&Remove Panel"
        Me.mnuSB_Separator1.Name = "mnuSB_Separator1"
        Me.mnuSB_ProcessMajor.Name = "mnuSB_ProcessMajor"
        Me.mnuSB_ProcessMajor.Text = "Process"
        Me.mnuSB_ProcessMajorPercent.Name = "mnuSB_ProcessMajorPercent"
        Me.mnuSB_ProcessMajorPercent.Text = "Process Percent"
        Me.mnuSB_LocalTime.Name = "mnuSB_LocalTime"
        Me.mnuSB_LocalTime.Text = "Local Time"
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.mnuSB_TimeSinceLastUpdate.Name = "mnuSB_TimeSinceLastUpdate"
        Me.mnuSB_TimeSinceLastUpdate.Text = "Time Since Last Update"
        Me.mnuSB_SymbolsDone.Name = "mnuSB_SymbolsDone"
        Me.mnuSB_SymbolsDone.Text = "Symbols Done"
        Me.mnuSB_Events.Name = "mnuSB_Events"
        Me.mnuSB_Events.Text = "Events"
        Me.mnuSB_EventsProcessed.Name = "mnuSB_EventsProcessed"
        Me.mnuSB_EventsProcessed.Text = "Events Processed"
        Me.mnuSB_EventsUnprocessed.Name = "mnuSB_EventsUnprocessed"
        Me.mnuSB_EventsUnprocessed.Text = "Events Unprocessed"
        Me.mnuSB_EventsPerSecond.Name = "mnuSB_EventsPerSecond"
        Me.mnuSB_EventsPerSecond.Text = "Events per Second"
        Me.mnuSB_EventsPerSymbolSecond.Name = "mnuSB_EventsPerSymbolSecond"
        Me.mnuSB_EventsPerSymbolSecond.Text = "Events per Symbol per Second"
        Me.mnuSB_EventsQueued.Name = "mnuSB_EventsQueued"
        Me.mnuSB_EventsQueued.Text = "Events Queued"
        Me.mnuSB_Stats.Name = "mnuSB_Stats"
        Me.mnuSB_Stats.Text = "Statistics"
        Me.mnuSB_AnalyzeTime.Name = "mnuSB_AnalyzeTime"
        Me.mnuSB_AnalyzeTime.Text = "Analyze Time"
        Me.mnuSB_AnalyzeCommandsQueued.Name = "mnuSB_AnalyzeCommandsQueued"
        Me.mnuSB_AnalyzeCommandsQueued.Text = "Analyze Commands Queued"
        '
        'MenuStripMain
        '
        Me.MenuStripMain.Name = "MenuStripMain"
        Me.MenuStripMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuView, Me.mnuMode, Me.mnuTools, Me.mnuWindows, Me.mnuHelp, Me.mnuDebug})
        Me.MenuStripMain.MdiWindowListItem = Me.mnuWindows
        Me.mnuViewFL.CheckOnClick = False

        '
        'mnuStatusbar: the status-bar panel menu (sbStatus MouseUp)
        '
        Me.mnuStatusbar.Name = "mnuStatusbar"
        Me.mnuStatusbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSB_InsertPanel, Me.mnuSB_RemovePanel, Me.mnuSB_Separator1, Me.mnuSB_ProcessMajor, Me.mnuSB_ProcessMajorPercent, Me.mnuSB_LocalTime, Me.ToolStripSeparator3, Me.mnuSB_TimeSinceLastUpdate, Me.mnuSB_SymbolsDone, Me.mnuSB_Events, Me.mnuSB_EventsProcessed, Me.mnuSB_EventsUnprocessed, Me.mnuSB_EventsPerSecond, Me.mnuSB_EventsPerSymbolSecond, Me.mnuSB_EventsQueued, Me.mnuSB_Stats, Me.mnuSB_AnalyzeTime, Me.mnuSB_AnalyzeCommandsQueued})
        '
        'ImageListAnimation: frames 0-11 turn while real-time data flows, frame 12 is the still image (blank placeholders)
        '
        Me.ImageListAnimation.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.ImageListAnimation.ImageSize = New System.Drawing.Size(16, 16)
        For nFrame As Integer = 0 To 12
            Me.ImageListAnimation.Images.Add(New System.Drawing.Bitmap(16, 16))
        Next nFrame
        '
        'sbStatus: panel 0 shows the animation; the others are typed by InitializePanel (Tag = enumStatusBarType)
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(20, 17)
        Me.ToolStripStatusLabel2.Tag = enumStatusBarType.OTSB_None
        Me.sbStatus.Name = "sbStatus"
        Me.sbStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.sbStatus.Items.Add(Me.ToolStripStatusLabel2)
        Me.sbStatus.Items.Add(NewPanel(enumStatusBarType.OTSB_ProcessMajor))
        Me.sbStatus.Items.Add(NewPanel(enumStatusBarType.OTSB_ProcessMajorPercent))
        Me.sbStatus.Items.Add(NewPanel(enumStatusBarType.OTSB_LocalTime))
        CType(Me.sbStatus.Items(1), System.Windows.Forms.ToolStripStatusLabel).Spring = True
        '
        'the four tool-pad picture boxes (enuToolpadSides Left, Right, Top, Bottom)
        '
        Me.picToolpadLeft.Name = "picToolpadLeft"
        Me.picToolpadLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.picToolpadLeft.Size = New System.Drawing.Size(0, 0)
        Me.picToolpadLeft.TabStop = False
        AddHandler Me.picToolpadLeft.MouseUp, AddressOf mpicToolpadGeneric_MouseUp
        Me.picToolpadRight.Name = "picToolpadRight"
        Me.picToolpadRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.picToolpadRight.Size = New System.Drawing.Size(0, 0)
        Me.picToolpadRight.TabStop = False
        AddHandler Me.picToolpadRight.MouseUp, AddressOf mpicToolpadGeneric_MouseUp
        Me.picToolpadTop.Name = "picToolpadTop"
        Me.picToolpadTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.picToolpadTop.Size = New System.Drawing.Size(0, 0)
        Me.picToolpadTop.TabStop = False
        AddHandler Me.picToolpadTop.MouseUp, AddressOf mpicToolpadGeneric_MouseUp
        Me.picToolpadBottom.Name = "picToolpadBottom"
        Me.picToolpadBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.picToolpadBottom.Size = New System.Drawing.Size(0, 0)
        Me.picToolpadBottom.TabStop = False
        AddHandler Me.picToolpadBottom.MouseUp, AddressOf mpicToolpadGeneric_MouseUp
        '
        'the seven timers
        '
        Me.tmrAnimation.Interval = 100
        AddHandler Me.tmrAnimation.Tick, AddressOf tmrAnimation_Timer
        Me.tmrSimulationMode.Interval = 1000
        AddHandler Me.tmrSimulationMode.Tick, AddressOf tmrSimulationMode_Timer
        Me.tmrTesting.Interval = 1000
        AddHandler Me.tmrTesting.Tick, AddressOf tmrTesting_Timer
        Me.tmrPeriodicTasks.Interval = 1000
        AddHandler Me.tmrPeriodicTasks.Tick, AddressOf tmrPeriodicTasks_Timer
        Me.tmrProcessSymbol.Interval = 50
        AddHandler Me.tmrProcessSymbol.Tick, AddressOf tmrProcessSymbol_Timer
        Me.tmrProcessCmds.Interval = 100
        AddHandler Me.tmrProcessCmds.Tick, AddressOf tmrProcessCmds_Timer
        Me.tmrGame.Interval = 1000
        AddHandler Me.tmrGame.Tick, AddressOf tmrGame_Timer
        '
        'handlers written without a Handles clause (mdiMain.ProcessStatus.vb) and the items no code joined
        '
        AddHandler Me.FormClosing, AddressOf mdiMain_FormClosing
        AddHandler Me.Move, AddressOf mdiMain_Move
        AddHandler Me.Resize, AddressOf mdiMain_Resize
        AddHandler Me.mnuFile.Click, AddressOf mnuFile_Click
        AddHandler Me.mnuFileNew.Click, AddressOf mnuFileNew_Click
        AddHandler Me.mnuFileOpen.Click, AddressOf mnuFileOpen_Click
        AddHandler Me.mnuFileCopy.Click, AddressOf mnuFileCopy_Click
        AddHandler Me.mnuFileDelete.Click, AddressOf mnuFileDelete_Click
        AddHandler Me.mnuFileImportProfile.Click, AddressOf mnuFileImport_Click
        For nIndex As Integer = 1 To 10
            AddHandler CType(Me.mnuFile.DropDownItems("mnuFileRecentProfile" & nIndex), System.Windows.Forms.ToolStripMenuItem).Click, AddressOf mnuFileRecentProfile_Click
        Next nIndex
        '
        'mdiMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.picToolpadLeft)
        Me.Controls.Add(Me.picToolpadRight)
        Me.Controls.Add(Me.picToolpadTop)
        Me.Controls.Add(Me.picToolpadBottom)
        Me.Controls.Add(Me.sbStatus)
        Me.Controls.Add(Me.MenuStripMain)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStripMain
        Me.Name = "mdiMain"
        Me.Text = AlbeTix.modConstants.PRODUCT
        Me.MenuStripMain.ResumeLayout(False)
        Me.MenuStripMain.PerformLayout()
        Me.mnuStatusbar.ResumeLayout(False)
        Me.sbStatus.ResumeLayout(False)
        Me.sbStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
