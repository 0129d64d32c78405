Partial Class frmPortfolioSimulationSettings
    Inherits AlbeTix.frmBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.tabsMain = New System.Windows.Forms.TabControl
        Me.tabTradeSource = New System.Windows.Forms.TabPage
        Me.cmbList = New System.Windows.Forms.ComboBox
        Me.cmbSymbol = New System.Windows.Forms.ComboBox
        Me.optSymbol = New System.Windows.Forms.RadioButton
        Me.lblctlCmbPC1 = New System.Windows.Forms.Label
        Me.lblTimeFrame = New System.Windows.Forms.Label
        Me.cmbStrategy = New System.Windows.Forms.ComboBox
        Me.lblStrategy = New System.Windows.Forms.Label
        Me.cmbAccount = New System.Windows.Forms.ComboBox
        Me.optFocusList = New System.Windows.Forms.RadioButton
        Me.optPortfolio = New System.Windows.Forms.RadioButton
        Me.tabAccountSettings = New System.Windows.Forms.TabPage
        Me.lblLeverageX = New System.Windows.Forms.Label
        Me.txtAdvisorFilter = New System.Windows.Forms.TextBox
        Me.chkAdvisorFilter = New System.Windows.Forms.CheckBox
        Me.txtStartingBalance = New System.Windows.Forms.TextBox
        Me.txtLeverage = New System.Windows.Forms.TextBox
        Me.lblLeverage = New System.Windows.Forms.Label
        Me.lblStartingBalance = New System.Windows.Forms.Label
        Me.tabTrading = New System.Windows.Forms.TabPage
        Me.chkReUseIntradayMoney = New System.Windows.Forms.CheckBox
        Me.fraAllocationConstraints = New System.Windows.Forms.GroupBox
        Me.chkMaxPercent = New System.Windows.Forms.CheckBox
        Me.txtTradeinIncrementsOf = New System.Windows.Forms.TextBox
        Me.txtMaxAmount = New System.Windows.Forms.TextBox
        Me.txtMinAmount = New System.Windows.Forms.TextBox
        Me.txtMaxShares = New System.Windows.Forms.TextBox
        Me.txtMinShares = New System.Windows.Forms.TextBox
        Me.txtMaxPercent = New System.Windows.Forms.TextBox
        Me.txtMinPercent = New System.Windows.Forms.TextBox
        Me.chkTradeinIncrementsOf = New System.Windows.Forms.CheckBox
        Me.chkMaxAmount = New System.Windows.Forms.CheckBox
        Me.chkMinAmount = New System.Windows.Forms.CheckBox
        Me.chkMaxShares = New System.Windows.Forms.CheckBox
        Me.chkMinShares = New System.Windows.Forms.CheckBox
        Me.chkMinPercent = New System.Windows.Forms.CheckBox
        Me.fraMethodAllocation = New System.Windows.Forms.GroupBox
        Me.optAllocationTotal = New System.Windows.Forms.RadioButton
        Me.optAllocationPerTrade = New System.Windows.Forms.RadioButton
        Me.tabTestPeriod = New System.Windows.Forms.TabPage
        Me.lblFrom = New System.Windows.Forms.Label
        Me.lblTo = New System.Windows.Forms.Label
        Me.optDateRange = New System.Windows.Forms.RadioButton
        Me.optBTFT = New System.Windows.Forms.RadioButton
        Me.optForwardTest = New System.Windows.Forms.RadioButton
        Me.optBackTest = New System.Windows.Forms.RadioButton
        Me.txtEndDate = New System.Windows.Forms.TextBox
        Me.txtStartDate = New System.Windows.Forms.TextBox
        Me.tabConstraints = New System.Windows.Forms.TabPage
        Me.txtReturnDrawDownRatio = New System.Windows.Forms.TextBox
        Me.chkReturnDrawdownRatio = New System.Windows.Forms.CheckBox
        Me.chkProfitFactor = New System.Windows.Forms.CheckBox
        Me.chkWorstTrade = New System.Windows.Forms.CheckBox
        Me.chkWorstDrawdown = New System.Windows.Forms.CheckBox
        Me.txtWorstTrade = New System.Windows.Forms.TextBox
        Me.txtWorstDrawdown = New System.Windows.Forms.TextBox
        Me.txtProfitFactor = New System.Windows.Forms.TextBox
        Me.lblWorstTrade = New System.Windows.Forms.Label
        Me.lblWorstDrawdown = New System.Windows.Forms.Label
        Me.tabCommissions = New System.Windows.Forms.TabPage
        Me.panMaxUnit = New System.Windows.Forms.Panel
        Me.optMaxPercent = New System.Windows.Forms.RadioButton
        Me.optMaxDollar = New System.Windows.Forms.RadioButton
        Me.chkMinPerTrade = New System.Windows.Forms.CheckBox
        Me.txtMinPerTrade = New System.Windows.Forms.TextBox
        Me.chkMaxPerTrade = New System.Windows.Forms.CheckBox
        Me.chkIncremental = New System.Windows.Forms.CheckBox
        Me.lblIncremental = New System.Windows.Forms.Label
        Me.txtIncrementalLimit = New System.Windows.Forms.TextBox
        Me.panIncrementalUnit = New System.Windows.Forms.Panel
        Me.optIncrementalPercent = New System.Windows.Forms.RadioButton
        Me.optIncrementalDollar = New System.Windows.Forms.RadioButton
        Me.txtIncremental = New System.Windows.Forms.TextBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.optOptionsDollar = New System.Windows.Forms.RadioButton
        Me.optOptionsPercent = New System.Windows.Forms.RadioButton
        Me.panFuturesUnit = New System.Windows.Forms.Panel
        Me.optFuturesDollar = New System.Windows.Forms.RadioButton
        Me.optFuturesPercent = New System.Windows.Forms.RadioButton
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.optFundsDollar = New System.Windows.Forms.RadioButton
        Me.optFundsPercent = New System.Windows.Forms.RadioButton
        Me.panFuturesPer = New System.Windows.Forms.Panel
        Me.optFuturesTrade = New System.Windows.Forms.RadioButton
        Me.optFuturesContract = New System.Windows.Forms.RadioButton
        Me.panStocksPer = New System.Windows.Forms.Panel
        Me.optStocksShare = New System.Windows.Forms.RadioButton
        Me.optStocksTrade = New System.Windows.Forms.RadioButton
        Me.txtOptions = New System.Windows.Forms.TextBox
        Me.lblOptions = New System.Windows.Forms.Label
        Me.txtFutures = New System.Windows.Forms.TextBox
        Me.txtFunds = New System.Windows.Forms.TextBox
        Me.txtMaxPerTrade = New System.Windows.Forms.TextBox
        Me.txtStocks = New System.Windows.Forms.TextBox
        Me.lblFutures = New System.Windows.Forms.Label
        Me.lblFunds = New System.Windows.Forms.Label
        Me.lblStocks = New System.Windows.Forms.Label
        Me.panStocksUnit = New System.Windows.Forms.Panel
        Me.optStocksPercent = New System.Windows.Forms.RadioButton
        Me.optStocksDollar = New System.Windows.Forms.RadioButton
        Me.lblMinPerTrade = New System.Windows.Forms.Label
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tabTradeSelection = New System.Windows.Forms.TabPage
        Me.fraRankTradesBy = New System.Windows.Forms.GroupBox
        Me.cmbRank0 = New System.Windows.Forms.ComboBox
        Me.cmbDirection0 = New System.Windows.Forms.ComboBox
        Me.cmbDirection1 = New System.Windows.Forms.ComboBox
        Me.cmbRank1 = New System.Windows.Forms.ComboBox
        Me.cmbDirection2 = New System.Windows.Forms.ComboBox
        Me.cmbRank2 = New System.Windows.Forms.ComboBox
        Me.cmbDirection3 = New System.Windows.Forms.ComboBox
        Me.cmbRank3 = New System.Windows.Forms.ComboBox
        Me.cmbDirection4 = New System.Windows.Forms.ComboBox
        Me.cmbRank4 = New System.Windows.Forms.ComboBox
        Me.tabsMain.SuspendLayout()
        Me.tabTradeSource.SuspendLayout()
        Me.tabAccountSettings.SuspendLayout()
        Me.tabTrading.SuspendLayout()
        Me.fraAllocationConstraints.SuspendLayout()
        Me.fraMethodAllocation.SuspendLayout()
        Me.tabTestPeriod.SuspendLayout()
        Me.tabConstraints.SuspendLayout()
        Me.tabCommissions.SuspendLayout()
        Me.panMaxUnit.SuspendLayout()
        Me.panIncrementalUnit.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.panFuturesUnit.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.panFuturesPer.SuspendLayout()
        Me.panStocksPer.SuspendLayout()
        Me.panStocksUnit.SuspendLayout()
        Me.tabTradeSelection.SuspendLayout()
        Me.fraRankTradesBy.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabsMain
        '
        Me.tabsMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabsMain.Controls.Add(Me.tabTradeSource)
        Me.tabsMain.Controls.Add(Me.tabAccountSettings)
        Me.tabsMain.Controls.Add(Me.tabTrading)
        Me.tabsMain.Controls.Add(Me.tabTestPeriod)
        Me.tabsMain.Controls.Add(Me.tabConstraints)
        Me.tabsMain.Controls.Add(Me.tabCommissions)
        Me.tabsMain.Controls.Add(Me.tabTradeSelection)
        Me.tabsMain.Location = New System.Drawing.Point(4, 4)
        Me.tabsMain.Name = "tabsMain"
        Me.tabsMain.SelectedIndex = 0
        Me.tabsMain.Size = New System.Drawing.Size(643, 242)
        Me.tabsMain.TabIndex = 1
        '
        'tabTradeSource
        '
        Me.tabTradeSource.Controls.Add(Me.cmbList)
        Me.tabTradeSource.Controls.Add(Me.cmbSymbol)
        Me.tabTradeSource.Controls.Add(Me.optSymbol)
        Me.tabTradeSource.Controls.Add(Me.lblctlCmbPC1)
        Me.tabTradeSource.Controls.Add(Me.lblTimeFrame)
        Me.tabTradeSource.Controls.Add(Me.cmbStrategy)
        Me.tabTradeSource.Controls.Add(Me.lblStrategy)
        Me.tabTradeSource.Controls.Add(Me.cmbAccount)
        Me.tabTradeSource.Controls.Add(Me.optFocusList)
        Me.tabTradeSource.Controls.Add(Me.optPortfolio)
        Me.tabTradeSource.Location = New System.Drawing.Point(4, 22)
        Me.tabTradeSource.Name = "tabTradeSource"
        Me.tabTradeSource.Size = New System.Drawing.Size(635, 216)
        Me.tabTradeSource.TabIndex = 1
        Me.tabTradeSource.Text = "Trade Source"
        '
        'cmbList
        '
        Me.cmbList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbList.Location = New System.Drawing.Point(140, 60)
        Me.cmbList.Name = "cmbList"
        Me.cmbList.Size = New System.Drawing.Size(228, 21)
        Me.cmbList.TabIndex = 5
        '
        'cmbSymbol
        '
        Me.cmbSymbol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSymbol.Location = New System.Drawing.Point(140, 32)
        Me.cmbSymbol.Name = "cmbSymbol"
        Me.cmbSymbol.Size = New System.Drawing.Size(228, 21)
        Me.cmbSymbol.TabIndex = 3
        '
        'optSymbol
        '
        Me.optSymbol.Location = New System.Drawing.Point(8, 36)
        Me.optSymbol.Name = "optSymbol"
        Me.optSymbol.Size = New System.Drawing.Size(100, 16)
        Me.optSymbol.TabIndex = 2
        Me.optSymbol.Text = "Single symbol:"
        '
        'lblctlCmbPC1
        '
        Me.lblctlCmbPC1.Location = New System.Drawing.Point(140, 132)
        Me.lblctlCmbPC1.Name = "lblctlCmbPC1"
        Me.lblctlCmbPC1.Size = New System.Drawing.Size(228, 21)
        Me.lblctlCmbPC1.TabIndex = 9
        Me.lblctlCmbPC1.Text = "ctlCmbPC1"
        Me.lblctlCmbPC1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlCmbPC1.Visible = False
        '
        'lblTimeFrame
        '
        Me.lblTimeFrame.Location = New System.Drawing.Point(8, 136)
        Me.lblTimeFrame.Name = "lblTimeFrame"
        Me.lblTimeFrame.Size = New System.Drawing.Size(108, 16)
        Me.lblTimeFrame.TabIndex = 8
        Me.lblTimeFrame.Text = "TimeFrame:"
        '
        'cmbStrategy
        '
        Me.cmbStrategy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStrategy.Location = New System.Drawing.Point(140, 104)
        Me.cmbStrategy.Name = "cmbStrategy"
        Me.cmbStrategy.Size = New System.Drawing.Size(228, 21)
        Me.cmbStrategy.TabIndex = 7
        '
        'lblStrategy
        '
        Me.lblStrategy.Location = New System.Drawing.Point(8, 108)
        Me.lblStrategy.Name = "lblStrategy"
        Me.lblStrategy.Size = New System.Drawing.Size(108, 16)
        Me.lblStrategy.TabIndex = 6
        Me.lblStrategy.Text = "Strategy:"
        '
        'cmbAccount
        '
        Me.cmbAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAccount.Location = New System.Drawing.Point(140, 4)
        Me.cmbAccount.Name = "cmbAccount"
        Me.cmbAccount.Size = New System.Drawing.Size(228, 21)
        Me.cmbAccount.TabIndex = 1
        '
        'optFocusList
        '
        Me.optFocusList.Location = New System.Drawing.Point(8, 64)
        Me.optFocusList.Name = "optFocusList"
        Me.optFocusList.Size = New System.Drawing.Size(100, 16)
        Me.optFocusList.TabIndex = 4
        Me.optFocusList.Text = "FocusList"
        '
        'optPortfolio
        '
        Me.optPortfolio.Location = New System.Drawing.Point(8, 8)
        Me.optPortfolio.Name = "optPortfolio"
        Me.optPortfolio.Size = New System.Drawing.Size(100, 16)
        Me.optPortfolio.TabIndex = 0
        Me.optPortfolio.Text = "Portfolio"
        '
        'tabAccountSettings
        '
        Me.tabAccountSettings.Controls.Add(Me.lblLeverageX)
        Me.tabAccountSettings.Controls.Add(Me.txtAdvisorFilter)
        Me.tabAccountSettings.Controls.Add(Me.chkAdvisorFilter)
        Me.tabAccountSettings.Controls.Add(Me.txtStartingBalance)
        Me.tabAccountSettings.Controls.Add(Me.txtLeverage)
        Me.tabAccountSettings.Controls.Add(Me.lblLeverage)
        Me.tabAccountSettings.Controls.Add(Me.lblStartingBalance)
        Me.tabAccountSettings.Location = New System.Drawing.Point(4, 22)
        Me.tabAccountSettings.Name = "tabAccountSettings"
        Me.tabAccountSettings.Size = New System.Drawing.Size(635, 216)
        Me.tabAccountSettings.TabIndex = 5
        Me.tabAccountSettings.Text = "Account Settings"
        '
        'lblLeverageX
        '
        Me.lblLeverageX.Location = New System.Drawing.Point(240, 32)
        Me.lblLeverageX.Name = "lblLeverageX"
        Me.lblLeverageX.Size = New System.Drawing.Size(16, 16)
        Me.lblLeverageX.TabIndex = 37
        Me.lblLeverageX.Text = "x"
        '
        'txtAdvisorFilter
        '
        Me.txtAdvisorFilter.Location = New System.Drawing.Point(188, 52)
        Me.txtAdvisorFilter.Name = "txtAdvisorFilter"
        Me.txtAdvisorFilter.Size = New System.Drawing.Size(48, 20)
        Me.txtAdvisorFilter.TabIndex = 2
        Me.txtAdvisorFilter.Text = "60"
        Me.txtAdvisorFilter.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkAdvisorFilter
        '
        Me.chkAdvisorFilter.Location = New System.Drawing.Point(8, 52)
        Me.chkAdvisorFilter.Name = "chkAdvisorFilter"
        Me.chkAdvisorFilter.Size = New System.Drawing.Size(176, 20)
        Me.chkAdvisorFilter.TabIndex = 27
        Me.chkAdvisorFilter.Text = "Advisor Rating Cutoff:"
        '
        'txtStartingBalance
        '
        Me.txtStartingBalance.Location = New System.Drawing.Point(188, 4)
        Me.txtStartingBalance.MaxLength = 15
        Me.txtStartingBalance.Name = "txtStartingBalance"
        Me.txtStartingBalance.Size = New System.Drawing.Size(48, 20)
        Me.txtStartingBalance.TabIndex = 0
        Me.txtStartingBalance.Text = "10000"
        Me.txtStartingBalance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtLeverage
        '
        Me.txtLeverage.Location = New System.Drawing.Point(188, 28)
        Me.txtLeverage.MaxLength = 15
        Me.txtLeverage.Name = "txtLeverage"
        Me.txtLeverage.Size = New System.Drawing.Size(48, 20)
        Me.txtLeverage.TabIndex = 1
        Me.txtLeverage.Text = "2"
        Me.txtLeverage.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblLeverage
        '
        Me.lblLeverage.Location = New System.Drawing.Point(8, 32)
        Me.lblLeverage.Name = "lblLeverage"
        Me.lblLeverage.Size = New System.Drawing.Size(108, 16)
        Me.lblLeverage.TabIndex = 29
        Me.lblLeverage.Text = "Leverage:"
        '
        'lblStartingBalance
        '
        Me.lblStartingBalance.Location = New System.Drawing.Point(8, 8)
        Me.lblStartingBalance.Name = "lblStartingBalance"
        Me.lblStartingBalance.Size = New System.Drawing.Size(108, 16)
        Me.lblStartingBalance.TabIndex = 25
        Me.lblStartingBalance.Text = "Starting Balance:"
        '
        'tabTrading
        '
        Me.tabTrading.Controls.Add(Me.chkReUseIntradayMoney)
        Me.tabTrading.Controls.Add(Me.fraAllocationConstraints)
        Me.tabTrading.Controls.Add(Me.fraMethodAllocation)
        Me.tabTrading.Location = New System.Drawing.Point(4, 22)
        Me.tabTrading.Name = "tabTrading"
        Me.tabTrading.Size = New System.Drawing.Size(635, 216)
        Me.tabTrading.TabIndex = 3
        Me.tabTrading.Text = "Trading Parameters"
        '
        'chkReUseIntradayMoney
        '
        Me.chkReUseIntradayMoney.Location = New System.Drawing.Point(248, 80)
        Me.chkReUseIntradayMoney.Name = "chkReUseIntradayMoney"
        Me.chkReUseIntradayMoney.Size = New System.Drawing.Size(268, 16)
        Me.chkReUseIntradayMoney.TabIndex = 21
        Me.chkReUseIntradayMoney.Text = "Reuse intraday money to enter new positions."
        '
        'fraAllocationConstraints
        '
        Me.fraAllocationConstraints.Controls.Add(Me.chkMaxPercent)
        Me.fraAllocationConstraints.Controls.Add(Me.txtTradeinIncrementsOf)
        Me.fraAllocationConstraints.Controls.Add(Me.txtMaxAmount)
        Me.fraAllocationConstraints.Controls.Add(Me.txtMinAmount)
        Me.fraAllocationConstraints.Controls.Add(Me.txtMaxShares)
        Me.fraAllocationConstraints.Controls.Add(Me.txtMinShares)
        Me.fraAllocationConstraints.Controls.Add(Me.txtMaxPercent)
        Me.fraAllocationConstraints.Controls.Add(Me.txtMinPercent)
        Me.fraAllocationConstraints.Controls.Add(Me.chkTradeinIncrementsOf)
        Me.fraAllocationConstraints.Controls.Add(Me.chkMaxAmount)
        Me.fraAllocationConstraints.Controls.Add(Me.chkMinAmount)
        Me.fraAllocationConstraints.Controls.Add(Me.chkMaxShares)
        Me.fraAllocationConstraints.Controls.Add(Me.chkMinShares)
        Me.fraAllocationConstraints.Controls.Add(Me.chkMinPercent)
        Me.fraAllocationConstraints.Location = New System.Drawing.Point(8, 4)
        Me.fraAllocationConstraints.Name = "fraAllocationConstraints"
        Me.fraAllocationConstraints.Size = New System.Drawing.Size(228, 208)
        Me.fraAllocationConstraints.TabIndex = 20
        Me.fraAllocationConstraints.TabStop = False
        Me.fraAllocationConstraints.Text = "Allocation Constraints"
        '
        'chkMaxPercent
        '
        Me.chkMaxPercent.Checked = True
        Me.chkMaxPercent.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMaxPercent.Location = New System.Drawing.Point(8, 44)
        Me.chkMaxPercent.Name = "chkMaxPercent"
        Me.chkMaxPercent.Size = New System.Drawing.Size(144, 16)
        Me.chkMaxPercent.TabIndex = 2
        Me.chkMaxPercent.Text = "Max Allocation %:"
        '
        'txtTradeinIncrementsOf
        '
        Me.txtTradeinIncrementsOf.Location = New System.Drawing.Point(172, 160)
        Me.txtTradeinIncrementsOf.MaxLength = 15
        Me.txtTradeinIncrementsOf.Name = "txtTradeinIncrementsOf"
        Me.txtTradeinIncrementsOf.Size = New System.Drawing.Size(48, 20)
        Me.txtTradeinIncrementsOf.TabIndex = 13
        Me.txtTradeinIncrementsOf.Text = "100"
        Me.txtTradeinIncrementsOf.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMaxAmount
        '
        Me.txtMaxAmount.Location = New System.Drawing.Point(172, 136)
        Me.txtMaxAmount.MaxLength = 15
        Me.txtMaxAmount.Name = "txtMaxAmount"
        Me.txtMaxAmount.Size = New System.Drawing.Size(48, 20)
        Me.txtMaxAmount.TabIndex = 11
        Me.txtMaxAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMinAmount
        '
        Me.txtMinAmount.Location = New System.Drawing.Point(172, 112)
        Me.txtMinAmount.MaxLength = 15
        Me.txtMinAmount.Name = "txtMinAmount"
        Me.txtMinAmount.Size = New System.Drawing.Size(48, 20)
        Me.txtMinAmount.TabIndex = 9
        Me.txtMinAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMaxShares
        '
        Me.txtMaxShares.Location = New System.Drawing.Point(172, 88)
        Me.txtMaxShares.MaxLength = 15
        Me.txtMaxShares.Name = "txtMaxShares"
        Me.txtMaxShares.Size = New System.Drawing.Size(48, 20)
        Me.txtMaxShares.TabIndex = 7
        Me.txtMaxShares.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMinShares
        '
        Me.txtMinShares.Location = New System.Drawing.Point(172, 64)
        Me.txtMinShares.MaxLength = 15
        Me.txtMinShares.Name = "txtMinShares"
        Me.txtMinShares.Size = New System.Drawing.Size(48, 20)
        Me.txtMinShares.TabIndex = 5
        Me.txtMinShares.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMaxPercent
        '
        Me.txtMaxPercent.Location = New System.Drawing.Point(172, 40)
        Me.txtMaxPercent.MaxLength = 15
        Me.txtMaxPercent.Name = "txtMaxPercent"
        Me.txtMaxPercent.Size = New System.Drawing.Size(48, 20)
        Me.txtMaxPercent.TabIndex = 3
        Me.txtMaxPercent.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMinPercent
        '
        Me.txtMinPercent.Location = New System.Drawing.Point(172, 16)
        Me.txtMinPercent.MaxLength = 15
        Me.txtMinPercent.Name = "txtMinPercent"
        Me.txtMinPercent.Size = New System.Drawing.Size(48, 20)
        Me.txtMinPercent.TabIndex = 1
        Me.txtMinPercent.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkTradeinIncrementsOf
        '
        Me.chkTradeinIncrementsOf.Location = New System.Drawing.Point(8, 164)
        Me.chkTradeinIncrementsOf.Name = "chkTradeinIncrementsOf"
        Me.chkTradeinIncrementsOf.Size = New System.Drawing.Size(144, 16)
        Me.chkTradeinIncrementsOf.TabIndex = 12
        Me.chkTradeinIncrementsOf.Text = "Trade in Increments of:"
        '
        'chkMaxAmount
        '
        Me.chkMaxAmount.Location = New System.Drawing.Point(8, 140)
        Me.chkMaxAmount.Name = "chkMaxAmount"
        Me.chkMaxAmount.Size = New System.Drawing.Size(144, 16)
        Me.chkMaxAmount.TabIndex = 10
        Me.chkMaxAmount.Text = "Max Amount:"
        '
        'chkMinAmount
        '
        Me.chkMinAmount.Location = New System.Drawing.Point(8, 116)
        Me.chkMinAmount.Name = "chkMinAmount"
        Me.chkMinAmount.Size = New System.Drawing.Size(144, 16)
        Me.chkMinAmount.TabIndex = 8
        Me.chkMinAmount.Text = "Min Amount:"
        '
        'chkMaxShares
        '
        Me.chkMaxShares.Location = New System.Drawing.Point(8, 92)
        Me.chkMaxShares.Name = "chkMaxShares"
        Me.chkMaxShares.Size = New System.Drawing.Size(144, 16)
        Me.chkMaxShares.TabIndex = 6
        Me.chkMaxShares.Text = "Max Shares:"
        '
        'chkMinShares
        '
        Me.chkMinShares.Location = New System.Drawing.Point(8, 68)
        Me.chkMinShares.Name = "chkMinShares"
        Me.chkMinShares.Size = New System.Drawing.Size(144, 16)
        Me.chkMinShares.TabIndex = 4
        Me.chkMinShares.Text = "Min Shares:"
        '
        'chkMinPercent
        '
        Me.chkMinPercent.Location = New System.Drawing.Point(8, 20)
        Me.chkMinPercent.Name = "chkMinPercent"
        Me.chkMinPercent.Size = New System.Drawing.Size(144, 16)
        Me.chkMinPercent.TabIndex = 0
        Me.chkMinPercent.Text = "Min Allocation %:"
        '
        'fraMethodAllocation
        '
        Me.fraMethodAllocation.Controls.Add(Me.optAllocationTotal)
        Me.fraMethodAllocation.Controls.Add(Me.optAllocationPerTrade)
        Me.fraMethodAllocation.Location = New System.Drawing.Point(244, 4)
        Me.fraMethodAllocation.Name = "fraMethodAllocation"
        Me.fraMethodAllocation.Size = New System.Drawing.Size(272, 68)
        Me.fraMethodAllocation.TabIndex = 19
        Me.fraMethodAllocation.TabStop = False
        Me.fraMethodAllocation.Text = "Allocation Method Specifies"
        '
        'optAllocationTotal
        '
        Me.optAllocationTotal.Location = New System.Drawing.Point(8, 44)
        Me.optAllocationTotal.Name = "optAllocationTotal"
        Me.optAllocationTotal.Size = New System.Drawing.Size(128, 16)
        Me.optAllocationTotal.TabIndex = 15
        Me.optAllocationTotal.Text = "Total Allocation"
        '
        'optAllocationPerTrade
        '
        Me.optAllocationPerTrade.Location = New System.Drawing.Point(8, 20)
        Me.optAllocationPerTrade.Name = "optAllocationPerTrade"
        Me.optAllocationPerTrade.Size = New System.Drawing.Size(128, 16)
        Me.optAllocationPerTrade.TabIndex = 14
        Me.optAllocationPerTrade.Text = "Per Trade Allocation"
        '
        'tabTestPeriod
        '
        Me.tabTestPeriod.Controls.Add(Me.lblFrom)
        Me.tabTestPeriod.Controls.Add(Me.lblTo)
        Me.tabTestPeriod.Controls.Add(Me.optDateRange)
        Me.tabTestPeriod.Controls.Add(Me.optBTFT)
        Me.tabTestPeriod.Controls.Add(Me.optForwardTest)
        Me.tabTestPeriod.Controls.Add(Me.optBackTest)
        Me.tabTestPeriod.Controls.Add(Me.txtEndDate)
        Me.tabTestPeriod.Controls.Add(Me.txtStartDate)
        Me.tabTestPeriod.Location = New System.Drawing.Point(4, 22)
        Me.tabTestPeriod.Name = "tabTestPeriod"
        Me.tabTestPeriod.Size = New System.Drawing.Size(635, 216)
        Me.tabTestPeriod.TabIndex = 0
        Me.tabTestPeriod.Text = "Test Period"
        '
        'lblFrom
        '
        Me.lblFrom.Location = New System.Drawing.Point(104, 68)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Size = New System.Drawing.Size(28, 16)
        Me.lblFrom.TabIndex = 34
        Me.lblFrom.Text = "from"
        '
        'lblTo
        '
        Me.lblTo.Location = New System.Drawing.Point(224, 68)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(20, 16)
        Me.lblTo.TabIndex = 33
        Me.lblTo.Text = "to"
        '
        'optDateRange
        '
        Me.optDateRange.Location = New System.Drawing.Point(8, 68)
        Me.optDateRange.Name = "optDateRange"
        Me.optDateRange.Size = New System.Drawing.Size(84, 16)
        Me.optDateRange.TabIndex = 3
        Me.optDateRange.Text = "Date Range:"
        '
        'optBTFT
        '
        Me.optBTFT.Location = New System.Drawing.Point(8, 48)
        Me.optBTFT.Name = "optBTFT"
        Me.optBTFT.Size = New System.Drawing.Size(48, 16)
        Me.optBTFT.TabIndex = 2
        Me.optBTFT.Text = "Both"
        '
        'optForwardTest
        '
        Me.optForwardTest.Location = New System.Drawing.Point(8, 28)
        Me.optForwardTest.Name = "optForwardTest"
        Me.optForwardTest.Size = New System.Drawing.Size(92, 16)
        Me.optForwardTest.TabIndex = 1
        Me.optForwardTest.Text = "Forward Test"
        '
        'optBackTest
        '
        Me.optBackTest.Location = New System.Drawing.Point(8, 8)
        Me.optBackTest.Name = "optBackTest"
        Me.optBackTest.Size = New System.Drawing.Size(76, 16)
        Me.optBackTest.TabIndex = 0
        Me.optBackTest.Text = "Back Test"
        '
        'txtEndDate
        '
        Me.txtEndDate.Location = New System.Drawing.Point(248, 64)
        Me.txtEndDate.Name = "txtEndDate"
        Me.txtEndDate.Size = New System.Drawing.Size(72, 20)
        Me.txtEndDate.TabIndex = 5
        Me.txtEndDate.Text = "12/12/2006"
        '
        'txtStartDate
        '
        Me.txtStartDate.Location = New System.Drawing.Point(136, 64)
        Me.txtStartDate.Name = "txtStartDate"
        Me.txtStartDate.Size = New System.Drawing.Size(72, 20)
        Me.txtStartDate.TabIndex = 4
        Me.txtStartDate.Text = "12/12/2005"
        '
        'tabConstraints
        '
        Me.tabConstraints.Controls.Add(Me.txtReturnDrawDownRatio)
        Me.tabConstraints.Controls.Add(Me.chkReturnDrawdownRatio)
        Me.tabConstraints.Controls.Add(Me.chkProfitFactor)
        Me.tabConstraints.Controls.Add(Me.chkWorstTrade)
        Me.tabConstraints.Controls.Add(Me.chkWorstDrawdown)
        Me.tabConstraints.Controls.Add(Me.txtWorstTrade)
        Me.tabConstraints.Controls.Add(Me.txtWorstDrawdown)
        Me.tabConstraints.Controls.Add(Me.txtProfitFactor)
        Me.tabConstraints.Controls.Add(Me.lblWorstTrade)
        Me.tabConstraints.Controls.Add(Me.lblWorstDrawdown)
        Me.tabConstraints.Location = New System.Drawing.Point(4, 22)
        Me.tabConstraints.Name = "tabConstraints"
        Me.tabConstraints.Size = New System.Drawing.Size(635, 216)
        Me.tabConstraints.TabIndex = 2
        Me.tabConstraints.Text = "Simulation Constraints"
        '
        'txtReturnDrawDownRatio
        '
        Me.txtReturnDrawDownRatio.Location = New System.Drawing.Point(204, 80)
        Me.txtReturnDrawDownRatio.MaxLength = 4
        Me.txtReturnDrawDownRatio.Name = "txtReturnDrawDownRatio"
        Me.txtReturnDrawDownRatio.Size = New System.Drawing.Size(32, 20)
        Me.txtReturnDrawDownRatio.TabIndex = 7
        Me.txtReturnDrawDownRatio.Text = "30"
        '
        'chkReturnDrawdownRatio
        '
        Me.chkReturnDrawdownRatio.Location = New System.Drawing.Point(8, 80)
        Me.chkReturnDrawdownRatio.Name = "chkReturnDrawdownRatio"
        Me.chkReturnDrawdownRatio.Size = New System.Drawing.Size(192, 16)
        Me.chkReturnDrawdownRatio.TabIndex = 6
        Me.chkReturnDrawdownRatio.Text = "Return:Drawdown Ratio at least:"
        '
        'chkProfitFactor
        '
        Me.chkProfitFactor.Location = New System.Drawing.Point(8, 56)
        Me.chkProfitFactor.Name = "chkProfitFactor"
        Me.chkProfitFactor.Size = New System.Drawing.Size(192, 16)
        Me.chkProfitFactor.TabIndex = 4
        Me.chkProfitFactor.Text = "Profit Factor at least:"
        '
        'chkWorstTrade
        '
        Me.chkWorstTrade.Location = New System.Drawing.Point(8, 32)
        Me.chkWorstTrade.Name = "chkWorstTrade"
        Me.chkWorstTrade.Size = New System.Drawing.Size(192, 16)
        Me.chkWorstTrade.TabIndex = 2
        Me.chkWorstTrade.Text = "Worst Trade less than:"
        '
        'chkWorstDrawdown
        '
        Me.chkWorstDrawdown.Location = New System.Drawing.Point(8, 8)
        Me.chkWorstDrawdown.Name = "chkWorstDrawdown"
        Me.chkWorstDrawdown.Size = New System.Drawing.Size(192, 16)
        Me.chkWorstDrawdown.TabIndex = 0
        Me.chkWorstDrawdown.Text = "Worst Drawndown less than:"
        '
        'txtWorstTrade
        '
        Me.txtWorstTrade.Location = New System.Drawing.Point(204, 32)
        Me.txtWorstTrade.MaxLength = 4
        Me.txtWorstTrade.Name = "txtWorstTrade"
        Me.txtWorstTrade.Size = New System.Drawing.Size(32, 20)
        Me.txtWorstTrade.TabIndex = 3
        Me.txtWorstTrade.Text = "20"
        '
        'txtWorstDrawdown
        '
        Me.txtWorstDrawdown.Location = New System.Drawing.Point(204, 8)
        Me.txtWorstDrawdown.MaxLength = 4
        Me.txtWorstDrawdown.Name = "txtWorstDrawdown"
        Me.txtWorstDrawdown.Size = New System.Drawing.Size(32, 20)
        Me.txtWorstDrawdown.TabIndex = 1
        Me.txtWorstDrawdown.Text = "20"
        '
        'txtProfitFactor
        '
        Me.txtProfitFactor.Location = New System.Drawing.Point(204, 56)
        Me.txtProfitFactor.MaxLength = 4
        Me.txtProfitFactor.Name = "txtProfitFactor"
        Me.txtProfitFactor.Size = New System.Drawing.Size(32, 20)
        Me.txtProfitFactor.TabIndex = 5
        Me.txtProfitFactor.Text = "1"
        '
        'lblWorstTrade
        '
        Me.lblWorstTrade.Location = New System.Drawing.Point(240, 32)
        Me.lblWorstTrade.Name = "lblWorstTrade"
        Me.lblWorstTrade.Size = New System.Drawing.Size(64, 16)
        Me.lblWorstTrade.TabIndex = 3
        Me.lblWorstTrade.Text = "% of Equity"
        '
        'lblWorstDrawdown
        '
        Me.lblWorstDrawdown.Location = New System.Drawing.Point(240, 8)
        Me.lblWorstDrawdown.Name = "lblWorstDrawdown"
        Me.lblWorstDrawdown.Size = New System.Drawing.Size(64, 16)
        Me.lblWorstDrawdown.TabIndex = 1
        Me.lblWorstDrawdown.Text = "% of Equity"
        '
        'tabCommissions
        '
        Me.tabCommissions.Controls.Add(Me.panMaxUnit)
        Me.tabCommissions.Controls.Add(Me.chkMinPerTrade)
        Me.tabCommissions.Controls.Add(Me.txtMinPerTrade)
        Me.tabCommissions.Controls.Add(Me.chkMaxPerTrade)
        Me.tabCommissions.Controls.Add(Me.chkIncremental)
        Me.tabCommissions.Controls.Add(Me.lblIncremental)
        Me.tabCommissions.Controls.Add(Me.txtIncrementalLimit)
        Me.tabCommissions.Controls.Add(Me.panIncrementalUnit)
        Me.tabCommissions.Controls.Add(Me.txtIncremental)
        Me.tabCommissions.Controls.Add(Me.Panel1)
        Me.tabCommissions.Controls.Add(Me.panFuturesUnit)
        Me.tabCommissions.Controls.Add(Me.Panel4)
        Me.tabCommissions.Controls.Add(Me.panFuturesPer)
        Me.tabCommissions.Controls.Add(Me.panStocksPer)
        Me.tabCommissions.Controls.Add(Me.txtOptions)
        Me.tabCommissions.Controls.Add(Me.lblOptions)
        Me.tabCommissions.Controls.Add(Me.txtFutures)
        Me.tabCommissions.Controls.Add(Me.txtFunds)
        Me.tabCommissions.Controls.Add(Me.txtMaxPerTrade)
        Me.tabCommissions.Controls.Add(Me.txtStocks)
        Me.tabCommissions.Controls.Add(Me.lblFutures)
        Me.tabCommissions.Controls.Add(Me.lblFunds)
        Me.tabCommissions.Controls.Add(Me.lblStocks)
        Me.tabCommissions.Controls.Add(Me.panStocksUnit)
        Me.tabCommissions.Controls.Add(Me.lblMinPerTrade)
        Me.tabCommissions.Location = New System.Drawing.Point(4, 22)
        Me.tabCommissions.Name = "tabCommissions"
        Me.tabCommissions.Size = New System.Drawing.Size(635, 216)
        Me.tabCommissions.TabIndex = 4
        Me.tabCommissions.Text = "Commissions"
        '
        'panMaxUnit
        '
        Me.panMaxUnit.Controls.Add(Me.optMaxPercent)
        Me.panMaxUnit.Controls.Add(Me.optMaxDollar)
        Me.panMaxUnit.Location = New System.Drawing.Point(116, 76)
        Me.panMaxUnit.Name = "panMaxUnit"
        Me.panMaxUnit.Size = New System.Drawing.Size(144, 20)
        Me.panMaxUnit.TabIndex = 49
        '
        'optMaxPercent
        '
        Me.optMaxPercent.Location = New System.Drawing.Point(36, 4)
        Me.optMaxPercent.Name = "optMaxPercent"
        Me.optMaxPercent.Size = New System.Drawing.Size(116, 16)
        Me.optMaxPercent.TabIndex = 1
        Me.optMaxPercent.Text = "% per Trade Max"
        '
        'optMaxDollar
        '
        Me.optMaxDollar.Checked = True
        Me.optMaxDollar.Location = New System.Drawing.Point(4, 4)
        Me.optMaxDollar.Name = "optMaxDollar"
        Me.optMaxDollar.Size = New System.Drawing.Size(28, 16)
        Me.optMaxDollar.TabIndex = 0
        Me.optMaxDollar.TabStop = True
        Me.optMaxDollar.Text = "$"
        '
        'chkMinPerTrade
        '
        Me.chkMinPerTrade.Location = New System.Drawing.Point(40, 56)
        Me.chkMinPerTrade.Name = "chkMinPerTrade"
        Me.chkMinPerTrade.Size = New System.Drawing.Size(16, 16)
        Me.chkMinPerTrade.TabIndex = 6
        '
        'txtMinPerTrade
        '
        Me.txtMinPerTrade.Location = New System.Drawing.Point(60, 56)
        Me.txtMinPerTrade.MaxLength = 15
        Me.txtMinPerTrade.Name = "txtMinPerTrade"
        Me.txtMinPerTrade.Size = New System.Drawing.Size(52, 20)
        Me.txtMinPerTrade.TabIndex = 7
        Me.txtMinPerTrade.Text = "1"
        Me.txtMinPerTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkMaxPerTrade
        '
        Me.chkMaxPerTrade.Location = New System.Drawing.Point(40, 80)
        Me.chkMaxPerTrade.Name = "chkMaxPerTrade"
        Me.chkMaxPerTrade.Size = New System.Drawing.Size(16, 16)
        Me.chkMaxPerTrade.TabIndex = 4
        '
        'chkIncremental
        '
        Me.chkIncremental.Location = New System.Drawing.Point(40, 32)
        Me.chkIncremental.Name = "chkIncremental"
        Me.chkIncremental.Size = New System.Drawing.Size(16, 16)
        Me.chkIncremental.TabIndex = 1
        '
        'lblIncremental
        '
        Me.lblIncremental.Location = New System.Drawing.Point(308, 32)
        Me.lblIncremental.Name = "lblIncremental"
        Me.lblIncremental.Size = New System.Drawing.Size(40, 16)
        Me.lblIncremental.TabIndex = 33
        Me.lblIncremental.Text = "Shares"
        '
        'txtIncrementalLimit
        '
        Me.txtIncrementalLimit.Location = New System.Drawing.Point(268, 28)
        Me.txtIncrementalLimit.MaxLength = 15
        Me.txtIncrementalLimit.Name = "txtIncrementalLimit"
        Me.txtIncrementalLimit.Size = New System.Drawing.Size(40, 20)
        Me.txtIncrementalLimit.TabIndex = 3
        Me.txtIncrementalLimit.Text = "10000"
        Me.txtIncrementalLimit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'panIncrementalUnit
        '
        Me.panIncrementalUnit.Controls.Add(Me.optIncrementalPercent)
        Me.panIncrementalUnit.Controls.Add(Me.optIncrementalDollar)
        Me.panIncrementalUnit.Location = New System.Drawing.Point(116, 28)
        Me.panIncrementalUnit.Name = "panIncrementalUnit"
        Me.panIncrementalUnit.Size = New System.Drawing.Size(144, 20)
        Me.panIncrementalUnit.TabIndex = 31
        '
        'optIncrementalPercent
        '
        Me.optIncrementalPercent.Location = New System.Drawing.Point(36, 4)
        Me.optIncrementalPercent.Name = "optIncrementalPercent"
        Me.optIncrementalPercent.Size = New System.Drawing.Size(116, 16)
        Me.optIncrementalPercent.TabIndex = 1
        Me.optIncrementalPercent.Text = "% per Share over"
        '
        'optIncrementalDollar
        '
        Me.optIncrementalDollar.Checked = True
        Me.optIncrementalDollar.Location = New System.Drawing.Point(4, 4)
        Me.optIncrementalDollar.Name = "optIncrementalDollar"
        Me.optIncrementalDollar.Size = New System.Drawing.Size(28, 16)
        Me.optIncrementalDollar.TabIndex = 0
        Me.optIncrementalDollar.TabStop = True
        Me.optIncrementalDollar.Text = "$"
        '
        'txtIncremental
        '
        Me.txtIncremental.Location = New System.Drawing.Point(60, 32)
        Me.txtIncremental.MaxLength = 15
        Me.txtIncremental.Name = "txtIncremental"
        Me.txtIncremental.Size = New System.Drawing.Size(52, 20)
        Me.txtIncremental.TabIndex = 2
        Me.txtIncremental.Text = "0.005"
        Me.txtIncremental.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.optOptionsDollar)
        Me.Panel1.Controls.Add(Me.optOptionsPercent)
        Me.Panel1.Location = New System.Drawing.Point(116, 160)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(136, 20)
        Me.Panel1.TabIndex = 44
        Me.Panel1.Visible = False
        '
        'optOptionsDollar
        '
        Me.optOptionsDollar.Checked = True
        Me.optOptionsDollar.Location = New System.Drawing.Point(4, 4)
        Me.optOptionsDollar.Name = "optOptionsDollar"
        Me.optOptionsDollar.Size = New System.Drawing.Size(28, 16)
        Me.optOptionsDollar.TabIndex = 0
        Me.optOptionsDollar.TabStop = True
        Me.optOptionsDollar.Text = "$"
        '
        'optOptionsPercent
        '
        Me.optOptionsPercent.Location = New System.Drawing.Point(36, 4)
        Me.optOptionsPercent.Name = "optOptionsPercent"
        Me.optOptionsPercent.Size = New System.Drawing.Size(104, 16)
        Me.optOptionsPercent.TabIndex = 1
        Me.optOptionsPercent.Text = "% per Contract"
        '
        'panFuturesUnit
        '
        Me.panFuturesUnit.Controls.Add(Me.optFuturesDollar)
        Me.panFuturesUnit.Controls.Add(Me.optFuturesPercent)
        Me.panFuturesUnit.Location = New System.Drawing.Point(116, 132)
        Me.panFuturesUnit.Name = "panFuturesUnit"
        Me.panFuturesUnit.Size = New System.Drawing.Size(92, 24)
        Me.panFuturesUnit.TabIndex = 47
        '
        'optFuturesDollar
        '
        Me.optFuturesDollar.Checked = True
        Me.optFuturesDollar.Location = New System.Drawing.Point(4, 4)
        Me.optFuturesDollar.Name = "optFuturesDollar"
        Me.optFuturesDollar.Size = New System.Drawing.Size(28, 16)
        Me.optFuturesDollar.TabIndex = 0
        Me.optFuturesDollar.TabStop = True
        Me.optFuturesDollar.Text = "$"
        '
        'optFuturesPercent
        '
        Me.optFuturesPercent.Location = New System.Drawing.Point(36, 4)
        Me.optFuturesPercent.Name = "optFuturesPercent"
        Me.optFuturesPercent.Size = New System.Drawing.Size(52, 16)
        Me.optFuturesPercent.TabIndex = 1
        Me.optFuturesPercent.Text = "% per"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.optFundsDollar)
        Me.Panel4.Controls.Add(Me.optFundsPercent)
        Me.Panel4.Location = New System.Drawing.Point(116, 108)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(132, 20)
        Me.Panel4.TabIndex = 41
        '
        'optFundsDollar
        '
        Me.optFundsDollar.Checked = True
        Me.optFundsDollar.Location = New System.Drawing.Point(4, 4)
        Me.optFundsDollar.Name = "optFundsDollar"
        Me.optFundsDollar.Size = New System.Drawing.Size(28, 16)
        Me.optFundsDollar.TabIndex = 0
        Me.optFundsDollar.TabStop = True
        Me.optFundsDollar.Text = "$"
        '
        'optFundsPercent
        '
        Me.optFundsPercent.Location = New System.Drawing.Point(36, 4)
        Me.optFundsPercent.Name = "optFundsPercent"
        Me.optFundsPercent.Size = New System.Drawing.Size(92, 16)
        Me.optFundsPercent.TabIndex = 1
        Me.optFundsPercent.Text = "% per Trade"
        '
        'panFuturesPer
        '
        Me.panFuturesPer.Controls.Add(Me.optFuturesTrade)
        Me.panFuturesPer.Controls.Add(Me.optFuturesContract)
        Me.panFuturesPer.Location = New System.Drawing.Point(220, 132)
        Me.panFuturesPer.Name = "panFuturesPer"
        Me.panFuturesPer.Size = New System.Drawing.Size(152, 20)
        Me.panFuturesPer.TabIndex = 48
        '
        'optFuturesTrade
        '
        Me.optFuturesTrade.Location = New System.Drawing.Point(76, 4)
        Me.optFuturesTrade.Name = "optFuturesTrade"
        Me.optFuturesTrade.Size = New System.Drawing.Size(56, 16)
        Me.optFuturesTrade.TabIndex = 1
        Me.optFuturesTrade.Text = "Trade"
        '
        'optFuturesContract
        '
        Me.optFuturesContract.Checked = True
        Me.optFuturesContract.Location = New System.Drawing.Point(4, 4)
        Me.optFuturesContract.Name = "optFuturesContract"
        Me.optFuturesContract.Size = New System.Drawing.Size(68, 16)
        Me.optFuturesContract.TabIndex = 0
        Me.optFuturesContract.TabStop = True
        Me.optFuturesContract.Text = "Contract"
        '
        'panStocksPer
        '
        Me.panStocksPer.Controls.Add(Me.optStocksShare)
        Me.panStocksPer.Controls.Add(Me.optStocksTrade)
        Me.panStocksPer.Location = New System.Drawing.Point(220, 4)
        Me.panStocksPer.Name = "panStocksPer"
        Me.panStocksPer.Size = New System.Drawing.Size(148, 20)
        Me.panStocksPer.TabIndex = 28
        '
        'optStocksShare
        '
        Me.optStocksShare.Checked = True
        Me.optStocksShare.Location = New System.Drawing.Point(4, 4)
        Me.optStocksShare.Name = "optStocksShare"
        Me.optStocksShare.Size = New System.Drawing.Size(52, 16)
        Me.optStocksShare.TabIndex = 0
        Me.optStocksShare.TabStop = True
        Me.optStocksShare.Text = "Share"
        '
        'optStocksTrade
        '
        Me.optStocksTrade.Location = New System.Drawing.Point(76, 4)
        Me.optStocksTrade.Name = "optStocksTrade"
        Me.optStocksTrade.Size = New System.Drawing.Size(56, 16)
        Me.optStocksTrade.TabIndex = 1
        Me.optStocksTrade.Text = "Trade"
        '
        'txtOptions
        '
        Me.txtOptions.Location = New System.Drawing.Point(60, 164)
        Me.txtOptions.MaxLength = 15
        Me.txtOptions.Name = "txtOptions"
        Me.txtOptions.Size = New System.Drawing.Size(52, 20)
        Me.txtOptions.TabIndex = 10
        Me.txtOptions.Text = "0.05"
        Me.txtOptions.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtOptions.Visible = False
        '
        'lblOptions
        '
        Me.lblOptions.Location = New System.Drawing.Point(8, 168)
        Me.lblOptions.Name = "lblOptions"
        Me.lblOptions.Size = New System.Drawing.Size(48, 16)
        Me.lblOptions.TabIndex = 42
        Me.lblOptions.Text = "Options:"
        Me.lblOptions.Visible = False
        '
        'txtFutures
        '
        Me.txtFutures.Location = New System.Drawing.Point(60, 136)
        Me.txtFutures.MaxLength = 15
        Me.txtFutures.Name = "txtFutures"
        Me.txtFutures.Size = New System.Drawing.Size(52, 20)
        Me.txtFutures.TabIndex = 11
        Me.txtFutures.Text = "2"
        Me.txtFutures.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtFunds
        '
        Me.txtFunds.Location = New System.Drawing.Point(60, 112)
        Me.txtFunds.MaxLength = 15
        Me.txtFunds.Name = "txtFunds"
        Me.txtFunds.Size = New System.Drawing.Size(52, 20)
        Me.txtFunds.TabIndex = 9
        Me.txtFunds.Text = "0"
        Me.txtFunds.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMaxPerTrade
        '
        Me.txtMaxPerTrade.Location = New System.Drawing.Point(60, 80)
        Me.txtMaxPerTrade.MaxLength = 15
        Me.txtMaxPerTrade.Name = "txtMaxPerTrade"
        Me.txtMaxPerTrade.Size = New System.Drawing.Size(52, 20)
        Me.txtMaxPerTrade.TabIndex = 5
        Me.txtMaxPerTrade.Text = "10"
        Me.txtMaxPerTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtStocks
        '
        Me.txtStocks.Location = New System.Drawing.Point(60, 8)
        Me.txtStocks.MaxLength = 15
        Me.txtStocks.Name = "txtStocks"
        Me.txtStocks.Size = New System.Drawing.Size(52, 20)
        Me.txtStocks.TabIndex = 0
        Me.txtStocks.Text = "0.01"
        Me.txtStocks.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFutures
        '
        Me.lblFutures.Location = New System.Drawing.Point(8, 140)
        Me.lblFutures.Name = "lblFutures"
        Me.lblFutures.Size = New System.Drawing.Size(48, 16)
        Me.lblFutures.TabIndex = 45
        Me.lblFutures.Text = "Futures:"
        '
        'lblFunds
        '
        Me.lblFunds.Location = New System.Drawing.Point(8, 116)
        Me.lblFunds.Name = "lblFunds"
        Me.lblFunds.Size = New System.Drawing.Size(48, 16)
        Me.lblFunds.TabIndex = 39
        Me.lblFunds.Text = "Funds:"
        '
        'lblStocks
        '
        Me.lblStocks.Location = New System.Drawing.Point(8, 12)
        Me.lblStocks.Name = "lblStocks"
        Me.lblStocks.Size = New System.Drawing.Size(48, 16)
        Me.lblStocks.TabIndex = 25
        Me.lblStocks.Text = "Stocks:"
        '
        'panStocksUnit
        '
        Me.panStocksUnit.Controls.Add(Me.optStocksPercent)
        Me.panStocksUnit.Controls.Add(Me.optStocksDollar)
        Me.panStocksUnit.Location = New System.Drawing.Point(116, 4)
        Me.panStocksUnit.Name = "panStocksUnit"
        Me.panStocksUnit.Size = New System.Drawing.Size(84, 24)
        Me.panStocksUnit.TabIndex = 27
        '
        'optStocksPercent
        '
        Me.optStocksPercent.Location = New System.Drawing.Point(36, 4)
        Me.optStocksPercent.Name = "optStocksPercent"
        Me.optStocksPercent.Size = New System.Drawing.Size(60, 16)
        Me.optStocksPercent.TabIndex = 1
        Me.optStocksPercent.Text = "% per"
        '
        'optStocksDollar
        '
        Me.optStocksDollar.Checked = True
        Me.optStocksDollar.Location = New System.Drawing.Point(4, 4)
        Me.optStocksDollar.Name = "optStocksDollar"
        Me.optStocksDollar.Size = New System.Drawing.Size(28, 16)
        Me.optStocksDollar.TabIndex = 0
        Me.optStocksDollar.TabStop = True
        Me.optStocksDollar.Text = "$"
        '
        'lblMinPerTrade
        '
        Me.lblMinPerTrade.Location = New System.Drawing.Point(132, 56)
        Me.lblMinPerTrade.Name = "lblMinPerTrade"
        Me.lblMinPerTrade.Size = New System.Drawing.Size(92, 16)
        Me.lblMinPerTrade.TabIndex = 8
        Me.lblMinPerTrade.Text = " $ per Trade Min"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(583, 252)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(513, 252)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "&Cancel"
        '
        'tabTradeSelection
        '
        Me.tabTradeSelection.Controls.Add(Me.fraRankTradesBy)
        Me.tabTradeSelection.Location = New System.Drawing.Point(4, 22)
        Me.tabTradeSelection.Name = "tabTradeSelection"
        Me.tabTradeSelection.Padding = New System.Windows.Forms.Padding(3)
        Me.tabTradeSelection.Size = New System.Drawing.Size(635, 216)
        Me.tabTradeSelection.TabIndex = 6
        Me.tabTradeSelection.Text = "Trade Selection"
        Me.tabTradeSelection.UseVisualStyleBackColor = True
        '
        'fraRankTradesBy
        '
        Me.fraRankTradesBy.Controls.Add(Me.cmbDirection4)
        Me.fraRankTradesBy.Controls.Add(Me.cmbRank4)
        Me.fraRankTradesBy.Controls.Add(Me.cmbDirection3)
        Me.fraRankTradesBy.Controls.Add(Me.cmbRank3)
        Me.fraRankTradesBy.Controls.Add(Me.cmbDirection2)
        Me.fraRankTradesBy.Controls.Add(Me.cmbRank2)
        Me.fraRankTradesBy.Controls.Add(Me.cmbDirection1)
        Me.fraRankTradesBy.Controls.Add(Me.cmbRank1)
        Me.fraRankTradesBy.Controls.Add(Me.cmbDirection0)
        Me.fraRankTradesBy.Controls.Add(Me.cmbRank0)
        Me.fraRankTradesBy.Location = New System.Drawing.Point(6, 6)
        Me.fraRankTradesBy.Name = "fraRankTradesBy"
        Me.fraRankTradesBy.Size = New System.Drawing.Size(625, 209)
        Me.fraRankTradesBy.TabIndex = 2
        Me.fraRankTradesBy.TabStop = False
        Me.fraRankTradesBy.Text = "Rank Trades By"
        '
        'cmbRank0
        '
        Me.cmbRank0.FormattingEnabled = True
        Me.cmbRank0.Location = New System.Drawing.Point(12, 23)
        Me.cmbRank0.Name = "cmbRank0"
        Me.cmbRank0.Size = New System.Drawing.Size(185, 21)
        Me.cmbRank0.TabIndex = 0
        '
        'cmbDirection0
        '
        Me.cmbDirection0.FormattingEnabled = True
        Me.cmbDirection0.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.cmbDirection0.Location = New System.Drawing.Point(203, 23)
        Me.cmbDirection0.Name = "cmbDirection0"
        Me.cmbDirection0.Size = New System.Drawing.Size(161, 21)
        Me.cmbDirection0.TabIndex = 1
        '
        'cmbDirection1
        '
        Me.cmbDirection1.FormattingEnabled = True
        Me.cmbDirection1.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.cmbDirection1.Location = New System.Drawing.Point(203, 50)
        Me.cmbDirection1.Name = "cmbDirection1"
        Me.cmbDirection1.Size = New System.Drawing.Size(161, 21)
        Me.cmbDirection1.TabIndex = 3
        '
        'cmbRank1
        '
        Me.cmbRank1.FormattingEnabled = True
        Me.cmbRank1.Location = New System.Drawing.Point(12, 50)
        Me.cmbRank1.Name = "cmbRank1"
        Me.cmbRank1.Size = New System.Drawing.Size(185, 21)
        Me.cmbRank1.TabIndex = 2
        '
        'cmbDirection2
        '
        Me.cmbDirection2.FormattingEnabled = True
        Me.cmbDirection2.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.cmbDirection2.Location = New System.Drawing.Point(203, 77)
        Me.cmbDirection2.Name = "cmbDirection2"
        Me.cmbDirection2.Size = New System.Drawing.Size(161, 21)
        Me.cmbDirection2.TabIndex = 5
        '
        'cmbRank2
        '
        Me.cmbRank2.FormattingEnabled = True
        Me.cmbRank2.Location = New System.Drawing.Point(12, 77)
        Me.cmbRank2.Name = "cmbRank2"
        Me.cmbRank2.Size = New System.Drawing.Size(185, 21)
        Me.cmbRank2.TabIndex = 4
        '
        'cmbDirection3
        '
        Me.cmbDirection3.FormattingEnabled = True
        Me.cmbDirection3.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.cmbDirection3.Location = New System.Drawing.Point(203, 104)
        Me.cmbDirection3.Name = "cmbDirection3"
        Me.cmbDirection3.Size = New System.Drawing.Size(161, 21)
        Me.cmbDirection3.TabIndex = 7
        '
        'cmbRank3
        '
        Me.cmbRank3.FormattingEnabled = True
        Me.cmbRank3.Location = New System.Drawing.Point(12, 104)
        Me.cmbRank3.Name = "cmbRank3"
        Me.cmbRank3.Size = New System.Drawing.Size(185, 21)
        Me.cmbRank3.TabIndex = 6
        '
        'cmbDirection4
        '
        Me.cmbDirection4.FormattingEnabled = True
        Me.cmbDirection4.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.cmbDirection4.Location = New System.Drawing.Point(203, 131)
        Me.cmbDirection4.Name = "cmbDirection4"
        Me.cmbDirection4.Size = New System.Drawing.Size(161, 21)
        Me.cmbDirection4.TabIndex = 9
        '
        'cmbRank4
        '
        Me.cmbRank4.FormattingEnabled = True
        Me.cmbRank4.Location = New System.Drawing.Point(12, 131)
        Me.cmbRank4.Name = "cmbRank4"
        Me.cmbRank4.Size = New System.Drawing.Size(185, 21)
        Me.cmbRank4.TabIndex = 8
        '
        'frmPortfolioSimulationSettings
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(651, 282)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tabsMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPortfolioSimulationSettings"
        Me.Text = "Portfolio Simulation Settings"
        Me.tabsMain.ResumeLayout(False)
        Me.tabTradeSource.ResumeLayout(False)
        Me.tabAccountSettings.ResumeLayout(False)
        Me.tabAccountSettings.PerformLayout()
        Me.tabTrading.ResumeLayout(False)
        Me.fraAllocationConstraints.ResumeLayout(False)
        Me.fraAllocationConstraints.PerformLayout()
        Me.fraMethodAllocation.ResumeLayout(False)
        Me.tabTestPeriod.ResumeLayout(False)
        Me.tabTestPeriod.PerformLayout()
        Me.tabConstraints.ResumeLayout(False)
        Me.tabConstraints.PerformLayout()
        Me.tabCommissions.ResumeLayout(False)
        Me.tabCommissions.PerformLayout()
        Me.panMaxUnit.ResumeLayout(False)
        Me.panIncrementalUnit.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.panFuturesUnit.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.panFuturesPer.ResumeLayout(False)
        Me.panStocksPer.ResumeLayout(False)
        Me.panStocksUnit.ResumeLayout(False)
        Me.tabTradeSelection.ResumeLayout(False)
        Me.fraRankTradesBy.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
