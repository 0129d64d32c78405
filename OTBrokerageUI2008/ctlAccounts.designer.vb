Partial Class ctlAccounts
    Inherits AlbeTix.ctlBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraAccountSummary = New System.Windows.Forms.GroupBox()
        Me.lblBuyingPowerValue = New System.Windows.Forms.Label()
        Me.lblAvailableCashValue = New System.Windows.Forms.Label()
        Me.lblValueShortsValue = New System.Windows.Forms.Label()
        Me.lblAccountEquityValue = New System.Windows.Forms.Label()
        Me.lblValueShorts = New System.Windows.Forms.Label()
        Me.lblValueLongs = New System.Windows.Forms.Label()
        Me.lblAccountEquity = New System.Windows.Forms.Label()
        Me.lblAvailableCash = New System.Windows.Forms.Label()
        Me.lblBuyingPower = New System.Windows.Forms.Label()
        Me.lblValueLongsValue = New System.Windows.Forms.Label()
        Me.cmdAddAccount = New System.Windows.Forms.Button()
        Me.cmdEditAccount = New System.Windows.Forms.Button()
        Me.cmdDeleteAccount = New System.Windows.Forms.Button()
        Me.fraAccountInfo = New System.Windows.Forms.GroupBox()
        Me.lblConfirmation = New System.Windows.Forms.Label()
        Me.lblOpenBalanceValue = New System.Windows.Forms.Label()
        Me.lblMaxMarginValue = New System.Windows.Forms.Label()
        Me.lblMaxMargin = New System.Windows.Forms.Label()
        Me.lblOpenBalance = New System.Windows.Forms.Label()
        Me.lblTypeValue = New System.Windows.Forms.Label()
        Me.lblType = New System.Windows.Forms.Label()
        Me.fraDefaultTradingInfo = New System.Windows.Forms.GroupBox()
        Me.lblMinStocksValue = New System.Windows.Forms.Label()
        Me.lblIncrementalStocksValue = New System.Windows.Forms.Label()
        Me.lblOptionsValue = New System.Windows.Forms.Label()
        Me.lblFuturesValue = New System.Windows.Forms.Label()
        Me.lblStocksValue = New System.Windows.Forms.Label()
        Me.lblMaxStocksValue = New System.Windows.Forms.Label()
        Me.lblFundsValue = New System.Windows.Forms.Label()
        Me.lblOptions = New System.Windows.Forms.Label()
        Me.lblFutures = New System.Windows.Forms.Label()
        Me.lblFunds = New System.Windows.Forms.Label()
        Me.lblStocks = New System.Windows.Forms.Label()
        Me.cmdImport = New System.Windows.Forms.Button()
        Me.fraAccountSummary.SuspendLayout()
        Me.fraAccountInfo.SuspendLayout()
        Me.fraDefaultTradingInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraAccountSummary
        '
        Me.fraAccountSummary.Controls.Add(Me.lblBuyingPowerValue)
        Me.fraAccountSummary.Controls.Add(Me.lblAvailableCashValue)
        Me.fraAccountSummary.Controls.Add(Me.lblValueShortsValue)
        Me.fraAccountSummary.Controls.Add(Me.lblAccountEquityValue)
        Me.fraAccountSummary.Controls.Add(Me.lblValueShorts)
        Me.fraAccountSummary.Controls.Add(Me.lblValueLongs)
        Me.fraAccountSummary.Controls.Add(Me.lblAccountEquity)
        Me.fraAccountSummary.Controls.Add(Me.lblAvailableCash)
        Me.fraAccountSummary.Controls.Add(Me.lblBuyingPower)
        Me.fraAccountSummary.Controls.Add(Me.lblValueLongsValue)
        Me.fraAccountSummary.Location = New System.Drawing.Point(4, 192)
        Me.fraAccountSummary.Name = "fraAccountSummary"
        Me.fraAccountSummary.Size = New System.Drawing.Size(544, 56)
        Me.fraAccountSummary.TabIndex = 2
        Me.fraAccountSummary.TabStop = False
        Me.fraAccountSummary.Text = "Account Summary"
        '
        'lblBuyingPowerValue
        '
        Me.lblBuyingPowerValue.Location = New System.Drawing.Point(428, 36)
        Me.lblBuyingPowerValue.Name = "lblBuyingPowerValue"
        Me.lblBuyingPowerValue.Size = New System.Drawing.Size(110, 16)
        Me.lblBuyingPowerValue.TabIndex = 31
        Me.lblBuyingPowerValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAvailableCashValue
        '
        Me.lblAvailableCashValue.Location = New System.Drawing.Point(324, 36)
        Me.lblAvailableCashValue.Name = "lblAvailableCashValue"
        Me.lblAvailableCashValue.Size = New System.Drawing.Size(110, 16)
        Me.lblAvailableCashValue.TabIndex = 30
        Me.lblAvailableCashValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblValueShortsValue
        '
        Me.lblValueShortsValue.Location = New System.Drawing.Point(220, 36)
        Me.lblValueShortsValue.Name = "lblValueShortsValue"
        Me.lblValueShortsValue.Size = New System.Drawing.Size(110, 16)
        Me.lblValueShortsValue.TabIndex = 29
        Me.lblValueShortsValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAccountEquityValue
        '
        Me.lblAccountEquityValue.Location = New System.Drawing.Point(8, 36)
        Me.lblAccountEquityValue.Name = "lblAccountEquityValue"
        Me.lblAccountEquityValue.Size = New System.Drawing.Size(110, 16)
        Me.lblAccountEquityValue.TabIndex = 28
        Me.lblAccountEquityValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblValueShorts
        '
        Me.lblValueShorts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValueShorts.Location = New System.Drawing.Point(224, 16)
        Me.lblValueShorts.Name = "lblValueShorts"
        Me.lblValueShorts.Size = New System.Drawing.Size(100, 16)
        Me.lblValueShorts.TabIndex = 27
        Me.lblValueShorts.Text = "Value of Shorts"
        Me.lblValueShorts.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblValueLongs
        '
        Me.lblValueLongs.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValueLongs.Location = New System.Drawing.Point(116, 16)
        Me.lblValueLongs.Name = "lblValueLongs"
        Me.lblValueLongs.Size = New System.Drawing.Size(100, 16)
        Me.lblValueLongs.TabIndex = 26
        Me.lblValueLongs.Text = "Value of Longs"
        Me.lblValueLongs.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAccountEquity
        '
        Me.lblAccountEquity.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAccountEquity.Location = New System.Drawing.Point(8, 16)
        Me.lblAccountEquity.Name = "lblAccountEquity"
        Me.lblAccountEquity.Size = New System.Drawing.Size(100, 16)
        Me.lblAccountEquity.TabIndex = 25
        Me.lblAccountEquity.Text = "Account Equity"
        Me.lblAccountEquity.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAvailableCash
        '
        Me.lblAvailableCash.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAvailableCash.Location = New System.Drawing.Point(332, 16)
        Me.lblAvailableCash.Name = "lblAvailableCash"
        Me.lblAvailableCash.Size = New System.Drawing.Size(100, 16)
        Me.lblAvailableCash.TabIndex = 26
        Me.lblAvailableCash.Text = "Available Cash"
        Me.lblAvailableCash.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblBuyingPower
        '
        Me.lblBuyingPower.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBuyingPower.Location = New System.Drawing.Point(440, 16)
        Me.lblBuyingPower.Name = "lblBuyingPower"
        Me.lblBuyingPower.Size = New System.Drawing.Size(100, 16)
        Me.lblBuyingPower.TabIndex = 26
        Me.lblBuyingPower.Text = "Buying Power"
        Me.lblBuyingPower.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblValueLongsValue
        '
        Me.lblValueLongsValue.Location = New System.Drawing.Point(112, 36)
        Me.lblValueLongsValue.Name = "lblValueLongsValue"
        Me.lblValueLongsValue.Size = New System.Drawing.Size(110, 16)
        Me.lblValueLongsValue.TabIndex = 26
        Me.lblValueLongsValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmdAddAccount
        '
        Me.cmdAddAccount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddAccount.Location = New System.Drawing.Point(556, 8)
        Me.cmdAddAccount.Name = "cmdAddAccount"
        Me.cmdAddAccount.Size = New System.Drawing.Size(96, 24)
        Me.cmdAddAccount.TabIndex = 3
        Me.cmdAddAccount.Text = "&Add Account"
        '
        'cmdEditAccount
        '
        Me.cmdEditAccount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditAccount.Location = New System.Drawing.Point(556, 40)
        Me.cmdEditAccount.Name = "cmdEditAccount"
        Me.cmdEditAccount.Size = New System.Drawing.Size(96, 24)
        Me.cmdEditAccount.TabIndex = 4
        Me.cmdEditAccount.Text = "&Edit Account"
        '
        'cmdDeleteAccount
        '
        Me.cmdDeleteAccount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteAccount.Location = New System.Drawing.Point(556, 72)
        Me.cmdDeleteAccount.Name = "cmdDeleteAccount"
        Me.cmdDeleteAccount.Size = New System.Drawing.Size(96, 24)
        Me.cmdDeleteAccount.TabIndex = 5
        Me.cmdDeleteAccount.Text = "&Delete Account"
        '
        'fraAccountInfo
        '
        Me.fraAccountInfo.Controls.Add(Me.lblConfirmation)
        Me.fraAccountInfo.Controls.Add(Me.lblOpenBalanceValue)
        Me.fraAccountInfo.Controls.Add(Me.lblMaxMarginValue)
        Me.fraAccountInfo.Controls.Add(Me.lblMaxMargin)
        Me.fraAccountInfo.Controls.Add(Me.lblOpenBalance)
        Me.fraAccountInfo.Controls.Add(Me.lblTypeValue)
        Me.fraAccountInfo.Controls.Add(Me.lblType)
        Me.fraAccountInfo.Location = New System.Drawing.Point(4, 0)
        Me.fraAccountInfo.Name = "fraAccountInfo"
        Me.fraAccountInfo.Size = New System.Drawing.Size(264, 188)
        Me.fraAccountInfo.TabIndex = 15
        Me.fraAccountInfo.TabStop = False
        Me.fraAccountInfo.Text = "General Information"
        '
        'lblConfirmation
        '
        Me.lblConfirmation.Location = New System.Drawing.Point(8, 92)
        Me.lblConfirmation.Name = "lblConfirmation"
        Me.lblConfirmation.Size = New System.Drawing.Size(248, 16)
        Me.lblConfirmation.TabIndex = 30
        '
        'lblOpenBalanceValue
        '
        Me.lblOpenBalanceValue.Location = New System.Drawing.Point(116, 68)
        Me.lblOpenBalanceValue.Name = "lblOpenBalanceValue"
        Me.lblOpenBalanceValue.Size = New System.Drawing.Size(140, 16)
        Me.lblOpenBalanceValue.TabIndex = 23
        '
        'lblMaxMarginValue
        '
        Me.lblMaxMarginValue.Location = New System.Drawing.Point(116, 20)
        Me.lblMaxMarginValue.Name = "lblMaxMarginValue"
        Me.lblMaxMarginValue.Size = New System.Drawing.Size(140, 16)
        Me.lblMaxMarginValue.TabIndex = 22
        '
        'lblMaxMargin
        '
        Me.lblMaxMargin.Location = New System.Drawing.Point(8, 20)
        Me.lblMaxMargin.Name = "lblMaxMargin"
        Me.lblMaxMargin.Size = New System.Drawing.Size(96, 16)
        Me.lblMaxMargin.TabIndex = 20
        Me.lblMaxMargin.Text = "Max Margin:"
        '
        'lblOpenBalance
        '
        Me.lblOpenBalance.Location = New System.Drawing.Point(8, 68)
        Me.lblOpenBalance.Name = "lblOpenBalance"
        Me.lblOpenBalance.Size = New System.Drawing.Size(96, 16)
        Me.lblOpenBalance.TabIndex = 18
        Me.lblOpenBalance.Text = "Opening Balance:"
        '
        'lblTypeValue
        '
        Me.lblTypeValue.Location = New System.Drawing.Point(116, 44)
        Me.lblTypeValue.Name = "lblTypeValue"
        Me.lblTypeValue.Size = New System.Drawing.Size(140, 16)
        Me.lblTypeValue.TabIndex = 24
        '
        'lblType
        '
        Me.lblType.Location = New System.Drawing.Point(8, 44)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(96, 16)
        Me.lblType.TabIndex = 23
        Me.lblType.Text = "Type:"
        '
        'fraDefaultTradingInfo
        '
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblMinStocksValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblIncrementalStocksValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblOptionsValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFuturesValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblStocksValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblMaxStocksValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFundsValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblOptions)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFutures)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFunds)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblStocks)
        Me.fraDefaultTradingInfo.Location = New System.Drawing.Point(272, 0)
        Me.fraDefaultTradingInfo.Name = "fraDefaultTradingInfo"
        Me.fraDefaultTradingInfo.Size = New System.Drawing.Size(276, 188)
        Me.fraDefaultTradingInfo.TabIndex = 16
        Me.fraDefaultTradingInfo.TabStop = False
        Me.fraDefaultTradingInfo.Text = "Default Trading Commissions"
        '
        'lblMinStocksValue
        '
        Me.lblMinStocksValue.Location = New System.Drawing.Point(60, 92)
        Me.lblMinStocksValue.Name = "lblMinStocksValue"
        Me.lblMinStocksValue.Size = New System.Drawing.Size(208, 16)
        Me.lblMinStocksValue.TabIndex = 31
        '
        'lblIncrementalStocksValue
        '
        Me.lblIncrementalStocksValue.Location = New System.Drawing.Point(60, 44)
        Me.lblIncrementalStocksValue.Name = "lblIncrementalStocksValue"
        Me.lblIncrementalStocksValue.Size = New System.Drawing.Size(208, 16)
        Me.lblIncrementalStocksValue.TabIndex = 30
        '
        'lblOptionsValue
        '
        Me.lblOptionsValue.Location = New System.Drawing.Point(60, 140)
        Me.lblOptionsValue.Name = "lblOptionsValue"
        Me.lblOptionsValue.Size = New System.Drawing.Size(208, 16)
        Me.lblOptionsValue.TabIndex = 28
        '
        'lblFuturesValue
        '
        Me.lblFuturesValue.Location = New System.Drawing.Point(60, 164)
        Me.lblFuturesValue.Name = "lblFuturesValue"
        Me.lblFuturesValue.Size = New System.Drawing.Size(208, 16)
        Me.lblFuturesValue.TabIndex = 29
        '
        'lblStocksValue
        '
        Me.lblStocksValue.Location = New System.Drawing.Point(60, 20)
        Me.lblStocksValue.Name = "lblStocksValue"
        Me.lblStocksValue.Size = New System.Drawing.Size(208, 16)
        Me.lblStocksValue.TabIndex = 26
        '
        'lblMaxStocksValue
        '
        Me.lblMaxStocksValue.Location = New System.Drawing.Point(60, 68)
        Me.lblMaxStocksValue.Name = "lblMaxStocksValue"
        Me.lblMaxStocksValue.Size = New System.Drawing.Size(208, 16)
        Me.lblMaxStocksValue.TabIndex = 25
        '
        'lblFundsValue
        '
        Me.lblFundsValue.Location = New System.Drawing.Point(60, 116)
        Me.lblFundsValue.Name = "lblFundsValue"
        Me.lblFundsValue.Size = New System.Drawing.Size(208, 16)
        Me.lblFundsValue.TabIndex = 27
        '
        'lblOptions
        '
        Me.lblOptions.Location = New System.Drawing.Point(4, 140)
        Me.lblOptions.Name = "lblOptions"
        Me.lblOptions.Size = New System.Drawing.Size(48, 16)
        Me.lblOptions.TabIndex = 16
        Me.lblOptions.Text = "Options:"
        '
        'lblFutures
        '
        Me.lblFutures.Location = New System.Drawing.Point(4, 164)
        Me.lblFutures.Name = "lblFutures"
        Me.lblFutures.Size = New System.Drawing.Size(48, 16)
        Me.lblFutures.TabIndex = 3
        Me.lblFutures.Text = "Futures:"
        '
        'lblFunds
        '
        Me.lblFunds.Location = New System.Drawing.Point(4, 116)
        Me.lblFunds.Name = "lblFunds"
        Me.lblFunds.Size = New System.Drawing.Size(48, 16)
        Me.lblFunds.TabIndex = 2
        Me.lblFunds.Text = "Funds:"
        '
        'lblStocks
        '
        Me.lblStocks.Location = New System.Drawing.Point(4, 20)
        Me.lblStocks.Name = "lblStocks"
        Me.lblStocks.Size = New System.Drawing.Size(48, 16)
        Me.lblStocks.TabIndex = 1
        Me.lblStocks.Text = "Stocks:"
        '
        'cmdImport
        '
        Me.cmdImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdImport.Location = New System.Drawing.Point(556, 104)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(96, 24)
        Me.cmdImport.TabIndex = 18
        Me.cmdImport.Text = "&Import"
        '
        'ctlAccounts
        '
        Me.Controls.Add(Me.cmdDeleteAccount)
        Me.Controls.Add(Me.cmdEditAccount)
        Me.Controls.Add(Me.cmdAddAccount)
        Me.Controls.Add(Me.fraAccountSummary)
        Me.Controls.Add(Me.cmdImport)
        Me.Controls.Add(Me.fraAccountInfo)
        Me.Controls.Add(Me.fraDefaultTradingInfo)
        Me.Name = "ctlAccounts"
        Me.Size = New System.Drawing.Size(656, 252)
        Me.fraAccountSummary.ResumeLayout(False)
        Me.fraAccountInfo.ResumeLayout(False)
        Me.fraDefaultTradingInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents fraAccountSummary As System.Windows.Forms.GroupBox
    Friend WithEvents cmdAddAccount As System.Windows.Forms.Button
    Friend WithEvents cmdEditAccount As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteAccount As System.Windows.Forms.Button
    Friend WithEvents fraAccountInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblMaxMargin As System.Windows.Forms.Label
    Friend WithEvents lblOpenBalance As System.Windows.Forms.Label
    Friend WithEvents lblOpenBalanceValue As System.Windows.Forms.Label
    Friend WithEvents lblTypeValue As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents fraDefaultTradingInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblOptions As System.Windows.Forms.Label
    Friend WithEvents lblFutures As System.Windows.Forms.Label
    Friend WithEvents lblFunds As System.Windows.Forms.Label
    Friend WithEvents lblStocks As System.Windows.Forms.Label
    Friend WithEvents lblMaxMarginValue As System.Windows.Forms.Label
    Friend WithEvents lblOptionsValue As System.Windows.Forms.Label
    Friend WithEvents lblFuturesValue As System.Windows.Forms.Label
    Friend WithEvents lblStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblMaxStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblFundsValue As System.Windows.Forms.Label
    Friend WithEvents lblAccountEquity As System.Windows.Forms.Label
    Friend WithEvents lblValueLongs As System.Windows.Forms.Label
    Friend WithEvents lblValueShorts As System.Windows.Forms.Label
    Friend WithEvents lblAvailableCash As System.Windows.Forms.Label
    Friend WithEvents lblAccountEquityValue As System.Windows.Forms.Label
    Friend WithEvents lblValueLongsValue As System.Windows.Forms.Label
    Friend WithEvents lblValueShortsValue As System.Windows.Forms.Label
    Friend WithEvents lblAvailableCashValue As System.Windows.Forms.Label
    Friend WithEvents lblIncrementalStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblMinStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblConfirmation As System.Windows.Forms.Label
    Friend WithEvents cmdImport As System.Windows.Forms.Button
    Friend WithEvents lblBuyingPowerValue As System.Windows.Forms.Label
    Friend WithEvents lblBuyingPower As System.Windows.Forms.Label
End Class
