Partial Friend Class frmStrategyFinder
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdRun As System.Windows.Forms.Button
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents cmdClear As System.Windows.Forms.Button
    Friend WithEvents cmdAddParam As System.Windows.Forms.Button
    Friend WithEvents txtOutputFile As System.Windows.Forms.TextBox
    Friend WithEvents lblOuputFile As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkAppendToFile As System.Windows.Forms.CheckBox
    Friend WithEvents cmbStrategy As System.Windows.Forms.ComboBox
    Public WithEvents fraGASettings As System.Windows.Forms.GroupBox
    Public WithEvents txtMutation As System.Windows.Forms.TextBox
    Public WithEvents txtPopSize As System.Windows.Forms.TextBox
    Public WithEvents lblMutation As System.Windows.Forms.Label
    Public WithEvents lblPopSize As System.Windows.Forms.Label
    Public WithEvents lblNumSurvivors As System.Windows.Forms.Label
    Friend WithEvents fraSearch As System.Windows.Forms.GroupBox
    Friend WithEvents optExhaustive As System.Windows.Forms.RadioButton
    Friend WithEvents optGA As System.Windows.Forms.RadioButton
    Friend WithEvents lstExperiment As System.Windows.Forms.ListBox
    Public WithEvents txtNumSurvivors As System.Windows.Forms.TextBox
    Friend WithEvents tdbStatistics As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents tabStartegyFinder As System.Windows.Forms.TabControl
    Friend WithEvents tabExperiment As System.Windows.Forms.TabPage
    Friend WithEvents tabOutput As System.Windows.Forms.TabPage
    Friend WithEvents cmbTimeFrame As System.Windows.Forms.ComboBox
    Friend WithEvents optAllStrategies As System.Windows.Forms.RadioButton
    Friend WithEvents optCurrentStrategy As System.Windows.Forms.RadioButton
    Friend WithEvents cmdStop As System.Windows.Forms.Button
    Friend WithEvents lblFitness As System.Windows.Forms.Label
    Friend WithEvents cmbFitness As System.Windows.Forms.ComboBox
    Public WithEvents txtMaxDrawDown As System.Windows.Forms.TextBox
    Public WithEvents lblMaxDD As System.Windows.Forms.Label
    Public WithEvents txtMinTrades As System.Windows.Forms.TextBox
    Public WithEvents lblMinNT As System.Windows.Forms.Label
    Friend WithEvents cmdCreateStrategy As System.Windows.Forms.Button
    Public WithEvents txtReinitialize As System.Windows.Forms.TextBox
    Public WithEvents lblReinitialize As System.Windows.Forms.Label
    Public WithEvents lblIter As System.Windows.Forms.Label
    Friend WithEvents sbMainStatus As System.Windows.Forms.StatusBar
    Friend WithEvents StatusBarPanel1 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents cmdDeleteParam As System.Windows.Forms.Button
    Friend WithEvents StatusBarPanel3 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel2 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents tabSettings As System.Windows.Forms.TabPage
    Friend WithEvents ldlDeviation As System.Windows.Forms.Label
    Friend WithEvents cmbDeviation As System.Windows.Forms.ComboBox
    Friend WithEvents fraOtherSettings As System.Windows.Forms.GroupBox
    Public WithEvents txtMaxDeviation As System.Windows.Forms.TextBox
    Public WithEvents lblMaxDeviation As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStrategyFinder))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdRun = New System.Windows.Forms.Button()
        Me.lstExperiment = New System.Windows.Forms.ListBox()
        Me.cmbStrategy = New System.Windows.Forms.ComboBox()
        Me.chkAppendToFile = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtOutputFile = New System.Windows.Forms.TextBox()
        Me.lblOuputFile = New System.Windows.Forms.Label()
        Me.cmdClear = New System.Windows.Forms.Button()
        Me.cmdAddParam = New System.Windows.Forms.Button()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.tdbStatistics = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.fraGASettings = New System.Windows.Forms.GroupBox()
        Me.txtMaxDeviation = New System.Windows.Forms.TextBox()
        Me.lblMaxDeviation = New System.Windows.Forms.Label()
        Me.lblIter = New System.Windows.Forms.Label()
        Me.txtReinitialize = New System.Windows.Forms.TextBox()
        Me.lblReinitialize = New System.Windows.Forms.Label()
        Me.txtMaxDrawDown = New System.Windows.Forms.TextBox()
        Me.lblMaxDD = New System.Windows.Forms.Label()
        Me.txtMinTrades = New System.Windows.Forms.TextBox()
        Me.lblMinNT = New System.Windows.Forms.Label()
        Me.txtMutation = New System.Windows.Forms.TextBox()
        Me.txtPopSize = New System.Windows.Forms.TextBox()
        Me.lblMutation = New System.Windows.Forms.Label()
        Me.lblPopSize = New System.Windows.Forms.Label()
        Me.txtNumSurvivors = New System.Windows.Forms.TextBox()
        Me.lblNumSurvivors = New System.Windows.Forms.Label()
        Me.lblFitness = New System.Windows.Forms.Label()
        Me.cmbFitness = New System.Windows.Forms.ComboBox()
        Me.fraSearch = New System.Windows.Forms.GroupBox()
        Me.optGA = New System.Windows.Forms.RadioButton()
        Me.optExhaustive = New System.Windows.Forms.RadioButton()
        Me.tabStartegyFinder = New System.Windows.Forms.TabControl()
        Me.tabExperiment = New System.Windows.Forms.TabPage()
        Me.cmdDeleteParam = New System.Windows.Forms.Button()
        Me.tabSettings = New System.Windows.Forms.TabPage()
        Me.fraOtherSettings = New System.Windows.Forms.GroupBox()
        Me.cmbDeviation = New System.Windows.Forms.ComboBox()
        Me.ldlDeviation = New System.Windows.Forms.Label()
        Me.tabOutput = New System.Windows.Forms.TabPage()
        Me.cmdCreateStrategy = New System.Windows.Forms.Button()
        Me.cmbTimeFrame = New System.Windows.Forms.ComboBox()
        Me.optAllStrategies = New System.Windows.Forms.RadioButton()
        Me.optCurrentStrategy = New System.Windows.Forms.RadioButton()
        Me.cmdStop = New System.Windows.Forms.Button()
        Me.sbMainStatus = New System.Windows.Forms.StatusBar()
        Me.StatusBarPanel1 = New System.Windows.Forms.StatusBarPanel()
        Me.StatusBarPanel2 = New System.Windows.Forms.StatusBarPanel()
        Me.StatusBarPanel3 = New System.Windows.Forms.StatusBarPanel()
        CType(Me.tdbStatistics, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraGASettings.SuspendLayout()
        Me.fraSearch.SuspendLayout()
        Me.tabStartegyFinder.SuspendLayout()
        Me.tabExperiment.SuspendLayout()
        Me.tabSettings.SuspendLayout()
        Me.fraOtherSettings.SuspendLayout()
        Me.tabOutput.SuspendLayout()
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(8, 456)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 24)
        Me.cmdClose.TabIndex = 8
        Me.cmdClose.Text = "&Close"
        '
        'cmdRun
        '
        Me.cmdRun.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRun.Location = New System.Drawing.Point(641, 456)
        Me.cmdRun.Name = "cmdRun"
        Me.cmdRun.Size = New System.Drawing.Size(64, 24)
        Me.cmdRun.TabIndex = 7
        Me.cmdRun.Text = "&Run"
        '
        'lstExperiment
        '
        Me.lstExperiment.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstExperiment.Location = New System.Drawing.Point(369, 34)
        Me.lstExperiment.Name = "lstExperiment"
        Me.lstExperiment.ScrollAlwaysVisible = True
        Me.lstExperiment.Size = New System.Drawing.Size(324, 381)
        Me.lstExperiment.TabIndex = 29
        '
        'cmbStrategy
        '
        Me.cmbStrategy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStrategy.Location = New System.Drawing.Point(100, 6)
        Me.cmbStrategy.Name = "cmbStrategy"
        Me.cmbStrategy.Size = New System.Drawing.Size(192, 21)
        Me.cmbStrategy.TabIndex = 24
        '
        'chkAppendToFile
        '
        Me.chkAppendToFile.Checked = True
        Me.chkAppendToFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAppendToFile.Location = New System.Drawing.Point(607, 7)
        Me.chkAppendToFile.Name = "chkAppendToFile"
        Me.chkAppendToFile.Size = New System.Drawing.Size(96, 20)
        Me.chkAppendToFile.TabIndex = 21
        Me.chkAppendToFile.Text = "Append to File"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 16)
        Me.Label1.TabIndex = 19
        Me.Label1.Text = "Strategy:"
        '
        'txtOutputFile
        '
        Me.txtOutputFile.Location = New System.Drawing.Point(428, 6)
        Me.txtOutputFile.Name = "txtOutputFile"
        Me.txtOutputFile.Size = New System.Drawing.Size(173, 20)
        Me.txtOutputFile.TabIndex = 18
        Me.txtOutputFile.Text = "SF_test.csv"
        '
        'lblOuputFile
        '
        Me.lblOuputFile.Location = New System.Drawing.Point(365, 8)
        Me.lblOuputFile.Name = "lblOuputFile"
        Me.lblOuputFile.Size = New System.Drawing.Size(68, 16)
        Me.lblOuputFile.TabIndex = 17
        Me.lblOuputFile.Text = "Output file:"
        '
        'cmdClear
        '
        Me.cmdClear.Location = New System.Drawing.Point(299, 147)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(64, 24)
        Me.cmdClear.TabIndex = 16
        Me.cmdClear.Text = "Clear"
        '
        'cmdAddParam
        '
        Me.cmdAddParam.Location = New System.Drawing.Point(299, 87)
        Me.cmdAddParam.Name = "cmdAddParam"
        Me.cmdAddParam.Size = New System.Drawing.Size(64, 24)
        Me.cmdAddParam.TabIndex = 15
        Me.cmdAddParam.Text = "Add"
        '
        'TreeView1
        '
        Me.TreeView1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TreeView1.Location = New System.Drawing.Point(4, 33)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(289, 382)
        Me.TreeView1.TabIndex = 13
        '
        'tdbStatistics
        '
        Me.tdbStatistics.AllowArrows = False
        Me.tdbStatistics.AllowColSelect = False
        Me.tdbStatistics.AllowRowSelect = False
        Me.tdbStatistics.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbStatistics.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbStatistics.ExtendRightColumn = True
        Me.tdbStatistics.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbStatistics.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbStatistics.Images.Add(CType(resources.GetObject("tdbStatistics.Images"), System.Drawing.Image))
        Me.tdbStatistics.Location = New System.Drawing.Point(0, 4)
        Me.tdbStatistics.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
        Me.tdbStatistics.Name = "tdbStatistics"
        Me.tdbStatistics.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbStatistics.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbStatistics.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbStatistics.RecordSelectors = False
        Me.tdbStatistics.Size = New System.Drawing.Size(692, 388)
        Me.tdbStatistics.TabIndex = 1
        Me.tdbStatistics.PropBag = resources.GetString("tdbStatistics.PropBag")
        '
        'fraGASettings
        '
        Me.fraGASettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraGASettings.BackColor = System.Drawing.SystemColors.Control
        Me.fraGASettings.Controls.Add(Me.txtMaxDeviation)
        Me.fraGASettings.Controls.Add(Me.lblMaxDeviation)
        Me.fraGASettings.Controls.Add(Me.lblIter)
        Me.fraGASettings.Controls.Add(Me.txtReinitialize)
        Me.fraGASettings.Controls.Add(Me.lblReinitialize)
        Me.fraGASettings.Controls.Add(Me.txtMaxDrawDown)
        Me.fraGASettings.Controls.Add(Me.lblMaxDD)
        Me.fraGASettings.Controls.Add(Me.txtMinTrades)
        Me.fraGASettings.Controls.Add(Me.lblMinNT)
        Me.fraGASettings.Controls.Add(Me.txtMutation)
        Me.fraGASettings.Controls.Add(Me.txtPopSize)
        Me.fraGASettings.Controls.Add(Me.lblMutation)
        Me.fraGASettings.Controls.Add(Me.lblPopSize)
        Me.fraGASettings.Controls.Add(Me.txtNumSurvivors)
        Me.fraGASettings.Controls.Add(Me.lblNumSurvivors)
        Me.fraGASettings.Controls.Add(Me.lblFitness)
        Me.fraGASettings.Controls.Add(Me.cmbFitness)
        Me.fraGASettings.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraGASettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraGASettings.Location = New System.Drawing.Point(4, 96)
        Me.fraGASettings.Name = "fraGASettings"
        Me.fraGASettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraGASettings.Size = New System.Drawing.Size(684, 128)
        Me.fraGASettings.TabIndex = 20
        Me.fraGASettings.TabStop = False
        Me.fraGASettings.Text = "Genetic Algorithm Settings"
        '
        'txtMaxDeviation
        '
        Me.txtMaxDeviation.AcceptsReturn = True
        Me.txtMaxDeviation.BackColor = System.Drawing.SystemColors.Window
        Me.txtMaxDeviation.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMaxDeviation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMaxDeviation.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMaxDeviation.Location = New System.Drawing.Point(192, 75)
        Me.txtMaxDeviation.MaxLength = 6
        Me.txtMaxDeviation.Name = "txtMaxDeviation"
        Me.txtMaxDeviation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMaxDeviation.Size = New System.Drawing.Size(56, 20)
        Me.txtMaxDeviation.TabIndex = 34
        '
        'lblMaxDeviation
        '
        Me.lblMaxDeviation.BackColor = System.Drawing.SystemColors.Control
        Me.lblMaxDeviation.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMaxDeviation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaxDeviation.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMaxDeviation.Location = New System.Drawing.Point(8, 77)
        Me.lblMaxDeviation.Name = "lblMaxDeviation"
        Me.lblMaxDeviation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMaxDeviation.Size = New System.Drawing.Size(120, 16)
        Me.lblMaxDeviation.TabIndex = 35
        Me.lblMaxDeviation.Text = "Max FT/BT Deviation:"
        '
        'lblIter
        '
        Me.lblIter.BackColor = System.Drawing.SystemColors.Control
        Me.lblIter.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblIter.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblIter.Location = New System.Drawing.Point(260, 105)
        Me.lblIter.Name = "lblIter"
        Me.lblIter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblIter.Size = New System.Drawing.Size(88, 16)
        Me.lblIter.TabIndex = 33
        Me.lblIter.Text = "iterations"
        '
        'txtReinitialize
        '
        Me.txtReinitialize.AcceptsReturn = True
        Me.txtReinitialize.BackColor = System.Drawing.SystemColors.Window
        Me.txtReinitialize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtReinitialize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtReinitialize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtReinitialize.Location = New System.Drawing.Point(192, 103)
        Me.txtReinitialize.MaxLength = 6
        Me.txtReinitialize.Name = "txtReinitialize"
        Me.txtReinitialize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtReinitialize.Size = New System.Drawing.Size(56, 20)
        Me.txtReinitialize.TabIndex = 31
        '
        'lblReinitialize
        '
        Me.lblReinitialize.BackColor = System.Drawing.SystemColors.Control
        Me.lblReinitialize.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblReinitialize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReinitialize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblReinitialize.Location = New System.Drawing.Point(8, 104)
        Me.lblReinitialize.Name = "lblReinitialize"
        Me.lblReinitialize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblReinitialize.Size = New System.Drawing.Size(144, 16)
        Me.lblReinitialize.TabIndex = 32
        Me.lblReinitialize.Text = "Reinitialize population every"
        '
        'txtMaxDrawDown
        '
        Me.txtMaxDrawDown.AcceptsReturn = True
        Me.txtMaxDrawDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMaxDrawDown.BackColor = System.Drawing.SystemColors.Window
        Me.txtMaxDrawDown.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMaxDrawDown.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMaxDrawDown.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMaxDrawDown.Location = New System.Drawing.Point(624, 47)
        Me.txtMaxDrawDown.MaxLength = 6
        Me.txtMaxDrawDown.Name = "txtMaxDrawDown"
        Me.txtMaxDrawDown.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMaxDrawDown.Size = New System.Drawing.Size(56, 20)
        Me.txtMaxDrawDown.TabIndex = 29
        '
        'lblMaxDD
        '
        Me.lblMaxDD.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMaxDD.BackColor = System.Drawing.SystemColors.Control
        Me.lblMaxDD.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMaxDD.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaxDD.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMaxDD.Location = New System.Drawing.Point(500, 51)
        Me.lblMaxDD.Name = "lblMaxDD"
        Me.lblMaxDD.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMaxDD.Size = New System.Drawing.Size(100, 12)
        Me.lblMaxDD.TabIndex = 30
        Me.lblMaxDD.Text = "Max Draw Down:"
        '
        'txtMinTrades
        '
        Me.txtMinTrades.AcceptsReturn = True
        Me.txtMinTrades.BackColor = System.Drawing.SystemColors.Window
        Me.txtMinTrades.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMinTrades.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMinTrades.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMinTrades.Location = New System.Drawing.Point(192, 47)
        Me.txtMinTrades.MaxLength = 6
        Me.txtMinTrades.Name = "txtMinTrades"
        Me.txtMinTrades.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMinTrades.Size = New System.Drawing.Size(56, 20)
        Me.txtMinTrades.TabIndex = 27
        '
        'lblMinNT
        '
        Me.lblMinNT.BackColor = System.Drawing.SystemColors.Control
        Me.lblMinNT.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMinNT.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMinNT.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMinNT.Location = New System.Drawing.Point(8, 49)
        Me.lblMinNT.Name = "lblMinNT"
        Me.lblMinNT.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMinNT.Size = New System.Drawing.Size(120, 16)
        Me.lblMinNT.TabIndex = 28
        Me.lblMinNT.Text = "Min Number of Trades:"
        '
        'txtMutation
        '
        Me.txtMutation.AcceptsReturn = True
        Me.txtMutation.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMutation.BackColor = System.Drawing.SystemColors.Window
        Me.txtMutation.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMutation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMutation.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMutation.Location = New System.Drawing.Point(624, 17)
        Me.txtMutation.MaxLength = 6
        Me.txtMutation.Name = "txtMutation"
        Me.txtMutation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMutation.Size = New System.Drawing.Size(56, 20)
        Me.txtMutation.TabIndex = 5
        '
        'txtPopSize
        '
        Me.txtPopSize.AcceptsReturn = True
        Me.txtPopSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPopSize.BackColor = System.Drawing.SystemColors.Window
        Me.txtPopSize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPopSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPopSize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPopSize.Location = New System.Drawing.Point(624, 75)
        Me.txtPopSize.MaxLength = 6
        Me.txtPopSize.Name = "txtPopSize"
        Me.txtPopSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPopSize.Size = New System.Drawing.Size(56, 20)
        Me.txtPopSize.TabIndex = 3
        '
        'lblMutation
        '
        Me.lblMutation.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMutation.BackColor = System.Drawing.SystemColors.Control
        Me.lblMutation.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMutation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMutation.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMutation.Location = New System.Drawing.Point(500, 22)
        Me.lblMutation.Name = "lblMutation"
        Me.lblMutation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMutation.Size = New System.Drawing.Size(100, 12)
        Me.lblMutation.TabIndex = 8
        Me.lblMutation.Text = "Mutation Rate (%):"
        '
        'lblPopSize
        '
        Me.lblPopSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPopSize.BackColor = System.Drawing.SystemColors.Control
        Me.lblPopSize.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPopSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPopSize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPopSize.Location = New System.Drawing.Point(500, 77)
        Me.lblPopSize.Name = "lblPopSize"
        Me.lblPopSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPopSize.Size = New System.Drawing.Size(88, 16)
        Me.lblPopSize.TabIndex = 6
        Me.lblPopSize.Text = "Population Size:"
        '
        'txtNumSurvivors
        '
        Me.txtNumSurvivors.AcceptsReturn = True
        Me.txtNumSurvivors.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNumSurvivors.BackColor = System.Drawing.SystemColors.Window
        Me.txtNumSurvivors.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtNumSurvivors.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNumSurvivors.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtNumSurvivors.Location = New System.Drawing.Point(624, 103)
        Me.txtNumSurvivors.MaxLength = 6
        Me.txtNumSurvivors.Name = "txtNumSurvivors"
        Me.txtNumSurvivors.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtNumSurvivors.Size = New System.Drawing.Size(56, 20)
        Me.txtNumSurvivors.TabIndex = 2
        '
        'lblNumSurvivors
        '
        Me.lblNumSurvivors.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNumSurvivors.BackColor = System.Drawing.SystemColors.Control
        Me.lblNumSurvivors.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNumSurvivors.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNumSurvivors.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNumSurvivors.Location = New System.Drawing.Point(500, 105)
        Me.lblNumSurvivors.Name = "lblNumSurvivors"
        Me.lblNumSurvivors.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNumSurvivors.Size = New System.Drawing.Size(108, 16)
        Me.lblNumSurvivors.TabIndex = 2
        Me.lblNumSurvivors.Text = "Number of Survivors: "
        '
        'lblFitness
        '
        Me.lblFitness.Location = New System.Drawing.Point(8, 20)
        Me.lblFitness.Name = "lblFitness"
        Me.lblFitness.Size = New System.Drawing.Size(88, 16)
        Me.lblFitness.TabIndex = 25
        Me.lblFitness.Text = "Fitness Function:"
        '
        'cmbFitness
        '
        Me.cmbFitness.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFitness.Location = New System.Drawing.Point(140, 17)
        Me.cmbFitness.Name = "cmbFitness"
        Me.cmbFitness.Size = New System.Drawing.Size(108, 22)
        Me.cmbFitness.TabIndex = 26
        '
        'fraSearch
        '
        Me.fraSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraSearch.Controls.Add(Me.optGA)
        Me.fraSearch.Controls.Add(Me.optExhaustive)
        Me.fraSearch.Location = New System.Drawing.Point(4, 8)
        Me.fraSearch.Name = "fraSearch"
        Me.fraSearch.Size = New System.Drawing.Size(684, 40)
        Me.fraSearch.TabIndex = 21
        Me.fraSearch.TabStop = False
        Me.fraSearch.Text = "Search Method"
        '
        'optGA
        '
        Me.optGA.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.optGA.Location = New System.Drawing.Point(548, 20)
        Me.optGA.Name = "optGA"
        Me.optGA.Size = New System.Drawing.Size(132, 16)
        Me.optGA.TabIndex = 1
        Me.optGA.Text = "Genetic Algorithm"
        '
        'optExhaustive
        '
        Me.optExhaustive.Checked = True
        Me.optExhaustive.Location = New System.Drawing.Point(8, 20)
        Me.optExhaustive.Name = "optExhaustive"
        Me.optExhaustive.Size = New System.Drawing.Size(132, 16)
        Me.optExhaustive.TabIndex = 0
        Me.optExhaustive.TabStop = True
        Me.optExhaustive.Text = "Exhaustive Search"
        '
        'tabStartegyFinder
        '
        Me.tabStartegyFinder.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabStartegyFinder.Controls.Add(Me.tabExperiment)
        Me.tabStartegyFinder.Controls.Add(Me.tabSettings)
        Me.tabStartegyFinder.Controls.Add(Me.tabOutput)
        Me.tabStartegyFinder.Location = New System.Drawing.Point(4, 4)
        Me.tabStartegyFinder.Name = "tabStartegyFinder"
        Me.tabStartegyFinder.SelectedIndex = 0
        Me.tabStartegyFinder.Size = New System.Drawing.Size(704, 448)
        Me.tabStartegyFinder.TabIndex = 22
        Me.tabStartegyFinder.Tag = ""
        '
        'tabExperiment
        '
        Me.tabExperiment.Controls.Add(Me.cmdDeleteParam)
        Me.tabExperiment.Controls.Add(Me.chkAppendToFile)
        Me.tabExperiment.Controls.Add(Me.Label1)
        Me.tabExperiment.Controls.Add(Me.txtOutputFile)
        Me.tabExperiment.Controls.Add(Me.lblOuputFile)
        Me.tabExperiment.Controls.Add(Me.cmdClear)
        Me.tabExperiment.Controls.Add(Me.cmdAddParam)
        Me.tabExperiment.Controls.Add(Me.TreeView1)
        Me.tabExperiment.Controls.Add(Me.lstExperiment)
        Me.tabExperiment.Controls.Add(Me.cmbStrategy)
        Me.tabExperiment.Location = New System.Drawing.Point(4, 22)
        Me.tabExperiment.Name = "tabExperiment"
        Me.tabExperiment.Size = New System.Drawing.Size(696, 422)
        Me.tabExperiment.TabIndex = 0
        Me.tabExperiment.Text = "Experiment Definition"
        '
        'cmdDeleteParam
        '
        Me.cmdDeleteParam.Location = New System.Drawing.Point(299, 117)
        Me.cmdDeleteParam.Name = "cmdDeleteParam"
        Me.cmdDeleteParam.Size = New System.Drawing.Size(64, 24)
        Me.cmdDeleteParam.TabIndex = 33
        Me.cmdDeleteParam.Text = "Delete"
        '
        'tabSettings
        '
        Me.tabSettings.Controls.Add(Me.fraSearch)
        Me.tabSettings.Controls.Add(Me.fraGASettings)
        Me.tabSettings.Controls.Add(Me.fraOtherSettings)
        Me.tabSettings.Location = New System.Drawing.Point(4, 22)
        Me.tabSettings.Name = "tabSettings"
        Me.tabSettings.Size = New System.Drawing.Size(696, 422)
        Me.tabSettings.TabIndex = 1
        Me.tabSettings.Text = "Settings"
        '
        'fraOtherSettings
        '
        Me.fraOtherSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraOtherSettings.Controls.Add(Me.cmbDeviation)
        Me.fraOtherSettings.Controls.Add(Me.ldlDeviation)
        Me.fraOtherSettings.Location = New System.Drawing.Point(4, 48)
        Me.fraOtherSettings.Name = "fraOtherSettings"
        Me.fraOtherSettings.Size = New System.Drawing.Size(684, 48)
        Me.fraOtherSettings.TabIndex = 29
        Me.fraOtherSettings.TabStop = False
        Me.fraOtherSettings.Text = "Deviation Measurement"
        '
        'cmbDeviation
        '
        Me.cmbDeviation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDeviation.Location = New System.Drawing.Point(140, 20)
        Me.cmbDeviation.Name = "cmbDeviation"
        Me.cmbDeviation.Size = New System.Drawing.Size(108, 21)
        Me.cmbDeviation.TabIndex = 28
        '
        'ldlDeviation
        '
        Me.ldlDeviation.Location = New System.Drawing.Point(4, 24)
        Me.ldlDeviation.Name = "ldlDeviation"
        Me.ldlDeviation.Size = New System.Drawing.Size(136, 16)
        Me.ldlDeviation.TabIndex = 27
        Me.ldlDeviation.Text = "FT/BT Deviation Function:"
        '
        'tabOutput
        '
        Me.tabOutput.Controls.Add(Me.tdbStatistics)
        Me.tabOutput.Controls.Add(Me.cmdCreateStrategy)
        Me.tabOutput.Location = New System.Drawing.Point(4, 22)
        Me.tabOutput.Name = "tabOutput"
        Me.tabOutput.Size = New System.Drawing.Size(696, 422)
        Me.tabOutput.TabIndex = 2
        Me.tabOutput.Text = "Output"
        '
        'cmdCreateStrategy
        '
        Me.cmdCreateStrategy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCreateStrategy.Location = New System.Drawing.Point(600, 396)
        Me.cmdCreateStrategy.Name = "cmdCreateStrategy"
        Me.cmdCreateStrategy.Size = New System.Drawing.Size(92, 24)
        Me.cmdCreateStrategy.TabIndex = 9
        Me.cmdCreateStrategy.Text = "Create Strategy"
        '
        'cmbTimeFrame
        '
        Me.cmbTimeFrame.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTimeFrame.Location = New System.Drawing.Point(256, 52)
        Me.cmbTimeFrame.Name = "cmbTimeFrame"
        Me.cmbTimeFrame.Size = New System.Drawing.Size(164, 21)
        Me.cmbTimeFrame.TabIndex = 30
        '
        'optAllStrategies
        '
        Me.optAllStrategies.Location = New System.Drawing.Point(284, 80)
        Me.optAllStrategies.Name = "optAllStrategies"
        Me.optAllStrategies.Size = New System.Drawing.Size(104, 16)
        Me.optAllStrategies.TabIndex = 31
        Me.optAllStrategies.Text = "All Strategies"
        '
        'optCurrentStrategy
        '
        Me.optCurrentStrategy.Location = New System.Drawing.Point(284, 104)
        Me.optCurrentStrategy.Name = "optCurrentStrategy"
        Me.optCurrentStrategy.Size = New System.Drawing.Size(120, 16)
        Me.optCurrentStrategy.TabIndex = 32
        Me.optCurrentStrategy.Text = "Current Strategy"
        '
        'cmdStop
        '
        Me.cmdStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdStop.Location = New System.Drawing.Point(573, 456)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.Size = New System.Drawing.Size(64, 24)
        Me.cmdStop.TabIndex = 33
        Me.cmdStop.Text = "&Stop"
        '
        'sbMainStatus
        '
        Me.sbMainStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sbMainStatus.Location = New System.Drawing.Point(0, 483)
        Me.sbMainStatus.Name = "sbMainStatus"
        Me.sbMainStatus.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StatusBarPanel1, Me.StatusBarPanel2, Me.StatusBarPanel3})
        Me.sbMainStatus.ShowPanels = True
        Me.sbMainStatus.Size = New System.Drawing.Size(709, 22)
        Me.sbMainStatus.TabIndex = 56
        '
        'StatusBarPanel1
        '
        Me.StatusBarPanel1.Name = "StatusBarPanel1"
        Me.StatusBarPanel1.Width = 300
        '
        'StatusBarPanel2
        '
        Me.StatusBarPanel2.Name = "StatusBarPanel2"
        Me.StatusBarPanel2.Width = 150
        '
        'StatusBarPanel3
        '
        Me.StatusBarPanel3.Name = "StatusBarPanel3"
        Me.StatusBarPanel3.Width = 2000
        '
        'frmStrategyFinder
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(709, 505)
        Me.Controls.Add(Me.sbMainStatus)
        Me.Controls.Add(Me.cmdStop)
        Me.Controls.Add(Me.tabStartegyFinder)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdRun)
        Me.Controls.Add(Me.cmbTimeFrame)
        Me.Controls.Add(Me.optCurrentStrategy)
        Me.Controls.Add(Me.optAllStrategies)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(717, 532)
        Me.Name = "frmStrategyFinder"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmStrategyFinder"
        CType(Me.tdbStatistics, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraGASettings.ResumeLayout(False)
        Me.fraGASettings.PerformLayout()
        Me.fraSearch.ResumeLayout(False)
        Me.tabStartegyFinder.ResumeLayout(False)
        Me.tabExperiment.ResumeLayout(False)
        Me.tabExperiment.PerformLayout()
        Me.tabSettings.ResumeLayout(False)
        Me.fraOtherSettings.ResumeLayout(False)
        Me.tabOutput.ResumeLayout(False)
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
