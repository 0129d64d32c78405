#Region " Imports "

Imports System.Data
Imports OTCore2008
Imports OTEditor2008
Imports AlbeTix
Imports OTUtility2008
Imports OTBrokerageUI2008
Imports OTVBA2008
Imports OTBrokerageUtility2008

#End Region

''' <summary>
''' control to add new trade plans or edit existing ones
''' </summary>
''' <remarks></remarks>
Partial Public Class ctlTradePlanEditor
    Inherits ctlBase


#Region " Declarations "

    'Virtual plan'
    Friend WithEvents fraVirtuals As System.Windows.Forms.GroupBox
    Friend WithEvents fraAdjustStop As System.Windows.Forms.GroupBox
    Friend WithEvents optClosePrice As System.Windows.Forms.RadioButton
    Friend WithEvents optHighLowPrice As System.Windows.Forms.RadioButton
    Friend WithEvents lblUnits As System.Windows.Forms.Label
    Friend WithEvents cmbVirtualUnits As System.Windows.Forms.ComboBox
    Friend WithEvents fraVBAEditor As System.Windows.Forms.GroupBox
    Friend WithEvents cmdApply As System.Windows.Forms.Button
    Friend WithEvents lblVBAEditor As System.Windows.Forms.Label
    Friend WithEvents cmdFormulaBuilder As System.Windows.Forms.Button

    'Orders plan'
    Friend WithEvents fraOrders As System.Windows.Forms.GroupBox
    Friend WithEvents tdbOrders As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Private components As System.ComponentModel.IContainer
    Friend WithEvents tdbVirtuals As C1.Win.C1TrueDBGrid.C1TrueDBGrid

#End Region ' Declarations

