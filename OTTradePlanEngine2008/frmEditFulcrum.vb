Option Explicit On

Imports AlbeTix

''' <summary>
''' Edits one fulcrum (new from the chart, or a clone of a stored one): cushions, rules, trade
''' direction, template, quantity, periods. Submit asks OnValidate, then raises OnAddFulcrum (new)
''' or OnUpdateFulcrum; Cancel raises OnCancelEdit; each change raises OnUpdateGraph (preview).
''' Built in code.
''' </summary>
Friend Class frmEditFulcrum
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each value names one outcome of an OnValidate handler. Submit always starts from enuNoError,
    ''' so the value stays unchanged when no handler sets it. The two cushion errors stop the submit
    ''' after a message, while enuFireOnSubmit only asks the user to confirm.
    ''' </summary>
    Friend Enum enuFulcrumValidationError
        enuNoError = 0
        enuTradingCushionInvalid
        enuFulcrumCushionInvalid
        enuFireOnSubmit
    End Enum

    Friend Event OnAddFulcrum()
    Friend Event OnCancelEdit()
    Friend Event OnUpdateFulcrum()
    ''' <summary>
    ''' ByRef lets a handler write its verdict back into the caller's variable, which
    ''' cmdSubmit_Click reads once RaiseEvent returns.
    ''' </summary>
    Friend Event OnValidate(ByRef nValidationError As enuFulcrumValidationError)
    ''' <summary>
    ''' Raised after every control change has been copied into the fulcrum, so listeners can redraw
    ''' from the object as it now stands.
    ''' </summary>
    Friend Event OnUpdateGraph()

    ''' <summary>
    ''' For a stored fulcrum this is a clone, so edits reach the caller only through GetValues and
    ''' the submit events. A cancelled edit leaves the stored object untouched.
    ''' </summary>
    Private moFulcrum As IFulcrum
    Private moGraph As IOTGraph
    Private moDP As CNSDPBase
    ''' <summary>
    ''' Chooses whether Submit raises OnAddFulcrum or OnUpdateFulcrum.
    ''' </summary>
    Private mbInitialHistoric As Boolean
    ''' <summary>
    ''' Raised while RefreshValues fills the controls, so the change events that filling fires are
    ''' ignored by ValueChanged instead of being written back.
    ''' </summary>
    Private mbLoading As Boolean
    ''' <summary>
    ''' Set before the add or update event is raised, so the FormClosed that follows Close raises no
    ''' OnCancelEdit. A form therefore ends with exactly one of add, update or cancel.
    ''' </summary>
    Private mbDone As Boolean

    Private cboTemplate As New ComboBox
    Private cboTradeCondition As New ComboBox
    Private cboArmedRule As New ComboBox
    Private cboTradeRule As New ComboBox
    Private chkFulcrumCushion As New CheckBox
    Private txtFulcrumCushion As New NumericUpDown
    Private cboFulcrumCushionUnit As New ComboBox
    Private chkTradingCushion As New CheckBox
    Private txtTradingCushion As New NumericUpDown
    Private cboTradingCushionUnit As New ComboBox
    Private txtATRPeriods As New NumericUpDown
    Private txtQuantity As New NumericUpDown
    Private chkAlwaysActive As New CheckBox
    Private txtPeriodsActive As New NumericUpDown
    Private chkArmWithinZone As New CheckBox
    Private chkSaveDefaults As New CheckBox
    Private lblLevel As New Label
    Private WithEvents cmdSubmit As New Button
    Private WithEvents cmdCancel As New Button

    ''' <summary>
    ''' Combo positions map to these units by index: unit items ATR, Percent and Points at 0, 1 and
    ''' 2 pick entries 0, 1 and 2. The combo items must keep the same order as this array.
    ''' </summary>
    Private Shared ReadOnly manUnits() As IOrder.enuOffsetUnit = {IOrder.enuOffsetUnit.enuOffsetUnitATR, IOrder.enuOffsetUnit.enuOffsetUnitPercent, IOrder.enuOffsetUnit.enuOffsetUnitPoints}
    ''' <summary>
    ''' Maps the trade combo's positions to conditions in the same way, so it must match the item
    ''' order added to cboTradeCondition.
    ''' </summary>
    Private Shared ReadOnly manConditions() As IFulcrum.enuFulcrumTradeCondition = {IFulcrum.enuFulcrumTradeCondition.BreakAbove, IFulcrum.enuFulcrumTradeCondition.BreakBelow, IFulcrum.enuFulcrumTradeCondition.BreakBoth}

    Public Sub New()
        Me.Text = TL("Fulcrum")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(360, 440)

        cboTemplate.DropDownStyle = ComboBoxStyle.DropDownList
        ' Drop-down lists accept only listed items, so the index mapping through the arrays above
        ' covers every choice.
        For Each oCombo As ComboBox In New ComboBox() {cboTradeCondition, cboArmedRule, cboTradeRule, cboFulcrumCushionUnit, cboTradingCushionUnit}
            oCombo.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        cboTradeCondition.Items.AddRange(New Object() {TL("Break Above"), TL("Break Below"), TL("Break Both")})
        For Each oCombo As ComboBox In New ComboBox() {cboArmedRule, cboTradeRule}
            oCombo.Items.AddRange(New Object() {TL("Last trade crosses level"), TL("Bar closes through level")})
        Next
        For Each oCombo As ComboBox In New ComboBox() {cboFulcrumCushionUnit, cboTradingCushionUnit}
            oCombo.Items.AddRange(New Object() {TL("ATR"), TL("Percent"), TL("Points")})
        Next
        ' The 100000 maximum is the same bound RefreshValues clamps cushions to. A NumericUpDown
        ' throws when Value is set outside its Minimum and Maximum.
        For Each oNum As NumericUpDown In New NumericUpDown() {txtFulcrumCushion, txtTradingCushion}
            oNum.DecimalPlaces = 2
            oNum.Maximum = 100000
            oNum.Increment = 0.1D
        Next
        ' The 1 to 1000 range matches the clamp applied to ATRPeriods in RefreshValues.
        txtATRPeriods.Minimum = 1 : txtATRPeriods.Maximum = 1000
        txtQuantity.Maximum = 100000000 : txtQuantity.DecimalPlaces = 0
        txtPeriodsActive.Maximum = 100000
        chkFulcrumCushion.Text = TL("Fulcrum cushion")
        chkTradingCushion.Text = TL("Trading cushion")
        chkAlwaysActive.Text = TL("Always active")
        chkArmWithinZone.Text = TL("Arm within zone")
        chkSaveDefaults.Text = TL("Save as defaults")
        cmdSubmit.Text = TL("Submit")
        cmdCancel.Text = TL("Cancel")

        Dim oTable As New TableLayoutPanel
        oTable.Dock = DockStyle.Fill
        oTable.ColumnCount = 2
        oTable.AutoScroll = True
        ' With two columns, the table flows controls left to right, so each call puts a label in
        ' the first column and its control in the second. An empty label keeps check boxes in the
        ' control column.
        Dim AddRow = Sub(sLabel As String, oControl As Control)
                         Dim oLabel As New Label
                         oLabel.Text = sLabel
                         oLabel.AutoSize = True
                         oTable.Controls.Add(oLabel)
                         oTable.Controls.Add(oControl)
                     End Sub
        AddRow(TL("Level"), lblLevel)
        AddRow(TL("Trade plan"), cboTemplate)
        AddRow(TL("Trade"), cboTradeCondition)
        AddRow(TL("Armed rule"), cboArmedRule)
        AddRow(TL("Trade rule"), cboTradeRule)
        AddRow("", chkFulcrumCushion)
        AddRow(TL("Fulcrum cushion"), txtFulcrumCushion)
        AddRow(TL("Unit"), cboFulcrumCushionUnit)
        AddRow("", chkTradingCushion)
        AddRow(TL("Trading cushion"), txtTradingCushion)
        AddRow(TL("Unit"), cboTradingCushionUnit)
        AddRow(TL("ATR periods"), txtATRPeriods)
        AddRow(TL("Quantity"), txtQuantity)
        AddRow("", chkAlwaysActive)
        AddRow(TL("Periods active"), txtPeriodsActive)
        AddRow("", chkArmWithinZone)
        AddRow("", chkSaveDefaults)
        Me.Controls.Add(oTable)
        Dim oButtons As New FlowLayoutPanel
        oButtons.Dock = DockStyle.Bottom
        oButtons.Height = 34
        oButtons.Controls.AddRange(New Control() {cmdSubmit, cmdCancel})
        Me.Controls.Add(oButtons)
        ' Enter clicks Submit and Esc clicks Cancel, so the keyboard follows the same paths as the
        ' buttons.
        Me.AcceptButton = cmdSubmit
        Me.CancelButton = cmdCancel

        ' Handlers are attached only after the controls are built, and chkSaveDefaults is left out
        ' because it is not fulcrum data. GetValues reads it once at the end.
        For Each oCombo As ComboBox In New ComboBox() {cboTemplate, cboTradeCondition, cboArmedRule, cboTradeRule, cboFulcrumCushionUnit, cboTradingCushionUnit}
            AddHandler oCombo.SelectedIndexChanged, AddressOf ValueChanged
        Next
        For Each oNum As NumericUpDown In New NumericUpDown() {txtFulcrumCushion, txtTradingCushion, txtATRPeriods, txtQuantity, txtPeriodsActive}
            AddHandler oNum.ValueChanged, AddressOf ValueChanged
        Next
        For Each oCheck As CheckBox In New CheckBox() {chkFulcrumCushion, chkTradingCushion, chkAlwaysActive, chkArmWithinZone}
            AddHandler oCheck.CheckedChanged, AddressOf ValueChanged
        Next
    End Sub

    ''' <summary>
    ''' bInitialHistoric: True for a new fulcrum (edited in place), False for a stored one (edited
    ''' as a clone, so Cancel leaves the stored one as it was).
    ''' </summary>
    Friend Sub Initialize(ByVal oTradePlanManager As ITradePlanManager, ByVal colTemplates As Specialized.StringCollection, _
                          ByVal oOrderSupport As IOrderSupport, ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, _
                          ByVal oFulcrum As IFulcrum, ByVal oGraph As IOTGraph, ByVal sBroker As String, ByVal sAccountName As String, _
                          ByVal nParentHandle As Integer, ByVal sProfile As String, ByVal fLastClose As Double, ByVal dLastDate As Date, _
                          ByVal bInitialHistoric As Boolean)
        mbInitialHistoric = bInitialHistoric
        moDP = oDP
        moGraph = oGraph
        If bInitialHistoric Then
            moFulcrum = oFulcrum
        Else
            ' The clone is what the controls and events work on from here on.
            moFulcrum = oFulcrum.Clone
        End If
        ' Written before RefreshValues, so broker and account are on the edited object, clone or
        ' not.
        moFulcrum.Broker = sBroker
        moFulcrum.AccountName = sAccountName

        ' The list is rebuilt on every call before RefreshValues, so the fulcrum's plan can be
        ' looked up by its exact text.
        cboTemplate.Items.Clear()
        If colTemplates IsNot Nothing Then
            For Each sTemplate As String In colTemplates
                cboTemplate.Items.Add(sTemplate)
            Next
        End If
        Me.Text = TL("Fulcrum") & " - " & moFulcrum.Symbol
        RefreshValues()
    End Sub

    ''' <summary>Shows the values of the fulcrum being edited (also after the manager changed it).</summary>
    Friend Sub RefreshValues()
        If moFulcrum Is Nothing Then Exit Sub
        mbLoading = True
        With moFulcrum
            lblLevel.Text = Format(.FulcrumLevel, "0.00##")
            ' A plan name not in the list gives IndexOf -1, which leaves the combo with no
            ' selection.
            cboTemplate.SelectedIndex = cboTemplate.Items.IndexOf(.TradePlan)
            ' Math.Max turns a condition missing from manConditions (-1) into 0, so Break Above is
            ' shown.
            cboTradeCondition.SelectedIndex = Math.Max(0, Array.IndexOf(manConditions, .TradeCondition))
            ' Any armed rule other than Close shows as index 0; ReadControls maps index 0 back to
            ' last trade crosses level.
            cboArmedRule.SelectedIndex = If(.ArmedRule = IFulcrum.enuFulcrumArmedRule.Close, 1, 0)
            cboTradeRule.SelectedIndex = If(.TradeRule = IFulcrum.enuFulcrumTradeRule.Close, 1, 0)
            chkFulcrumCushion.Checked = .FulcrumCushionActive
            ' Clamped into 0 to 100000 because the control rejects values outside its range. For
            ' example, a cushion of -1 shows as 0 and 250000 shows as 100000.
            txtFulcrumCushion.Value = CDec(Math.Max(0, Math.Min(.FulcrumCushion, 100000)))
            cboFulcrumCushionUnit.SelectedIndex = Math.Max(0, Array.IndexOf(manUnits, .FulcrumCushionUnit))
            chkTradingCushion.Checked = .TradingCushionActive
            txtTradingCushion.Value = CDec(Math.Max(0, Math.Min(.TradingCushion, 100000)))
            cboTradingCushionUnit.SelectedIndex = Math.Max(0, Array.IndexOf(manUnits, .TradingCushionUnit))
            ' A stored period count of 0 shows as 1, the control's minimum.
            txtATRPeriods.Value = Math.Max(1, Math.Min(.ATRPeriods, 1000))
            txtQuantity.Value = CDec(Math.Max(0, .InitialQuantity))
            chkAlwaysActive.Checked = .AlwaysActive
            txtPeriodsActive.Value = Math.Max(0, .PeriodsActive)
            chkArmWithinZone.Checked = .ArmWithinZone
        End With
        mbLoading = False
    End Sub

    ''' <summary>
    ''' The reverse of RefreshValues: every control is copied into moFulcrum, and combo indexes are
    ''' turned back into enum values through the same arrays.
    ''' </summary>
    Private Sub ReadControls()
        With moFulcrum
            ' With no plan selected the previous TradePlan is kept; Submit then rejects it if that
            ' value is blank.
            If cboTemplate.SelectedIndex >= 0 Then .TradePlan = CStr(cboTemplate.SelectedItem)
            ' No selection (-1) is read as position 0, just as RefreshValues shows unknown values
            ' at 0.
            .TradeCondition = manConditions(Math.Max(0, cboTradeCondition.SelectedIndex))
            .ArmedRule = If(cboArmedRule.SelectedIndex = 1, IFulcrum.enuFulcrumArmedRule.Close, IFulcrum.enuFulcrumArmedRule.enuLastTradeCrossesLevel)
            .TradeRule = If(cboTradeRule.SelectedIndex = 1, IFulcrum.enuFulcrumTradeRule.Close, IFulcrum.enuFulcrumTradeRule.enuLastTradeCrossesLevel)
            .FulcrumCushionActive = chkFulcrumCushion.Checked
            .FulcrumCushion = CSng(txtFulcrumCushion.Value)
            .FulcrumCushionUnit = manUnits(Math.Max(0, cboFulcrumCushionUnit.SelectedIndex))
            .TradingCushionActive = chkTradingCushion.Checked
            .TradingCushion = CSng(txtTradingCushion.Value)
            .TradingCushionUnit = manUnits(Math.Max(0, cboTradingCushionUnit.SelectedIndex))
            .ATRPeriods = CInt(txtATRPeriods.Value)
            .InitialQuantity = CSng(txtQuantity.Value)
            .AlwaysActive = chkAlwaysActive.Checked
            .PeriodsActive = CInt(txtPeriodsActive.Value)
            .ArmWithinZone = chkArmWithinZone.Checked
        End With
    End Sub

    ''' <summary>The fulcrum being edited, its graph, its data, the save-as-defaults flag, and whether it is new.</summary>
    Friend Sub GetValues(ByRef oFulcrum As IFulcrum, ByRef oGraph As IOTGraph, ByRef oDP As CNSDPBase, _
                         ByRef bSaveDefaults As Boolean, ByRef bInitialHistoric As Boolean)
        ' The edited object is handed back, which is the clone for a stored fulcrum and the
        ' original for a new one.
        oFulcrum = moFulcrum
        oGraph = moGraph
        oDP = moDP
        bSaveDefaults = chkSaveDefaults.Checked
        bInitialHistoric = mbInitialHistoric
    End Sub

    ''' <summary>
    ''' Controls are read, the preview event is raised, and the controls are then refilled from the
    ''' fulcrum. That way any change a graph handler made to the object shows on screen, and the
    ''' refill raises mbLoading so it does not call back in here.
    ''' </summary>
    Private Sub ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Also skips events that arrive before Initialize has supplied a fulcrum.
        If mbLoading OrElse moFulcrum Is Nothing Then Exit Sub
        ReadControls()
        RaiseEvent OnUpdateGraph()
        RefreshValues()
    End Sub

    Private Sub cmdSubmit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSubmit.Click
        ' Reads the controls first so the plan check and the validation handlers see what is on
        ' screen.
        ReadControls()
        If Trim(moFulcrum.TradePlan) = "" Then
            MessageBox.Show(Me, TL("Select a trade plan."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim nError As enuFulcrumValidationError = enuFulcrumValidationError.enuNoError
        RaiseEvent OnValidate(nError)
        Select Case nError
            Case enuFulcrumValidationError.enuTradingCushionInvalid
                MessageBox.Show(Me, TL("The trading cushion must lie outside the fulcrum cushion."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            Case enuFulcrumValidationError.enuFulcrumCushionInvalid
                MessageBox.Show(Me, TL("The fulcrum cushion must lie between the fulcrum level and the trading cushion."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            Case enuFulcrumValidationError.enuFireOnSubmit
                ' Only an explicit Yes goes on to submit; No keeps the form open for more edits.
                If MessageBox.Show(Me, TL("The fulcrum would fire as soon as it is submitted. Submit anyway?"), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        End Select
        ' Must be set before the events below, because Close raises FormClosed and a handler may
        ' already have closed the form.
        mbDone = True
        If mbInitialHistoric Then
            RaiseEvent OnAddFulcrum()
        Else
            RaiseEvent OnUpdateFulcrum()
        End If
        ' An add or update handler may have disposed the form already, and Close on a disposed
        ' form would throw.
        If Not Me.IsDisposed Then Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        ' Closing runs FormClosed, which raises OnCancelEdit; Esc reaches this handler too through
        ' CancelButton.
        Me.Close()
    End Sub

    ''' <summary>Closing without submitting is a cancel.</summary>
    Private Sub frmEditFulcrum_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Set before raising so the cancel is reported only once.
        If Not mbDone Then
            mbDone = True
            RaiseEvent OnCancelEdit()
        End If
    End Sub

End Class
