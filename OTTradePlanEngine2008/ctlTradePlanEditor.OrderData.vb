' Loads, edits and shows the order settings of one trade condition in the trade plan editor, and
' edits and compiles that condition's VBA rule. ShowOrderData marks the condition's order type in
' the orders table and grid and sets the action and locking state. It then calls
' SetOrderParameters to copy the condition into the per-order-type parameter row, and
' ShowOrderParameters to fill and enable the controls from that row. GetOrderParameters copies
' that row back into a condition. Every parameter method first resets the shared mdvOrderParams
' RowFilter to an order type and then works on row 0. The formula builder handlers copy dialog
' text into moTextEditorControl, and ApplyVBA compiles it onto the selected condition.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports C1.Win.C1TrueDBGrid
Imports System.Drawing
Imports AlbeTix
Imports OTBrokerageUtility2008
Imports Editor.Enums

Partial Public Class ctlTradePlanEditor
    Inherits ctlBase

#Region "Order Data"

    ''' <summary>
    ''' Order of steps matters: order-row flags are reset before one is enabled, and the condition
    ''' is written into the parameter row before it is displayed, because ShowOrderParameters reads
    ''' the row and not the condition. bLocked makes every control read-only regardless of the
    ''' condition.
    ''' </summary>
    Private Sub ShowOrderData(ByVal oCondition As ITradeCondition, ByVal bLocked As Boolean)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Load Order Data
        '------------------------------------------------------------------------------- 
        Dim oOrdDataView As DataView
        Dim i As Integer
        Dim sOrderType As String = Nothing

        '--- Set DataView
        oOrdDataView = New DataView(mdtOrders)

        '--- Reset all orders
        oOrdDataView.RowFilter = "[Enabled] = True"
        ' The loop ends because clearing Enabled drops the row out of the "[Enabled] = True" view,
        ' so Count shrinks and the next row is always at index 0; an assignment the filter ignored
        ' would make it loop forever.
        Do While oOrdDataView.Count > 0
            oOrdDataView.Item(0)("Enabled") = False
        Loop

        '--- Get the order string
        If oCondition.OrderType <> IOrder.enuOrderType.None Then
            ' With no order type, sOrderType stays Nothing and the no-order branch below runs.
            sOrderType = OTBrokerageUtility2008.COrderUtils.OrderTypeToString(oCondition.OrderType)
        End If

        '-- if orderstring is not nothing
        If Not sOrderType Is Nothing Then
            '--- Uncheck no order check box
            chkNoOrder.Checked = False

            '--- Grid Orders
            oOrdDataView.RowFilter = "[Order Type] = " & "'" & sOrderType & "'"

            '--- Set Enabled
            If oOrdDataView.Count > 0 Then
                ' Only the first row whose Order Type text matches is enabled; any further rows
                ' with the same text stay disabled.
                oOrdDataView.Item(0)("Enabled") = True

                '--- Show order if orders shows and current order isn't shown, this fixes problem where order is checked but
                '-- hidden from changing the order display options, then the order cannot be created. This takes care of if users
                '-- uncheck the order show condition after the order has been associated with the layer
                If chkOrdersShow.Checked And Not CBool(oOrdDataView.Item(0)("Show")) Then
                    oOrdDataView.Item(0)("Show") = True
                End If
            End If

            '--- Select Order
            For i = 0 To mdvOrders.Count - 1
                ' The index comes from mdvOrders, not oOrdDataView, so SelectRow gets a position
                ' in mdvOrders' own order; the first enabled row there is selected, and if none is
                ' visible in that view, no row is selected.
                If CBool(mdvOrders.Item(i)("Enabled")) Then
                    moGridOrders.SelectRow(i)
                    Exit For
                End If
            Next

        Else
            '--- Check no order checkbox
            chkNoOrder.Checked = True

            '--- Unselect all
            moGridOrders.ClearRowSelections()
            moGridOrders.UpdateRowSelections(True)
        End If

        '--- Order fields
        If oCondition.OrderType = IOrder.enuOrderType.None Then
            ' No order: both action buttons are cleared and stay editable unless locked. The
            ' action buttons and the no-order box also need mdelAddParam to be Nothing.
            chkNoOrder.Enabled = Not bLocked AndAlso mdelAddParam Is Nothing
            tdbOrders.Enabled = Not bLocked
            optOrderActionBuy.Checked = False
            optOrderActionSell.Checked = False
            optOrderActionBuy.Enabled = Not bLocked AndAlso mdelAddParam Is Nothing
            optOrderActionSell.Enabled = Not bLocked AndAlso mdelAddParam Is Nothing
        Else
            ' Once the order is submitted, the action, no-order box and order grid freeze, but the
            ' quantity percent stays editable unless locked; every operand in each line must be
            ' true for the control to be enabled.
            optOrderActionBuy.Enabled = Not bLocked And Not oCondition.OrderSubmitted AndAlso mdelAddParam Is Nothing
            optOrderActionSell.Enabled = Not bLocked And Not oCondition.OrderSubmitted AndAlso mdelAddParam Is Nothing
            chkNoOrder.Enabled = Not bLocked And Not oCondition.OrderSubmitted AndAlso mdelAddParam Is Nothing
            tdbOrders.Enabled = Not bLocked And Not oCondition.OrderSubmitted
            txtQuantityPercent.Enabled = Not bLocked AndAlso mdelAddParam Is Nothing
        End If
        ' The grid colour follows the Enabled value just computed, so it matches the editability
        ' in both branches.
        If tdbOrders.Enabled Then
            tdbOrders.Splits(0).Style.BackColor = Color.White
        Else
            tdbOrders.Splits(0).Style.BackColor = Me.LOCKED_COLOR
        End If

        '--- Set order action
        If oCondition.OrderType <> IOrder.enuOrderType.None Then
            ' Entry long and exit short are buys, entry short and exit long are sells; any other
            ' action leaves both buttons as they were.
            Select Case oCondition.OrderAction
                Case IOrder.enuOrderAction.enuEntryLongPosition
                    optOrderActionBuy.Checked = True
                Case IOrder.enuOrderAction.enuEntryShortPosition
                    optOrderActionSell.Checked = True
                Case IOrder.enuOrderAction.enuExitLongPosition
                    optOrderActionSell.Checked = True
                Case IOrder.enuOrderAction.enuExitShortPosition
                    optOrderActionBuy.Checked = True
            End Select
            ' Quantity percent is only written when there is an order; with no order the box keeps
            ' its previous text.
            txtQuantityPercent.Text = oCondition.QuantityPercent.ToString
        End If

        '--- Set Parameters
        SetOrderParameters(oCondition)

        '--- Show parameters
        ShowOrderParameters(oCondition.OrderType, oCondition.OrderSubmitted, bLocked)
    End Sub
    ''' <summary>
    ''' Reverse of SetOrderParameters: reads the parameter row for the condition's order type into
    ''' the condition. If no row matches, the condition is left unchanged. The "...Quantity" columns
    ''' hold the offset amounts and the "...Offset" columns hold the units.
    ''' </summary>
    Private Sub GetOrderParameters(ByVal oCondition As ITradeCondition)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Load Order Data
        '------------------------------------------------------------------------------- 
        mdvOrderParams.RowFilter = "[OrderType] = " & CStr(oCondition.OrderType)
        If mdvOrderParams.Count > 0 Then

            oCondition.StopOffset = CDbl(mdvOrderParams.Item(0)("StopQuantity"))
            ' Units, directions and time in force are stored as integers and cast back; an integer
            ' with no matching enum member still casts without error.
            oCondition.StopOffsetUnit = CType(CInt(mdvOrderParams.Item(0)("StopOffset")), IOrder.enuOffsetUnit)
            oCondition.StopOffsetDirection = CType(CInt(mdvOrderParams.Item(0)("StopDirection")), IOrder.enuOffsetDirection)

            oCondition.LimitOffset = CDbl(mdvOrderParams.Item(0)("LimitQuantity"))
            oCondition.LimitOffsetUnit = CType(CInt(mdvOrderParams.Item(0)("LimitOffset")), IOrder.enuOffsetUnit)
            oCondition.LimitOffsetDirection = CType(CInt(mdvOrderParams.Item(0)("LimitDirection")), IOrder.enuOffsetDirection)

            oCondition.TrailOffset = CDbl(mdvOrderParams.Item(0)("TrailQuantity"))
            oCondition.TrailOffsetUnit = CType(CInt(mdvOrderParams.Item(0)("TrailOffset")), IOrder.enuOffsetUnit)
            oCondition.TrailOffsetDirection = CType(CInt(mdvOrderParams.Item(0)("TrailDirection")), IOrder.enuOffsetDirection)

            oCondition.ATRPeriods = CInt(mdvOrderParams.Item(0)("ATRPeriods"))
            oCondition.OrderTIF = CType(CInt(mdvOrderParams.Item(0)("TimeInForce")), IOrder.enuTimeInForce)
            oCondition.TimeLimit = CInt(mdvOrderParams.Item(0)("PeriodsInForce"))
            oCondition.OrderRoute = CStr(mdvOrderParams.Item(0)("OrderRoute"))
            oCondition.UseOutOfSession = CBool(mdvOrderParams.Item(0)("UseOutOfSession"))
            oCondition.AllorNone = CBool(mdvOrderParams.Item(0)("AllorNone"))
            oCondition.TriggerAtTime = CBool(mdvOrderParams.Item(0)("UseTimeTrigger"))
            ' Every column read here must hold a non-null value of a convertible type; a DBNull
            ' makes the conversion throw.
            oCondition.TriggerTime = CDate(mdvOrderParams.Item(0)("TriggerTime"))
        End If

    End Sub
    ''' <summary>
    ''' Writes the condition's settings into the parameter row for its order type; if no row
    ''' matches, nothing is stored and ShowOrderParameters then finds no row to display.
    ''' </summary>
    Private Sub SetOrderParameters(ByVal oCondition As ITradeCondition)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Load Order Data
        '------------------------------------------------------------------------------- 
        mdvOrderParams.RowFilter = "[OrderType] = " & CStr(oCondition.OrderType)
        If mdvOrderParams.Count > 0 Then

            mdvOrderParams.Item(0)("StopQuantity") = oCondition.StopOffset
            mdvOrderParams.Item(0)("StopOffset") = oCondition.StopOffsetUnit
            mdvOrderParams.Item(0)("StopDirection") = oCondition.StopOffsetDirection

            mdvOrderParams.Item(0)("LimitQuantity") = oCondition.LimitOffset
            mdvOrderParams.Item(0)("LimitOffset") = oCondition.LimitOffsetUnit
            mdvOrderParams.Item(0)("LimitDirection") = oCondition.LimitOffsetDirection

            mdvOrderParams.Item(0)("TrailQuantity") = oCondition.TrailOffset
            mdvOrderParams.Item(0)("TrailOffset") = oCondition.TrailOffsetUnit
            mdvOrderParams.Item(0)("TrailDirection") = oCondition.TrailOffsetDirection

            mdvOrderParams.Item(0)("ATRPeriods") = oCondition.ATRPeriods
            mdvOrderParams.Item(0)("TimeInForce") = oCondition.OrderTIF
            mdvOrderParams.Item(0)("PeriodsInForce") = oCondition.TimeLimit
            mdvOrderParams.Item(0)("OrderRoute") = oCondition.OrderRoute
            mdvOrderParams.Item(0)("UseOutOfSession") = oCondition.UseOutOfSession
            mdvOrderParams.Item(0)("AllorNone") = oCondition.AllorNone
            mdvOrderParams.Item(0)("UseTimeTrigger") = oCondition.TriggerAtTime
            mdvOrderParams.Item(0)("TriggerTime") = oCondition.TriggerTime
        End If

    End Sub
    ''' <summary>
    ''' Two passes: controls are first enabled by the kind of order, then, if a parameter row
    ''' exists, filled from it and re-enabled by each offset unit. If no row matches, the value
    ''' controls keep whatever the previously shown order left in them.
    ''' </summary>
    Private Sub ShowOrderParameters(ByVal nOrderType As IOrder.enuOrderType, ByVal bSubmitted As Boolean, ByVal bLocked As Boolean)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Load Order Data
        '------------------------------------------------------------------------------- 
        Dim oActions() As IOrder.enuOrderAction
        Dim oTIFs() As IOrder.enuTimeInForce
        Dim oRoutes() As String
        Dim bOrderUsesTimeTrigger As Boolean
        Dim bOrderUsesOffset As Boolean
        Dim i As Integer
        Dim nOffsetDirection As IOrder.enuOffsetDirection
        Dim nOffsetUnit As IOrder.enuOffsetUnit

        ' The supported actions, routes, time-in-force values and the time-trigger flag used below
        ' all come from this call for the given order type.
        moOrderSupport.GetOrderTypeSupport(nOrderType, oActions, oRoutes, oTIFs, bOrderUsesTimeTrigger)

        '--- Enable Controls
        txtStopQuantity.Enabled = COrderUtils.IsStopOrder(nOrderType)
        ' The unit and direction combos also need mdelAddParam to be Nothing; the quantity boxes
        ' depend only on the order kind.
        cmbStopUnits.Enabled = txtStopQuantity.Enabled AndAlso mdelAddParam Is Nothing
        cmbStopOffset.Enabled = txtStopQuantity.Enabled AndAlso mdelAddParam Is Nothing
        txtLimitQuantity.Enabled = COrderUtils.IsLimitOrder(nOrderType)
        cmbLimitUnits.Enabled = txtLimitQuantity.Enabled AndAlso mdelAddParam Is Nothing
        cmbLimitOffset.Enabled = txtLimitQuantity.Enabled AndAlso mdelAddParam Is Nothing
        txtTrailQuantity.Enabled = COrderUtils.IsTrailingOrder(nOrderType)
        cmbTrailUnits.Enabled = txtTrailQuantity.Enabled AndAlso mdelAddParam Is Nothing
        cmbTrailOffset.Enabled = txtTrailQuantity.Enabled AndAlso mdelAddParam Is Nothing

        ' ATR periods and periods in force stay editable after submission; time in force and route
        ' freeze once submitted.
        txtOrderATRPeriods.Enabled = Not bLocked And Not nOrderType = IOrder.enuOrderType.None
        cmbOrderTIFs.Enabled = Not bLocked And Not bSubmitted And Not nOrderType = IOrder.enuOrderType.None AndAlso mdelAddParam Is Nothing
        txtPeriodsInForce.Enabled = Not bLocked And Not nOrderType = IOrder.enuOrderType.None
        cmbOrderRoutes.Enabled = Not bLocked And Not bSubmitted And Not nOrderType = IOrder.enuOrderType.None AndAlso mdelAddParam Is Nothing

        '--- Fill values
        mdvOrderParams.RowFilter = "[OrderType] = " & CStr(nOrderType)
        If mdvOrderParams.Count > 0 Then

            '--- ATR Periods
            txtOrderATRPeriods.Text = CStr(mdvOrderParams.Item(0)("ATRPeriods"))

            '--- Periods in Force
            txtPeriodsInForce.Text = CStr(mdvOrderParams.Item(0)("PeriodsInForce"))

            '--- Show TIFs
            cmbOrderTIFs.Items.Clear()
            For i = 0 To oTIFs.Length - 1
                cmbOrderTIFs.Items.Add(COrderUtils.OrderTIFToString(oTIFs(i)))
            Next i
            ' Array.IndexOf returns -1 when the stored time in force is not in the supported list,
            ' which leaves the combo with no selection.
            cmbOrderTIFs.SelectedIndex = Array.IndexOf(oTIFs, CType(CInt(mdvOrderParams.Item(0)("TimeInForce")), IOrder.enuTimeInForce))

            '--- Show routes
            cmbOrderRoutes.Items.Clear()
            For i = 0 To oRoutes.Length - 1
                cmbOrderRoutes.Items.Add(oRoutes(i))
            Next i
            ' Route matching is exact and case-sensitive; an unsupported route leaves the combo
            ' with no selection (-1).
            cmbOrderRoutes.SelectedIndex = Array.IndexOf(oRoutes, CStr(mdvOrderParams.Item(0)("OrderRoute")))

            nOffsetUnit = CType(CInt(mdvOrderParams.Item(0)("StopOffset")), IOrder.enuOffsetUnit)
            nOffsetDirection = CType(CInt(mdvOrderParams.Item(0)("StopDirection")), IOrder.enuOffsetDirection)
            ' bOrderUsesOffset is true if any of the stop, limit or trail units is trend, even for
            ' a leg this order type does not use; it gates fraVirtualTiedOptions.
            bOrderUsesOffset = nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend
            '--- Stop Settings
            txtStopQuantity.Text = CStr(mdvOrderParams.Item(0)("StopQuantity"))
            ' The enum's integer is used as the item index, so the unit and direction combos must
            ' list their items in enum value order.
            cmbStopUnits.SelectedIndex = CInt(nOffsetUnit)
            cmbStopOffset.SelectedIndex = CInt(nOffsetDirection)
            If COrderUtils.IsStopOrder(nOrderType) Then
                ' These lines replace the earlier enabling for stop orders: quantity is disabled
                ' for a trend unit, and direction for a price or trend unit. For example, a price
                ' unit leaves quantity editable but direction fixed.
                txtStopQuantity.Enabled = Not bLocked And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend
                cmbStopUnits.Enabled = Not bLocked AndAlso mdelAddParam Is Nothing
                cmbStopOffset.Enabled = Not bLocked And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetPrice And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend AndAlso mdelAddParam Is Nothing
            End If

            nOffsetUnit = CType(CInt(mdvOrderParams.Item(0)("LimitOffset")), IOrder.enuOffsetUnit)
            nOffsetDirection = CType(CInt(mdvOrderParams.Item(0)("LimitDirection")), IOrder.enuOffsetDirection)
            bOrderUsesOffset = bOrderUsesOffset Or (nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend)
            '--- Limit Settings
            txtLimitQuantity.Text = CStr(mdvOrderParams.Item(0)("LimitQuantity"))
            cmbLimitUnits.SelectedIndex = CInt(nOffsetUnit)
            cmbLimitOffset.SelectedIndex = CInt(nOffsetDirection)
            If COrderUtils.IsLimitOrder(nOrderType) Then
                ' Same rule as for stops: trend disables the quantity, and price or trend disables
                ' the direction.
                txtLimitQuantity.Enabled = Not bLocked And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend
                cmbLimitUnits.Enabled = Not bLocked AndAlso mdelAddParam Is Nothing
                cmbLimitOffset.Enabled = Not bLocked And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetPrice And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend AndAlso mdelAddParam Is Nothing
            End If

            nOffsetUnit = CType(CInt(mdvOrderParams.Item(0)("TrailOffset")), IOrder.enuOffsetUnit)
            nOffsetDirection = CType(CInt(mdvOrderParams.Item(0)("TrailDirection")), IOrder.enuOffsetDirection)
            bOrderUsesOffset = bOrderUsesOffset Or (nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend)
            '--- Trail Settings 
            txtTrailQuantity.Text = CStr(mdvOrderParams.Item(0)("TrailQuantity"))
            cmbTrailUnits.SelectedIndex = CInt(nOffsetUnit)
            cmbTrailOffset.SelectedIndex = CInt(nOffsetDirection)
            If COrderUtils.IsTrailingOrder(nOrderType) Then
                ' Same rule for the trailing leg; for non-trailing orders the disabled state set
                ' earlier stands.
                txtTrailQuantity.Enabled = Not bLocked And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend
                cmbTrailUnits.Enabled = Not bLocked AndAlso mdelAddParam Is Nothing
                cmbTrailOffset.Enabled = Not bLocked And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetPrice And Not nOffsetUnit = IOrder.enuOffsetUnit.enuOffsetTrend AndAlso mdelAddParam Is Nothing
            End If

            chkUseOutOfSession.Checked = CBool(mdvOrderParams.Item(0)("UseOutOfSession"))
            chkAllorNone.Checked = CBool(mdvOrderParams.Item(0)("AllorNone"))
            chkTimeTrigger.Checked = CBool(mdvOrderParams.Item(0)("UseTimeTrigger"))
            ' A condition added in the editor has no trigger time yet (before the picker's MinDate): the picker keeps its own.
            If CDate(mdvOrderParams.Item(0)("TriggerTime")) >= ctlTimePicker.MinDate Then ctlTimePicker.Value = CDate(mdvOrderParams.Item(0)("TriggerTime"))

            '--- Enable open parameters
            chkUseOutOfSession.Enabled = Not bLocked AndAlso mdelAddParam Is Nothing
            ' All-or-none is enabled by the order support's AllorNone value rather than by
            ' mdelAddParam.
            chkAllorNone.Enabled = Not bLocked AndAlso moOrderSupport.AllorNone
            chkTimeTrigger.Enabled = Not bLocked And bOrderUsesTimeTrigger AndAlso mdelAddParam Is Nothing
            ctlTimePicker.Enabled = Not bLocked And bOrderUsesTimeTrigger AndAlso mdelAddParam Is Nothing
            ' The time trigger controls need the order type to support a time trigger, as reported
            ' by GetOrderTypeSupport.
            lblUSEastern.Enabled = Not bLocked And bOrderUsesTimeTrigger

            '--- Show Virtual Conditions Orders
            fraVirtualTiedOptions.Enabled = bOrderUsesOffset And Not bLocked And Not bSubmitted And Not nOrderType = IOrder.enuOrderType.None

        End If

    End Sub
    ''' <summary>
    ''' A condition is virtual when VirtualType is Standard, or when it is None with a Stop
    ''' assigned. Virtual with no order gives Warning, virtual with an order gives VirtualOrder, an
    ''' order alone gives Order, and anything else gives None. For example, VirtualType None with a
    ''' Stop set and OrderType None gives Warning.
    ''' </summary>
    Private Sub EnsureConditionType(ByVal oCondition As ITradeCondition)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Sets all the proper values on the condition
        '------------------------------------------------------------------------------- 
        Dim bIsVirtual As Boolean
        bIsVirtual = ((oCondition.VirtualType = ITradeCondition.enuVirtualType.None And Not oCondition.Stop Is Nothing) Or oCondition.VirtualType = ITradeCondition.enuVirtualType.Standard)

        If bIsVirtual And oCondition.OrderType = IOrder.enuOrderType.None Then
            oCondition.ConditionType = ITradeCondition.enuConditionType.Warning
        ElseIf bIsVirtual And Not oCondition.OrderType = IOrder.enuOrderType.None Then
            oCondition.ConditionType = ITradeCondition.enuConditionType.VirtualOrder
        ElseIf Not bIsVirtual And Not oCondition.OrderType = IOrder.enuOrderType.None Then
            oCondition.ConditionType = ITradeCondition.enuConditionType.Order
        Else
            oCondition.ConditionType = ITradeCondition.enuConditionType.None
        End If
    End Sub

