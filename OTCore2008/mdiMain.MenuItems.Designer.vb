<Microsoft.VisualBasic.ComClass("DD7FF11A-DAC0-4217-BB7E-3B7F6690304F", "375EA147-2FF0-4051-92A4-03644C53AA58")> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mdiMain
    Inherits System.Windows.Forms.Form
    Implements AlbeTix.IOTProcessStatus

    Friend WithEvents mnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpIndex As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpSearch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowArrangeAutomatically As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowCloseAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindows As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowCascade As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowTileVertical As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindowTileHorizontal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents mnuFilePrintCharts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileDivider1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileDivider3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileDivider0 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuStripMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilePrintReports As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileDivider2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileRecentProfile1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileImportSymbolList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileImportProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileImportDataFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileImportSymbolListBrowse As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditDataSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditPatterns As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditStrategy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditOmniLanguage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEditDataPeriods As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditExchangeInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditHolidayInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditTemplates As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditBrokerage As System.Windows.Forms.ToolStripMenuItem
End Class