#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlTradePlanEditor))
        Me.fraTradePlanView = New System.Windows.Forms.GroupBox
        Me.tdbTPView = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.fraVirtuals = New System.Windows.Forms.GroupBox
        Me.chkNoCondition = New System.Windows.Forms.CheckBox
        Me.lblLinkVirtualsInfo = New System.Windows.Forms.LinkLabel
        Me.lblVirtualMsg = New System.Windows.Forms.Label
        Me.chkVirtualsShow = New System.Windows.Forms.CheckBox
        Me.pnlVirtuals = New System.Windows.Forms.Panel
        Me.tdbVirtuals = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.fraStopParams = New System.Windows.Forms.GroupBox
        Me.fraAdjustEntryStop = New System.Windows.Forms.GroupBox
        Me.lblCurrentBar = New System.Windows.Forms.Label
        Me.lblPriorBar = New System.Windows.Forms.Label
        Me.optEntryHighLow = New System.Windows.Forms.RadioButton
        Me.optEntryClose = New System.Windows.Forms.RadioButton
        Me.optEntryEntry = New System.Windows.Forms.RadioButton
        Me.optEntryOpen = New System.Windows.Forms.RadioButton
        Me.fraThresholdStop = New System.Windows.Forms.GroupBox
        Me.optUseThreshold = New System.Windows.Forms.RadioButton
        Me.optIgnoreThreshold = New System.Windows.Forms.RadioButton
        Me.fraBaseStop = New System.Windows.Forms.GroupBox
        Me.optLastOrderLevel = New System.Windows.Forms.RadioButton
        Me.optInitialOrderLevel = New System.Windows.Forms.RadioButton
        Me.cmdStopDefaults = New System.Windows.Forms.Button
        Me.tdbStopParams = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.fraAdjustStop = New System.Windows.Forms.GroupBox
        Me.optClosePrice = New System.Windows.Forms.RadioButton
        Me.optHighLowPrice = New System.Windows.Forms.RadioButton
        Me.lblUnits = New System.Windows.Forms.Label
        Me.cmbVirtualUnits = New System.Windows.Forms.ComboBox
        Me.fraVBAEditor = New System.Windows.Forms.GroupBox
        Me.cmdApply = New System.Windows.Forms.Button
        Me.lblVBAEditor = New System.Windows.Forms.Label
        Me.cmdFormulaBuilder = New System.Windows.Forms.Button
        Me.fraOrders = New System.Windows.Forms.GroupBox
        Me.chkNoOrder = New System.Windows.Forms.CheckBox
        Me.chkOrdersShow = New System.Windows.Forms.CheckBox
        Me.txtQuantityPercent = New System.Windows.Forms.TextBox
        Me.lblQuantityPercent = New System.Windows.Forms.Label
        Me.optOrderActionSell = New System.Windows.Forms.RadioButton
        Me.optOrderActionBuy = New System.Windows.Forms.RadioButton
        Me.lblTrade = New System.Windows.Forms.Label
        Me.pnlOrders = New System.Windows.Forms.Panel
        Me.fraOrderParams = New System.Windows.Forms.GroupBox
        Me.chkAllorNone = New System.Windows.Forms.CheckBox
        Me.lblAllorNone = New System.Windows.Forms.Label
        Me.lblUSEastern = New System.Windows.Forms.Label
        Me.ctlTimePicker = New System.Windows.Forms.DateTimePicker
        Me.chkTimeTrigger = New System.Windows.Forms.CheckBox
        Me.lblTimeTrigger = New System.Windows.Forms.Label
        Me.lblTrailUnits = New System.Windows.Forms.Label
        Me.lblTrailOffset = New System.Windows.Forms.Label
        Me.cmbTrailOffset = New System.Windows.Forms.ComboBox
        Me.cmbTrailUnits = New System.Windows.Forms.ComboBox
        Me.txtTrailQuantity = New System.Windows.Forms.TextBox
        Me.lblTrailQuantity = New System.Windows.Forms.Label
        Me.fraVirtualTiedOptions = New System.Windows.Forms.GroupBox
        Me.chkUseOutOfSession = New System.Windows.Forms.CheckBox
        Me.lblLimitUnits = New System.Windows.Forms.Label
        Me.lblStopQuantity = New System.Windows.Forms.Label
        Me.txtStopQuantity = New System.Windows.Forms.TextBox
        Me.cmbOrderRoutes = New System.Windows.Forms.ComboBox
        Me.lblOrderRoute = New System.Windows.Forms.Label
        Me.txtPeriodsInForce = New System.Windows.Forms.TextBox
        Me.lblPeriodsInForce = New System.Windows.Forms.Label
        Me.cmbOrderTIFs = New System.Windows.Forms.ComboBox
        Me.lblTimeInForce = New System.Windows.Forms.Label
        Me.txtOrderATRPeriods = New System.Windows.Forms.TextBox
        Me.lblATRPeriods = New System.Windows.Forms.Label
        Me.lblLimitOffset = New System.Windows.Forms.Label
        Me.cmbLimitOffset = New System.Windows.Forms.ComboBox
        Me.cmbLimitUnits = New System.Windows.Forms.ComboBox
        Me.txtLimitQuantity = New System.Windows.Forms.TextBox
        Me.lblLimitQuantity = New System.Windows.Forms.Label
        Me.lblStopOffset = New System.Windows.Forms.Label
        Me.cmbStopOffset = New System.Windows.Forms.ComboBox
        Me.lblStopUnits = New System.Windows.Forms.Label
        Me.cmbStopUnits = New System.Windows.Forms.ComboBox
        Me.tdbOrders = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuTradePlan = New System.Windows.Forms.ContextMenu
        Me.mnuInsertStep = New System.Windows.Forms.MenuItem
        Me.mnuDeleteStep = New System.Windows.Forms.MenuItem
        Me.mnuStartStep = New System.Windows.Forms.MenuItem
        Me.mnuAddCondition = New System.Windows.Forms.MenuItem
        Me.mnuRemoveCondition = New System.Windows.Forms.MenuItem
        Me.pnlBottom = New System.Windows.Forms.Panel
        Me.SplitterMiddle = New System.Windows.Forms.Splitter
        Me.pnlTop = New System.Windows.Forms.Panel
        Me.fraTradePlanView.SuspendLayout()
        CType(Me.tdbTPView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraVirtuals.SuspendLayout()
        Me.pnlVirtuals.SuspendLayout()
        CType(Me.tdbVirtuals, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraStopParams.SuspendLayout()
        Me.fraAdjustEntryStop.SuspendLayout()
        Me.fraThresholdStop.SuspendLayout()
        Me.fraBaseStop.SuspendLayout()
        CType(Me.tdbStopParams, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraAdjustStop.SuspendLayout()
        Me.fraVBAEditor.SuspendLayout()
        Me.fraOrders.SuspendLayout()
        Me.pnlOrders.SuspendLayout()
        Me.fraOrderParams.SuspendLayout()
        Me.fraVirtualTiedOptions.SuspendLayout()
        CType(Me.tdbOrders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraTradePlanView
        '
        Me.fraTradePlanView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.fraTradePlanView.Controls.Add(Me.tdbTPView)
        Me.fraTradePlanView.Location = New System.Drawing.Point(0, 0)
        Me.fraTradePlanView.Name = "fraTradePlanView"
        Me.fraTradePlanView.Size = New System.Drawing.Size(612, 240)
        Me.fraTradePlanView.TabIndex = 21
        Me.fraTradePlanView.TabStop = False
        Me.fraTradePlanView.Text = "Trade Plan View"
        '
        'tdbTPView
        '
        Me.tdbTPView.AllowArrows = False
        Me.tdbTPView.AllowColMove = False
        Me.tdbTPView.AllowColSelect = False
        Me.tdbTPView.AllowFilter = False
        Me.tdbTPView.AllowRowSelect = False
        Me.tdbTPView.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        Me.tdbTPView.AllowSort = False
        Me.tdbTPView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tdbTPView.ExtendRightColumn = True
        Me.tdbTPView.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbTPView.Images.Add(CType(resources.GetObject("tdbTPView.Images"), System.Drawing.Image))
        Me.tdbTPView.Location = New System.Drawing.Point(4, 16)
        Me.tdbTPView.Name = "tdbTPView"
        Me.tdbTPView.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbTPView.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbTPView.PreviewInfo.ZoomFactor = 75
        Me.tdbTPView.PrintInfo.PageSettings = CType(resources.GetObject("tdbTPView.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbTPView.RecordSelectors = False
        Me.tdbTPView.Size = New System.Drawing.Size(604, 220)
        Me.tdbTPView.TabIndex = 0
        Me.tdbTPView.PropBag = resources.GetString("tdbTPView.PropBag")
        '
        'fraVirtuals
        '
        Me.fraVirtuals.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.fraVirtuals.Controls.Add(Me.chkNoCondition)
        Me.fraVirtuals.Controls.Add(Me.lblLinkVirtualsInfo)
        Me.fraVirtuals.Controls.Add(Me.lblVirtualMsg)
        Me.fraVirtuals.Controls.Add(Me.chkVirtualsShow)
        Me.fraVirtuals.Controls.Add(Me.pnlVirtuals)
        Me.fraVirtuals.Location = New System.Drawing.Point(0, 0)
        Me.fraVirtuals.Name = "fraVirtuals"
        Me.fraVirtuals.Size = New System.Drawing.Size(304, 300)
        Me.fraVirtuals.TabIndex = 22
        Me.fraVirtuals.TabStop = False
        Me.fraVirtuals.Text = "Virtual Conditions"
        '
        'chkNoCondition
        '
        Me.chkNoCondition.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkNoCondition.Location = New System.Drawing.Point(4, 72)
        Me.chkNoCondition.Name = "chkNoCondition"
        Me.chkNoCondition.Size = New System.Drawing.Size(92, 20)
        Me.chkNoCondition.TabIndex = 31
        Me.chkNoCondition.Text = NO_CONDITION
        Me.chkNoCondition.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLinkVirtualsInfo
        '
        Me.lblLinkVirtualsInfo.Location = New System.Drawing.Point(8, 52)
        Me.lblLinkVirtualsInfo.Name = "lblLinkVirtualsInfo"
        Me.lblLinkVirtualsInfo.Size = New System.Drawing.Size(64, 15)
        Me.lblLinkVirtualsInfo.TabIndex = 30
        Me.lblLinkVirtualsInfo.TabStop = True
        Me.lblLinkVirtualsInfo.Text = "More Info.."
        '
        'lblVirtualMsg
        '
        Me.lblVirtualMsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblVirtualMsg.Location = New System.Drawing.Point(8, 20)
        Me.lblVirtualMsg.Name = "lblVirtualMsg"
        Me.lblVirtualMsg.Size = New System.Drawing.Size(292, 28)
        Me.lblVirtualMsg.TabIndex = 29
        Me.lblVirtualMsg.Text = "IMPORTANT: OmniTrader must have current data for any virtual condition to be chec" & _
            "ked."
        '
        'chkVirtualsShow
        '
        Me.chkVirtualsShow.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkVirtualsShow.Location = New System.Drawing.Point(208, 72)
        Me.chkVirtualsShow.Name = "chkVirtualsShow"
        Me.chkVirtualsShow.Size = New System.Drawing.Size(92, 20)
        Me.chkVirtualsShow.TabIndex = 1
        Me.chkVirtualsShow.Text = "Show Selected"
        Me.chkVirtualsShow.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlVirtuals
        '
        Me.pnlVirtuals.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlVirtuals.AutoScroll = True
        Me.pnlVirtuals.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlVirtuals.Controls.Add(Me.tdbVirtuals)
        Me.pnlVirtuals.Controls.Add(Me.fraStopParams)
        Me.pnlVirtuals.Controls.Add(Me.fraVBAEditor)
        Me.pnlVirtuals.Location = New System.Drawing.Point(2, 96)
        Me.pnlVirtuals.Name = "pnlVirtuals"
        Me.pnlVirtuals.Size = New System.Drawing.Size(299, 201)
        Me.pnlVirtuals.TabIndex = 24
        '
        'tdbVirtuals
        '
        Me.tdbVirtuals.AllowArrows = False
        Me.tdbVirtuals.AllowColMove = False
        Me.tdbVirtuals.AllowColSelect = False
        Me.tdbVirtuals.AllowFilter = False
        Me.tdbVirtuals.AllowRowSelect = False
        Me.tdbVirtuals.AllowSort = False
        Me.tdbVirtuals.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbVirtuals.ExtendRightColumn = True
        Me.tdbVirtuals.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbVirtuals.Images.Add(CType(resources.GetObject("tdbVirtuals.Images"), System.Drawing.Image))
        Me.tdbVirtuals.Location = New System.Drawing.Point(4, 4)
        Me.tdbVirtuals.Name = "tdbVirtuals"
        Me.tdbVirtuals.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbVirtuals.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbVirtuals.PreviewInfo.ZoomFactor = 75
        Me.tdbVirtuals.PrintInfo.PageSettings = CType(resources.GetObject("tdbVirtuals.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbVirtuals.RecordSelectors = False
        Me.tdbVirtuals.Size = New System.Drawing.Size(MIN_WIDTH, 108)
        Me.tdbVirtuals.TabIndex = 2
        Me.tdbVirtuals.Text = "C1TrueDBGrid1"
        Me.tdbVirtuals.PropBag = resources.GetString("tdbVirtuals.PropBag")
        '
        'fraStopParams
        '
        Me.fraStopParams.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.fraStopParams.Controls.Add(Me.fraAdjustEntryStop)
        Me.fraStopParams.Controls.Add(Me.fraThresholdStop)
        Me.fraStopParams.Controls.Add(Me.fraBaseStop)
        Me.fraStopParams.Controls.Add(Me.cmdStopDefaults)
        Me.fraStopParams.Controls.Add(Me.tdbStopParams)
        Me.fraStopParams.Controls.Add(Me.fraAdjustStop)
        Me.fraStopParams.Controls.Add(Me.lblUnits)
        Me.fraStopParams.Controls.Add(Me.cmbVirtualUnits)
        Me.fraStopParams.Location = New System.Drawing.Point(4, 116)
        Me.fraStopParams.Name = "fraStopParams"
        Me.fraStopParams.Size = New System.Drawing.Size(MIN_WIDTH, 328)
        Me.fraStopParams.TabIndex = 27
        Me.fraStopParams.TabStop = False
        Me.fraStopParams.Text = "Parameters"
        '
        'fraAdjustEntryStop
        '
        Me.fraAdjustEntryStop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraAdjustEntryStop.Controls.Add(Me.lblCurrentBar)
        Me.fraAdjustEntryStop.Controls.Add(Me.lblPriorBar)
        Me.fraAdjustEntryStop.Controls.Add(Me.optEntryHighLow)
        Me.fraAdjustEntryStop.Controls.Add(Me.optEntryClose)
        Me.fraAdjustEntryStop.Controls.Add(Me.optEntryEntry)
        Me.fraAdjustEntryStop.Controls.Add(Me.optEntryOpen)
        Me.fraAdjustEntryStop.Location = New System.Drawing.Point(4, 84)
        Me.fraAdjustEntryStop.Name = "fraAdjustEntryStop"
        Me.fraAdjustEntryStop.Size = New System.Drawing.Size(268, 64)
        Me.fraAdjustEntryStop.TabIndex = 32
        Me.fraAdjustEntryStop.TabStop = False
        Me.fraAdjustEntryStop.Text = "Adjust entry stop level based on:"
        '
        'lblCurrentBar
        '
        Me.lblCurrentBar.Location = New System.Drawing.Point(8, 42)
        Me.lblCurrentBar.Name = "lblCurrentBar"
        Me.lblCurrentBar.Size = New System.Drawing.Size(68, 16)
        Me.lblCurrentBar.TabIndex = 9
        Me.lblCurrentBar.Text = "Current Bar:"
        '
        'lblPriorBar
        '
        Me.lblPriorBar.Location = New System.Drawing.Point(8, 20)
        Me.lblPriorBar.Name = "lblPriorBar"
        Me.lblPriorBar.Size = New System.Drawing.Size(68, 16)
        Me.lblPriorBar.TabIndex = 8
        Me.lblPriorBar.Text = "Prior Bar:"
        '
        'optEntryHighLow
        '
        Me.optEntryHighLow.Location = New System.Drawing.Point(80, 18)
        Me.optEntryHighLow.Name = "optEntryHighLow"
        Me.optEntryHighLow.Size = New System.Drawing.Size(100, 20)
        Me.optEntryHighLow.TabIndex = 4
        Me.optEntryHighLow.Text = "High\Low Price"
        '
        'optEntryClose
        '
        Me.optEntryClose.Location = New System.Drawing.Point(184, 18)
        Me.optEntryClose.Name = "optEntryClose"
        Me.optEntryClose.Size = New System.Drawing.Size(80, 20)
        Me.optEntryClose.TabIndex = 5
        Me.optEntryClose.Text = "Close Price"
        '
        'optEntryEntry
        '
        Me.optEntryEntry.Location = New System.Drawing.Point(80, 40)
        Me.optEntryEntry.Name = "optEntryEntry"
        Me.optEntryEntry.Size = New System.Drawing.Size(100, 20)
        Me.optEntryEntry.TabIndex = 6
        Me.optEntryEntry.Text = "Entry Price"
        '
        'optEntryOpen
        '
        Me.optEntryOpen.Location = New System.Drawing.Point(184, 40)
        Me.optEntryOpen.Name = "optEntryOpen"
        Me.optEntryOpen.Size = New System.Drawing.Size(80, 20)
        Me.optEntryOpen.TabIndex = 7
        Me.optEntryOpen.Text = "Open Price"
        '
        'fraThresholdStop
        '
        Me.fraThresholdStop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraThresholdStop.Controls.Add(Me.optUseThreshold)
        Me.fraThresholdStop.Controls.Add(Me.optIgnoreThreshold)
        Me.fraThresholdStop.Location = New System.Drawing.Point(4, 248)
        Me.fraThresholdStop.Name = "fraThresholdStop"
        Me.fraThresholdStop.Size = New System.Drawing.Size(268, 44)
        Me.fraThresholdStop.TabIndex = 31
        Me.fraThresholdStop.TabStop = False
        Me.fraThresholdStop.Text = "Threshold setting:"
        '
        'optUseThreshold
        '
        Me.optUseThreshold.Location = New System.Drawing.Point(8, 20)
        Me.optUseThreshold.Name = "optUseThreshold"
        Me.optUseThreshold.Size = New System.Drawing.Size(108, 20)
        Me.optUseThreshold.TabIndex = 5
        Me.optUseThreshold.Text = "Use Threshold"
        '
        'optIgnoreThreshold
        '
        Me.optIgnoreThreshold.Location = New System.Drawing.Point(116, 20)
        Me.optIgnoreThreshold.Name = "optIgnoreThreshold"
        Me.optIgnoreThreshold.Size = New System.Drawing.Size(108, 20)
        Me.optIgnoreThreshold.TabIndex = 4
        Me.optIgnoreThreshold.Text = "Ignore Threshold"
        '
        'fraBaseStop
        '
        Me.fraBaseStop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraBaseStop.Controls.Add(Me.optLastOrderLevel)
        Me.fraBaseStop.Controls.Add(Me.optInitialOrderLevel)
        Me.fraBaseStop.Location = New System.Drawing.Point(4, 200)
        Me.fraBaseStop.Name = "fraBaseStop"
        Me.fraBaseStop.Size = New System.Drawing.Size(268, 44)
        Me.fraBaseStop.TabIndex = 30
        Me.fraBaseStop.TabStop = False
        Me.fraBaseStop.Text = "Base stop level on:"
        '
        'optLastOrderLevel
        '
        Me.optLastOrderLevel.Location = New System.Drawing.Point(116, 20)
        Me.optLastOrderLevel.Name = "optLastOrderLevel"
        Me.optLastOrderLevel.Size = New System.Drawing.Size(108, 20)
        Me.optLastOrderLevel.TabIndex = 5
        Me.optLastOrderLevel.Text = "Last Order Level"
        '
        'optInitialOrderLevel
        '
        Me.optInitialOrderLevel.Location = New System.Drawing.Point(8, 20)
        Me.optInitialOrderLevel.Name = "optInitialOrderLevel"
        Me.optInitialOrderLevel.Size = New System.Drawing.Size(112, 20)
        Me.optInitialOrderLevel.TabIndex = 4
        Me.optInitialOrderLevel.Text = "Initial Order Level"
        '
        'cmdStopDefaults
        '
        Me.cmdStopDefaults.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdStopDefaults.Location = New System.Drawing.Point(208, 298)
        Me.cmdStopDefaults.Name = "cmdStopDefaults"
        Me.cmdStopDefaults.Size = New System.Drawing.Size(64, 24)
        Me.cmdStopDefaults.TabIndex = 7
        Me.cmdStopDefaults.Text = "Defaults"
        '
        'tdbStopParams
        '
        Me.tdbStopParams.AllowArrows = False
        Me.tdbStopParams.AllowColMove = False
        Me.tdbStopParams.AllowColSelect = False
        Me.tdbStopParams.AllowFilter = False
        Me.tdbStopParams.AllowRowSelect = False
        Me.tdbStopParams.AllowSort = False
        Me.tdbStopParams.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbStopParams.ExtendRightColumn = True
        Me.tdbStopParams.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbStopParams.Images.Add(CType(resources.GetObject("tdbStopParams.Images"), System.Drawing.Image))
        Me.tdbStopParams.Location = New System.Drawing.Point(4, 16)
        Me.tdbStopParams.Name = "tdbStopParams"
        Me.tdbStopParams.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbStopParams.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbStopParams.PreviewInfo.ZoomFactor = 75
        Me.tdbStopParams.PrintInfo.PageSettings = CType(resources.GetObject("tdbStopParams.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbStopParams.RecordSelectors = False
        Me.tdbStopParams.Size = New System.Drawing.Size(268, 64)
        Me.tdbStopParams.TabIndex = 3
        Me.tdbStopParams.PropBag = resources.GetString("tdbStopParams.PropBag")
        '
        'fraAdjustStop
        '
        Me.fraAdjustStop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraAdjustStop.Controls.Add(Me.optClosePrice)
        Me.fraAdjustStop.Controls.Add(Me.optHighLowPrice)
        Me.fraAdjustStop.Location = New System.Drawing.Point(4, 152)
        Me.fraAdjustStop.Name = "fraAdjustStop"
        Me.fraAdjustStop.Size = New System.Drawing.Size(268, 44)
        Me.fraAdjustStop.TabIndex = 28
        Me.fraAdjustStop.TabStop = False
        Me.fraAdjustStop.Text = "Adjust stop after entry  based on:"
        '
        'optClosePrice
        '
        Me.optClosePrice.Location = New System.Drawing.Point(116, 20)
        Me.optClosePrice.Name = "optClosePrice"
        Me.optClosePrice.Size = New System.Drawing.Size(108, 20)
        Me.optClosePrice.TabIndex = 5
        Me.optClosePrice.Text = "Close Prices"
        '
        'optHighLowPrice
        '
        Me.optHighLowPrice.Location = New System.Drawing.Point(8, 20)
        Me.optHighLowPrice.Name = "optHighLowPrice"
        Me.optHighLowPrice.Size = New System.Drawing.Size(112, 20)
        Me.optHighLowPrice.TabIndex = 4
        Me.optHighLowPrice.Text = "High\Low Prices"
        '
        'lblUnits
        '
        Me.lblUnits.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.lblUnits.Location = New System.Drawing.Point(8, 302)
        Me.lblUnits.Name = "lblUnits"
        Me.lblUnits.Size = New System.Drawing.Size(48, 16)
        Me.lblUnits.TabIndex = 29
        Me.lblUnits.Text = "Units:"
        '
        'cmbVirtualUnits
        '
        Me.cmbVirtualUnits.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.cmbVirtualUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVirtualUnits.Location = New System.Drawing.Point(60, 300)
        Me.cmbVirtualUnits.Name = "cmbVirtualUnits"
        Me.cmbVirtualUnits.Size = New System.Drawing.Size(100, 21)
        Me.cmbVirtualUnits.TabIndex = 6
        '
        'fraVBAEditor
        '
        Me.fraVBAEditor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraVBAEditor.Controls.Add(Me.cmdApply)
        Me.fraVBAEditor.Controls.Add(Me.lblVBAEditor)
        Me.fraVBAEditor.Controls.Add(Me.cmdFormulaBuilder)
        Me.fraVBAEditor.Location = New System.Drawing.Point(4, 117)
        Me.fraVBAEditor.Name = "fraVBAEditor"
        Me.fraVBAEditor.Size = New System.Drawing.Size(224, 328)
        Me.fraVBAEditor.TabIndex = 28
        Me.fraVBAEditor.TabStop = False
        Me.fraVBAEditor.Text = "OmniScript Editor"
        '
        'cmdApply
        '
        Me.cmdApply.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdApply.Location = New System.Drawing.Point(156, 300)
        Me.cmdApply.Name = "cmdApply"
        Me.cmdApply.Size = New System.Drawing.Size(64, 24)
        Me.cmdApply.TabIndex = 14
        Me.cmdApply.Text = "Apply"
        '
        'lblVBAEditor
        '
        Me.lblVBAEditor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblVBAEditor.Location = New System.Drawing.Point(8, 20)
        Me.lblVBAEditor.Name = "lblVBAEditor"
        Me.lblVBAEditor.Size = New System.Drawing.Size(212, MIN_WIDTH)
        Me.lblVBAEditor.TabIndex = 6
        Me.lblVBAEditor.Text = "VBA Editor"
        Me.lblVBAEditor.Visible = False
        '
        'cmdFormulaBuilder
        '
        Me.cmdFormulaBuilder.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdFormulaBuilder.Location = New System.Drawing.Point(50, 300)
        Me.cmdFormulaBuilder.Name = "cmdFormulaBuilder"
        Me.cmdFormulaBuilder.Size = New System.Drawing.Size(100, 24)
        Me.cmdFormulaBuilder.TabIndex = 13
        Me.cmdFormulaBuilder.Text = "Formula Builder"
        '
        'fraOrders
        '
        Me.fraOrders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraOrders.Controls.Add(Me.chkNoOrder)
        Me.fraOrders.Controls.Add(Me.chkOrdersShow)
        Me.fraOrders.Controls.Add(Me.txtQuantityPercent)
        Me.fraOrders.Controls.Add(Me.lblQuantityPercent)
        Me.fraOrders.Controls.Add(Me.optOrderActionSell)
        Me.fraOrders.Controls.Add(Me.optOrderActionBuy)
        Me.fraOrders.Controls.Add(Me.lblTrade)
        Me.fraOrders.Controls.Add(Me.pnlOrders)
        Me.fraOrders.Location = New System.Drawing.Point(308, 0)
        Me.fraOrders.Name = "fraOrders"
        Me.fraOrders.Size = New System.Drawing.Size(304, 300)
        Me.fraOrders.TabIndex = 23
        Me.fraOrders.TabStop = False
        Me.fraOrders.Text = "Orders"
        '
        'chkNoOrder
        '
        Me.chkNoOrder.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkNoOrder.Location = New System.Drawing.Point(4, 72)
        Me.chkNoOrder.Name = "chkNoOrder"
        Me.chkNoOrder.Size = New System.Drawing.Size(92, 20)
        Me.chkNoOrder.TabIndex = 82
        Me.chkNoOrder.Text = "No Order"
        Me.chkNoOrder.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chkOrdersShow
        '
        Me.chkOrdersShow.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.chkOrdersShow.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkOrdersShow.Location = New System.Drawing.Point(208, 72)
        Me.chkOrdersShow.Name = "chkOrdersShow"
        Me.chkOrdersShow.Size = New System.Drawing.Size(92, 20)
        Me.chkOrdersShow.TabIndex = 8
        Me.chkOrdersShow.Text = "Show Selected"
        Me.chkOrdersShow.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtQuantityPercent
        '
        Me.txtQuantityPercent.Location = New System.Drawing.Point(104, 44)
        Me.txtQuantityPercent.MaxLength = 255
        Me.txtQuantityPercent.Name = "txtQuantityPercent"
        Me.txtQuantityPercent.Size = New System.Drawing.Size(64, 20)
        Me.txtQuantityPercent.TabIndex = 13
        Me.txtQuantityPercent.Text = "0"
        '
        'lblQuantityPercent
        '
        Me.lblQuantityPercent.Location = New System.Drawing.Point(8, 48)
        Me.lblQuantityPercent.Name = "lblQuantityPercent"
        Me.lblQuantityPercent.Size = New System.Drawing.Size(92, 16)
        Me.lblQuantityPercent.TabIndex = 81
        Me.lblQuantityPercent.Text = "Percent:"
        '
        'optOrderActionSell
        '
        Me.optOrderActionSell.Appearance = System.Windows.Forms.Appearance.Button
        Me.optOrderActionSell.Location = New System.Drawing.Point(174, 16)
        Me.optOrderActionSell.Name = "optOrderActionSell"
        Me.optOrderActionSell.Size = New System.Drawing.Size(64, 24)
        Me.optOrderActionSell.TabIndex = 11
        Me.optOrderActionSell.Text = "Sell"
        Me.optOrderActionSell.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'optOrderActionBuy
        '
        Me.optOrderActionBuy.Appearance = System.Windows.Forms.Appearance.Button
        Me.optOrderActionBuy.Location = New System.Drawing.Point(104, 16)
        Me.optOrderActionBuy.Name = "optOrderActionBuy"
        Me.optOrderActionBuy.Size = New System.Drawing.Size(64, 24)
        Me.optOrderActionBuy.TabIndex = 10
        Me.optOrderActionBuy.Text = "Buy"
        Me.optOrderActionBuy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTrade
        '
        Me.lblTrade.Location = New System.Drawing.Point(8, 20)
        Me.lblTrade.Name = "lblTrade"
        Me.lblTrade.Size = New System.Drawing.Size(92, 16)
        Me.lblTrade.TabIndex = 76
        Me.lblTrade.Text = "Trade:"
        '
        'pnlOrders
        '
        Me.pnlOrders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlOrders.AutoScroll = True
        Me.pnlOrders.AutoScrollMargin = New System.Drawing.Size(2, 2)
        Me.pnlOrders.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlOrders.Controls.Add(Me.fraOrderParams)
        Me.pnlOrders.Controls.Add(Me.tdbOrders)
        Me.pnlOrders.Location = New System.Drawing.Point(2, 96)
        Me.pnlOrders.Name = "pnlOrders"
        Me.pnlOrders.Size = New System.Drawing.Size(299, 201)
        Me.pnlOrders.TabIndex = 25
        '
        'fraOrderParams
        '
        Me.fraOrderParams.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraOrderParams.Controls.Add(Me.chkAllorNone)
        Me.fraOrderParams.Controls.Add(Me.lblAllorNone)
        Me.fraOrderParams.Controls.Add(Me.lblUSEastern)
        Me.fraOrderParams.Controls.Add(Me.ctlTimePicker)
        Me.fraOrderParams.Controls.Add(Me.chkTimeTrigger)
        Me.fraOrderParams.Controls.Add(Me.lblTimeTrigger)
        Me.fraOrderParams.Controls.Add(Me.lblTrailUnits)
        Me.fraOrderParams.Controls.Add(Me.lblTrailOffset)
        Me.fraOrderParams.Controls.Add(Me.cmbTrailOffset)
        Me.fraOrderParams.Controls.Add(Me.cmbTrailUnits)
        Me.fraOrderParams.Controls.Add(Me.txtTrailQuantity)
        Me.fraOrderParams.Controls.Add(Me.lblTrailQuantity)
        Me.fraOrderParams.Controls.Add(Me.fraVirtualTiedOptions)
        Me.fraOrderParams.Controls.Add(Me.lblLimitUnits)
        Me.fraOrderParams.Controls.Add(Me.lblStopQuantity)
        Me.fraOrderParams.Controls.Add(Me.txtStopQuantity)
        Me.fraOrderParams.Controls.Add(Me.cmbOrderRoutes)
        Me.fraOrderParams.Controls.Add(Me.lblOrderRoute)
        Me.fraOrderParams.Controls.Add(Me.txtPeriodsInForce)
        Me.fraOrderParams.Controls.Add(Me.lblPeriodsInForce)
        Me.fraOrderParams.Controls.Add(Me.cmbOrderTIFs)
        Me.fraOrderParams.Controls.Add(Me.lblTimeInForce)
        Me.fraOrderParams.Controls.Add(Me.txtOrderATRPeriods)
        Me.fraOrderParams.Controls.Add(Me.lblATRPeriods)
        Me.fraOrderParams.Controls.Add(Me.lblLimitOffset)
        Me.fraOrderParams.Controls.Add(Me.cmbLimitOffset)
        Me.fraOrderParams.Controls.Add(Me.cmbLimitUnits)
        Me.fraOrderParams.Controls.Add(Me.txtLimitQuantity)
        Me.fraOrderParams.Controls.Add(Me.lblLimitQuantity)
        Me.fraOrderParams.Controls.Add(Me.lblStopOffset)
        Me.fraOrderParams.Controls.Add(Me.cmbStopOffset)
        Me.fraOrderParams.Controls.Add(Me.lblStopUnits)
        Me.fraOrderParams.Controls.Add(Me.cmbStopUnits)
        Me.fraOrderParams.Location = New System.Drawing.Point(4, 116)
        Me.fraOrderParams.Name = "fraOrderParams"
        Me.fraOrderParams.Size = New System.Drawing.Size(MIN_WIDTH, 451)
        Me.fraOrderParams.TabIndex = 83
        Me.fraOrderParams.TabStop = False
        Me.fraOrderParams.Text = "Parameters"
        '
        'chkAllorNone
        '
        Me.chkAllorNone.Location = New System.Drawing.Point(104, 382)
        Me.chkAllorNone.Name = "chkAllorNone"
        Me.chkAllorNone.Size = New System.Drawing.Size(164, 20)
        Me.chkAllorNone.TabIndex = 95
        Me.chkAllorNone.Text = "Use All or None fill option."
        '
        'lblAllorNone
        '
        Me.lblAllorNone.Location = New System.Drawing.Point(8, 384)
        Me.lblAllorNone.Name = "lblAllorNone"
        Me.lblAllorNone.Size = New System.Drawing.Size(92, 16)
        Me.lblAllorNone.TabIndex = 94
        Me.lblAllorNone.Text = "All or None:"
        '
        'lblUSEastern
        '
        Me.lblUSEastern.Location = New System.Drawing.Point(196, 360)
        Me.lblUSEastern.Name = "lblUSEastern"
        Me.lblUSEastern.Size = New System.Drawing.Size(72, 16)
        Me.lblUSEastern.TabIndex = 93
        Me.lblUSEastern.Text = "US Eastern"
        '
        'ctlTimePicker
        '
        Me.ctlTimePicker.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.ctlTimePicker.Location = New System.Drawing.Point(104, 356)
        Me.ctlTimePicker.MaxDate = New Date(1970, 1, 1, 16, 0, 0, 0)
        Me.ctlTimePicker.MinDate = New Date(1970, 1, 1, 9, 30, 0, 0)
        Me.ctlTimePicker.Name = "ctlTimePicker"
        Me.ctlTimePicker.ShowUpDown = True
        Me.ctlTimePicker.Size = New System.Drawing.Size(88, 20)
        Me.ctlTimePicker.TabIndex = 92
        Me.ctlTimePicker.Value = New Date(1970, 1, 1, 9, 30, 0, 0)
        '
        'chkTimeTrigger
        '
        Me.chkTimeTrigger.Location = New System.Drawing.Point(104, 332)
        Me.chkTimeTrigger.Name = "chkTimeTrigger"
        Me.chkTimeTrigger.Size = New System.Drawing.Size(164, 20)
        Me.chkTimeTrigger.TabIndex = 91
        Me.chkTimeTrigger.Text = "Use time trigger."
        '
        'lblTimeTrigger
        '
        Me.lblTimeTrigger.Location = New System.Drawing.Point(8, 334)
        Me.lblTimeTrigger.Name = "lblTimeTrigger"
        Me.lblTimeTrigger.Size = New System.Drawing.Size(92, 16)
        Me.lblTimeTrigger.TabIndex = 90
        Me.lblTimeTrigger.Text = "Time Trigger:"
        '
        'lblTrailUnits
        '
        Me.lblTrailUnits.Location = New System.Drawing.Point(7, 164)
        Me.lblTrailUnits.Name = "lblTrailUnits"
        Me.lblTrailUnits.Size = New System.Drawing.Size(92, 16)
        Me.lblTrailUnits.TabIndex = 88
        Me.lblTrailUnits.Text = "Trail Units:"
        '
        'lblTrailOffset
        '
        Me.lblTrailOffset.Location = New System.Drawing.Point(7, 212)
        Me.lblTrailOffset.Name = "lblTrailOffset"
        Me.lblTrailOffset.Size = New System.Drawing.Size(92, 16)
        Me.lblTrailOffset.TabIndex = 89
        Me.lblTrailOffset.Text = "Trail Offset:"
        '
        'cmbTrailOffset
        '
        Me.cmbTrailOffset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTrailOffset.Location = New System.Drawing.Point(103, 208)
        Me.cmbTrailOffset.Name = "cmbTrailOffset"
        Me.cmbTrailOffset.Size = New System.Drawing.Size(166, 21)
        Me.cmbTrailOffset.TabIndex = 86
        '
        'cmbTrailUnits
        '
        Me.cmbTrailUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTrailUnits.Location = New System.Drawing.Point(103, 160)
        Me.cmbTrailUnits.Name = "cmbTrailUnits"
        Me.cmbTrailUnits.Size = New System.Drawing.Size(166, 21)
        Me.cmbTrailUnits.TabIndex = 84
        '
        'txtTrailQuantity
        '
        Me.txtTrailQuantity.Location = New System.Drawing.Point(103, 184)
        Me.txtTrailQuantity.MaxLength = 255
        Me.txtTrailQuantity.Name = "txtTrailQuantity"
        Me.txtTrailQuantity.Size = New System.Drawing.Size(64, 20)
        Me.txtTrailQuantity.TabIndex = 85
        Me.txtTrailQuantity.Text = "0"
        '
        'lblTrailQuantity
        '
        Me.lblTrailQuantity.Location = New System.Drawing.Point(7, 188)
        Me.lblTrailQuantity.Name = "lblTrailQuantity"
        Me.lblTrailQuantity.Size = New System.Drawing.Size(92, 16)
        Me.lblTrailQuantity.TabIndex = 87
        Me.lblTrailQuantity.Text = "Trail Quantity:"
        '
        'fraVirtualTiedOptions
        '
        Me.fraVirtualTiedOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraVirtualTiedOptions.Controls.Add(Me.chkUseOutOfSession)
        Me.fraVirtualTiedOptions.Location = New System.Drawing.Point(4, 404)
        Me.fraVirtualTiedOptions.Name = "fraVirtualTiedOptions"
        Me.fraVirtualTiedOptions.Size = New System.Drawing.Size(268, 44)
        Me.fraVirtualTiedOptions.TabIndex = 77
        Me.fraVirtualTiedOptions.TabStop = False
        Me.fraVirtualTiedOptions.Text = "Orders tied to virtual condition options:"
        '
        'chkUseOutOfSession
        '
        Me.chkUseOutOfSession.Location = New System.Drawing.Point(4, 20)
        Me.chkUseOutOfSession.Name = "chkUseOutOfSession"
        Me.chkUseOutOfSession.Size = New System.Drawing.Size(260, 20)
        Me.chkUseOutOfSession.TabIndex = 76
        Me.chkUseOutOfSession.Text = "Update level based on after-session trading."
        '
        'lblLimitUnits
        '
        Me.lblLimitUnits.Location = New System.Drawing.Point(8, 92)
        Me.lblLimitUnits.Name = "lblLimitUnits"
        Me.lblLimitUnits.Size = New System.Drawing.Size(92, 16)
        Me.lblLimitUnits.TabIndex = 67
        Me.lblLimitUnits.Text = "Limit Units:"
        '
        'lblStopQuantity
        '
        Me.lblStopQuantity.Location = New System.Drawing.Point(8, 44)
        Me.lblStopQuantity.Name = "lblStopQuantity"
        Me.lblStopQuantity.Size = New System.Drawing.Size(92, 16)
        Me.lblStopQuantity.TabIndex = 55
        Me.lblStopQuantity.Text = "Stop Quantity:"
        '
        'txtStopQuantity
        '
        Me.txtStopQuantity.Location = New System.Drawing.Point(104, 40)
        Me.txtStopQuantity.MaxLength = 255
        Me.txtStopQuantity.Name = "txtStopQuantity"
        Me.txtStopQuantity.Size = New System.Drawing.Size(64, 20)
        Me.txtStopQuantity.TabIndex = 15
        Me.txtStopQuantity.Text = "0"
        '
        'cmbOrderRoutes
        '
        Me.cmbOrderRoutes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderRoutes.Location = New System.Drawing.Point(104, 304)
        Me.cmbOrderRoutes.Name = "cmbOrderRoutes"
        Me.cmbOrderRoutes.Size = New System.Drawing.Size(166, 21)
        Me.cmbOrderRoutes.TabIndex = 23
        '
        'lblOrderRoute
        '
        Me.lblOrderRoute.Location = New System.Drawing.Point(8, 308)
        Me.lblOrderRoute.Name = "lblOrderRoute"
        Me.lblOrderRoute.Size = New System.Drawing.Size(92, 16)
        Me.lblOrderRoute.TabIndex = 75
        Me.lblOrderRoute.Text = "Order Route:"
        '
        'txtPeriodsInForce
        '
        Me.txtPeriodsInForce.Location = New System.Drawing.Point(104, 280)
        Me.txtPeriodsInForce.MaxLength = 6
        Me.txtPeriodsInForce.Name = "txtPeriodsInForce"
        Me.txtPeriodsInForce.Size = New System.Drawing.Size(64, 20)
        Me.txtPeriodsInForce.TabIndex = 22
        Me.txtPeriodsInForce.Text = "0"
        '
        'lblPeriodsInForce
        '
        Me.lblPeriodsInForce.Location = New System.Drawing.Point(8, 284)
        Me.lblPeriodsInForce.Name = "lblPeriodsInForce"
        Me.lblPeriodsInForce.Size = New System.Drawing.Size(92, 16)
        Me.lblPeriodsInForce.TabIndex = 73
        Me.lblPeriodsInForce.Text = "Periods in Force:"
        '
        'cmbOrderTIFs
        '
        Me.cmbOrderTIFs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderTIFs.Location = New System.Drawing.Point(104, 256)
        Me.cmbOrderTIFs.Name = "cmbOrderTIFs"
        Me.cmbOrderTIFs.Size = New System.Drawing.Size(166, 21)
        Me.cmbOrderTIFs.TabIndex = 21
        '
        'lblTimeInForce
        '
        Me.lblTimeInForce.Location = New System.Drawing.Point(8, 260)
        Me.lblTimeInForce.Name = "lblTimeInForce"
        Me.lblTimeInForce.Size = New System.Drawing.Size(92, 16)
        Me.lblTimeInForce.TabIndex = 71
        Me.lblTimeInForce.Text = "Time in Force:"
        '
        'txtOrderATRPeriods
        '
        Me.txtOrderATRPeriods.Location = New System.Drawing.Point(104, 232)
        Me.txtOrderATRPeriods.MaxLength = 6
        Me.txtOrderATRPeriods.Name = "txtOrderATRPeriods"
        Me.txtOrderATRPeriods.Size = New System.Drawing.Size(64, 20)
        Me.txtOrderATRPeriods.TabIndex = 20
        Me.txtOrderATRPeriods.Text = "0"
        '
        'lblATRPeriods
        '
        Me.lblATRPeriods.Location = New System.Drawing.Point(8, 236)
        Me.lblATRPeriods.Name = "lblATRPeriods"
        Me.lblATRPeriods.Size = New System.Drawing.Size(92, 16)
        Me.lblATRPeriods.TabIndex = 69
        Me.lblATRPeriods.Text = "ATR Periods:"
        '
        'lblLimitOffset
        '
        Me.lblLimitOffset.Location = New System.Drawing.Point(8, 140)
        Me.lblLimitOffset.Name = "lblLimitOffset"
        Me.lblLimitOffset.Size = New System.Drawing.Size(92, 16)
        Me.lblLimitOffset.TabIndex = 68
        Me.lblLimitOffset.Text = "Limit Offset:"
        '
        'cmbLimitOffset
        '
        Me.cmbLimitOffset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLimitOffset.Location = New System.Drawing.Point(104, 136)
        Me.cmbLimitOffset.Name = "cmbLimitOffset"
        Me.cmbLimitOffset.Size = New System.Drawing.Size(166, 21)
        Me.cmbLimitOffset.TabIndex = 19
        '
        'cmbLimitUnits
        '
        Me.cmbLimitUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLimitUnits.Location = New System.Drawing.Point(104, 88)
        Me.cmbLimitUnits.Name = "cmbLimitUnits"
        Me.cmbLimitUnits.Size = New System.Drawing.Size(166, 21)
        Me.cmbLimitUnits.TabIndex = 17
        '
        'txtLimitQuantity
        '
        Me.txtLimitQuantity.Location = New System.Drawing.Point(104, 112)
        Me.txtLimitQuantity.MaxLength = 255
        Me.txtLimitQuantity.Name = "txtLimitQuantity"
        Me.txtLimitQuantity.Size = New System.Drawing.Size(64, 20)
        Me.txtLimitQuantity.TabIndex = 18
        Me.txtLimitQuantity.Text = "0"
        '
        'lblLimitQuantity
        '
        Me.lblLimitQuantity.Location = New System.Drawing.Point(8, 116)
        Me.lblLimitQuantity.Name = "lblLimitQuantity"
        Me.lblLimitQuantity.Size = New System.Drawing.Size(92, 16)
        Me.lblLimitQuantity.TabIndex = 62
        Me.lblLimitQuantity.Text = "Limit Quantity:"
        '
        'lblStopOffset
        '
        Me.lblStopOffset.Location = New System.Drawing.Point(8, 68)
        Me.lblStopOffset.Name = "lblStopOffset"
        Me.lblStopOffset.Size = New System.Drawing.Size(92, 16)
        Me.lblStopOffset.TabIndex = 61
        Me.lblStopOffset.Text = "Stop Offset:"
        '
        'cmbStopOffset
        '
        Me.cmbStopOffset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStopOffset.Location = New System.Drawing.Point(104, 64)
        Me.cmbStopOffset.Name = "cmbStopOffset"
        Me.cmbStopOffset.Size = New System.Drawing.Size(166, 21)
        Me.cmbStopOffset.TabIndex = 16
        '
        'lblStopUnits
        '
        Me.lblStopUnits.Location = New System.Drawing.Point(8, 20)
        Me.lblStopUnits.Name = "lblStopUnits"
        Me.lblStopUnits.Size = New System.Drawing.Size(92, 16)
        Me.lblStopUnits.TabIndex = 59
        Me.lblStopUnits.Text = "Stop Units:"
        '
        'cmbStopUnits
        '
        Me.cmbStopUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStopUnits.Location = New System.Drawing.Point(104, 16)
        Me.cmbStopUnits.Name = "cmbStopUnits"
        Me.cmbStopUnits.Size = New System.Drawing.Size(166, 21)
        Me.cmbStopUnits.TabIndex = 14
        '
        'tdbOrders
        '
        Me.tdbOrders.AllowArrows = False
        Me.tdbOrders.AllowColMove = False
        Me.tdbOrders.AllowColSelect = False
        Me.tdbOrders.AllowFilter = False
        Me.tdbOrders.AllowRowSelect = False
        Me.tdbOrders.AllowSort = False
        Me.tdbOrders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbOrders.ExtendRightColumn = True
        Me.tdbOrders.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbOrders.Images.Add(CType(resources.GetObject("tdbOrders.Images"), System.Drawing.Image))
        Me.tdbOrders.Location = New System.Drawing.Point(4, 4)
        Me.tdbOrders.Name = "tdbOrders"
        Me.tdbOrders.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbOrders.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbOrders.PreviewInfo.ZoomFactor = 75
        Me.tdbOrders.PrintInfo.PageSettings = CType(resources.GetObject("tdbOrders.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbOrders.RecordSelectors = False
        Me.tdbOrders.Size = New System.Drawing.Size(MIN_WIDTH, 108)
        Me.tdbOrders.TabIndex = 9
        Me.tdbOrders.Text = "C1TrueDBGrid1"
        Me.tdbOrders.PropBag = resources.GetString("tdbOrders.PropBag")
        '
        'mnuTradePlan
        '
        Me.mnuTradePlan.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuInsertStep, Me.mnuDeleteStep, Me.mnuStartStep, Me.mnuAddCondition, Me.mnuRemoveCondition})
        '
        'mnuInsertStep
        '
        Me.mnuInsertStep.Index = 0
        Me.mnuInsertStep.Text = "Insert Step"
        '
        'mnuDeleteStep
        '
        Me.mnuDeleteStep.Index = 1
        Me.mnuDeleteStep.Text = "Delete Step"
        '
        'mnuStartStep
        '
        Me.mnuStartStep.Index = 2
        Me.mnuStartStep.Text = "Start Step"
        '
        'mnuAddCondition
        '
        Me.mnuAddCondition.Index = 3
        Me.mnuAddCondition.Text = "Add Condition"
        '
        'mnuRemoveCondition
        '
        Me.mnuRemoveCondition.Index = 4
        Me.mnuRemoveCondition.Text = "Remove Condition"
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.fraVirtuals)
        Me.pnlBottom.Controls.Add(Me.fraOrders)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 252)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(612, 300)
        Me.pnlBottom.TabIndex = 25
        '
        'SplitterMiddle
        '
        Me.SplitterMiddle.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitterMiddle.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SplitterMiddle.Location = New System.Drawing.Point(0, 244)
        Me.SplitterMiddle.Name = "SplitterMiddle"
        Me.SplitterMiddle.Size = New System.Drawing.Size(612, 8)
        Me.SplitterMiddle.TabIndex = 26
        Me.SplitterMiddle.TabStop = False
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.fraTradePlanView)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(612, 244)
        Me.pnlTop.TabIndex = 27
        '
        'ctlTradePlanEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.SplitterMiddle)
        Me.Controls.Add(Me.pnlBottom)
        Me.Name = "ctlTradePlanEditor"
        Me.Size = New System.Drawing.Size(612, 552)
        Me.fraTradePlanView.ResumeLayout(False)
        CType(Me.tdbTPView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraVirtuals.ResumeLayout(False)
        Me.pnlVirtuals.ResumeLayout(False)
        CType(Me.tdbVirtuals, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraStopParams.ResumeLayout(False)
        Me.fraAdjustEntryStop.ResumeLayout(False)
        Me.fraThresholdStop.ResumeLayout(False)
        Me.fraBaseStop.ResumeLayout(False)
        CType(Me.tdbStopParams, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraAdjustStop.ResumeLayout(False)
        Me.fraVBAEditor.ResumeLayout(False)
        Me.fraOrders.ResumeLayout(False)
        Me.fraOrders.PerformLayout()
        Me.pnlOrders.ResumeLayout(False)
        Me.fraOrderParams.ResumeLayout(False)
        Me.fraOrderParams.PerformLayout()
        Me.fraVirtualTiedOptions.ResumeLayout(False)
        CType(Me.tdbOrders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region ' Windows Form Designer generated code 


End Class 'ctlTradePlanEditor
