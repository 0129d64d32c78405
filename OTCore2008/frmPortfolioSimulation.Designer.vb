Partial Friend Class frmPortfolioSimulation
    Inherits AlbeTix.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdViewTrades As System.Windows.Forms.Button
    Friend WithEvents cmdViewStatistics As System.Windows.Forms.Button
    Friend WithEvents cmdRunAnalysis As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPortfolioSimulation))
        Me.cmdViewTrades = New System.Windows.Forms.Button
        Me.cmdViewStatistics = New System.Windows.Forms.Button
        Me.cmdRunAnalysis = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblStatistics = New System.Windows.Forms.Label
        Me.ContextMenuStats = New System.Windows.Forms.ContextMenu
        Me.lblParameterTitle = New System.Windows.Forms.Label
        Me.lblStatisticsTitle = New System.Windows.Forms.Label
        Me.cmdEditSettings = New System.Windows.Forms.Button
        Me.ContextMenuScale = New System.Windows.Forms.ContextMenu
        Me.mnuAutoScale = New System.Windows.Forms.MenuItem
        Me.mnuCustomScale = New System.Windows.Forms.MenuItem
        Me.ContextMenuChartMain = New System.Windows.Forms.ContextMenu
        Me.mnuChartPrint = New System.Windows.Forms.MenuItem
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog
        Me.ContextMenuSimStats = New System.Windows.Forms.ContextMenu
        Me.mnuCopySimStats = New System.Windows.Forms.MenuItem
        Me.ContextMenuSimParameters = New System.Windows.Forms.ContextMenu
        Me.mnuCopySimParameters = New System.Windows.Forms.MenuItem
        Me.ContextMenuGrid = New System.Windows.Forms.ContextMenu
        Me.mnuEditAdvancedSettings = New System.Windows.Forms.MenuItem
        Me.SplitLeft = New System.Windows.Forms.SplitContainer
        Me.lblParameters = New System.Windows.Forms.Label
        Me.SplitRight = New System.Windows.Forms.SplitContainer
        Me.tabsMain = New System.Windows.Forms.TabControl
        Me.tabSummary = New System.Windows.Forms.TabPage
        Me.tdbSummary = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.picSummary = New System.Windows.Forms.PictureBox
        Me.ContextMenuTemplates = New System.Windows.Forms.ContextMenu
        Me.SplitLeft.Panel1.SuspendLayout()
        Me.SplitLeft.Panel2.SuspendLayout()
        Me.SplitLeft.SuspendLayout()
        Me.SplitRight.Panel1.SuspendLayout()
        Me.SplitRight.Panel2.SuspendLayout()
        Me.SplitRight.SuspendLayout()
        Me.tabsMain.SuspendLayout()
        Me.tabSummary.SuspendLayout()
        CType(Me.tdbSummary, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSummary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdViewTrades
        '
        Me.cmdViewTrades.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdViewTrades.Location = New System.Drawing.Point(-20, 501)
        Me.cmdViewTrades.Name = "cmdViewTrades"
        Me.cmdViewTrades.Size = New System.Drawing.Size(96, 24)
        Me.cmdViewTrades.TabIndex = 0
        Me.cmdViewTrades.Text = "View &Trades"
        '
        'cmdViewStatistics
        '
        Me.cmdViewStatistics.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdViewStatistics.Location = New System.Drawing.Point(81, 501)
        Me.cmdViewStatistics.Name = "cmdViewStatistics"
        Me.cmdViewStatistics.Size = New System.Drawing.Size(96, 24)
        Me.cmdViewStatistics.TabIndex = 1
        Me.cmdViewStatistics.Text = "View &Statistics"
        '
        'cmdRunAnalysis
        '
        Me.cmdRunAnalysis.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRunAnalysis.Location = New System.Drawing.Point(81, 529)
        Me.cmdRunAnalysis.Name = "cmdRunAnalysis"
        Me.cmdRunAnalysis.Size = New System.Drawing.Size(96, 24)
        Me.cmdRunAnalysis.TabIndex = 2
        Me.cmdRunAnalysis.Text = "&Run Analysis"
        '
        'lblStatistics
        '
        Me.lblStatistics.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatistics.BackColor = System.Drawing.SystemColors.Window
        Me.lblStatistics.Location = New System.Drawing.Point(0, 25)
        Me.lblStatistics.Name = "lblStatistics"
        Me.lblStatistics.Size = New System.Drawing.Size(177, 472)
        Me.lblStatistics.TabIndex = 28
        Me.lblStatistics.Text = "Placeholder for Statistics (ctlListBoxOwnerDrawn)"
        Me.lblStatistics.Visible = False
        '
        'lblParameterTitle
        '
        Me.lblParameterTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblParameterTitle.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lblParameterTitle.Location = New System.Drawing.Point(2, 8)
        Me.lblParameterTitle.Name = "lblParameterTitle"
        Me.lblParameterTitle.Size = New System.Drawing.Size(208, 16)
        Me.lblParameterTitle.TabIndex = 29
        Me.lblParameterTitle.Text = "Simulation Parameters"
        '
        'lblStatisticsTitle
        '
        Me.lblStatisticsTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatisticsTitle.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lblStatisticsTitle.Location = New System.Drawing.Point(4, 9)
        Me.lblStatisticsTitle.Name = "lblStatisticsTitle"
        Me.lblStatisticsTitle.Size = New System.Drawing.Size(196, 16)
        Me.lblStatisticsTitle.TabIndex = 30
        Me.lblStatisticsTitle.Text = "Simulation Statistics"
        '
        'cmdEditSettings
        '
        Me.cmdEditSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditSettings.Location = New System.Drawing.Point(-20, 529)
        Me.cmdEditSettings.Name = "cmdEditSettings"
        Me.cmdEditSettings.Size = New System.Drawing.Size(96, 24)
        Me.cmdEditSettings.TabIndex = 31
        Me.cmdEditSettings.Text = "&Edit Settings"
        '
        'ContextMenuScale
        '
        Me.ContextMenuScale.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAutoScale, Me.mnuCustomScale})
        '
        'mnuAutoScale
        '
        Me.mnuAutoScale.Index = 0
        Me.mnuAutoScale.Text = "Automatic"
        '
        'mnuCustomScale
        '
        Me.mnuCustomScale.Index = 1
        Me.mnuCustomScale.Text = "Custom"
        '
        'ContextMenuChartMain
        '
        Me.ContextMenuChartMain.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuChartPrint})
        '
        'mnuChartPrint
        '
        Me.mnuChartPrint.Index = 0
        Me.mnuChartPrint.Text = "Print"
        '
        'ContextMenuSimStats
        '
        Me.ContextMenuSimStats.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuCopySimStats})
        '
        'mnuCopySimStats
        '
        Me.mnuCopySimStats.Index = 0
        Me.mnuCopySimStats.Text = "Copy"
        '
        'ContextMenuSimParameters
        '
        Me.ContextMenuSimParameters.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuCopySimParameters})
        '
        'mnuCopySimParameters
        '
        Me.mnuCopySimParameters.Index = 0
        Me.mnuCopySimParameters.Text = "Copy"
        '
        'ContextMenuGrid
        '
        Me.ContextMenuGrid.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuEditAdvancedSettings})
        '
        'mnuEditAdvancedSettings
        '
        Me.mnuEditAdvancedSettings.Index = 0
        Me.mnuEditAdvancedSettings.Text = "Edit Advanced Settings"
        '
        'SplitLeft
        '
        Me.SplitLeft.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitLeft.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitLeft.Location = New System.Drawing.Point(2, 0)
        Me.SplitLeft.Name = "SplitLeft"
        '
        'SplitLeft.Panel1
        '
        Me.SplitLeft.Panel1.Controls.Add(Me.lblParameters)
        Me.SplitLeft.Panel1.Controls.Add(Me.lblParameterTitle)
        '
        'SplitLeft.Panel2
        '
        Me.SplitLeft.Panel2.Controls.Add(Me.SplitRight)
        Me.SplitLeft.Size = New System.Drawing.Size(993, 552)
        Me.SplitLeft.SplitterDistance = 206
        Me.SplitLeft.SplitterWidth = 2
        Me.SplitLeft.TabIndex = 32
        '
        'lblParameters
        '
        Me.lblParameters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblParameters.BackColor = System.Drawing.SystemColors.Window
        Me.lblParameters.Location = New System.Drawing.Point(0, 25)
        Me.lblParameters.Name = "lblParameters"
        Me.lblParameters.Size = New System.Drawing.Size(206, 526)
        Me.lblParameters.TabIndex = 28
        Me.lblParameters.Text = "Placeholder for Parameters (ctlListBoxOwnerDrawn)"
        Me.lblParameters.Visible = False
        '
        'SplitRight
        '
        Me.SplitRight.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitRight.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitRight.Location = New System.Drawing.Point(2, 0)
        Me.SplitRight.Name = "SplitRight"
        '
        'SplitRight.Panel1
        '
        Me.SplitRight.Panel1.Controls.Add(Me.tabsMain)
        '
        'SplitRight.Panel2
        '
        Me.SplitRight.Panel2.Controls.Add(Me.lblStatistics)
        Me.SplitRight.Panel2.Controls.Add(Me.cmdEditSettings)
        Me.SplitRight.Panel2.Controls.Add(Me.cmdRunAnalysis)
        Me.SplitRight.Panel2.Controls.Add(Me.lblStatisticsTitle)
        Me.SplitRight.Panel2.Controls.Add(Me.cmdViewStatistics)
        Me.SplitRight.Panel2.Controls.Add(Me.cmdViewTrades)
        Me.SplitRight.Size = New System.Drawing.Size(783, 552)
        Me.SplitRight.SplitterDistance = 600
        Me.SplitRight.SplitterWidth = 2
        Me.SplitRight.TabIndex = 1
        '
        'tabsMain
        '
        Me.tabsMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabsMain.Controls.Add(Me.tabSummary)
        Me.tabsMain.Location = New System.Drawing.Point(0, 4)
        Me.tabsMain.Name = "tabsMain"
        Me.tabsMain.SelectedIndex = 0
        Me.tabsMain.Size = New System.Drawing.Size(599, 548)
        Me.tabsMain.TabIndex = 3
        '
        'tabSummary
        '
        Me.tabSummary.Controls.Add(Me.tdbSummary)
        Me.tabSummary.Controls.Add(Me.picSummary)
        Me.tabSummary.Location = New System.Drawing.Point(4, 22)
        Me.tabSummary.Name = "tabSummary"
        Me.tabSummary.Size = New System.Drawing.Size(591, 522)
        Me.tabSummary.TabIndex = 0
        Me.tabSummary.Text = "Summary"
        '
        'tdbSummary
        '
        Me.tdbSummary.AllowArrows = False
        Me.tdbSummary.AllowColMove = False
        Me.tdbSummary.AllowColSelect = False
        Me.tdbSummary.AllowFilter = False
        Me.tdbSummary.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        Me.tdbSummary.AllowSort = False
        Me.tdbSummary.AllowUpdate = False
        Me.tdbSummary.AllowUpdateOnBlur = False
        Me.tdbSummary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbSummary.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbSummary.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbSummary.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbSummary.Images.Add(CType(resources.GetObject("tdbSummary.Images"), System.Drawing.Image))
        Me.tdbSummary.Location = New System.Drawing.Point(0, 0)
        Me.tdbSummary.Name = "tdbSummary"
        Me.tdbSummary.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbSummary.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbSummary.PreviewInfo.ZoomFactor = 75
        Me.tdbSummary.PrintInfo.PageSettings = CType(resources.GetObject("tdbSummary.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbSummary.Size = New System.Drawing.Size(591, 138)
        Me.tdbSummary.TabIndex = 0
        Me.tdbSummary.Text = "C1TrueDBGrid1"
        Me.tdbSummary.PropBag = resources.GetString("tdbSummary.PropBag")
        '
        'picSummary
        '
        Me.picSummary.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picSummary.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picSummary.Location = New System.Drawing.Point(0, 144)
        Me.picSummary.Name = "picSummary"
        Me.picSummary.Size = New System.Drawing.Size(591, 378)
        Me.picSummary.TabIndex = 7
        Me.picSummary.TabStop = False
        '
        'frmPortfolioSimulation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(994, 556)
        Me.ControlBox = False
        Me.Controls.Add(Me.SplitLeft)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPortfolioSimulation"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "frmPortfolioSimulation"
        Me.SplitLeft.Panel1.ResumeLayout(False)
        Me.SplitLeft.Panel2.ResumeLayout(False)
        Me.SplitLeft.ResumeLayout(False)
        Me.SplitRight.Panel1.ResumeLayout(False)
        Me.SplitRight.Panel2.ResumeLayout(False)
        Me.SplitRight.ResumeLayout(False)
        Me.tabsMain.ResumeLayout(False)
        Me.tabSummary.ResumeLayout(False)
        CType(Me.tdbSummary, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSummary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ctlParameters As OTUtility2008.ctlListBoxOwnerDrawn = New OTUtility2008.ctlListBoxOwnerDrawn
    Friend WithEvents ctlStatistics As OTUtility2008.ctlListBoxOwnerDrawn = New OTUtility2008.ctlListBoxOwnerDrawn
    Friend WithEvents lblStatistics As System.Windows.Forms.Label
    Friend WithEvents lblParameterTitle As System.Windows.Forms.Label
    Friend WithEvents lblStatisticsTitle As System.Windows.Forms.Label
    Friend WithEvents ContextMenuStats As System.Windows.Forms.ContextMenu
    Friend WithEvents cmdEditSettings As System.Windows.Forms.Button
    Friend WithEvents ContextMenuScale As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCustomScale As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAutoScale As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuChartMain As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuChartPrint As System.Windows.Forms.MenuItem
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents ContextMenuSimStats As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCopySimStats As System.Windows.Forms.MenuItem
    Friend WithEvents ContextMenuSimParameters As System.Windows.Forms.ContextMenu
    Friend WithEvents ContextMenuGrid As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuEditAdvancedSettings As System.Windows.Forms.MenuItem
    Friend WithEvents SplitLeft As System.Windows.Forms.SplitContainer
    Friend WithEvents lblParameters As System.Windows.Forms.Label
    Friend WithEvents SplitRight As System.Windows.Forms.SplitContainer
    Friend WithEvents tabsMain As System.Windows.Forms.TabControl
    Friend WithEvents tabSummary As System.Windows.Forms.TabPage
    Friend WithEvents picSummary As System.Windows.Forms.PictureBox
    Friend WithEvents tdbSummary As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents ContextMenuTemplates As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCopySimParameters As System.Windows.Forms.MenuItem
End Class
