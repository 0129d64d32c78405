' Declares the fields and lifecycle code of a settings form that derives from AlbeTix.frmBase and
' holds tab pages, OK and Cancel buttons, an account combo box, and check boxes, text boxes and
' paired radio buttons. The constructor builds the controls through InitializeComponent, and
' Dispose releases the component container before handing off to the base form.
#Region "Imports"

Imports AlbeTix
Imports System.Collections.Generic
Imports OTProcess2008
Imports OTLoadSave2008
Imports AlbeTix.clsOTClient
Imports System.Windows.Forms
Imports System.Drawing

#End Region

Partial Friend Class frmPortfolioSimulationSettings
    Inherits AlbeTix.frmBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets these controls raise events to handlers declared with Handles clauses, so
    ''' renaming a field also means updating those clauses.
    ''' </summary>
    Friend WithEvents tabTestPeriod As System.Windows.Forms.TabPage
    Friend WithEvents tabTradeSource As System.Windows.Forms.TabPage
    Friend WithEvents tabConstraints As System.Windows.Forms.TabPage
    Friend WithEvents tabTrading As System.Windows.Forms.TabPage
    Friend WithEvents tabCommissions As System.Windows.Forms.TabPage
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblFrom As System.Windows.Forms.Label
    Friend WithEvents lblTo As System.Windows.Forms.Label
    Friend WithEvents cmbAccount As System.Windows.Forms.ComboBox
    Friend WithEvents panMaxUnit As System.Windows.Forms.Panel
    Friend WithEvents optMaxPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optMaxDollar As System.Windows.Forms.RadioButton
    Friend WithEvents chkMinPerTrade As System.Windows.Forms.CheckBox
    Friend WithEvents txtMinPerTrade As System.Windows.Forms.TextBox
    Friend WithEvents chkMaxPerTrade As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncremental As System.Windows.Forms.CheckBox
    Friend WithEvents lblIncremental As System.Windows.Forms.Label
    Friend WithEvents txtIncrementalLimit As System.Windows.Forms.TextBox
    Friend WithEvents panIncrementalUnit As System.Windows.Forms.Panel
    Friend WithEvents optIncrementalPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optIncrementalDollar As System.Windows.Forms.RadioButton
    Friend WithEvents txtIncremental As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents optOptionsDollar As System.Windows.Forms.RadioButton
    Friend WithEvents optOptionsPercent As System.Windows.Forms.RadioButton
    Friend WithEvents panFuturesUnit As System.Windows.Forms.Panel
    Friend WithEvents optFuturesDollar As System.Windows.Forms.RadioButton
    Friend WithEvents optFuturesPercent As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' This field initializer runs before the constructor body, so the control already exists when
    ''' InitializeComponent is called.
    ''' </summary>
    Private WithEvents ctlCmbPC1 As New OTUtility2008.ctlCmbPC()

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' When disposing is False the call comes from finalization, so managed components are left
        ' alone. The null check covers the case where nothing was ever added to the container.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form is disposed in every case, whichever branch is taken above.
        MyBase.Dispose(disposing)
    End Sub

End Class
