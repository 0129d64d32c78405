' Declares the Friend WithEvents control fields of the ctlTradePlanEditor user control, which
' inherits ctlBase. Because each field is WithEvents, any handler in this partial class with a
' Handles clause naming it is bound to that field's control, and Friend access lets other code in
' the same assembly reach the controls. Option Strict Off permits late binding and implicit
' narrowing conversions in this file. Option Explicit On still requires every variable to be
' declared.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports AlbeTix
Imports OTBrokerageUI2008
Imports OTUtility2008
Imports OTEditor2008
Imports OTReportingEngine2008
Imports OTCore2008
Imports C1.Win.C1TrueDBGrid

Partial Public Class ctlTradePlanEditor
    Inherits ctlBase

#Region "Windows Form Designer generated code "

    ''' <summary>
    ''' Assigning a new control to any of these WithEvents fields detaches its Handles-bound
    ''' handlers from the old instance and attaches them to the new one.
    ''' </summary>
    Friend WithEvents lblATRPeriods As System.Windows.Forms.Label
    Friend WithEvents lblTimeInForce As System.Windows.Forms.Label
    Friend WithEvents cmbOrderTIFs As System.Windows.Forms.ComboBox
    Friend WithEvents lblPeriodsInForce As System.Windows.Forms.Label
    Friend WithEvents txtPeriodsInForce As System.Windows.Forms.TextBox
    Friend WithEvents lblOrderRoute As System.Windows.Forms.Label
    Friend WithEvents cmbOrderRoutes As System.Windows.Forms.ComboBox
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents fraTradePlanView As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' mnuTradePlan is the older ContextMenu type, so its MenuItem fields raise Click rather than
    ''' the events of ToolStripMenuItem.
    ''' </summary>
    Friend WithEvents mnuTradePlan As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuInsertStep As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDeleteStep As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStartStep As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The two True DBGrid fields use fully qualified type names, although the C1.Win.C1TrueDBGrid
    ''' namespace is also imported.
    ''' </summary>
    Friend WithEvents tdbTPView As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents tdbStopParams As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents fraStopParams As System.Windows.Forms.GroupBox
    Friend WithEvents cmdStopDefaults As System.Windows.Forms.Button
    Friend WithEvents txtOrderATRPeriods As System.Windows.Forms.TextBox
    Friend WithEvents mnuAddCondition As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRemoveCondition As System.Windows.Forms.MenuItem
    Friend WithEvents txtQuantityPercent As System.Windows.Forms.TextBox
    Friend WithEvents lblQuantityPercent As System.Windows.Forms.Label
    ''' <summary>
    ''' Radio buttons uncheck each other automatically only when they share the same parent
    ''' container.
    ''' </summary>
    Friend WithEvents optOrderActionSell As System.Windows.Forms.RadioButton
    Friend WithEvents optOrderActionBuy As System.Windows.Forms.RadioButton
    Friend WithEvents lblTrade As System.Windows.Forms.Label
    Friend WithEvents chkVirtualsShow As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrdersShow As System.Windows.Forms.CheckBox
    Friend WithEvents fraBaseStop As System.Windows.Forms.GroupBox
    Friend WithEvents optLastOrderLevel As System.Windows.Forms.RadioButton
    Friend WithEvents optInitialOrderLevel As System.Windows.Forms.RadioButton
    Friend WithEvents lblVirtualMsg As System.Windows.Forms.Label
    ''' <summary>
    ''' As a LinkLabel, this control raises LinkClicked when its link text is clicked.
    ''' </summary>
    Friend WithEvents lblLinkVirtualsInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents chkNoCondition As System.Windows.Forms.CheckBox
    Friend WithEvents chkNoOrder As System.Windows.Forms.CheckBox
    Friend WithEvents fraOrderParams As System.Windows.Forms.GroupBox
    Friend WithEvents fraThresholdStop As System.Windows.Forms.GroupBox
    Friend WithEvents optUseThreshold As System.Windows.Forms.RadioButton
    Friend WithEvents optIgnoreThreshold As System.Windows.Forms.RadioButton
    Friend WithEvents optEntryClose As System.Windows.Forms.RadioButton
    Friend WithEvents optEntryHighLow As System.Windows.Forms.RadioButton
    Friend WithEvents fraAdjustEntryStop As System.Windows.Forms.GroupBox
    Friend WithEvents optEntryOpen As System.Windows.Forms.RadioButton
    Friend WithEvents optEntryEntry As System.Windows.Forms.RadioButton
    Friend WithEvents lblPriorBar As System.Windows.Forms.Label
    Friend WithEvents lblCurrentBar As System.Windows.Forms.Label
    Friend WithEvents fraVirtualTiedOptions As System.Windows.Forms.GroupBox
#End Region
End Class