#End Region

#Region "Formula Builder"

    ''' <summary>
    ''' Opens the builder modally with the editor's current text. The handlers wired in
    ''' InitializeFormulaBuilder do the work while the dialog is open. The Catch runs only when
    ''' FilterNativeException returns True; otherwise the exception propagates.
    ''' </summary>
    Private Sub cmdFormulaBuilder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFormulaBuilder.Click
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Open the formula builder
        '------------------------------------------------------------------------------- 
        Dim sNativeException As String = String.Empty

        Try
            Dim oBuilder As New OTVBA2008.frmFormulaBuilder()

            '--- Add event handlers
            InitializeFormulaBuilder(oBuilder)

            oBuilder.ShowSymbolButton = False

            '--- Show dialog
            oBuilder.ShowDialog()
            ' ShowDialog returns once OK or Cancel closes the form through
            ' TerminateFormulaBuilder, or once the user closes it; the form is disposed either
            ' way.
            oBuilder.Dispose()
            oBuilder = Nothing

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeException, True)
        End Try

    End Sub

    ''' <summary>
    ''' Apply copies the text and compiles it through ApplyVBA, but leaves the dialog open with its
    ''' handlers attached, so it can run many times.
    ''' </summary>
    Public Sub frmFormulaBuilder_ApplyButtonClicked(ByVal sender As Object, ByVal e As OTVBA2008.FormulaBuilderEventArgs)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Apply Formula to layer
        '------------------------------------------------------------------------------- 
        Dim sNativeException As String = String.Empty

        Try
            '--- Copy Values
            moTextEditorControl.Text = e.FormulaText

            ApplyVBA()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeException, True)
        End Try

    End Sub

    Public Sub frmFormulaBuilder_CancelButtonClicked(ByVal sender As Object, ByVal e As OTVBA2008.FormulaBuilderEventArgs)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Cancil Formula
        '------------------------------------------------------------------------------- 
        Dim sNativeException As String = String.Empty

        Try
            ' The sender is cast to the builder form, so the event must be raised with the form as
            ' sender; any other sender makes the cast throw.
            TerminateFormulaBuilder(CType(sender, OTVBA2008.frmFormulaBuilder))

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeException, True)
        End Try

    End Sub

    ''' <summary>
    ''' OK copies the text and closes the dialog but, unlike Apply, does not call ApplyVBA, so the
    ''' text reaches the editor only.
    ''' </summary>
    Public Sub frmFormulaBuilder_OKButtonClicked(ByVal sender As Object, ByVal e As OTVBA2008.FormulaBuilderEventArgs)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Copy formula into vba and OK
        '------------------------------------------------------------------------------- 
        Dim sNativeException As String = String.Empty

        Try
            '--- Copy Values
            moTextEditorControl.Text = e.FormulaText

            TerminateFormulaBuilder(CType(sender, OTVBA2008.frmFormulaBuilder))

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeException, True)
        End Try

    End Sub

    Private Sub InitializeFormulaBuilder(ByVal oFrm As OTVBA2008.frmFormulaBuilder)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Initilizes the formula builder to edit a layer
        '------------------------------------------------------------------------------- 
        oFrm.Initialize(TL("Edit"), UserType.enuAdmin Or UserType.enuUser)
        oFrm.ShowSaveToLibraryButton = False
        oFrm.FormulaText = moTextEditorControl.Text

        ' Each new form gets these three handlers; TerminateFormulaBuilder removes the same three,
        ' so a form closed any other way keeps them until it is disposed.
        AddHandler oFrm.ApplyButtonClick, AddressOf frmFormulaBuilder_ApplyButtonClicked
        AddHandler oFrm.CancelButtonClick, AddressOf frmFormulaBuilder_CancelButtonClicked
        AddHandler oFrm.OKButtonClick, AddressOf frmFormulaBuilder_OKButtonClicked

    End Sub

    Private Sub TerminateFormulaBuilder(ByVal oFrm As OTVBA2008.frmFormulaBuilder)
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Terminates the formula builder
        '------------------------------------------------------------------------------- 

        '--- remove event handlers
        RemoveHandler oFrm.ApplyButtonClick, AddressOf frmFormulaBuilder_ApplyButtonClicked
        ' The handlers are removed before Close, so events raised while the form closes no longer
        ' reach this control.
        RemoveHandler oFrm.CancelButtonClick, AddressOf frmFormulaBuilder_CancelButtonClicked
        RemoveHandler oFrm.OKButtonClick, AddressOf frmFormulaBuilder_OKButtonClicked

        oFrm.Close()

        ' Redraws the editor so text copied in by OK shows at once.
        moTextEditorControl.Refresh()

    End Sub

#End Region

#Region "Apply VBA"

    ''' <summary>
    ''' Uses the currently selected step and condition indices to compile the editor text. On
    ''' failure it shows the compiler error and stores nothing. On success it stores the script on
    ''' the condition and mirrors it into the stop options row.
    ''' </summary>
    Private Sub ApplyVBA()
        '------------------------------------------------------------------------------- 
        ' PURPOSE: Corrects the VBA layer and compiles script 
        '------------------------------------------------------------------------------- 
        Dim bCheckCircularReference As Boolean
        Dim sError As String
        Dim oCondition As ITradeCondition
        Dim nConditionIndex As Integer
        Dim nStepIndex As Integer
        Dim sScript As String

        '--- Compile script and show error if any
        GetCurrentSelections(nStepIndex, nConditionIndex, bCheckCircularReference)

        ' The trimmed text is both compiled and stored, so the saved rule is exactly what passed
        ' compilation.
        sScript = moTextEditorControl.Text.Trim

        If Not CVBAUtils.CompileScript(nStepIndex, nConditionIndex, sScript, sError) Then
            MsgBox(TL("A compiler error was encountered with your VBA Script: '%1'", sError), MsgBoxStyle.Information, TL("VBA Compiler Error"))
        Else
            '--- Set script
            oCondition = moTradePlan.Steps(nStepIndex).Conditions(nConditionIndex)
            oCondition.VBARule = sScript

            ' Row 0 of mdvStopOptions gets the same rule, so that view must hold at least one row
            ' when a compile succeeds.
            mdvStopOptions.Item(0)("VBARule") = oCondition.VBARule

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Exposes the same order-support object that supplies the choices in ShowOrderParameters.
    ''' </summary>
    Friend ReadOnly Property OrderSupport() As IOrderSupport
        Get
            Return moOrderSupport
        End Get
    End Property

    ''' <summary>
    ''' oStop is ByRef, so a handler can replace the stop object and the caller sees the new
    ''' reference.
    ''' </summary>
    Friend Delegate Sub OnCreateStopEventHandler(ByRef oStop As CStopBase, ByVal sName As String)
    Friend Delegate Sub OnRefreshChartEventHandler()

    ''' <summary>
    ''' The explicit values 0 to 2 tell whether nothing, a step or a condition is selected.
    ''' </summary>
    Friend Enum enuTradePlanSelection As Integer
        enuNone = 0
        enuTradeStep = 1
        enuTradeCondition = 2
    End Enum

End Class
