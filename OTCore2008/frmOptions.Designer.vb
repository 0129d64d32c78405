<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
    Inherits AlbeTix.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents fraChartSpeed As System.Windows.Forms.GroupBox
    Friend WithEvents optChartSpeedFocusListSignalOnly As System.Windows.Forms.RadioButton
    Friend WithEvents optChartSpeedCacheAllSignals As System.Windows.Forms.RadioButton
    Friend WithEvents optChartSpeedVoteLineOnly As System.Windows.Forms.RadioButton
    Friend WithEvents optChartSpeedAnalyzeEntireChart As System.Windows.Forms.RadioButton
    Friend WithEvents tabToolbars As System.Windows.Forms.TabPage
    Friend WithEvents chkDrawingTBQuickClick As System.Windows.Forms.CheckBox
    Friend WithEvents chkAskRTConnect As System.Windows.Forms.CheckBox
    Friend WithEvents tabPlayback As System.Windows.Forms.TabPage
    Friend WithEvents chkPlaySort As System.Windows.Forms.CheckBox
    Friend WithEvents optPlaybackRightDate As System.Windows.Forms.RadioButton
    Friend WithEvents optPlaybackHistoryBar As System.Windows.Forms.RadioButton
    Friend WithEvents fraOptions As System.Windows.Forms.GroupBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.tabGeneral = New System.Windows.Forms.TabPage()
        Me.fraSignalOptions = New System.Windows.Forms.GroupBox()
        Me.txtSigTolerance = New System.Windows.Forms.TextBox()
        Me.lblSigToleranceBars = New System.Windows.Forms.Label()
        Me.lblSigTolerance = New System.Windows.Forms.Label()
        Me.fraMisc = New System.Windows.Forms.GroupBox()
        Me.chkAskRTConnect = New System.Windows.Forms.CheckBox()
        Me.cmbRealtimeStartup = New System.Windows.Forms.ComboBox()
        Me.lblRealtimeStartUp = New System.Windows.Forms.Label()
        Me.lblSeconds = New System.Windows.Forms.Label()
        Me.lblInternetConnection = New System.Windows.Forms.Label()
        Me.chkBoostPriority = New System.Windows.Forms.CheckBox()
        Me.chkFLSeparate = New System.Windows.Forms.CheckBox()
        Me.txtConnectTime = New System.Windows.Forms.TextBox()
        Me.fraProductOptions = New System.Windows.Forms.GroupBox()
        Me.cmbInformMeAbout = New System.Windows.Forms.ComboBox()
        Me.lblInformNew = New System.Windows.Forms.Label()
        Me.chkParticipateInFeedback = New System.Windows.Forms.CheckBox()
        Me.fraStartup = New System.Windows.Forms.GroupBox()
        Me.chkFoliofnStartup = New System.Windows.Forms.CheckBox()
        Me.chkQuickStart = New System.Windows.Forms.CheckBox()
        Me.tabRemote = New System.Windows.Forms.TabPage()
        Me.fraOTRemoteSizing = New System.Windows.Forms.GroupBox()
        Me.optToolbarButtonLarge = New System.Windows.Forms.RadioButton()
        Me.optToolbarButtonMedium = New System.Windows.Forms.RadioButton()
        Me.optToolbarButtonSmall = New System.Windows.Forms.RadioButton()
        Me.cmbFLFontSize = New System.Windows.Forms.ComboBox()
        Me.lblToolbarButtonSize = New System.Windows.Forms.Label()
        Me.lblFLFontSize = New System.Windows.Forms.Label()
        Me.fraDeviceSettings = New System.Windows.Forms.GroupBox()
        Me.txtZoom = New System.Windows.Forms.TextBox()
        Me.lblZoom = New System.Windows.Forms.Label()
        Me.cmbHeight = New System.Windows.Forms.ComboBox()
        Me.cmbWidth = New System.Windows.Forms.ComboBox()
        Me.lblHeight = New System.Windows.Forms.Label()
        Me.lblWidth = New System.Windows.Forms.Label()
        Me.TabControlMain = New System.Windows.Forms.TabControl()
        Me.tabChartOptions = New System.Windows.Forms.TabPage()
        Me.fraChartSpeed = New System.Windows.Forms.GroupBox()
        Me.optChartSpeedFocusListSignalOnly = New System.Windows.Forms.RadioButton()
        Me.optChartSpeedCacheAllSignals = New System.Windows.Forms.RadioButton()
        Me.optChartSpeedVoteLineOnly = New System.Windows.Forms.RadioButton()
        Me.optChartSpeedAnalyzeEntireChart = New System.Windows.Forms.RadioButton()
        Me.fraCharts = New System.Windows.Forms.GroupBox()
        Me.chkAutoAdjustMargin = New System.Windows.Forms.CheckBox()
        Me.fraTemplateOptions = New System.Windows.Forms.GroupBox()
        Me.chkAutomaticChartTemplate = New System.Windows.Forms.CheckBox()
        Me.optEditChartAsk = New System.Windows.Forms.RadioButton()
        Me.optEditChartCreateCustom = New System.Windows.Forms.RadioButton()
        Me.optEditChartUpdateTemplate = New System.Windows.Forms.RadioButton()
        Me.tabBrokerage = New System.Windows.Forms.TabPage()
        Me.chkRequireBrokerStop = New System.Windows.Forms.CheckBox()
        Me.tabToolbars = New System.Windows.Forms.TabPage()
        Me.chkDrawingTBQuickClick = New System.Windows.Forms.CheckBox()
        Me.tabPlayback = New System.Windows.Forms.TabPage()
        Me.fraOptions = New System.Windows.Forms.GroupBox()
        Me.optPlaybackRightDate = New System.Windows.Forms.RadioButton()
        Me.optPlaybackHistoryBar = New System.Windows.Forms.RadioButton()
        Me.chkPlaySort = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tabGeneral.SuspendLayout()
        Me.fraSignalOptions.SuspendLayout()
        Me.fraMisc.SuspendLayout()
        Me.fraProductOptions.SuspendLayout()
        Me.fraStartup.SuspendLayout()
        Me.tabRemote.SuspendLayout()
        Me.fraOTRemoteSizing.SuspendLayout()
        Me.fraDeviceSettings.SuspendLayout()
        Me.TabControlMain.SuspendLayout()
        Me.tabChartOptions.SuspendLayout()
        Me.fraChartSpeed.SuspendLayout()
        Me.fraCharts.SuspendLayout()
        Me.fraTemplateOptions.SuspendLayout()
        Me.tabBrokerage.SuspendLayout()
        Me.tabToolbars.SuspendLayout()
        Me.tabPlayback.SuspendLayout()
        Me.fraOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(287, 374)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(355, 374)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "&OK"
        '
        'tabGeneral
        '
        Me.tabGeneral.Controls.Add(Me.fraSignalOptions)
        Me.tabGeneral.Controls.Add(Me.fraMisc)
        Me.tabGeneral.Controls.Add(Me.fraProductOptions)
        Me.tabGeneral.Controls.Add(Me.fraStartup)
        Me.tabGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Size = New System.Drawing.Size(411, 338)
        Me.tabGeneral.TabIndex = 0
        Me.tabGeneral.Text = "General"
        Me.tabGeneral.UseVisualStyleBackColor = True
        '
        'fraSignalOptions
        '
        Me.fraSignalOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraSignalOptions.Controls.Add(Me.txtSigTolerance)
        Me.fraSignalOptions.Controls.Add(Me.lblSigToleranceBars)
        Me.fraSignalOptions.Controls.Add(Me.lblSigTolerance)
        Me.fraSignalOptions.Location = New System.Drawing.Point(0, 280)
        Me.fraSignalOptions.Name = "fraSignalOptions"
        Me.fraSignalOptions.Size = New System.Drawing.Size(407, 52)
        Me.fraSignalOptions.TabIndex = 4
        Me.fraSignalOptions.TabStop = False
        Me.fraSignalOptions.Text = "Signal Options"
        '
        'txtSigTolerance
        '
        Me.txtSigTolerance.Location = New System.Drawing.Point(156, 20)
        Me.txtSigTolerance.MaxLength = 4
        Me.txtSigTolerance.Name = "txtSigTolerance"
        Me.txtSigTolerance.Size = New System.Drawing.Size(36, 20)
        Me.txtSigTolerance.TabIndex = 8
        Me.txtSigTolerance.Text = "0"
        '
        'lblSigToleranceBars
        '
        Me.lblSigToleranceBars.Location = New System.Drawing.Point(196, 24)
        Me.lblSigToleranceBars.Name = "lblSigToleranceBars"
        Me.lblSigToleranceBars.Size = New System.Drawing.Size(60, 16)
        Me.lblSigToleranceBars.TabIndex = 7
        Me.lblSigToleranceBars.Text = "bars."
        '
        'lblSigTolerance
        '
        Me.lblSigTolerance.Location = New System.Drawing.Point(6, 24)
        Me.lblSigTolerance.Name = "lblSigTolerance"
        Me.lblSigTolerance.Size = New System.Drawing.Size(134, 16)
        Me.lblSigTolerance.TabIndex = 6
        Me.lblSigTolerance.Text = "Lookback for Signal:"
        '
        'fraMisc
        '
        Me.fraMisc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraMisc.Controls.Add(Me.chkAskRTConnect)
        Me.fraMisc.Controls.Add(Me.cmbRealtimeStartup)
        Me.fraMisc.Controls.Add(Me.lblRealtimeStartUp)
        Me.fraMisc.Controls.Add(Me.lblSeconds)
        Me.fraMisc.Controls.Add(Me.lblInternetConnection)
        Me.fraMisc.Controls.Add(Me.chkBoostPriority)
        Me.fraMisc.Controls.Add(Me.chkFLSeparate)
        Me.fraMisc.Controls.Add(Me.txtConnectTime)
        Me.fraMisc.Location = New System.Drawing.Point(0, 156)
        Me.fraMisc.Name = "fraMisc"
        Me.fraMisc.Size = New System.Drawing.Size(407, 116)
        Me.fraMisc.TabIndex = 2
        Me.fraMisc.TabStop = False
        Me.fraMisc.Text = "Misc"
        '
        'chkAskRTConnect
        '
        Me.chkAskRTConnect.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAskRTConnect.Location = New System.Drawing.Point(16, 29)
        Me.chkAskRTConnect.Name = "chkAskRTConnect"
        Me.chkAskRTConnect.Size = New System.Drawing.Size(391, 18)
        Me.chkAskRTConnect.TabIndex = 7
        Me.chkAskRTConnect.Text = "Ask whether to connect to the realtime datafeed on startup."
        '
        'cmbRealtimeStartup
        '
        Me.cmbRealtimeStartup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbRealtimeStartup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRealtimeStartup.Items.AddRange(New Object() {"Always", "On opening an RT Profile", "Manually"})
        Me.cmbRealtimeStartup.Location = New System.Drawing.Point(156, 64)
        Me.cmbRealtimeStartup.Name = "cmbRealtimeStartup"
        Me.cmbRealtimeStartup.Size = New System.Drawing.Size(247, 21)
        Me.cmbRealtimeStartup.TabIndex = 6
        '
        'lblRealtimeStartUp
        '
        Me.lblRealtimeStartUp.Location = New System.Drawing.Point(6, 68)
        Me.lblRealtimeStartUp.Name = "lblRealtimeStartUp"
        Me.lblRealtimeStartUp.Size = New System.Drawing.Size(144, 16)
        Me.lblRealtimeStartUp.TabIndex = 4
        Me.lblRealtimeStartUp.Text = "Realtime starts:"
        '
        'lblSeconds
        '
        Me.lblSeconds.Location = New System.Drawing.Point(272, 20)
        Me.lblSeconds.Name = "lblSeconds"
        Me.lblSeconds.Size = New System.Drawing.Size(60, 16)
        Me.lblSeconds.TabIndex = 3
        Me.lblSeconds.Text = "seconds."
        '
        'lblInternetConnection
        '
        Me.lblInternetConnection.Location = New System.Drawing.Point(5, 19)
        Me.lblInternetConnection.Name = "lblInternetConnection"
        Me.lblInternetConnection.Size = New System.Drawing.Size(216, 16)
        Me.lblInternetConnection.TabIndex = 2
        Me.lblInternetConnection.Text = "Timeout for internet connection attempts:"
        '
        'chkBoostPriority
        '
        Me.chkBoostPriority.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkBoostPriority.Location = New System.Drawing.Point(8, 92)
        Me.chkBoostPriority.Name = "chkBoostPriority"
        Me.chkBoostPriority.Size = New System.Drawing.Size(385, 18)
        Me.chkBoostPriority.TabIndex = 1
        Me.chkBoostPriority.Text = "Boost CPU priority while backtesting/voting."
        '
        'chkFLSeparate
        '
        Me.chkFLSeparate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkFLSeparate.Location = New System.Drawing.Point(8, 44)
        Me.chkFLSeparate.Name = "chkFLSeparate"
        Me.chkFLSeparate.Size = New System.Drawing.Size(391, 18)
        Me.chkFLSeparate.TabIndex = 0
        Me.chkFLSeparate.Text = "&Focus List is separate from OT."
        '
        'txtConnectTime
        '
        Me.txtConnectTime.Location = New System.Drawing.Point(232, 16)
        Me.txtConnectTime.MaxLength = 3
        Me.txtConnectTime.Name = "txtConnectTime"
        Me.txtConnectTime.Size = New System.Drawing.Size(36, 20)
        Me.txtConnectTime.TabIndex = 5
        '
        'fraProductOptions
        '
        Me.fraProductOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraProductOptions.Controls.Add(Me.cmbInformMeAbout)
        Me.fraProductOptions.Controls.Add(Me.lblInformNew)
        Me.fraProductOptions.Controls.Add(Me.chkParticipateInFeedback)
        Me.fraProductOptions.Location = New System.Drawing.Point(0, 80)
        Me.fraProductOptions.Name = "fraProductOptions"
        Me.fraProductOptions.Size = New System.Drawing.Size(407, 72)
        Me.fraProductOptions.TabIndex = 1
        Me.fraProductOptions.TabStop = False
        Me.fraProductOptions.Text = "Product Options"
        '
        'cmbInformMeAbout
        '
        Me.cmbInformMeAbout.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbInformMeAbout.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbInformMeAbout.ItemHeight = 13
        Me.cmbInformMeAbout.Items.AddRange(New Object() {"Releases", "Pre-Releases", "Don't inform me"})
        Me.cmbInformMeAbout.Location = New System.Drawing.Point(156, 40)
        Me.cmbInformMeAbout.Name = "cmbInformMeAbout"
        Me.cmbInformMeAbout.Size = New System.Drawing.Size(247, 21)
        Me.cmbInformMeAbout.TabIndex = 2
        '
        'lblInformNew
        '
        Me.lblInformNew.Location = New System.Drawing.Point(6, 45)
        Me.lblInformNew.Name = "lblInformNew"
        Me.lblInformNew.Size = New System.Drawing.Size(120, 16)
        Me.lblInformNew.TabIndex = 1
        Me.lblInformNew.Text = "Inform me about new:"
        '
        'chkParticipateInFeedback
        '
        Me.chkParticipateInFeedback.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkParticipateInFeedback.Location = New System.Drawing.Point(8, 16)
        Me.chkParticipateInFeedback.Name = "chkParticipateInFeedback"
        Me.chkParticipateInFeedback.Size = New System.Drawing.Size(395, 16)
        Me.chkParticipateInFeedback.TabIndex = 0
        Me.chkParticipateInFeedback.Text = "&Submit errors to Brightwell Analytics."
        '
        'fraStartup
        '
        Me.fraStartup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraStartup.Controls.Add(Me.chkFoliofnStartup)
        Me.fraStartup.Controls.Add(Me.chkQuickStart)
        Me.fraStartup.Location = New System.Drawing.Point(0, 8)
        Me.fraStartup.Name = "fraStartup"
        Me.fraStartup.Size = New System.Drawing.Size(407, 64)
        Me.fraStartup.TabIndex = 0
        Me.fraStartup.TabStop = False
        Me.fraStartup.Text = "Startup Options"
        '
        'chkFoliofnStartup
        '
        Me.chkFoliofnStartup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkFoliofnStartup.Location = New System.Drawing.Point(8, 40)
        Me.chkFoliofnStartup.Name = "chkFoliofnStartup"
        Me.chkFoliofnStartup.Size = New System.Drawing.Size(391, 16)
        Me.chkFoliofnStartup.TabIndex = 1
        Me.chkFoliofnStartup.Text = "Launch FOLIOfn on startup."
        '
        'chkQuickStart
        '
        Me.chkQuickStart.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkQuickStart.Location = New System.Drawing.Point(8, 16)
        Me.chkQuickStart.Name = "chkQuickStart"
        Me.chkQuickStart.Size = New System.Drawing.Size(391, 16)
        Me.chkQuickStart.TabIndex = 0
        Me.chkQuickStart.Text = "Display &QuickStart tutorial on startup."
        '
        'tabRemote
        '
        Me.tabRemote.Controls.Add(Me.fraOTRemoteSizing)
        Me.tabRemote.Controls.Add(Me.fraDeviceSettings)
        Me.tabRemote.Location = New System.Drawing.Point(4, 22)
        Me.tabRemote.Name = "tabRemote"
        Me.tabRemote.Size = New System.Drawing.Size(411, 338)
        Me.tabRemote.TabIndex = 1
        Me.tabRemote.Text = "Remote"
        Me.tabRemote.UseVisualStyleBackColor = True
        '
        'fraOTRemoteSizing
        '
        Me.fraOTRemoteSizing.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraOTRemoteSizing.Controls.Add(Me.optToolbarButtonLarge)
        Me.fraOTRemoteSizing.Controls.Add(Me.optToolbarButtonMedium)
        Me.fraOTRemoteSizing.Controls.Add(Me.optToolbarButtonSmall)
        Me.fraOTRemoteSizing.Controls.Add(Me.cmbFLFontSize)
        Me.fraOTRemoteSizing.Controls.Add(Me.lblToolbarButtonSize)
        Me.fraOTRemoteSizing.Controls.Add(Me.lblFLFontSize)
        Me.fraOTRemoteSizing.Location = New System.Drawing.Point(4, 104)
        Me.fraOTRemoteSizing.Name = "fraOTRemoteSizing"
        Me.fraOTRemoteSizing.Size = New System.Drawing.Size(403, 104)
        Me.fraOTRemoteSizing.TabIndex = 1
        Me.fraOTRemoteSizing.TabStop = False
        Me.fraOTRemoteSizing.Text = "OT Sizing"
        '
        'optToolbarButtonLarge
        '
        Me.optToolbarButtonLarge.Location = New System.Drawing.Point(176, 84)
        Me.optToolbarButtonLarge.Name = "optToolbarButtonLarge"
        Me.optToolbarButtonLarge.Size = New System.Drawing.Size(72, 16)
        Me.optToolbarButtonLarge.TabIndex = 6
        Me.optToolbarButtonLarge.Text = "Large"
        '
        'optToolbarButtonMedium
        '
        Me.optToolbarButtonMedium.Location = New System.Drawing.Point(176, 64)
        Me.optToolbarButtonMedium.Name = "optToolbarButtonMedium"
        Me.optToolbarButtonMedium.Size = New System.Drawing.Size(72, 16)
        Me.optToolbarButtonMedium.TabIndex = 4
        Me.optToolbarButtonMedium.Text = "Medium"
        '
        'optToolbarButtonSmall
        '
        Me.optToolbarButtonSmall.Checked = True
        Me.optToolbarButtonSmall.Location = New System.Drawing.Point(176, 44)
        Me.optToolbarButtonSmall.Name = "optToolbarButtonSmall"
        Me.optToolbarButtonSmall.Size = New System.Drawing.Size(72, 16)
        Me.optToolbarButtonSmall.TabIndex = 3
        Me.optToolbarButtonSmall.TabStop = True
        Me.optToolbarButtonSmall.Text = "Small"
        '
        'cmbFLFontSize
        '
        Me.cmbFLFontSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFLFontSize.Items.AddRange(New Object() {"8", "10", "12", "14", "16"})
        Me.cmbFLFontSize.Location = New System.Drawing.Point(176, 16)
        Me.cmbFLFontSize.Name = "cmbFLFontSize"
        Me.cmbFLFontSize.Size = New System.Drawing.Size(100, 21)
        Me.cmbFLFontSize.TabIndex = 2
        '
        'lblToolbarButtonSize
        '
        Me.lblToolbarButtonSize.Location = New System.Drawing.Point(8, 40)
        Me.lblToolbarButtonSize.Name = "lblToolbarButtonSize"
        Me.lblToolbarButtonSize.Size = New System.Drawing.Size(152, 16)
        Me.lblToolbarButtonSize.TabIndex = 1
        Me.lblToolbarButtonSize.Text = "Toolbar Button Size:"
        '
        'lblFLFontSize
        '
        Me.lblFLFontSize.Location = New System.Drawing.Point(8, 16)
        Me.lblFLFontSize.Name = "lblFLFontSize"
        Me.lblFLFontSize.Size = New System.Drawing.Size(152, 16)
        Me.lblFLFontSize.TabIndex = 0
        Me.lblFLFontSize.Text = "FL Font Size:"
        '
        'fraDeviceSettings
        '
        Me.fraDeviceSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraDeviceSettings.Controls.Add(Me.txtZoom)
        Me.fraDeviceSettings.Controls.Add(Me.lblZoom)
        Me.fraDeviceSettings.Controls.Add(Me.cmbHeight)
        Me.fraDeviceSettings.Controls.Add(Me.cmbWidth)
        Me.fraDeviceSettings.Controls.Add(Me.lblHeight)
        Me.fraDeviceSettings.Controls.Add(Me.lblWidth)
        Me.fraDeviceSettings.Location = New System.Drawing.Point(4, 4)
        Me.fraDeviceSettings.Name = "fraDeviceSettings"
        Me.fraDeviceSettings.Size = New System.Drawing.Size(403, 92)
        Me.fraDeviceSettings.TabIndex = 0
        Me.fraDeviceSettings.TabStop = False
        Me.fraDeviceSettings.Text = "Remote Device Settings"
        '
        'txtZoom
        '
        Me.txtZoom.Location = New System.Drawing.Point(176, 64)
        Me.txtZoom.MaxLength = 3
        Me.txtZoom.Name = "txtZoom"
        Me.txtZoom.Size = New System.Drawing.Size(40, 20)
        Me.txtZoom.TabIndex = 5
        Me.txtZoom.Text = "100"
        '
        'lblZoom
        '
        Me.lblZoom.Location = New System.Drawing.Point(8, 68)
        Me.lblZoom.Name = "lblZoom"
        Me.lblZoom.Size = New System.Drawing.Size(160, 16)
        Me.lblZoom.TabIndex = 4
        Me.lblZoom.Text = "Device Zoom %:"
        '
        'cmbHeight
        '
        Me.cmbHeight.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbHeight.Items.AddRange(New Object() {"240", "320", "480", "600", "640", "800", "1024", "1200", "1280", "1600"})
        Me.cmbHeight.Location = New System.Drawing.Point(176, 40)
        Me.cmbHeight.Name = "cmbHeight"
        Me.cmbHeight.Size = New System.Drawing.Size(100, 21)
        Me.cmbHeight.TabIndex = 3
        '
        'cmbWidth
        '
        Me.cmbWidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWidth.Items.AddRange(New Object() {"240", "320", "480", "600", "640", "800", "1024", "1200", "1280", "1600"})
        Me.cmbWidth.Location = New System.Drawing.Point(176, 16)
        Me.cmbWidth.Name = "cmbWidth"
        Me.cmbWidth.Size = New System.Drawing.Size(100, 21)
        Me.cmbWidth.TabIndex = 2
        '
        'lblHeight
        '
        Me.lblHeight.Location = New System.Drawing.Point(8, 44)
        Me.lblHeight.Name = "lblHeight"
        Me.lblHeight.Size = New System.Drawing.Size(160, 16)
        Me.lblHeight.TabIndex = 1
        Me.lblHeight.Text = "Device Screen Height:"
        '
        'lblWidth
        '
        Me.lblWidth.Location = New System.Drawing.Point(8, 20)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.Size = New System.Drawing.Size(160, 16)
        Me.lblWidth.TabIndex = 0
        Me.lblWidth.Text = "Device Screen Width:"
        '
        'TabControlMain
        '
        Me.TabControlMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControlMain.Controls.Add(Me.tabGeneral)
        Me.TabControlMain.Controls.Add(Me.tabChartOptions)
        Me.TabControlMain.Controls.Add(Me.tabBrokerage)
        Me.TabControlMain.Controls.Add(Me.tabRemote)
        Me.TabControlMain.Controls.Add(Me.tabToolbars)
        Me.TabControlMain.Controls.Add(Me.tabPlayback)
        Me.TabControlMain.ItemSize = New System.Drawing.Size(49, 18)
        Me.TabControlMain.Location = New System.Drawing.Point(0, 4)
        Me.TabControlMain.Multiline = True
        Me.TabControlMain.Name = "TabControlMain"
        Me.TabControlMain.SelectedIndex = 0
        Me.TabControlMain.Size = New System.Drawing.Size(419, 364)
        Me.TabControlMain.TabIndex = 0
        '
        'tabChartOptions
        '
        Me.tabChartOptions.Controls.Add(Me.fraChartSpeed)
        Me.tabChartOptions.Controls.Add(Me.fraCharts)
        Me.tabChartOptions.Controls.Add(Me.fraTemplateOptions)
        Me.tabChartOptions.Location = New System.Drawing.Point(4, 22)
        Me.tabChartOptions.Name = "tabChartOptions"
        Me.tabChartOptions.Size = New System.Drawing.Size(411, 338)
        Me.tabChartOptions.TabIndex = 2
        Me.tabChartOptions.Text = "Chart Options"
        Me.tabChartOptions.UseVisualStyleBackColor = True
        '
        'fraChartSpeed
        '
        Me.fraChartSpeed.Controls.Add(Me.optChartSpeedFocusListSignalOnly)
        Me.fraChartSpeed.Controls.Add(Me.optChartSpeedCacheAllSignals)
        Me.fraChartSpeed.Controls.Add(Me.optChartSpeedVoteLineOnly)
        Me.fraChartSpeed.Controls.Add(Me.optChartSpeedAnalyzeEntireChart)
        Me.fraChartSpeed.Location = New System.Drawing.Point(4, 176)
        Me.fraChartSpeed.Name = "fraChartSpeed"
        Me.fraChartSpeed.Size = New System.Drawing.Size(384, 114)
        Me.fraChartSpeed.TabIndex = 6
        Me.fraChartSpeed.TabStop = False
        Me.fraChartSpeed.Text = "Chart Speed for End-of-Day"
        '
        'optChartSpeedFocusListSignalOnly
        '
        Me.optChartSpeedFocusListSignalOnly.Location = New System.Drawing.Point(6, 85)
        Me.optChartSpeedFocusListSignalOnly.Name = "optChartSpeedFocusListSignalOnly"
        Me.optChartSpeedFocusListSignalOnly.Size = New System.Drawing.Size(360, 17)
        Me.optChartSpeedFocusListSignalOnly.TabIndex = 3
        Me.optChartSpeedFocusListSignalOnly.Text = "Focus List Signal Only"
        '
        'optChartSpeedCacheAllSignals
        '
        Me.optChartSpeedCacheAllSignals.Location = New System.Drawing.Point(6, 63)
        Me.optChartSpeedCacheAllSignals.Name = "optChartSpeedCacheAllSignals"
        Me.optChartSpeedCacheAllSignals.Size = New System.Drawing.Size(360, 17)
        Me.optChartSpeedCacheAllSignals.TabIndex = 2
        Me.optChartSpeedCacheAllSignals.Text = "Cache Data and Signals in Memory"
        '
        'optChartSpeedVoteLineOnly
        '
        Me.optChartSpeedVoteLineOnly.Location = New System.Drawing.Point(6, 42)
        Me.optChartSpeedVoteLineOnly.Name = "optChartSpeedVoteLineOnly"
        Me.optChartSpeedVoteLineOnly.Size = New System.Drawing.Size(362, 17)
        Me.optChartSpeedVoteLineOnly.TabIndex = 1
        Me.optChartSpeedVoteLineOnly.Text = "Show Vote Line Only"
        '
        'optChartSpeedAnalyzeEntireChart
        '
        Me.optChartSpeedAnalyzeEntireChart.Location = New System.Drawing.Point(6, 19)
        Me.optChartSpeedAnalyzeEntireChart.Name = "optChartSpeedAnalyzeEntireChart"
        Me.optChartSpeedAnalyzeEntireChart.Size = New System.Drawing.Size(360, 17)
        Me.optChartSpeedAnalyzeEntireChart.TabIndex = 0
        Me.optChartSpeedAnalyzeEntireChart.Text = "Analyze Entire Chart Each Time"
        '
        'fraCharts
        '
        Me.fraCharts.Controls.Add(Me.chkAutoAdjustMargin)
        Me.fraCharts.Location = New System.Drawing.Point(4, 122)
        Me.fraCharts.Name = "fraCharts"
        Me.fraCharts.Size = New System.Drawing.Size(384, 48)
        Me.fraCharts.TabIndex = 5
        Me.fraCharts.TabStop = False
        Me.fraCharts.Text = "Chart Scale"
        '
        'chkAutoAdjustMargin
        '
        Me.chkAutoAdjustMargin.Location = New System.Drawing.Point(8, 20)
        Me.chkAutoAdjustMargin.Name = "chkAutoAdjustMargin"
        Me.chkAutoAdjustMargin.Size = New System.Drawing.Size(372, 20)
        Me.chkAutoAdjustMargin.TabIndex = 0
        Me.chkAutoAdjustMargin.Text = "Adjust price scale margin automatically."
        '
        'fraTemplateOptions
        '
        Me.fraTemplateOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraTemplateOptions.Controls.Add(Me.chkAutomaticChartTemplate)
        Me.fraTemplateOptions.Controls.Add(Me.optEditChartAsk)
        Me.fraTemplateOptions.Controls.Add(Me.optEditChartCreateCustom)
        Me.fraTemplateOptions.Controls.Add(Me.optEditChartUpdateTemplate)
        Me.fraTemplateOptions.Location = New System.Drawing.Point(4, 4)
        Me.fraTemplateOptions.Name = "fraTemplateOptions"
        Me.fraTemplateOptions.Size = New System.Drawing.Size(407, 112)
        Me.fraTemplateOptions.TabIndex = 4
        Me.fraTemplateOptions.TabStop = False
        Me.fraTemplateOptions.Text = "Template Options"
        '
        'chkAutomaticChartTemplate
        '
        Me.chkAutomaticChartTemplate.Location = New System.Drawing.Point(8, 88)
        Me.chkAutomaticChartTemplate.Name = "chkAutomaticChartTemplate"
        Me.chkAutomaticChartTemplate.Size = New System.Drawing.Size(360, 16)
        Me.chkAutomaticChartTemplate.TabIndex = 3
        Me.chkAutomaticChartTemplate.Text = "Enable Automatic Chart Template feature."
        '
        'optEditChartAsk
        '
        Me.optEditChartAsk.Location = New System.Drawing.Point(8, 60)
        Me.optEditChartAsk.Name = "optEditChartAsk"
        Me.optEditChartAsk.Size = New System.Drawing.Size(360, 16)
        Me.optEditChartAsk.TabIndex = 2
        Me.optEditChartAsk.Text = "When editing a chart, ask what to do."
        '
        'optEditChartCreateCustom
        '
        Me.optEditChartCreateCustom.Location = New System.Drawing.Point(8, 40)
        Me.optEditChartCreateCustom.Name = "optEditChartCreateCustom"
        Me.optEditChartCreateCustom.Size = New System.Drawing.Size(360, 16)
        Me.optEditChartCreateCustom.TabIndex = 1
        Me.optEditChartCreateCustom.Text = "When editing a chart, create a custom template."
        '
        'optEditChartUpdateTemplate
        '
        Me.optEditChartUpdateTemplate.Location = New System.Drawing.Point(8, 20)
        Me.optEditChartUpdateTemplate.Name = "optEditChartUpdateTemplate"
        Me.optEditChartUpdateTemplate.Size = New System.Drawing.Size(360, 16)
        Me.optEditChartUpdateTemplate.TabIndex = 0
        Me.optEditChartUpdateTemplate.Text = "When editing a chart, update the template."
        '
        'tabBrokerage
        '
        Me.tabBrokerage.Controls.Add(Me.chkRequireBrokerStop)
        Me.tabBrokerage.Location = New System.Drawing.Point(4, 22)
        Me.tabBrokerage.Name = "tabBrokerage"
        Me.tabBrokerage.Size = New System.Drawing.Size(411, 338)
        Me.tabBrokerage.TabIndex = 3
        Me.tabBrokerage.Text = "Brokerage"
        Me.tabBrokerage.UseVisualStyleBackColor = True
        '
        'chkRequireBrokerStop
        '
        Me.chkRequireBrokerStop.Location = New System.Drawing.Point(8, 12)
        Me.chkRequireBrokerStop.Name = "chkRequireBrokerStop"
        Me.chkRequireBrokerStop.Size = New System.Drawing.Size(364, 19)
        Me.chkRequireBrokerStop.TabIndex = 0
        Me.chkRequireBrokerStop.Text = "Require Broker Stop when using Integrated Brokerage."
        '
        'tabToolbars
        '
        Me.tabToolbars.Controls.Add(Me.chkDrawingTBQuickClick)
        Me.tabToolbars.Location = New System.Drawing.Point(4, 22)
        Me.tabToolbars.Name = "tabToolbars"
        Me.tabToolbars.Padding = New System.Windows.Forms.Padding(3)
        Me.tabToolbars.Size = New System.Drawing.Size(411, 338)
        Me.tabToolbars.TabIndex = 4
        Me.tabToolbars.Text = "Drawing Toolbar"
        Me.tabToolbars.UseVisualStyleBackColor = True
        '
        'chkDrawingTBQuickClick
        '
        Me.chkDrawingTBQuickClick.AutoSize = True
        Me.chkDrawingTBQuickClick.Location = New System.Drawing.Point(9, 10)
        Me.chkDrawingTBQuickClick.Name = "chkDrawingTBQuickClick"
        Me.chkDrawingTBQuickClick.Size = New System.Drawing.Size(303, 17)
        Me.chkDrawingTBQuickClick.TabIndex = 0
        Me.chkDrawingTBQuickClick.Text = "Remember last used drawing command during this session."
        Me.chkDrawingTBQuickClick.UseVisualStyleBackColor = True
        '
        'tabPlayback
        '
        Me.tabPlayback.Controls.Add(Me.fraOptions)
        Me.tabPlayback.Controls.Add(Me.chkPlaySort)
        Me.tabPlayback.Location = New System.Drawing.Point(4, 22)
        Me.tabPlayback.Name = "tabPlayback"
        Me.tabPlayback.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPlayback.Size = New System.Drawing.Size(411, 338)
        Me.tabPlayback.TabIndex = 5
        Me.tabPlayback.Text = "Playback Mode"
        Me.tabPlayback.UseVisualStyleBackColor = True
        '
        'fraOptions
        '
        Me.fraOptions.Controls.Add(Me.optPlaybackRightDate)
        Me.fraOptions.Controls.Add(Me.optPlaybackHistoryBar)
        Me.fraOptions.Location = New System.Drawing.Point(0, 31)
        Me.fraOptions.Name = "fraOptions"
        Me.fraOptions.Size = New System.Drawing.Size(408, 68)
        Me.fraOptions.TabIndex = 3
        Me.fraOptions.TabStop = False
        Me.fraOptions.Text = "Playback Options"
        '
        'optPlaybackRightDate
        '
        Me.optPlaybackRightDate.AutoSize = True
        Me.optPlaybackRightDate.Location = New System.Drawing.Point(6, 42)
        Me.optPlaybackRightDate.Name = "optPlaybackRightDate"
        Me.optPlaybackRightDate.Size = New System.Drawing.Size(174, 17)
        Me.optPlaybackRightDate.TabIndex = 2
        Me.optPlaybackRightDate.TabStop = True
        Me.optPlaybackRightDate.Text = "Adjust the Right Date on Charts"
        Me.optPlaybackRightDate.UseVisualStyleBackColor = True
        '
        'optPlaybackHistoryBar
        '
        Me.optPlaybackHistoryBar.AutoSize = True
        Me.optPlaybackHistoryBar.Checked = True
        Me.optPlaybackHistoryBar.Location = New System.Drawing.Point(6, 19)
        Me.optPlaybackHistoryBar.Name = "optPlaybackHistoryBar"
        Me.optPlaybackHistoryBar.Size = New System.Drawing.Size(170, 17)
        Me.optPlaybackHistoryBar.TabIndex = 1
        Me.optPlaybackHistoryBar.TabStop = True
        Me.optPlaybackHistoryBar.Text = "Display a History Bar on Charts"
        Me.optPlaybackHistoryBar.UseVisualStyleBackColor = True
        '
        'chkPlaySort
        '
        Me.chkPlaySort.Location = New System.Drawing.Point(8, 6)
        Me.chkPlaySort.Name = "chkPlaySort"
        Me.chkPlaySort.Size = New System.Drawing.Size(341, 22)
        Me.chkPlaySort.TabIndex = 0
        Me.chkPlaySort.Text = "Sort in between bars"
        Me.chkPlaySort.UseVisualStyleBackColor = True
        '
        'frmOptions
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(423, 403)
        Me.Controls.Add(Me.TabControlMain)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "frmOptions"
        Me.tabGeneral.ResumeLayout(False)
        Me.fraSignalOptions.ResumeLayout(False)
        Me.fraSignalOptions.PerformLayout()
        Me.fraMisc.ResumeLayout(False)
        Me.fraMisc.PerformLayout()
        Me.fraProductOptions.ResumeLayout(False)
        Me.fraStartup.ResumeLayout(False)
        Me.tabRemote.ResumeLayout(False)
        Me.fraOTRemoteSizing.ResumeLayout(False)
        Me.fraDeviceSettings.ResumeLayout(False)
        Me.fraDeviceSettings.PerformLayout()
        Me.TabControlMain.ResumeLayout(False)
        Me.tabChartOptions.ResumeLayout(False)
        Me.fraChartSpeed.ResumeLayout(False)
        Me.fraCharts.ResumeLayout(False)
        Me.fraTemplateOptions.ResumeLayout(False)
        Me.tabBrokerage.ResumeLayout(False)
        Me.tabToolbars.ResumeLayout(False)
        Me.tabToolbars.PerformLayout()
        Me.tabPlayback.ResumeLayout(False)
        Me.fraOptions.ResumeLayout(False)
        Me.fraOptions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents fraSignalOptions As System.Windows.Forms.GroupBox
    Friend WithEvents fraMisc As System.Windows.Forms.GroupBox
    Friend WithEvents fraProductOptions As System.Windows.Forms.GroupBox
    Friend WithEvents fraStartup As System.Windows.Forms.GroupBox
    Friend WithEvents chkFoliofnStartup As System.Windows.Forms.CheckBox
    Friend WithEvents chkQuickStart As System.Windows.Forms.CheckBox
    Friend WithEvents tabRemote As System.Windows.Forms.TabPage
    Friend WithEvents cmbInformMeAbout As System.Windows.Forms.ComboBox
    Friend WithEvents chkParticipateInFeedback As System.Windows.Forms.CheckBox
    Friend WithEvents lblInformNew As System.Windows.Forms.Label
    Friend WithEvents chkFLSeparate As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoostPriority As System.Windows.Forms.CheckBox
    Friend WithEvents lblInternetConnection As System.Windows.Forms.Label
    Friend WithEvents lblSeconds As System.Windows.Forms.Label
    Friend WithEvents txtConnectTime As System.Windows.Forms.TextBox
    Friend WithEvents cmbRealtimeStartup As System.Windows.Forms.ComboBox
    Friend WithEvents txtSigTolerance As System.Windows.Forms.TextBox
    Friend WithEvents lblSigToleranceBars As System.Windows.Forms.Label
    Friend WithEvents lblSigTolerance As System.Windows.Forms.Label
    Friend WithEvents lblRealtimeStartUp As System.Windows.Forms.Label
    Friend WithEvents TabControlMain As System.Windows.Forms.TabControl
    Friend WithEvents lblWidth As System.Windows.Forms.Label
    Friend WithEvents lblHeight As System.Windows.Forms.Label
    Friend WithEvents cmbWidth As System.Windows.Forms.ComboBox
    Friend WithEvents cmbHeight As System.Windows.Forms.ComboBox
    Friend WithEvents lblZoom As System.Windows.Forms.Label
    Friend WithEvents txtZoom As System.Windows.Forms.TextBox
    Friend WithEvents optToolbarButtonSmall As System.Windows.Forms.RadioButton
    Friend WithEvents optToolbarButtonMedium As System.Windows.Forms.RadioButton
    Friend WithEvents optToolbarButtonLarge As System.Windows.Forms.RadioButton
    Friend WithEvents cmbFLFontSize As System.Windows.Forms.ComboBox
    Friend WithEvents fraOTRemoteSizing As System.Windows.Forms.GroupBox
    Friend WithEvents fraDeviceSettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblFLFontSize As System.Windows.Forms.Label
    Friend WithEvents lblToolbarButtonSize As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tabChartOptions As System.Windows.Forms.TabPage
    Friend WithEvents fraTemplateOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkAutomaticChartTemplate As System.Windows.Forms.CheckBox
    Friend WithEvents optEditChartAsk As System.Windows.Forms.RadioButton
    Friend WithEvents optEditChartCreateCustom As System.Windows.Forms.RadioButton
    Friend WithEvents optEditChartUpdateTemplate As System.Windows.Forms.RadioButton
    Friend WithEvents chkAutoAdjustMargin As System.Windows.Forms.CheckBox
    Friend WithEvents fraCharts As System.Windows.Forms.GroupBox
    Friend WithEvents tabBrokerage As System.Windows.Forms.TabPage
    Friend WithEvents chkRequireBrokerStop As System.Windows.Forms.CheckBox
End Class
