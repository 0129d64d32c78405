Option Strict Off
Option Explicit On
Partial Class frmGroupTraderSettings
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
	Friend WithEvents chkPlotGroupChart As System.Windows.Forms.CheckBox
	Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
	Friend WithEvents fraVotingTolerance As System.Windows.Forms.GroupBox
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents txtTopCharts As System.Windows.Forms.TextBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents cmbSortField As System.Windows.Forms.ComboBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents lblBars As System.Windows.Forms.Label
	Friend WithEvents txtLoopback As System.Windows.Forms.TextBox
	Friend WithEvents lblVotingTolerance As System.Windows.Forms.Label
	Friend WithEvents fraFilter As System.Windows.Forms.GroupBox
	Friend WithEvents optAll As System.Windows.Forms.RadioButton
	Friend WithEvents optMajority As System.Windows.Forms.RadioButton
	Friend WithEvents lblPercent As System.Windows.Forms.Label
	Friend WithEvents txtPercent As System.Windows.Forms.TextBox
	Friend WithEvents optPercent As System.Windows.Forms.RadioButton
	Friend WithEvents chkAnalyzeTopMembers As System.Windows.Forms.CheckBox
	Friend WithEvents chkFastPlotting As System.Windows.Forms.CheckBox
    Friend WithEvents chkRunStrategiesOnGroupSymbols As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmGroupTraderSettings))
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.chkFastPlotting = New System.Windows.Forms.CheckBox
        Me.chkPlotGroupChart = New System.Windows.Forms.CheckBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.fraVotingTolerance = New System.Windows.Forms.GroupBox
        Me.chkAnalyzeTopMembers = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtTopCharts = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmbSortField = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblBars = New System.Windows.Forms.Label
        Me.txtLoopback = New System.Windows.Forms.TextBox
        Me.lblVotingTolerance = New System.Windows.Forms.Label
        Me.fraFilter = New System.Windows.Forms.GroupBox
        Me.optAll = New System.Windows.Forms.RadioButton
        Me.optMajority = New System.Windows.Forms.RadioButton
        Me.txtPercent = New System.Windows.Forms.TextBox
        Me.optPercent = New System.Windows.Forms.RadioButton
        Me.lblPercent = New System.Windows.Forms.Label
        Me.chkRunStrategiesOnGroupSymbols = New System.Windows.Forms.CheckBox
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.fraVotingTolerance.SuspendLayout()
        Me.fraFilter.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(240, 368)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(84, 24)
        Me.cmdOK.TabIndex = 12
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(332, 368)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(84, 24)
        Me.cmdCancel.TabIndex = 13
        Me.cmdCancel.Text = "Cancel"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkFastPlotting)
        Me.GroupBox2.Controls.Add(Me.chkPlotGroupChart)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 288)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(408, 72)
        Me.GroupBox2.TabIndex = 13
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Plot Settings"
        '
        'chkFastPlotting
        '
        Me.chkFastPlotting.Location = New System.Drawing.Point(8, 40)
        Me.chkFastPlotting.Name = "chkFastPlotting"
        Me.chkFastPlotting.Size = New System.Drawing.Size(388, 20)
        Me.chkFastPlotting.TabIndex = 11
        Me.chkFastPlotting.Text = "Enable Fast Plotting (no vote line on charts)"
        '
        'chkPlotGroupChart
        '
        Me.chkPlotGroupChart.Location = New System.Drawing.Point(8, 16)
        Me.chkPlotGroupChart.Name = "chkPlotGroupChart"
        Me.chkPlotGroupChart.Size = New System.Drawing.Size(388, 20)
        Me.chkPlotGroupChart.TabIndex = 10
        Me.chkPlotGroupChart.Text = "Always Plot the Group Chart when Plotting the Members"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkRunStrategiesOnGroupSymbols)
        Me.GroupBox3.Controls.Add(Me.fraVotingTolerance)
        Me.GroupBox3.Controls.Add(Me.fraFilter)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 12)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(408, 272)
        Me.GroupBox3.TabIndex = 14
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Signal Generation Settings"
        '
        'fraVotingTolerance
        '
        Me.fraVotingTolerance.Controls.Add(Me.chkAnalyzeTopMembers)
        Me.fraVotingTolerance.Controls.Add(Me.Label2)
        Me.fraVotingTolerance.Controls.Add(Me.txtTopCharts)
        Me.fraVotingTolerance.Controls.Add(Me.Label3)
        Me.fraVotingTolerance.Controls.Add(Me.cmbSortField)
        Me.fraVotingTolerance.Controls.Add(Me.Label1)
        Me.fraVotingTolerance.Controls.Add(Me.lblBars)
        Me.fraVotingTolerance.Controls.Add(Me.txtLoopback)
        Me.fraVotingTolerance.Controls.Add(Me.lblVotingTolerance)
        Me.fraVotingTolerance.Location = New System.Drawing.Point(8, 44)
        Me.fraVotingTolerance.Name = "fraVotingTolerance"
        Me.fraVotingTolerance.Size = New System.Drawing.Size(392, 120)
        Me.fraVotingTolerance.TabIndex = 8
        Me.fraVotingTolerance.TabStop = False
        Me.fraVotingTolerance.Text = "Member's Selection"
        '
        'chkAnalyzeTopMembers
        '
        Me.chkAnalyzeTopMembers.Location = New System.Drawing.Point(10, 96)
        Me.chkAnalyzeTopMembers.Name = "chkAnalyzeTopMembers"
        Me.chkAnalyzeTopMembers.Size = New System.Drawing.Size(168, 16)
        Me.chkAnalyzeTopMembers.TabIndex = 5
        Me.chkAnalyzeTopMembers.Text = "Analyze Top Members Only"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(156, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 16)
        Me.Label2.TabIndex = 22
        Me.Label2.Text = "members"
        '
        'txtTopCharts
        '
        Me.txtTopCharts.Location = New System.Drawing.Point(108, 44)
        Me.txtTopCharts.MaxLength = 5
        Me.txtTopCharts.Name = "txtTopCharts"
        Me.txtTopCharts.Size = New System.Drawing.Size(40, 20)
        Me.txtTopCharts.TabIndex = 3
        Me.txtTopCharts.Text = "0"
        Me.txtTopCharts.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(104, 16)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Base signal on top:"
        '
        'cmbSortField
        '
        Me.cmbSortField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSortField.Location = New System.Drawing.Point(108, 16)
        Me.cmbSortField.Name = "cmbSortField"
        Me.cmbSortField.Size = New System.Drawing.Size(164, 21)
        Me.cmbSortField.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(92, 16)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Sort On:"
        '
        'lblBars
        '
        Me.lblBars.Location = New System.Drawing.Point(156, 72)
        Me.lblBars.Name = "lblBars"
        Me.lblBars.Size = New System.Drawing.Size(112, 16)
        Me.lblBars.TabIndex = 17
        Me.lblBars.Text = "bars"
        '
        'txtLoopback
        '
        Me.txtLoopback.Location = New System.Drawing.Point(108, 68)
        Me.txtLoopback.MaxLength = 5
        Me.txtLoopback.Name = "txtLoopback"
        Me.txtLoopback.Size = New System.Drawing.Size(40, 20)
        Me.txtLoopback.TabIndex = 4
        Me.txtLoopback.Text = "0"
        Me.txtLoopback.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblVotingTolerance
        '
        Me.lblVotingTolerance.Location = New System.Drawing.Point(8, 72)
        Me.lblVotingTolerance.Name = "lblVotingTolerance"
        Me.lblVotingTolerance.Size = New System.Drawing.Size(96, 16)
        Me.lblVotingTolerance.TabIndex = 2
        Me.lblVotingTolerance.Text = "Lookback period:"
        '
        'fraFilter
        '
        Me.fraFilter.Controls.Add(Me.optAll)
        Me.fraFilter.Controls.Add(Me.optMajority)
        Me.fraFilter.Controls.Add(Me.txtPercent)
        Me.fraFilter.Controls.Add(Me.optPercent)
        Me.fraFilter.Controls.Add(Me.lblPercent)
        Me.fraFilter.Location = New System.Drawing.Point(8, 172)
        Me.fraFilter.Name = "fraFilter"
        Me.fraFilter.Size = New System.Drawing.Size(392, 88)
        Me.fraFilter.TabIndex = 9
        Me.fraFilter.TabStop = False
        Me.fraFilter.Text = "Voting Method"
        '
        'optAll
        '
        Me.optAll.Location = New System.Drawing.Point(8, 40)
        Me.optAll.Name = "optAll"
        Me.optAll.Size = New System.Drawing.Size(364, 16)
        Me.optAll.TabIndex = 7
        Me.optAll.Text = "All selected charts must fire Long (or Short)"
        '
        'optMajority
        '
        Me.optMajority.Location = New System.Drawing.Point(8, 20)
        Me.optMajority.Name = "optMajority"
        Me.optMajority.Size = New System.Drawing.Size(364, 16)
        Me.optMajority.TabIndex = 6
        Me.optMajority.Text = "&Majority of Longs (or Shorts)"
        '
        'txtPercent
        '
        Me.txtPercent.Location = New System.Drawing.Point(108, 56)
        Me.txtPercent.MaxLength = 3
        Me.txtPercent.Name = "txtPercent"
        Me.txtPercent.Size = New System.Drawing.Size(28, 20)
        Me.txtPercent.TabIndex = 9
        Me.txtPercent.Text = "0"
        Me.txtPercent.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'optPercent
        '
        Me.optPercent.Location = New System.Drawing.Point(8, 60)
        Me.optPercent.Name = "optPercent"
        Me.optPercent.Size = New System.Drawing.Size(88, 16)
        Me.optPercent.TabIndex = 8
        Me.optPercent.Text = "At &Least"
        '
        'lblPercent
        '
        Me.lblPercent.Location = New System.Drawing.Point(136, 60)
        Me.lblPercent.Name = "lblPercent"
        Me.lblPercent.Size = New System.Drawing.Size(252, 16)
        Me.lblPercent.TabIndex = 16
        Me.lblPercent.Text = "% of the selected charts must fire Long (or Short)"
        '
        'chkRunStrategiesOnGroupSymbols
        '
        Me.chkRunStrategiesOnGroupSymbols.Location = New System.Drawing.Point(8, 20)
        Me.chkRunStrategiesOnGroupSymbols.Name = "chkRunStrategiesOnGroupSymbols"
        Me.chkRunStrategiesOnGroupSymbols.Size = New System.Drawing.Size(388, 20)
        Me.chkRunStrategiesOnGroupSymbols.TabIndex = 1
        Me.chkRunStrategiesOnGroupSymbols.Text = "Run Strategies on Group Symbols"
        '
        'frmGroupTraderSettings
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(424, 400)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGroupTraderSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Group Trader Settings"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.fraVotingTolerance.ResumeLayout(False)
        Me.fraFilter.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
