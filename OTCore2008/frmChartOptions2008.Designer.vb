<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChartOptions
	Inherits AlbeTix.frmBase
#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
    Friend WithEvents cmdClose As System.Windows.Forms.Button
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tabsMain As System.Windows.Forms.TabControl
    Friend WithEvents tabIndicators As System.Windows.Forms.TabPage
    Friend WithEvents tabSystems As System.Windows.Forms.TabPage
    Friend WithEvents tabTrades As System.Windows.Forms.TabPage
    Friend WithEvents lblChartStyle As System.Windows.Forms.Label
    Friend WithEvents cmbChartStyle As System.Windows.Forms.ComboBox
    Friend WithEvents cmdSaveAs As System.Windows.Forms.Button
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents chkDefaultTemplate As System.Windows.Forms.CheckBox
    Friend WithEvents tabStatistics As System.Windows.Forms.TabPage
    Friend WithEvents lblRTStat1 As System.Windows.Forms.Label
#End Region 

	Friend Const ROW_TYPE_PANE_TITLE As String = "Pane Title"
	Friend Const ROW_TYPE_AREA_TITLE As String = "Area Title"
	Friend Const ROW_TYPE_DATA As String = "Data"

	Private msCustomTemplate As String
	Private mbInit As Boolean
	Private msSettingsPath As String
	Private manCustomColors() As Integer
	Private moEditedPlot As AlbeTix.CPlottableBase
	Private mnEditedPlotIndex As Integer
	Private mcolAllIndicators As System.Collections.SortedList
	Private mcolAllSystems As System.Collections.SortedList
	Private mcolAllStops As System.Collections.SortedList
	Private mdtIndicators As DataTable
	Private mdtSystems As DataTable
	Private mdtStops As DataTable
	Private mdtPanes As DataTable
End Class
