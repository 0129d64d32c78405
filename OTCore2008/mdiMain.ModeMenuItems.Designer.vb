Partial Class mdiMain
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	Friend WithEvents mnuModeLab As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuModeAuto As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuModeSimulation As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuModeRemote As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuHelpWhatsNew As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuHelpManuals As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuHelpManualsARM2 As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuHelpManual As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuHelpOmniScan As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuHelpTutorials As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuDebug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStrategyFinder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDebugStrategyModified As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDebugForceGC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile6 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile7 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile8 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile9 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileRecentProfile10 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDebugPatternManagerTool As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatusbar As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuSB_InsertPanel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_RemovePanel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_Separator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSB_ProcessMajor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_ProcessMajorPercent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_LocalTime As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSB_TimeSinceLastUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_SymbolsDone As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_Events As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_EventsProcessed As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_EventsUnprocessed As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_EventsPerSecond As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_EventsPerSymbolSecond As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_Stats As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_AnalyzeTime As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_AnalyzeCommandsQueued As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSB_EventsQueued As System.Windows.Forms.ToolStripMenuItem
#End Region 
End Class
