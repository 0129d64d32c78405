' Declares the controls of ctlTradePlanEditor that hold order parameters: quantity, offset and
' units inputs for stop, limit and trail orders, a time trigger, all-or-none and out-of-session
' checkboxes, and the panels and splitter that lay them out.
#Region "Imports"

Imports System.Windows.Forms



Imports C1.Win.C1TrueDBGrid

Imports AlbeTix
Imports OTUtility2008

Imports OTVBA2008

Imports OTReportingEngine2008

Imports OTEditor2008

Imports OTCore2008
Imports OTBrokerageUtility2008
Imports OTBrokerageUI2008
#End Region


Partial Public Class ctlTradePlanEditor
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' WithEvents lets any method of the class that names one of these fields in a Handles clause
    ''' receive its events, and assigning a different control to the field moves those handlers to
    ''' the new control.
    ''' </summary>
    Friend WithEvents chkUseOutOfSession As System.Windows.Forms.CheckBox
    Friend WithEvents pnlOrders As System.Windows.Forms.Panel
    Friend WithEvents pnlVirtuals As System.Windows.Forms.Panel
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    ''' <summary>
    ''' A Splitter resizes the docked control beside it when dragged.
    ''' </summary>
    Friend WithEvents SplitterMiddle As System.Windows.Forms.Splitter
    ''' <summary>
    ''' The stop, limit and trail groups each pair a quantity TextBox with offset and units
    ''' ComboBoxes, so quantities arrive as text and must be parsed before use.
    ''' </summary>
    Friend WithEvents txtStopQuantity As System.Windows.Forms.TextBox
    Friend WithEvents cmbLimitOffset As System.Windows.Forms.ComboBox
    Friend WithEvents cmbLimitUnits As System.Windows.Forms.ComboBox
    Friend WithEvents txtLimitQuantity As System.Windows.Forms.TextBox
    Friend WithEvents cmbStopOffset As System.Windows.Forms.ComboBox
    Friend WithEvents cmbStopUnits As System.Windows.Forms.ComboBox
    Friend WithEvents lblLimitUnits As System.Windows.Forms.Label
    Friend WithEvents lblStopQuantity As System.Windows.Forms.Label
    Friend WithEvents lblLimitOffset As System.Windows.Forms.Label
    Friend WithEvents lblLimitQuantity As System.Windows.Forms.Label
    Friend WithEvents lblStopOffset As System.Windows.Forms.Label
    Friend WithEvents lblStopUnits As System.Windows.Forms.Label
    Friend WithEvents lblTrailUnits As System.Windows.Forms.Label
    Friend WithEvents lblTrailOffset As System.Windows.Forms.Label
    Friend WithEvents cmbTrailOffset As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTrailUnits As System.Windows.Forms.ComboBox
    Friend WithEvents txtTrailQuantity As System.Windows.Forms.TextBox
    Friend WithEvents lblTrailQuantity As System.Windows.Forms.Label
    ''' <summary>
    ''' The picker is a separate control from the checkbox, so it keeps its value whether or not the
    ''' box is checked.
    ''' </summary>
    Friend WithEvents lblTimeTrigger As System.Windows.Forms.Label
    Friend WithEvents chkTimeTrigger As System.Windows.Forms.CheckBox
    Friend WithEvents ctlTimePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblUSEastern As System.Windows.Forms.Label
    Friend WithEvents chkAllorNone As System.Windows.Forms.CheckBox
    Friend WithEvents lblAllorNone As System.Windows.Forms.Label
End Class
