<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccountSetup
    Inherits AlbeTix.frmBase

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

    Friend WithEvents fraAccountDetails As System.Windows.Forms.GroupBox
    Friend WithEvents lblAccountName As System.Windows.Forms.Label
    Friend WithEvents txtAccountName As System.Windows.Forms.TextBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents optAccountTypeTaxable As System.Windows.Forms.RadioButton
    Friend WithEvents optAccountTypeTaxDef As System.Windows.Forms.RadioButton
    Friend WithEvents optAccountTypePaper As System.Windows.Forms.RadioButton
    Friend WithEvents fraBrokerInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblNumber As System.Windows.Forms.Label
    Friend WithEvents txtNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtBroker As System.Windows.Forms.TextBox
    Friend WithEvents lblBroker As System.Windows.Forms.Label
    Friend WithEvents txtEMail As System.Windows.Forms.TextBox
    Friend WithEvents lblEMail As System.Windows.Forms.Label
    Friend WithEvents txtPhone As System.Windows.Forms.TextBox
    Friend WithEvents lblPhone As System.Windows.Forms.Label
    Friend WithEvents txtFax As System.Windows.Forms.TextBox
    Friend WithEvents lblFax As System.Windows.Forms.Label
    Friend WithEvents txtModem As System.Windows.Forms.TextBox
    Friend WithEvents lblModem As System.Windows.Forms.Label
    Friend WithEvents fraType As System.Windows.Forms.GroupBox
    Friend WithEvents fraDefaultTradingInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblStocks As System.Windows.Forms.Label
    Friend WithEvents lblFunds As System.Windows.Forms.Label
    Friend WithEvents lblFutures As System.Windows.Forms.Label
    Friend WithEvents txtMaxPerTrade As System.Windows.Forms.TextBox
    Friend WithEvents txtStocks As System.Windows.Forms.TextBox
    Friend WithEvents txtFunds As System.Windows.Forms.TextBox
    Friend WithEvents txtFutures As System.Windows.Forms.TextBox
    Friend WithEvents optStocksPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optStocksDollar As System.Windows.Forms.RadioButton
    Friend WithEvents optStocksTrade As System.Windows.Forms.RadioButton
    Friend WithEvents optFundsDollar As System.Windows.Forms.RadioButton
    Friend WithEvents optFundsPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optOptionsDollar As System.Windows.Forms.RadioButton
    Friend WithEvents optOptionsPercent As System.Windows.Forms.RadioButton
    Friend WithEvents txtOptions As System.Windows.Forms.TextBox
    Friend WithEvents lblOptions As System.Windows.Forms.Label
    Friend WithEvents optFuturesTrade As System.Windows.Forms.RadioButton
    Friend WithEvents optFuturesContract As System.Windows.Forms.RadioButton
    Friend WithEvents optFuturesDollar As System.Windows.Forms.RadioButton
    Friend WithEvents optFuturesPercent As System.Windows.Forms.RadioButton
    Friend WithEvents fraAccountInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblMaxMargin As System.Windows.Forms.Label
    Friend WithEvents lblOpenBalance As System.Windows.Forms.Label
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents txtMaxMargin As System.Windows.Forms.TextBox
    Friend WithEvents txtOpeningBalance As System.Windows.Forms.TextBox
    Friend WithEvents panStocksUnit As System.Windows.Forms.Panel
    Friend WithEvents panStocksPer As System.Windows.Forms.Panel
    Friend WithEvents panFuturesPer As System.Windows.Forms.Panel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents panFuturesUnit As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblMargin As System.Windows.Forms.Label
    Friend WithEvents optStocksShare As System.Windows.Forms.RadioButton
    Friend WithEvents txtAccountNumber As System.Windows.Forms.TextBox
    Friend WithEvents lblAccountNumber As System.Windows.Forms.Label
    Friend WithEvents txtIncremental As System.Windows.Forms.TextBox
    Friend WithEvents panIncrementalUnit As System.Windows.Forms.Panel
    Friend WithEvents optIncrementalPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optIncrementalDollar As System.Windows.Forms.RadioButton
    Friend WithEvents lblIncremental As System.Windows.Forms.Label
    Friend WithEvents chkIncremental As System.Windows.Forms.CheckBox
    Friend WithEvents lblMinPerTrade As System.Windows.Forms.Label
    Friend WithEvents txtMinPerTrade As System.Windows.Forms.TextBox
    Friend WithEvents chkMaxPerTrade As System.Windows.Forms.CheckBox
    Friend WithEvents chkMinPerTrade As System.Windows.Forms.CheckBox
    Friend WithEvents txtIncrementalLimit As System.Windows.Forms.TextBox
    Friend WithEvents chkManualCheck As System.Windows.Forms.CheckBox
    Friend WithEvents panMaxUnit As System.Windows.Forms.Panel
    Friend WithEvents optMaxPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optMaxDollar As System.Windows.Forms.RadioButton

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraAccountDetails = New System.Windows.Forms.GroupBox
        Me.txtAccountNumber = New System.Windows.Forms.TextBox
        Me.lblAccountNumber = New System.Windows.Forms.Label
        Me.txtAccountName = New System.Windows.Forms.TextBox
        Me.lblAccountName = New System.Windows.Forms.Label
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.fraType = New System.Windows.Forms.GroupBox
        Me.optAccountTypePaper = New System.Windows.Forms.RadioButton
        Me.optAccountTypeTaxDef = New System.Windows.Forms.RadioButton
        Me.optAccountTypeTaxable = New System.Windows.Forms.RadioButton
        Me.fraBrokerInfo = New System.Windows.Forms.GroupBox
        Me.txtModem = New System.Windows.Forms.TextBox
        Me.lblModem = New System.Windows.Forms.Label
        Me.txtFax = New System.Windows.Forms.TextBox
        Me.lblFax = New System.Windows.Forms.Label
        Me.txtPhone = New System.Windows.Forms.TextBox
        Me.lblPhone = New System.Windows.Forms.Label
        Me.txtEMail = New System.Windows.Forms.TextBox
        Me.lblEMail = New System.Windows.Forms.Label
        Me.txtBroker = New System.Windows.Forms.TextBox
        Me.lblBroker = New System.Windows.Forms.Label
        Me.txtNumber = New System.Windows.Forms.TextBox
        Me.lblNumber = New System.Windows.Forms.Label
        Me.fraDefaultTradingInfo = New System.Windows.Forms.GroupBox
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
        Me.fraAccountInfo = New System.Windows.Forms.GroupBox
        Me.chkManualCheck = New System.Windows.Forms.CheckBox
        Me.lblMargin = New System.Windows.Forms.Label
        Me.txtMaxMargin = New System.Windows.Forms.TextBox
        Me.lblMaxMargin = New System.Windows.Forms.Label
        Me.txtOpeningBalance = New System.Windows.Forms.TextBox
        Me.lblOpenBalance = New System.Windows.Forms.Label
        Me.fraAccountDetails.SuspendLayout()
        Me.fraType.SuspendLayout()
        Me.fraBrokerInfo.SuspendLayout()
        Me.fraDefaultTradingInfo.SuspendLayout()
        Me.panMaxUnit.SuspendLayout()
        Me.panIncrementalUnit.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.panFuturesUnit.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.panFuturesPer.SuspendLayout()
        Me.panStocksPer.SuspendLayout()
        Me.panStocksUnit.SuspendLayout()
        Me.fraAccountInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraAccountDetails
        '
        Me.fraAccountDetails.Controls.Add(Me.txtAccountNumber)
        Me.fraAccountDetails.Controls.Add(Me.lblAccountNumber)
        Me.fraAccountDetails.Controls.Add(Me.txtAccountName)
        Me.fraAccountDetails.Controls.Add(Me.lblAccountName)
        Me.fraAccountDetails.Location = New System.Drawing.Point(4, 4)
        Me.fraAccountDetails.Name = "fraAccountDetails"
        Me.fraAccountDetails.Size = New System.Drawing.Size(216, 76)
        Me.fraAccountDetails.TabIndex = 0
        Me.fraAccountDetails.TabStop = False
        Me.fraAccountDetails.Text = "Account Details"
        '
        'txtAccountNumber
        '
        Me.txtAccountNumber.Location = New System.Drawing.Point(96, 48)
        Me.txtAccountNumber.Name = "txtAccountNumber"
        Me.txtAccountNumber.Size = New System.Drawing.Size(112, 20)
        Me.txtAccountNumber.TabIndex = 3
        Me.txtAccountNumber.Text = ""
        '
        'lblAccountNumber
        '
        Me.lblAccountNumber.Location = New System.Drawing.Point(4, 50)
        Me.lblAccountNumber.Name = "lblAccountNumber"
        Me.lblAccountNumber.Size = New System.Drawing.Size(92, 16)
        Me.lblAccountNumber.TabIndex = 2
        Me.lblAccountNumber.Text = "Account Number:"
        '
        'txtAccountName
        '
        Me.txtAccountName.Location = New System.Drawing.Point(96, 20)
        Me.txtAccountName.Name = "txtAccountName"
        Me.txtAccountName.Size = New System.Drawing.Size(112, 20)
        Me.txtAccountName.TabIndex = 1
        Me.txtAccountName.Text = ""
        '
        'lblAccountName
        '
        Me.lblAccountName.Location = New System.Drawing.Point(4, 22)
        Me.lblAccountName.Name = "lblAccountName"
        Me.lblAccountName.Size = New System.Drawing.Size(84, 16)
        Me.lblAccountName.TabIndex = 0
        Me.lblAccountName.Text = "Account Name:"
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(358, 324)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(64, 24)
        Me.cmdOk.TabIndex = 6
        Me.cmdOk.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(286, 324)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "&Cancel"
        '
        'fraType
        '
        Me.fraType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraType.Controls.Add(Me.optAccountTypePaper)
        Me.fraType.Controls.Add(Me.optAccountTypeTaxDef)
        Me.fraType.Controls.Add(Me.optAccountTypeTaxable)
        Me.fraType.Location = New System.Drawing.Point(4, 80)
        Me.fraType.Name = "fraType"
        Me.fraType.Size = New System.Drawing.Size(216, 44)
        Me.fraType.TabIndex = 2
        Me.fraType.TabStop = False
        Me.fraType.Text = "Type"
        '
        'optAccountTypePaper
        '
        Me.optAccountTypePaper.Checked = True
        Me.optAccountTypePaper.Location = New System.Drawing.Point(160, 20)
        Me.optAccountTypePaper.Name = "optAccountTypePaper"
        Me.optAccountTypePaper.Size = New System.Drawing.Size(52, 16)
        Me.optAccountTypePaper.TabIndex = 2
        Me.optAccountTypePaper.TabStop = True
        Me.optAccountTypePaper.Text = "Paper"
        '
        'optAccountTypeTaxDef
        '
        Me.optAccountTypeTaxDef.Location = New System.Drawing.Point(68, 20)
        Me.optAccountTypeTaxDef.Name = "optAccountTypeTaxDef"
        Me.optAccountTypeTaxDef.Size = New System.Drawing.Size(92, 16)
        Me.optAccountTypeTaxDef.TabIndex = 1
        Me.optAccountTypeTaxDef.Text = "Tax-Deferred"
        '
        'optAccountTypeTaxable
        '
        Me.optAccountTypeTaxable.Location = New System.Drawing.Point(4, 20)
        Me.optAccountTypeTaxable.Name = "optAccountTypeTaxable"
        Me.optAccountTypeTaxable.Size = New System.Drawing.Size(64, 16)
        Me.optAccountTypeTaxable.TabIndex = 0
        Me.optAccountTypeTaxable.Text = "Taxable"
        '
        'fraBrokerInfo
        '
        Me.fraBrokerInfo.Controls.Add(Me.txtModem)
        Me.fraBrokerInfo.Controls.Add(Me.lblModem)
        Me.fraBrokerInfo.Controls.Add(Me.txtFax)
        Me.fraBrokerInfo.Controls.Add(Me.lblFax)
        Me.fraBrokerInfo.Controls.Add(Me.txtPhone)
        Me.fraBrokerInfo.Controls.Add(Me.lblPhone)
        Me.fraBrokerInfo.Controls.Add(Me.txtEMail)
        Me.fraBrokerInfo.Controls.Add(Me.lblEMail)
        Me.fraBrokerInfo.Controls.Add(Me.txtBroker)
        Me.fraBrokerInfo.Controls.Add(Me.lblBroker)
        Me.fraBrokerInfo.Controls.Add(Me.txtNumber)
        Me.fraBrokerInfo.Controls.Add(Me.lblNumber)
        Me.fraBrokerInfo.Location = New System.Drawing.Point(20, 364)
        Me.fraBrokerInfo.Name = "fraBrokerInfo"
        Me.fraBrokerInfo.Size = New System.Drawing.Size(188, 164)
        Me.fraBrokerInfo.TabIndex = 12
        Me.fraBrokerInfo.TabStop = False
        Me.fraBrokerInfo.Text = "Broker Information"
        '
        'txtModem
        '
        Me.txtModem.Location = New System.Drawing.Point(84, 140)
        Me.txtModem.Name = "txtModem"
        Me.txtModem.Size = New System.Drawing.Size(96, 20)
        Me.txtModem.TabIndex = 11
        Me.txtModem.Text = ""
        '
        'lblModem
        '
        Me.lblModem.Location = New System.Drawing.Point(4, 144)
        Me.lblModem.Name = "lblModem"
        Me.lblModem.Size = New System.Drawing.Size(68, 16)
        Me.lblModem.TabIndex = 10
        Me.lblModem.Text = "Modem:"
        '
        'txtFax
        '
        Me.txtFax.Location = New System.Drawing.Point(84, 116)
        Me.txtFax.Name = "txtFax"
        Me.txtFax.Size = New System.Drawing.Size(96, 20)
        Me.txtFax.TabIndex = 9
        Me.txtFax.Text = ""
        '
        'lblFax
        '
        Me.lblFax.Location = New System.Drawing.Point(4, 120)
        Me.lblFax.Name = "lblFax"
        Me.lblFax.Size = New System.Drawing.Size(68, 16)
        Me.lblFax.TabIndex = 8
        Me.lblFax.Text = "Fax:"
        '
        'txtPhone
        '
        Me.txtPhone.Location = New System.Drawing.Point(84, 92)
        Me.txtPhone.Name = "txtPhone"
        Me.txtPhone.Size = New System.Drawing.Size(96, 20)
        Me.txtPhone.TabIndex = 7
        Me.txtPhone.Text = ""
        '
        'lblPhone
        '
        Me.lblPhone.Location = New System.Drawing.Point(4, 96)
        Me.lblPhone.Name = "lblPhone"
        Me.lblPhone.Size = New System.Drawing.Size(68, 16)
        Me.lblPhone.TabIndex = 6
        Me.lblPhone.Text = "Phone:"
        '
        'txtEMail
        '
        Me.txtEMail.Location = New System.Drawing.Point(84, 68)
        Me.txtEMail.Name = "txtEMail"
        Me.txtEMail.Size = New System.Drawing.Size(96, 20)
        Me.txtEMail.TabIndex = 5
        Me.txtEMail.Text = ""
        '
        'lblEMail
        '
        Me.lblEMail.Location = New System.Drawing.Point(4, 72)
        Me.lblEMail.Name = "lblEMail"
        Me.lblEMail.Size = New System.Drawing.Size(68, 16)
        Me.lblEMail.TabIndex = 4
        Me.lblEMail.Text = "E-Mail:"
        '
        'txtBroker
        '
        Me.txtBroker.Location = New System.Drawing.Point(84, 44)
        Me.txtBroker.Name = "txtBroker"
        Me.txtBroker.Size = New System.Drawing.Size(96, 20)
        Me.txtBroker.TabIndex = 3
        Me.txtBroker.Text = ""
        '
        'lblBroker
        '
        Me.lblBroker.Location = New System.Drawing.Point(4, 48)
        Me.lblBroker.Name = "lblBroker"
        Me.lblBroker.Size = New System.Drawing.Size(68, 16)
        Me.lblBroker.TabIndex = 2
        Me.lblBroker.Text = "Broker:"
        '
        'txtNumber
        '
        Me.txtNumber.Location = New System.Drawing.Point(84, 20)
        Me.txtNumber.Name = "txtNumber"
        Me.txtNumber.Size = New System.Drawing.Size(96, 20)
        Me.txtNumber.TabIndex = 1
        Me.txtNumber.Text = ""
        '
        'lblNumber
        '
        Me.lblNumber.Location = New System.Drawing.Point(4, 24)
        Me.lblNumber.Name = "lblNumber"
        Me.lblNumber.Size = New System.Drawing.Size(68, 16)
        Me.lblNumber.TabIndex = 0
        Me.lblNumber.Text = "Number:"
        '
        'fraDefaultTradingInfo
        '
        Me.fraDefaultTradingInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraDefaultTradingInfo.Controls.Add(Me.panMaxUnit)
        Me.fraDefaultTradingInfo.Controls.Add(Me.chkMinPerTrade)
        Me.fraDefaultTradingInfo.Controls.Add(Me.txtMinPerTrade)
        Me.fraDefaultTradingInfo.Controls.Add(Me.chkMaxPerTrade)
        Me.fraDefaultTradingInfo.Controls.Add(Me.chkIncremental)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblIncremental)
        Me.fraDefaultTradingInfo.Controls.Add(Me.txtIncrementalLimit)
        Me.fraDefaultTradingInfo.Controls.Add(Me.panIncrementalUnit)
        Me.fraDefaultTradingInfo.Controls.Add(Me.txtIncremental)
        Me.fraDefaultTradingInfo.Controls.Add(Me.Panel1)
        Me.fraDefaultTradingInfo.Controls.Add(Me.panFuturesUnit)
        Me.fraDefaultTradingInfo.Controls.Add(Me.Panel4)
        Me.fraDefaultTradingInfo.Controls.Add(Me.panFuturesPer)
        Me.fraDefaultTradingInfo.Controls.Add(Me.panStocksPer)
        Me.fraDefaultTradingInfo.Controls.Add(Me.txtOptions)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblOptions)
        Me.fraDefaultTradingInfo.Controls.Add(Me.txtFutures)
        Me.fraDefaultTradingInfo.Controls.Add(Me.txtFunds)
        Me.fraDefaultTradingInfo.Controls.Add(Me.txtMaxPerTrade)
        Me.fraDefaultTradingInfo.Controls.Add(Me.txtStocks)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFutures)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFunds)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblStocks)
        Me.fraDefaultTradingInfo.Controls.Add(Me.panStocksUnit)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblMinPerTrade)
        Me.fraDefaultTradingInfo.Location = New System.Drawing.Point(4, 128)
        Me.fraDefaultTradingInfo.Name = "fraDefaultTradingInfo"
        Me.fraDefaultTradingInfo.Size = New System.Drawing.Size(419, 192)
        Me.fraDefaultTradingInfo.TabIndex = 3
        Me.fraDefaultTradingInfo.TabStop = False
        Me.fraDefaultTradingInfo.Text = "Default Trading Commissions"
        '
        'panMaxUnit
        '
        Me.panMaxUnit.Controls.Add(Me.optMaxPercent)
        Me.panMaxUnit.Controls.Add(Me.optMaxDollar)
        Me.panMaxUnit.Location = New System.Drawing.Point(144, 68)
        Me.panMaxUnit.Name = "panMaxUnit"
        Me.panMaxUnit.Size = New System.Drawing.Size(144, 24)
        Me.panMaxUnit.TabIndex = 24
        '
        'optMaxPercent
        '
        Me.optMaxPercent.Location = New System.Drawing.Point(36, 4)
        Me.optMaxPercent.Name = "optMaxPercent"
        Me.optMaxPercent.Size = New System.Drawing.Size(116, 16)
        Me.optMaxPercent.TabIndex = 1
        Me.optMaxPercent.Text = "%   per Trade Max"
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
        Me.chkMinPerTrade.Location = New System.Drawing.Point(40, 94)
        Me.chkMinPerTrade.Name = "chkMinPerTrade"
        Me.chkMinPerTrade.Size = New System.Drawing.Size(16, 16)
        Me.chkMinPerTrade.TabIndex = 11
        '
        'txtMinPerTrade
        '
        Me.txtMinPerTrade.Location = New System.Drawing.Point(68, 92)
        Me.txtMinPerTrade.MaxLength = 15
        Me.txtMinPerTrade.Name = "txtMinPerTrade"
        Me.txtMinPerTrade.Size = New System.Drawing.Size(64, 20)
        Me.txtMinPerTrade.TabIndex = 12
        Me.txtMinPerTrade.Text = "1"
        Me.txtMinPerTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkMaxPerTrade
        '
        Me.chkMaxPerTrade.Location = New System.Drawing.Point(40, 70)
        Me.chkMaxPerTrade.Name = "chkMaxPerTrade"
        Me.chkMaxPerTrade.Size = New System.Drawing.Size(16, 16)
        Me.chkMaxPerTrade.TabIndex = 9
        '
        'chkIncremental
        '
        Me.chkIncremental.Location = New System.Drawing.Point(40, 46)
        Me.chkIncremental.Name = "chkIncremental"
        Me.chkIncremental.Size = New System.Drawing.Size(16, 16)
        Me.chkIncremental.TabIndex = 4
        '
        'lblIncremental
        '
        Me.lblIncremental.Location = New System.Drawing.Point(368, 48)
        Me.lblIncremental.Name = "lblIncremental"
        Me.lblIncremental.Size = New System.Drawing.Size(44, 16)
        Me.lblIncremental.TabIndex = 8
        Me.lblIncremental.Text = "Shares"
        '
        'txtIncrementalLimit
        '
        Me.txtIncrementalLimit.Location = New System.Drawing.Point(296, 44)
        Me.txtIncrementalLimit.MaxLength = 15
        Me.txtIncrementalLimit.Name = "txtIncrementalLimit"
        Me.txtIncrementalLimit.Size = New System.Drawing.Size(64, 20)
        Me.txtIncrementalLimit.TabIndex = 7
        Me.txtIncrementalLimit.Text = "500"
        Me.txtIncrementalLimit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'panIncrementalUnit
        '
        Me.panIncrementalUnit.Controls.Add(Me.optIncrementalPercent)
        Me.panIncrementalUnit.Controls.Add(Me.optIncrementalDollar)
        Me.panIncrementalUnit.Location = New System.Drawing.Point(144, 44)
        Me.panIncrementalUnit.Name = "panIncrementalUnit"
        Me.panIncrementalUnit.Size = New System.Drawing.Size(144, 24)
        Me.panIncrementalUnit.TabIndex = 6
        '
        'optIncrementalPercent
        '
        Me.optIncrementalPercent.Location = New System.Drawing.Point(36, 4)
        Me.optIncrementalPercent.Name = "optIncrementalPercent"
        Me.optIncrementalPercent.Size = New System.Drawing.Size(116, 16)
        Me.optIncrementalPercent.TabIndex = 1
        Me.optIncrementalPercent.Text = "%   per Share over"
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
        Me.txtIncremental.Location = New System.Drawing.Point(68, 44)
        Me.txtIncremental.MaxLength = 15
        Me.txtIncremental.Name = "txtIncremental"
        Me.txtIncremental.Size = New System.Drawing.Size(64, 20)
        Me.txtIncremental.TabIndex = 5
        Me.txtIncremental.Text = "0.005"
        Me.txtIncremental.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.optOptionsDollar)
        Me.Panel1.Controls.Add(Me.optOptionsPercent)
        Me.Panel1.Location = New System.Drawing.Point(144, 140)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(136, 24)
        Me.Panel1.TabIndex = 19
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
        Me.optOptionsPercent.Text = "%   per Contract"
        '
        'panFuturesUnit
        '
        Me.panFuturesUnit.Controls.Add(Me.optFuturesDollar)
        Me.panFuturesUnit.Controls.Add(Me.optFuturesPercent)
        Me.panFuturesUnit.Location = New System.Drawing.Point(144, 164)
        Me.panFuturesUnit.Name = "panFuturesUnit"
        Me.panFuturesUnit.Size = New System.Drawing.Size(100, 24)
        Me.panFuturesUnit.TabIndex = 22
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
        Me.optFuturesPercent.Size = New System.Drawing.Size(60, 16)
        Me.optFuturesPercent.TabIndex = 1
        Me.optFuturesPercent.Text = "%   per"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.optFundsDollar)
        Me.Panel4.Controls.Add(Me.optFundsPercent)
        Me.Panel4.Location = New System.Drawing.Point(144, 116)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(132, 24)
        Me.Panel4.TabIndex = 16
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
        Me.optFundsPercent.Text = "%   per Trade"
        '
        'panFuturesPer
        '
        Me.panFuturesPer.Controls.Add(Me.optFuturesTrade)
        Me.panFuturesPer.Controls.Add(Me.optFuturesContract)
        Me.panFuturesPer.Location = New System.Drawing.Point(240, 164)
        Me.panFuturesPer.Name = "panFuturesPer"
        Me.panFuturesPer.Size = New System.Drawing.Size(124, 24)
        Me.panFuturesPer.TabIndex = 23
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
        Me.optFuturesContract.Location = New System.Drawing.Point(8, 4)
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
        Me.panStocksPer.Location = New System.Drawing.Point(240, 16)
        Me.panStocksPer.Name = "panStocksPer"
        Me.panStocksPer.Size = New System.Drawing.Size(128, 24)
        Me.panStocksPer.TabIndex = 3
        '
        'optStocksShare
        '
        Me.optStocksShare.Checked = True
        Me.optStocksShare.Location = New System.Drawing.Point(8, 4)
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
        Me.txtOptions.Location = New System.Drawing.Point(68, 140)
        Me.txtOptions.MaxLength = 15
        Me.txtOptions.Name = "txtOptions"
        Me.txtOptions.Size = New System.Drawing.Size(64, 20)
        Me.txtOptions.TabIndex = 18
        Me.txtOptions.Text = "0.05"
        Me.txtOptions.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblOptions
        '
        Me.lblOptions.Location = New System.Drawing.Point(8, 144)
        Me.lblOptions.Name = "lblOptions"
        Me.lblOptions.Size = New System.Drawing.Size(48, 16)
        Me.lblOptions.TabIndex = 17
        Me.lblOptions.Text = "Options:"
        '
        'txtFutures
        '
        Me.txtFutures.Location = New System.Drawing.Point(68, 164)
        Me.txtFutures.MaxLength = 15
        Me.txtFutures.Name = "txtFutures"
        Me.txtFutures.Size = New System.Drawing.Size(64, 20)
        Me.txtFutures.TabIndex = 21
        Me.txtFutures.Text = "2"
        Me.txtFutures.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtFunds
        '
        Me.txtFunds.Location = New System.Drawing.Point(68, 116)
        Me.txtFunds.MaxLength = 15
        Me.txtFunds.Name = "txtFunds"
        Me.txtFunds.Size = New System.Drawing.Size(64, 20)
        Me.txtFunds.TabIndex = 15
        Me.txtFunds.Text = "0"
        Me.txtFunds.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMaxPerTrade
        '
        Me.txtMaxPerTrade.Location = New System.Drawing.Point(68, 68)
        Me.txtMaxPerTrade.MaxLength = 15
        Me.txtMaxPerTrade.Name = "txtMaxPerTrade"
        Me.txtMaxPerTrade.Size = New System.Drawing.Size(64, 20)
        Me.txtMaxPerTrade.TabIndex = 10
        Me.txtMaxPerTrade.Text = "10"
        Me.txtMaxPerTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtStocks
        '
        Me.txtStocks.Location = New System.Drawing.Point(68, 20)
        Me.txtStocks.MaxLength = 15
        Me.txtStocks.Name = "txtStocks"
        Me.txtStocks.Size = New System.Drawing.Size(64, 20)
        Me.txtStocks.TabIndex = 1
        Me.txtStocks.Text = "0.01"
        Me.txtStocks.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFutures
        '
        Me.lblFutures.Location = New System.Drawing.Point(8, 168)
        Me.lblFutures.Name = "lblFutures"
        Me.lblFutures.Size = New System.Drawing.Size(48, 16)
        Me.lblFutures.TabIndex = 20
        Me.lblFutures.Text = "Futures:"
        '
        'lblFunds
        '
        Me.lblFunds.Location = New System.Drawing.Point(8, 120)
        Me.lblFunds.Name = "lblFunds"
        Me.lblFunds.Size = New System.Drawing.Size(48, 16)
        Me.lblFunds.TabIndex = 14
        Me.lblFunds.Text = "Funds:"
        '
        'lblStocks
        '
        Me.lblStocks.Location = New System.Drawing.Point(8, 24)
        Me.lblStocks.Name = "lblStocks"
        Me.lblStocks.Size = New System.Drawing.Size(48, 16)
        Me.lblStocks.TabIndex = 0
        Me.lblStocks.Text = "Stocks:"
        '
        'panStocksUnit
        '
        Me.panStocksUnit.Controls.Add(Me.optStocksPercent)
        Me.panStocksUnit.Controls.Add(Me.optStocksDollar)
        Me.panStocksUnit.Location = New System.Drawing.Point(144, 16)
        Me.panStocksUnit.Name = "panStocksUnit"
        Me.panStocksUnit.Size = New System.Drawing.Size(96, 24)
        Me.panStocksUnit.TabIndex = 2
        '
        'optStocksPercent
        '
        Me.optStocksPercent.Location = New System.Drawing.Point(36, 4)
        Me.optStocksPercent.Name = "optStocksPercent"
        Me.optStocksPercent.Size = New System.Drawing.Size(60, 16)
        Me.optStocksPercent.TabIndex = 1
        Me.optStocksPercent.Text = "%   per"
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
        Me.lblMinPerTrade.Location = New System.Drawing.Point(160, 96)
        Me.lblMinPerTrade.Name = "lblMinPerTrade"
        Me.lblMinPerTrade.Size = New System.Drawing.Size(92, 16)
        Me.lblMinPerTrade.TabIndex = 13
        Me.lblMinPerTrade.Text = " $ per Trade Min"
        '
        'fraAccountInfo
        '
        Me.fraAccountInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraAccountInfo.Controls.Add(Me.chkManualCheck)
        Me.fraAccountInfo.Controls.Add(Me.lblMargin)
        Me.fraAccountInfo.Controls.Add(Me.txtMaxMargin)
        Me.fraAccountInfo.Controls.Add(Me.lblMaxMargin)
        Me.fraAccountInfo.Controls.Add(Me.txtOpeningBalance)
        Me.fraAccountInfo.Controls.Add(Me.lblOpenBalance)
        Me.fraAccountInfo.Location = New System.Drawing.Point(224, 4)
        Me.fraAccountInfo.Name = "fraAccountInfo"
        Me.fraAccountInfo.Size = New System.Drawing.Size(199, 120)
        Me.fraAccountInfo.TabIndex = 1
        Me.fraAccountInfo.TabStop = False
        Me.fraAccountInfo.Text = "Account Information"
        '
        'chkManualCheck
        '
        Me.chkManualCheck.Location = New System.Drawing.Point(4, 96)
        Me.chkManualCheck.Name = "chkManualCheck"
        Me.chkManualCheck.Size = New System.Drawing.Size(192, 16)
        Me.chkManualCheck.TabIndex = 12
        Me.chkManualCheck.Text = "Require Order Confirmation"
        '
        'lblMargin
        '
        Me.lblMargin.Location = New System.Drawing.Point(176, 52)
        Me.lblMargin.Name = "lblMargin"
        Me.lblMargin.Size = New System.Drawing.Size(16, 16)
        Me.lblMargin.TabIndex = 4
        Me.lblMargin.Text = "%"
        '
        'txtMaxMargin
        '
        Me.txtMaxMargin.Location = New System.Drawing.Point(108, 50)
        Me.txtMaxMargin.MaxLength = 15
        Me.txtMaxMargin.Name = "txtMaxMargin"
        Me.txtMaxMargin.Size = New System.Drawing.Size(64, 20)
        Me.txtMaxMargin.TabIndex = 3
        Me.txtMaxMargin.Text = "50"
        Me.txtMaxMargin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblMaxMargin
        '
        Me.lblMaxMargin.Location = New System.Drawing.Point(4, 52)
        Me.lblMaxMargin.Name = "lblMaxMargin"
        Me.lblMaxMargin.Size = New System.Drawing.Size(80, 16)
        Me.lblMaxMargin.TabIndex = 2
        Me.lblMaxMargin.Text = "Max Margin:"
        '
        'txtOpeningBalance
        '
        Me.txtOpeningBalance.Location = New System.Drawing.Point(108, 20)
        Me.txtOpeningBalance.MaxLength = 15
        Me.txtOpeningBalance.Name = "txtOpeningBalance"
        Me.txtOpeningBalance.Size = New System.Drawing.Size(64, 20)
        Me.txtOpeningBalance.TabIndex = 1
        Me.txtOpeningBalance.Text = "10000"
        Me.txtOpeningBalance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblOpenBalance
        '
        Me.lblOpenBalance.Location = New System.Drawing.Point(4, 22)
        Me.lblOpenBalance.Name = "lblOpenBalance"
        Me.lblOpenBalance.Size = New System.Drawing.Size(96, 16)
        Me.lblOpenBalance.TabIndex = 0
        Me.lblOpenBalance.Text = "Opening Balance:"
        '
        'frmAccountSetup
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(426, 352)
        Me.Controls.Add(Me.fraAccountInfo)
        Me.Controls.Add(Me.fraDefaultTradingInfo)
        Me.Controls.Add(Me.fraBrokerInfo)
        Me.Controls.Add(Me.fraType)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.fraAccountDetails)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmAccountSetup"
        Me.Text = ""
        Me.fraAccountDetails.ResumeLayout(False)
        Me.fraType.ResumeLayout(False)
        Me.fraBrokerInfo.ResumeLayout(False)
        Me.fraDefaultTradingInfo.ResumeLayout(False)
        Me.panMaxUnit.ResumeLayout(False)
        Me.panIncrementalUnit.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.panFuturesUnit.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.panFuturesPer.ResumeLayout(False)
        Me.panStocksPer.ResumeLayout(False)
        Me.panStocksUnit.ResumeLayout(False)
        Me.fraAccountInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
