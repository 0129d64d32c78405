' Builds the trade plan editor's backing tables and grids, and forwards edits from the
' order-parameter controls. Initialize stores the order-support object, the current close and the
' optional add-parameter delegate, fills the DataTables, and only then binds each grid to its
' table or view. Virtual conditions come from the stop list keys plus a final OmniScript entry.
' For every other entry the OnCreateStop event asks the host for a stop object, whose parameters
' and options are copied into rows. Order types come from the order support, each with one default
' parameter row. Control events either send a step/condition/field path to the delegate or call
' UpdateOrderData.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports C1.Win.C1TrueDBGrid
Imports OTReportingEngine2008
Imports System.ComponentModel
Imports OTBrokerageUtility2008

Partial Public Class ctlTradePlanEditor
	Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' Raised once per non-OmniScript virtual condition so the handler can supply, through the
    ''' ByRef-style first argument, a stop object for that name; AddVirtualCondition reads its
    ''' parameters and options and then disposes it.
    ''' </summary>
    Friend Event OnCreateStop As OnCreateStopEventHandler

    ''' <summary>
    ''' Name of the script-driven virtual condition. InitVirtualsData always adds it as the last
    ''' virtual row, and AddVirtualCondition gives it fixed default options instead of asking for a
    ''' stop object.
    ''' </summary>
    Friend Const VBA_CONDITION As String = "OmniScript"
    ''' <summary>
    ''' Stop list key that InitVirtualsData leaves out of the virtuals table (compared
    ''' case-insensitively).
    ''' </summary>
    Const REVERSING_SIGNALS As String = "Reversing Signals"

    ''' <summary>
    ''' Every setting this control reads from the INI table lives under this one section.
    ''' </summary>
    Const INI_SECTION_EDITOR As String = "Trade Plan Editor"

    Const INI_ITEM_SHOW_VIRTUALS As String = "Show Virtuals"
    Const INI_ITEM_SHOW_ORDERS As String = "Show Orders"
    ''' <summary>
    ''' Prefixes joined with a virtual condition name or an order type string to form a per-row key,
    ''' e.g. the OmniScript virtual reads "VirtualShow_OmniScript".
    ''' </summary>
    Const INI_ITEM_VIRTUAL_SHOW As String = "VirtualShow_"
    Const INI_ITEM_ORDER_SHOW As String = "OrderShow_"

    Const INI_ITEM_PANEL_HEIGHT As String = "Panel_Height"

    ''' <summary>
    ''' Source of the supported order types and of per-type actions, routes and time-in-force
    ''' options. It must be set before InitOrdersData runs.
    ''' </summary>
    Dim moOrderSupport As AlbeTix.IOrderSupport

    ''' <summary>
    ''' Rows of the trade plan grid. Only the Next column is editable in the grid, and StepNumber,
    ''' ConditionNumber and Locked are hidden.
    ''' </summary>
    Private mdtTradePlan As DataTable

    Private mdtVirtuals As DataTable
    Private mdvVirtuals As DataView

    ''' <summary>
    ''' Base tables hold rows for every stop or order type at once; the matching DataViews are what
    ''' the grids and editors bind to.
    ''' </summary>
    Private mdtStopParamsBase As DataTable
    Private mdtStopOptionsBase As DataTable
    Private mdtOrderParamsBase As DataTable

    Private mdvStopParams As DataView
    Private mdvStopOptions As DataView

    Private mdtOrders As DataTable
    Private mdvOrders As DataView
    Private mdvOrderParams As DataView

    ''' <summary>
    ''' Optional callback that receives a parameter path from clicks on order fields and stop
    ''' parameters. When set, Initialize shows hand cursors on those controls and disables the
    ''' no-condition and no-order check boxes.
    ''' </summary>
    Private mdelAddParam As AlbeTix.CStrategyBlockBase.DelegateAddStrategyFinderParameter
    ''' <summary>
    ''' Close price passed to Initialize and kept for use by other parts of the class.
    ''' </summary>
    Private mdCurrentClose As Double

    Private mbInit As Boolean

    ''' <summary>
    ''' WithEvents wrappers so grid events raised by CGrid can be handled in this class; each one is
    ''' created in its Init...Grid method after the grid is loaded.
    ''' </summary>
    Private WithEvents moGridTradePlan As OTUtility2008.CGrid
    Private WithEvents moGridVirtuals As OTUtility2008.CGrid
    Private WithEvents moGridStopParams As OTUtility2008.CGrid
    Private WithEvents moGridOrders As OTUtility2008.CGrid

    ''' <summary>
    ''' Clicking an order quantity or period field sends that field's parameter path to the
    ''' delegate; the other four click handlers do the same with their own field names.
    ''' </summary>
    Private Sub txtStopQuantity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStopQuantity.Click
        Const sPROCEDURE As String = "txtStopQuantity_Click"
        Dim sEx As String = String.Empty

        Try

            AddStrategyWizardOrderParam("StopQuantity")

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            ' The catch only runs when FilterNativeException returns True, having filled sEx with
            ' native details; otherwise the exception keeps propagating to the caller.
            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    Private Sub txtLimitQuantity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLimitQuantity.Click
        Const sPROCEDURE As String = "txtLimitQuantity_Click"
        Dim sEx As String = String.Empty

        Try

            AddStrategyWizardOrderParam("LimitQuantity")

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    Private Sub txtTrailQuantity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTrailQuantity.Click
        Const sPROCEDURE As String = "txtTrailQuantity_Click"
        Dim sEx As String = String.Empty

        Try

            AddStrategyWizardOrderParam("TrailQuantity")

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    Private Sub txtPeriodsInForce_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPeriodsInForce.Click
        Const sPROCEDURE As String = "txtPeriodsInForce_Click"
        Dim sEx As String = String.Empty

        Try

            AddStrategyWizardOrderParam("TimeLimit")

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    Private Sub txtOrderATRPeriods_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtOrderATRPeriods.Click
        Const sPROCEDURE As String = "txtOrderATRPeriods_Click"
        Dim sEx As String = String.Empty

        Try

            AddStrategyWizardOrderParam("ATRPeriods")

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    ''' <summary>
    ''' Builds a seven-part parameter path for the selected step and condition and passes it to
    ''' mdelAddParam as a trade plan field.
    ''' </summary>
    Private Sub AddStrategyWizardOrderParam(ByVal sField As String)
        ' Nothing is sent without a delegate or while mbInit is True. Both sides of Or are
        ' evaluated, which is harmless here because neither has side effects.
        If mdelAddParam Is Nothing Or mbInit Then
            Exit Sub
        End If

        Dim nStep As Integer
        Dim nCondition As Integer
        Dim bOrder As Boolean

        ' Fills the three locals by reference from the current grid selection.
        GetCurrentSelections(nStep, nCondition, bOrder)
        ' A negative step or condition index stops the call, so no path is built.
        If (nStep < 0 Or nCondition < 0) Then Exit Sub

        ' Indexes 0 to 6 (VB bounds are inclusive). The first three parts stay Nothing and the
        ' last four name the order field. For example nStep 0, nCondition 2 and "TimeLimit" give
        ' "Step 1", "Condition 3", "Order", "TimeLimit", turning the zero-based indexes into
        ' one-based labels.
        Dim sParams(6) As String
        sParams(0) = Nothing
        sParams(1) = Nothing
        sParams(2) = Nothing
        sParams(3) = "Step " + (nStep + 1).ToString
        sParams(4) = "Condition " + (nCondition + 1).ToString
        sParams(5) = "Order"
        sParams(6) = sField

        ' Sends the path as a TradePlan field type; the remaining arguments are passed as False
        ' and zeros.
        mdelAddParam.Invoke(sParams, enuFieldType.TradePlan, False, 0, 0, 0)
    End Sub

    Private Sub OrderData_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtQuantityPercent.Validating, _
            txtLimitQuantity.Validating, txtOrderATRPeriods.Validating, _
            txtPeriodsInForce.Validating, txtStopQuantity.Validating, txtTrailQuantity.Validating
        'check for numeric input
        Const sPROCEDURE As String = "OrderData_Validating"
        Dim sEx As String = String.Empty

        Try

            ' Only TextBox controls are wired to this handler, so the DirectCast holds.
            Dim oText As TextBox = DirectCast(sender, TextBox)
            ' IsNumeric rejects empty text as well as non-numbers. Cancelling keeps focus in the
            ' box, and Undo restores the text from before the last edit.
            e.Cancel = Not IsNumeric(oText.Text)
            If e.Cancel Then
                oText.Undo()
            End If

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    ''' <summary>
    ''' WinForms raises Validated only when Validating was not cancelled, so UpdateOrderData runs
    ''' only after the text passed the numeric check.
    ''' </summary>
    Private Sub OrderData_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtQuantityPercent.Validated, txtLimitQuantity.Validated, txtOrderATRPeriods.Validated, txtPeriodsInForce.Validated, txtStopQuantity.Validated, txtTrailQuantity.Validated
        Const sPROCEDURE As String = "OrderData_Validated"
        Dim sEx As String = String.Empty

        Try

            UpdateOrderData()

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    ''' <summary>
    ''' Any change in the offset, unit, route or time-in-force combos pushes the current order
    ''' settings back through UpdateOrderData.
    ''' </summary>
    Private Sub OrderData_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbStopOffset.SelectedIndexChanged, cmbLimitOffset.SelectedIndexChanged, cmbStopUnits.SelectedIndexChanged, cmbLimitUnits.SelectedIndexChanged, cmbTrailOffset.SelectedIndexChanged, cmbTrailUnits.SelectedIndexChanged, cmbOrderRoutes.SelectedIndexChanged, cmbOrderTIFs.SelectedIndexChanged
        Const sPROCEDURE As String = "OrderData_SelectedIndexChanged"
        Dim sEx As String = String.Empty

        Try

            UpdateOrderData()

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    Private Sub ctlTimePicker_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlTimePicker.ValueChanged
        Const sPROCEDURE As String = "ctlTimePicker_ValueChanged"
        Dim sEx As String = String.Empty

        Try

            UpdateOrderData()

        Catch ex As System.Exception When AlbeTix.modOTError.FilterNativeException( _
                IntPtr.Zero, sEx)

            AlbeTix.modOTError.LogError(ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, _
                    True)

        End Try
    End Sub

    ''' <summary>
    ''' Must run before the control is used. It loads every table before binding any grid, because
    ''' each grid binds directly to a table or view that has to exist.
    ''' </summary>
    Friend Sub Initialize(ByVal oOrderSupport As AlbeTix.IOrderSupport, ByVal colStops As SortedList, _
                ByVal dCurrentClose As Double, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        ' Settings come from the INI table in the brokerage database; the object is disposed at
        ' the end of this method.
        Dim oIni As New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath, OTBrokerageUtility2008.CDBUtils.INITableName)

        mdelAddParam = delAddParam
        moOrderSupport = oOrderSupport
        mdCurrentClose = dCurrentClose

        ' Handlers are attached every time Initialize runs, so it is expected to run once per
        ' control.
        AddHandler Me.mnuInsertStep.Click, AddressOf Me.InsertTradeStep
        AddHandler Me.mnuDeleteStep.Click, AddressOf Me.DeleteTradeStep
        AddHandler Me.mnuStartStep.Click, AddressOf Me.StartTradeStep
        AddHandler Me.mnuAddCondition.Click, AddressOf Me.AddCondition
        AddHandler Me.mnuRemoveCondition.Click, AddressOf Me.RemoveCondition


        ' Units combo for virtuals, filled in this order with translated text.
        cmbVirtualUnits.Items.Add(AlbeTix.TL("ATR"))
        cmbVirtualUnits.Items.Add(AlbeTix.TL("Percent"))
        cmbVirtualUnits.Items.Add(AlbeTix.TL("Points"))


        InitTradePlanData()
        ' The stop parameter and stop option tables must exist before InitVirtualsData, because
        ' AddVirtualCondition adds rows to both of them.
        InitStopParamsData()
        InitStopOptionsData()
        InitVirtualsData(colStops, oIni)
        ' The order parameter table must exist before InitOrdersData, since AddOrderType adds one
        ' parameter row per order type.
        InitOrderParamsData()
        InitOrdersData(oIni)

        InitTradePlanGrid(oIni)
        InitVirtualsGrid(oIni)
        InitStopParamsGrid(oIni)
        InitOrdersGrid(oIni)

        ' LoadData returns the stored value, or the given default (False here) when none is
        ' stored.
        chkVirtualsShow.Checked = oIni.LoadData(INI_SECTION_EDITOR, INI_ITEM_SHOW_VIRTUALS, False)
        chkOrdersShow.Checked = oIni.LoadData(INI_SECTION_EDITOR, INI_ITEM_SHOW_ORDERS, False)

        ' Falls back to the panel's current designer height when no height was saved.
        pnlBottom.Height = oIni.LoadData(INI_SECTION_EDITOR, INI_ITEM_PANEL_HEIGHT, pnlBottom.Height)

        If Not mdelAddParam Is Nothing Then
            tdbStopParams.Cursor = System.Windows.Forms.Cursors.Hand
            txtLimitQuantity.Cursor = System.Windows.Forms.Cursors.Hand
            txtStopQuantity.Cursor = System.Windows.Forms.Cursors.Hand
            txtTrailQuantity.Cursor = System.Windows.Forms.Cursors.Hand
            txtOrderATRPeriods.Cursor = System.Windows.Forms.Cursors.Hand
            txtPeriodsInForce.Cursor = System.Windows.Forms.Cursors.Hand

            chkNoCondition.Enabled = False
            chkNoOrder.Enabled = False
        End If

        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Schema for the trade plan rows, one per step and condition; Percent, Long and OrderAction
    ''' carry order details that the grid does not show.
    ''' </summary>
    Private Sub InitTradePlanData()
        mdtTradePlan = New DataTable("TradePlanData")
        mdtTradePlan.Columns.Add("Step", GetType(Integer))
        mdtTradePlan.Columns.Add("Condition", GetType(String))
        mdtTradePlan.Columns.Add("Order", GetType(String))
        mdtTradePlan.Columns.Add("Next", GetType(Integer))
        mdtTradePlan.Columns.Add("StepNumber", GetType(Integer))
        mdtTradePlan.Columns.Add("ConditionNumber", GetType(Integer))
        mdtTradePlan.Columns.Add("Percent", GetType(Single))
        mdtTradePlan.Columns.Add("Long", GetType(Boolean))
        mdtTradePlan.Columns.Add("OrderAction", GetType(Integer))
        mdtTradePlan.Columns.Add("Locked", GetType(Boolean))

    End Sub

    Private Sub InitTradePlanGrid(ByVal oIni As OTUtility2008.CIni)
        ' Default column widths given to LoadGrid, which may replace them with widths stored in
        ' the INI table.
        Dim aWidths() As Integer = {31, 268, 250, 28, 0, 0, 0, 0, 0}
        CGrid.InitGrid(tdbTPView)
        CGrid.LoadGrid(oIni, tdbTPView, aWidths)
        moGridTradePlan = New OTUtility2008.CGrid(tdbTPView, OTUtility2008.CGrid.enuMultiSelect.None, False)

        tdbTPView.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        ' FetchRowStyles makes the grid raise its row-style event for each row, so row appearance
        ' can be set per row.
        tdbTPView.FetchRowStyles = True

        ' With the "FormatText Event" number format, the grid asks the FormatText event for the
        ' displayed text of Step and Next rather than showing the raw integers.
        tdbTPView.Columns("Step").NumberFormat = "FormatText Event"
        tdbTPView.Columns("Next").NumberFormat = "FormatText Event"

        tdbTPView.Columns("Condition").Caption = "Virtual Condition"
        tdbTPView.Columns("Next").Caption = "Next"
        ' FetchStyle on Order and Next makes the grid raise its cell-style event for those two
        ' columns only.
        tdbTPView.Splits(0).DisplayColumns("Order").FetchStyle = True
        tdbTPView.Splits(0).DisplayColumns("Next").FetchStyle = True
        tdbTPView.Splits(0).DisplayColumns("StepNumber").Visible = False
        tdbTPView.Splits(0).DisplayColumns("ConditionNumber").Visible = False
        tdbTPView.Splits(0).DisplayColumns("Locked").Visible = False

        tdbTPView.Splits(0).DisplayColumns("Step").Locked = True
        tdbTPView.Splits(0).DisplayColumns("Condition").Locked = True
        tdbTPView.Splits(0).DisplayColumns("Order").Locked = True
        ' Next is the only column the user can edit; Step, Condition and Order are read-only.
        tdbTPView.Splits(0).DisplayColumns("Next").Locked = False

        ' Bound to the table itself, not a view, so every trade plan row is shown.
        tdbTPView.SetDataBinding(mdtTradePlan, "", True)
    End Sub

    ''' <summary>
    ''' Adds one virtual row per stop list key except Reversing Signals, then the OmniScript row
    ''' last; new rows start disabled with their Show flag read from the INI table.
    ''' </summary>
    Private Sub InitVirtualsData(ByVal colStops As SortedList, ByVal oIni As OTUtility2008.CIni)
        Dim sKey As String

        mdtVirtuals = New DataTable("Virtuals")
        mdtVirtuals.Columns.Add(New DataColumn("Enabled", Type.GetType("System.Boolean")))
        mdtVirtuals.Columns.Add(New DataColumn("Condition", Type.GetType("System.String")))
        mdtVirtuals.Columns.Add(New DataColumn("Show", Type.GetType("System.Boolean")))
        ' The virtuals grid binds to this view, not the table.
        mdvVirtuals = New DataView(mdtVirtuals)

        For Each sKey In colStops.Keys
            If (StrComp(sKey, REVERSING_SIGNALS, CompareMethod.Text) <> 0) Then
                AddVirtualCondition(sKey, oIni)
            End If
        Next

        'add OmniScript Virtual
        AddVirtualCondition(VBA_CONDITION, oIni)
    End Sub

    Private Sub InitVirtualsGrid(ByVal oIni As OTUtility2008.CIni)
        Dim aWidths() As Integer = {50, 162, 34}
        CGrid.InitGrid(tdbVirtuals)
        CGrid.LoadGrid(oIni, tdbVirtuals, aWidths)
        moGridVirtuals = New OTUtility2008.CGrid(tdbVirtuals, OTUtility2008.CGrid.enuMultiSelect.None, False)
        ' Column index 2 is Show, the third column of the virtuals table.
        moGridVirtuals.AddColToNoSelectList(2)
        tdbVirtuals.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbVirtuals.AllowColSelect = False
        ' The condition name is read-only; Enabled and Show stay editable.
        tdbVirtuals.Splits(0).DisplayColumns("Condition").Locked = True
        tdbVirtuals.SetDataBinding(mdvVirtuals, "", True)
    End Sub

    ''' <summary>
    ''' One row per stop parameter, keyed by stop name and zero-based parameter number, so rows for
    ''' several stops share this one table.
    ''' </summary>
    Private Sub InitStopParamsData()
        mdtStopParamsBase = New DataTable("StopParameters")
        mdtStopParamsBase.Columns.Add("StopName", GetType(String))
        mdtStopParamsBase.Columns.Add("Parameter Num", GetType(Integer))
        mdtStopParamsBase.Columns.Add("Parameter Name", GetType(String))
        mdtStopParamsBase.Columns.Add("Value", GetType(Single))
        mdvStopParams = New DataView(mdtStopParamsBase)

    End Sub

    ''' <summary>
    ''' One row per virtual condition with its stop options; the OmniScript row gets fixed defaults
    ''' and an empty VBARule.
    ''' </summary>
    Private Sub InitStopOptionsData()
        mdtStopOptionsBase = New DataTable("StopOptions")
        mdtStopOptionsBase.Columns.Add("StopName", GetType(String))
        mdtStopOptionsBase.Columns.Add("EntryCalcOption", GetType(Integer))
        mdtStopOptionsBase.Columns.Add("UseClose", GetType(Boolean))
        mdtStopOptionsBase.Columns.Add("UseInitialOrderLevel", GetType(Boolean))
        mdtStopOptionsBase.Columns.Add("UseThreshold", GetType(Boolean))
        mdtStopOptionsBase.Columns.Add("StopUnit", GetType(Integer))
        mdtStopOptionsBase.Columns.Add("VBARule", GetType(String))
        mdvStopOptions = New DataView(mdtStopOptionsBase)
    End Sub

    Private Sub InitStopParamsGrid(ByVal oIni As OTUtility2008.CIni)
        Dim aWidths() As Integer = {208, 30}
        CGrid.InitGrid(tdbStopParams)
        CGrid.LoadGrid(oIni, tdbStopParams, aWidths)
        moGridStopParams = New OTUtility2008.CGrid(tdbStopParams, OTUtility2008.CGrid.enuMultiSelect.None, False)
        tdbStopParams.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        ' Only the Value column of stop parameters can be edited.
        tdbStopParams.Splits(0).DisplayColumns("Parameter Name").Locked = True
        tdbStopParams.SetDataBinding(mdvStopParams, "", True)
    End Sub

    ''' <summary>
    ''' Adds one row, with a matching parameter row, for each order type that the order support
    ''' reports, and fills the unit and direction combos.
    ''' </summary>
    Private Sub InitOrdersData(ByVal oIni As OTUtility2008.CIni)
        Dim anOrderTypes() As IOrder.enuOrderType
        Dim nX As Integer
        Dim nOffsetUnit As IOrder.enuOffsetUnit
        Dim nOffsetDirection As IOrder.enuOffsetDirection

        mdtOrders = New DataTable("Orders")
        mdtOrders.Columns.Add(New DataColumn("Enabled", Type.GetType("System.Boolean")))
        mdtOrders.Columns.Add(New DataColumn("Order Type", Type.GetType("System.String")))
        mdtOrders.Columns.Add(New DataColumn("Show", Type.GetType("System.Boolean")))
        ' Keeps the enum value of the order type next to its display string.
        mdtOrders.Columns.Add(New DataColumn("TypeValue", Type.GetType("System.Int16")))
        mdvOrders = New DataView(mdtOrders)

        moOrderSupport.GetOrderTypes(anOrderTypes)
        For nX = 0 To anOrderTypes.Length - 1
            AddOrderType(anOrderTypes(nX), oIni)
        Next nX

        ' The For loop steps through every integer from Absolute to Pips, so item index i in each
        ' units combo holds the text for Absolute + i, and all three combos end up with identical
        ' lists.
        For nOffsetUnit = IOrder.enuOffsetUnit.Absolute To IOrder.enuOffsetUnit.Pips
            cmbStopUnits.Items.Add(COrderUtils.OffsetUnitToString(nOffsetUnit))
            cmbLimitUnits.Items.Add(COrderUtils.OffsetUnitToString(nOffsetUnit))
            cmbTrailUnits.Items.Add(COrderUtils.OffsetUnitToString(nOffsetUnit))
        Next

        ' The same applies to directions: each offset combo lists every value from Up through
        ' DownPercent in ascending order.
        For nOffsetDirection = IOrder.enuOffsetDirection.Up To IOrder.enuOffsetDirection.DownPercent
            cmbStopOffset.Items.Add(COrderUtils.OffsetDirectionToString(nOffsetDirection))
            cmbLimitOffset.Items.Add(COrderUtils.OffsetDirectionToString(nOffsetDirection))
            cmbTrailOffset.Items.Add(COrderUtils.OffsetDirectionToString(nOffsetDirection))
        Next
    End Sub

    ''' <summary>
    ''' One row per order type, keyed by OrderType, holding the values that the order field controls
    ''' edit.
    ''' </summary>
    Private Sub InitOrderParamsData()
        mdtOrderParamsBase = New DataTable("OrderParams")
        mdtOrderParamsBase.Columns.Add("OrderType", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("StopQuantity", GetType(Double))
        mdtOrderParamsBase.Columns.Add("StopOffset", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("StopDirection", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("LimitQuantity", GetType(Double))
        mdtOrderParamsBase.Columns.Add("LimitOffset", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("LimitDirection", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("TrailQuantity", GetType(Double))
        mdtOrderParamsBase.Columns.Add("TrailOffset", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("TrailDirection", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("ATRPeriods", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("TimeInForce", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("PeriodsInForce", GetType(Integer))
        mdtOrderParamsBase.Columns.Add("OrderRoute", GetType(String))
        mdtOrderParamsBase.Columns.Add("UseOutOfSession", GetType(Boolean))
        mdtOrderParamsBase.Columns.Add("AllorNone", GetType(Boolean))
        mdtOrderParamsBase.Columns.Add("UseTimeTrigger", GetType(Boolean))
        mdtOrderParamsBase.Columns.Add("TriggerTime", GetType(DateTime))

        mdvOrderParams = New DataView(mdtOrderParamsBase)
    End Sub

    Private Sub InitOrdersGrid(ByVal oIni As OTUtility2008.CIni)
        ' Same layout as the virtuals grid: Enabled, a locked name column and an unselectable Show
        ' column at index 2.
        Dim aWidths() As Integer = {50, 162, 34}
        CGrid.InitGrid(tdbOrders)
        CGrid.LoadGrid(oIni, tdbOrders, aWidths)
        moGridOrders = New OTUtility2008.CGrid(tdbOrders, OTUtility2008.CGrid.enuMultiSelect.None, False)
        moGridOrders.AddColToNoSelectList(2)
        tdbOrders.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbOrders.AllowColSelect = False
        tdbOrders.Splits(0).DisplayColumns("Order Type").Locked = True
        tdbOrders.SetDataBinding(mdvOrders, "", True)
    End Sub

    ''' <summary>
    ''' Adds a virtual row and its matching stop data; for a non-OmniScript name it also adds a row
    ''' per stop parameter and one options row.
    ''' </summary>
    Private Sub AddVirtualCondition(ByVal sName As String, ByVal oIni As OTUtility2008.CIni)
        Dim oVirtual As DataRow

        oVirtual = mdtVirtuals.NewRow
        oVirtual("Enabled") = False
        oVirtual("Condition") = sName
        ' The INI key uses the condition name, e.g. "VirtualShow_" followed by the name.
        oVirtual("Show") = oIni.LoadData(INI_SECTION_EDITOR, INI_ITEM_VIRTUAL_SHOW & CStr(oVirtual("Condition")), False)
        mdtVirtuals.Rows.Add(oVirtual)

        Dim oStop As CStopBase
        If StrComp(sName, VBA_CONDITION, CompareMethod.Text) <> 0 Then
            ' Relies on the OnCreateStop handler to set oStop; the stop is used only to copy
            ' values and is disposed straight afterwards.
            RaiseEvent OnCreateStop(oStop, sName)
            AddStopParams(oStop)
            AddStopOptions(oStop)
            oStop.Dispose()
        Else
            'add default to options table
            oVirtual = mdtStopOptionsBase.NewRow
            oVirtual("StopName") = VBA_CONDITION
            oVirtual("EntryCalcOption") = INSStops.enuEntryCalcOptions.DefinedByClient
            oVirtual("UseClose") = False
            oVirtual("UseInitialOrderLevel") = False
            oVirtual("UseThreshold") = False
            oVirtual("StopUnit") = enuPriceUnit.Points
            oVirtual("VBARule") = ""
            mdtStopOptionsBase.Rows.Add(oVirtual)

        End If
    End Sub

    ''' <summary>
    ''' Copies every parameter name and current value of the stop, numbered 0 to NumParameters - 1;
    ''' a stop with no parameters adds no rows.
    ''' </summary>
    Private Sub AddStopParams(ByVal oStop As CStopBase)
        Dim nX As Integer
        Dim oRow As DataRow

        For nX = 0 To oStop.NumParameters - 1
            oRow = mdtStopParamsBase.NewRow
            oRow("StopName") = oStop.Name
            oRow("Parameter Num") = nX
            oRow("Parameter Name") = oStop.ParameterName(nX)
            oRow("Value") = oStop.ParameterValue(nX)
            mdtStopParamsBase.Rows.Add(oRow)
        Next nX

    End Sub

    ''' <summary>
    ''' Unlike the OmniScript defaults, stop-based options start with UseThreshold True and take
    ''' their entry calculation, close-price use and unit from the stop.
    ''' </summary>
    Private Sub AddStopOptions(ByVal oStop As CStopBase)
        Dim oRow As DataRow

        oRow = mdtStopOptionsBase.NewRow
        oRow("StopName") = oStop.Name
        oRow("EntryCalcOption") = oStop.EntryCalcOption
        oRow("UseClose") = oStop.UseClosePrice
        oRow("UseInitialOrderLevel") = False
        oRow("UseThreshold") = True
        oRow("StopUnit") = oStop.Unit
        oRow("VBARule") = ""
        mdtStopOptionsBase.Rows.Add(oRow)

    End Sub

    ''' <summary>
    ''' The order type's display string is both the grid text and part of its INI key, so Show is
    ''' restored per order type.
    ''' </summary>
    Private Sub AddOrderType(ByVal nOrderType As IOrder.enuOrderType, ByVal oIni As OTUtility2008.CIni)
        Dim sOrder As String
        Dim oOrder As DataRow

        sOrder = COrderUtils.OrderTypeToString(nOrderType)

        oOrder = mdtOrders.NewRow
        oOrder("Enabled") = False
        oOrder("Order Type") = sOrder
        oOrder("Show") = oIni.LoadData(INI_SECTION_EDITOR, INI_ITEM_ORDER_SHOW & CStr(oOrder("Order Type")), False)
        oOrder("TypeValue") = nOrderType
        mdtOrders.Rows.Add(oOrder)

        AddOrderParams(nOrderType)

    End Sub

    ''' <summary>
    ''' Creates the default parameter row for one order type: zero quantities, Absolute units, Up
    ''' directions, library default ATR periods and route, and all flags off.
    ''' </summary>
    Private Sub AddOrderParams(ByVal nOrderType As IOrder.enuOrderType)
        Dim anActions() As IOrder.enuOrderAction
        Dim anGticOptions() As IOrder.enuTimeInForce
        Dim asRoutes() As String
        Dim bNeedsParams As Boolean

        ' Fills the actions, routes, time-in-force options and needs-params flag by reference;
        ' only the time-in-force options are read below.
        moOrderSupport.GetOrderTypeSupport(nOrderType, anActions, asRoutes, anGticOptions, bNeedsParams)

        Dim oRow As DataRow = mdtOrderParamsBase.NewRow

        oRow("OrderType") = nOrderType
        oRow("StopQuantity") = 0
        oRow("StopOffset") = IOrder.enuOffsetUnit.Absolute
        oRow("StopDirection") = IOrder.enuOffsetDirection.Up
        oRow("LimitQuantity") = 0
        oRow("LimitOffset") = IOrder.enuOffsetUnit.Absolute
        oRow("LimitDirection") = IOrder.enuOffsetDirection.Up
        oRow("TrailQuantity") = 0
        oRow("TrailOffset") = IOrder.enuOffsetUnit.Absolute
        oRow("TrailDirection") = IOrder.enuOffsetDirection.Up
        oRow("ATRPeriods") = OTBrokerageUtility2008.COrderUtils.DefaultATRPeriods
        ' Defaults to the first time-in-force option, so the order support is expected to return
        ' at least one for every type.
        oRow("TimeInForce") = anGticOptions(0)
        oRow("PeriodsInForce") = 0
        oRow("OrderRoute") = OTBrokerageUtility2008.COrderUtils.DefaultRoute
        oRow("UseOutOfSession") = False
        oRow("AllorNone") = False
        oRow("UseTimeTrigger") = False
        ' Uses the earliest date the time picker accepts, so the stored trigger time stays inside
        ' the picker's range.
        oRow("TriggerTime") = ctlTimePicker.MinDate

        mdtOrderParamsBase.Rows.Add(oRow)

    End Sub
End Class
