Partial Friend Class frmStrategyMain
    Inherits AlbeTix.frmBase

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStrategyMain))
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.fraBlocks = New System.Windows.Forms.GroupBox
        Me.lblctlBlockNSP33 = New System.Windows.Forms.Label
        Me.lblctlBlockNSP31 = New System.Windows.Forms.Label
        Me.lblctlBlockTradePlans = New System.Windows.Forms.Label
        Me.lblctlBlockARM2R3 = New System.Windows.Forms.Label
        Me.lblctlBlockFilters = New System.Windows.Forms.Label
        Me.lblctlBlockARM2R2 = New System.Windows.Forms.Label
        Me.lblctlBlockScoring = New System.Windows.Forms.Label
        Me.lblctlBlockVoting = New System.Windows.Forms.Label
        Me.lblctlBlockOrders = New System.Windows.Forms.Label
        Me.lblctlBlockConfirmation = New System.Windows.Forms.Label
        Me.lblctlBlockGASignals = New System.Windows.Forms.Label
        Me.lblctlBlockPerformance = New System.Windows.Forms.Label
        Me.lblctlBlockSystemTesting = New System.Windows.Forms.Label
        Me.cmdZoomIn = New System.Windows.Forms.Button
        Me.cmdZoomOut = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlFlowChart = New System.Windows.Forms.Panel
        Me.cmdReports = New System.Windows.Forms.Button
        Me.fraTimeFrames = New System.Windows.Forms.GroupBox
        Me.tdbTimeframes = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.optTimeFrameCustom = New System.Windows.Forms.RadioButton
        Me.optTimeframeAll = New System.Windows.Forms.RadioButton
        Me.cmdSaveAs = New System.Windows.Forms.Button
        Me.lblAdvisorVoting = New System.Windows.Forms.Label
        Me.cmdProbeNext = New System.Windows.Forms.Button
        Me.cmdProbeBack = New System.Windows.Forms.Button
        Me.ContextMenuSDK = New System.Windows.Forms.ContextMenu
        Me.fraBlocks.SuspendLayout()
        Me.fraTimeFrames.SuspendLayout()
        CType(Me.tdbTimeframes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(532, 584)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 8
        Me.cmdOK.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(460, 584)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "&Cancel"
        '
        'fraBlocks
        '
        Me.fraBlocks.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockNSP33)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockNSP31)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockTradePlans)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockARM2R3)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockFilters)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockARM2R2)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockScoring)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockVoting)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockOrders)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockConfirmation)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockGASignals)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockPerformance)
        Me.fraBlocks.Controls.Add(Me.lblctlBlockSystemTesting)
        Me.fraBlocks.Location = New System.Drawing.Point(476, 4)
        Me.fraBlocks.Name = "fraBlocks"
        Me.fraBlocks.Size = New System.Drawing.Size(120, 389)
        Me.fraBlocks.TabIndex = 1
        Me.fraBlocks.TabStop = False
        '
        'lblctlBlockNSP33
        '
        Me.lblctlBlockNSP33.Location = New System.Drawing.Point(8, 348)
        Me.lblctlBlockNSP33.Name = "lblctlBlockNSP33"
        Me.lblctlBlockNSP33.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockNSP33.TabIndex = 22
        Me.lblctlBlockNSP33.Text = "ctlBlockNSP33"
        Me.lblctlBlockNSP33.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockNSP33.Visible = False
        '
        'lblctlBlockNSP31
        '
        Me.lblctlBlockNSP31.Location = New System.Drawing.Point(8, 320)
        Me.lblctlBlockNSP31.Name = "lblctlBlockNSP31"
        Me.lblctlBlockNSP31.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockNSP31.TabIndex = 21
        Me.lblctlBlockNSP31.Text = "ctlBlockNSP31"
        Me.lblctlBlockNSP31.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockNSP31.Visible = False
        '
        'lblctlBlockTradePlans
        '
        Me.lblctlBlockTradePlans.Location = New System.Drawing.Point(8, 180)
        Me.lblctlBlockTradePlans.Name = "lblctlBlockTradePlans"
        Me.lblctlBlockTradePlans.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockTradePlans.TabIndex = 20
        Me.lblctlBlockTradePlans.Text = "ctlBlockTradePlans"
        Me.lblctlBlockTradePlans.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockTradePlans.Visible = False
        '
        'lblctlBlockARM2R3
        '
        Me.lblctlBlockARM2R3.Location = New System.Drawing.Point(8, 236)
        Me.lblctlBlockARM2R3.Name = "lblctlBlockARM2R3"
        Me.lblctlBlockARM2R3.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockARM2R3.TabIndex = 19
        Me.lblctlBlockARM2R3.Text = "ctlBlockARM2R3"
        Me.lblctlBlockARM2R3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockARM2R3.Visible = False
        '
        'lblctlBlockFilters
        '
        Me.lblctlBlockFilters.Location = New System.Drawing.Point(8, 152)
        Me.lblctlBlockFilters.Name = "lblctlBlockFilters"
        Me.lblctlBlockFilters.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockFilters.TabIndex = 18
        Me.lblctlBlockFilters.Text = "ctlBlockFilters"
        Me.lblctlBlockFilters.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockFilters.Visible = False
        '
        'lblctlBlockARM2R2
        '
        Me.lblctlBlockARM2R2.Location = New System.Drawing.Point(8, 208)
        Me.lblctlBlockARM2R2.Name = "lblctlBlockARM2R2"
        Me.lblctlBlockARM2R2.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockARM2R2.TabIndex = 17
        Me.lblctlBlockARM2R2.Text = "ctlBlockARM2R2"
        Me.lblctlBlockARM2R2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockARM2R2.Visible = False
        '
        'lblctlBlockScoring
        '
        Me.lblctlBlockScoring.Location = New System.Drawing.Point(8, 264)
        Me.lblctlBlockScoring.Name = "lblctlBlockScoring"
        Me.lblctlBlockScoring.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockScoring.TabIndex = 16
        Me.lblctlBlockScoring.Text = "ctlBlockScoring"
        Me.lblctlBlockScoring.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockScoring.Visible = False
        '
        'lblctlBlockVoting
        '
        Me.lblctlBlockVoting.Location = New System.Drawing.Point(8, 68)
        Me.lblctlBlockVoting.Name = "lblctlBlockVoting"
        Me.lblctlBlockVoting.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockVoting.TabIndex = 15
        Me.lblctlBlockVoting.Text = "ctlBlockVoting"
        Me.lblctlBlockVoting.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockVoting.Visible = False
        '
        'lblctlBlockOrders
        '
        Me.lblctlBlockOrders.Location = New System.Drawing.Point(8, 96)
        Me.lblctlBlockOrders.Name = "lblctlBlockOrders"
        Me.lblctlBlockOrders.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockOrders.TabIndex = 14
        Me.lblctlBlockOrders.Text = "ctlBlockOrders"
        Me.lblctlBlockOrders.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockOrders.Visible = False
        '
        'lblctlBlockConfirmation
        '
        Me.lblctlBlockConfirmation.Location = New System.Drawing.Point(8, 124)
        Me.lblctlBlockConfirmation.Name = "lblctlBlockConfirmation"
        Me.lblctlBlockConfirmation.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockConfirmation.TabIndex = 13
        Me.lblctlBlockConfirmation.Text = "ctlBlockConfirmation"
        Me.lblctlBlockConfirmation.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockConfirmation.Visible = False
        '
        'lblctlBlockGASignals
        '
        Me.lblctlBlockGASignals.Location = New System.Drawing.Point(8, 292)
        Me.lblctlBlockGASignals.Name = "lblctlBlockGASignals"
        Me.lblctlBlockGASignals.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockGASignals.TabIndex = 12
        Me.lblctlBlockGASignals.Text = "ctlBlockGASignals"
        Me.lblctlBlockGASignals.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockGASignals.Visible = False
        '
        'lblctlBlockPerformance
        '
        Me.lblctlBlockPerformance.Location = New System.Drawing.Point(8, 40)
        Me.lblctlBlockPerformance.Name = "lblctlBlockPerformance"
        Me.lblctlBlockPerformance.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockPerformance.TabIndex = 11
        Me.lblctlBlockPerformance.Text = "ctlBlockPerformance"
        Me.lblctlBlockPerformance.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockPerformance.Visible = False
        '
        'lblctlBlockSystemTesting
        '
        Me.lblctlBlockSystemTesting.Location = New System.Drawing.Point(8, 12)
        Me.lblctlBlockSystemTesting.Name = "lblctlBlockSystemTesting"
        Me.lblctlBlockSystemTesting.Size = New System.Drawing.Size(104, 24)
        Me.lblctlBlockSystemTesting.TabIndex = 10
        Me.lblctlBlockSystemTesting.Text = "ctlBlockSystemTesting"
        Me.lblctlBlockSystemTesting.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockSystemTesting.Visible = False
        '
        'cmdZoomIn
        '
        Me.cmdZoomIn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdZoomIn.Enabled = False
        Me.cmdZoomIn.Location = New System.Drawing.Point(4, 584)
        Me.cmdZoomIn.Name = "cmdZoomIn"
        Me.cmdZoomIn.Size = New System.Drawing.Size(80, 24)
        Me.cmdZoomIn.TabIndex = 3
        Me.cmdZoomIn.Text = "Zoom &In"
        '
        'cmdZoomOut
        '
        Me.cmdZoomOut.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdZoomOut.Location = New System.Drawing.Point(92, 584)
        Me.cmdZoomOut.Name = "cmdZoomOut"
        Me.cmdZoomOut.Size = New System.Drawing.Size(72, 24)
        Me.cmdZoomOut.TabIndex = 4
        Me.cmdZoomOut.Text = "Zoom &Out"
        '
        'pnlFlowChart
        '
        Me.pnlFlowChart.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlFlowChart.AutoScroll = True
        Me.pnlFlowChart.AutoScrollMargin = New System.Drawing.Size(40, 40)
        Me.pnlFlowChart.BackColor = System.Drawing.Color.White
        Me.pnlFlowChart.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlFlowChart.Location = New System.Drawing.Point(4, 56)
        Me.pnlFlowChart.Name = "pnlFlowChart"
        Me.pnlFlowChart.Size = New System.Drawing.Size(468, 519)
        Me.pnlFlowChart.TabIndex = 0
        '
        'cmdReports
        '
        Me.cmdReports.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdReports.Location = New System.Drawing.Point(316, 584)
        Me.cmdReports.Name = "cmdReports"
        Me.cmdReports.Size = New System.Drawing.Size(64, 24)
        Me.cmdReports.TabIndex = 5
        Me.cmdReports.Text = "&Reports"
        '
        'fraTimeFrames
        '
        Me.fraTimeFrames.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraTimeFrames.Controls.Add(Me.tdbTimeframes)
        Me.fraTimeFrames.Controls.Add(Me.optTimeFrameCustom)
        Me.fraTimeFrames.Controls.Add(Me.optTimeframeAll)
        Me.fraTimeFrames.Location = New System.Drawing.Point(476, 399)
        Me.fraTimeFrames.Name = "fraTimeFrames"
        Me.fraTimeFrames.Size = New System.Drawing.Size(120, 173)
        Me.fraTimeFrames.TabIndex = 2
        Me.fraTimeFrames.TabStop = False
        Me.fraTimeFrames.Text = "Timeframes"
        '
        'tdbTimeframes
        '
        Me.tdbTimeframes.AllowColMove = False
        Me.tdbTimeframes.AllowColSelect = False
        Me.tdbTimeframes.AllowRowSelect = False
        Me.tdbTimeframes.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        Me.tdbTimeframes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbTimeframes.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbTimeframes.ExtendRightColumn = True
        Me.tdbTimeframes.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbTimeframes.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbTimeframes.Images.Add(CType(resources.GetObject("tdbTimeframes.Images"), System.Drawing.Image))
        Me.tdbTimeframes.Location = New System.Drawing.Point(6, 36)
        Me.tdbTimeframes.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.Simple
        Me.tdbTimeframes.Name = "tdbTimeframes"
        Me.tdbTimeframes.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbTimeframes.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbTimeframes.PreviewInfo.ZoomFactor = 75
        Me.tdbTimeframes.PrintInfo.PageSettings = CType(resources.GetObject("tdbTimeframes.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbTimeframes.RecordSelectors = False
        Me.tdbTimeframes.Size = New System.Drawing.Size(110, 133)
        Me.tdbTimeframes.TabIndex = 2
        Me.tdbTimeframes.Text = "C1TrueDBGrid1"
        Me.tdbTimeframes.PropBag = resources.GetString("tdbTimeframes.PropBag")
        '
        'optTimeFrameCustom
        '
        Me.optTimeFrameCustom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.optTimeFrameCustom.Location = New System.Drawing.Point(44, 16)
        Me.optTimeFrameCustom.Name = "optTimeFrameCustom"
        Me.optTimeFrameCustom.Size = New System.Drawing.Size(72, 16)
        Me.optTimeFrameCustom.TabIndex = 1
        Me.optTimeFrameCustom.Text = "C&ustom"
        '
        'optTimeframeAll
        '
        Me.optTimeframeAll.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.optTimeframeAll.Location = New System.Drawing.Point(8, 16)
        Me.optTimeframeAll.Name = "optTimeframeAll"
        Me.optTimeframeAll.Size = New System.Drawing.Size(44, 16)
        Me.optTimeframeAll.TabIndex = 0
        Me.optTimeframeAll.Text = "&All"
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveAs.Location = New System.Drawing.Point(388, 584)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.Size = New System.Drawing.Size(64, 24)
        Me.cmdSaveAs.TabIndex = 6
        Me.cmdSaveAs.Text = "&Save As"
        '
        'lblAdvisorVoting
        '
        Me.lblAdvisorVoting.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblAdvisorVoting.Location = New System.Drawing.Point(12, 12)
        Me.lblAdvisorVoting.Name = "lblAdvisorVoting"
        Me.lblAdvisorVoting.Size = New System.Drawing.Size(424, 32)
        Me.lblAdvisorVoting.TabIndex = 9
        Me.lblAdvisorVoting.Text = "Advisor voting for"
        Me.lblAdvisorVoting.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmdProbeNext
        '
        Me.cmdProbeNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdProbeNext.Location = New System.Drawing.Point(244, 584)
        Me.cmdProbeNext.Name = "cmdProbeNext"
        Me.cmdProbeNext.Size = New System.Drawing.Size(64, 24)
        Me.cmdProbeNext.TabIndex = 10
        Me.cmdProbeNext.Text = "&Next"
        '
        'cmdProbeBack
        '
        Me.cmdProbeBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdProbeBack.Location = New System.Drawing.Point(172, 584)
        Me.cmdProbeBack.Name = "cmdProbeBack"
        Me.cmdProbeBack.Size = New System.Drawing.Size(64, 24)
        Me.cmdProbeBack.TabIndex = 11
        Me.cmdProbeBack.Text = "&Back"
        '
        'frmStrategyMain
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(600, 613)
        Me.Controls.Add(Me.cmdProbeBack)
        Me.Controls.Add(Me.cmdProbeNext)
        Me.Controls.Add(Me.lblAdvisorVoting)
        Me.Controls.Add(Me.cmdSaveAs)
        Me.Controls.Add(Me.fraTimeFrames)
        Me.Controls.Add(Me.cmdReports)
        Me.Controls.Add(Me.cmdZoomOut)
        Me.Controls.Add(Me.cmdZoomIn)
        Me.Controls.Add(Me.fraBlocks)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.pnlFlowChart)
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.MinimumSize = New System.Drawing.Size(470, 400)
        Me.Name = "frmStrategyMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmStrategyMain"
        Me.fraBlocks.ResumeLayout(False)
        Me.fraTimeFrames.ResumeLayout(False)
        CType(Me.tdbTimeframes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region


#Region " Private Control Variables "


#End Region

End Class
