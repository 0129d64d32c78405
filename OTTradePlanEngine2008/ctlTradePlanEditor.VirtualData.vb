' Stop ("virtual") and order settings move here between the editor's controls, the backing
' DataViews and the trade condition selected in the plan. UpdateStopData and UpdateOrderData copy
' control values into the first row of the option views and then onto the condition chosen by
' GetCurrentSelections, finishing with ConditionDataChanged. ShowVirtualData goes the other way:
' it marks the condition's stop row as enabled in the virtuals grid, loads the condition's values
' into the views through SetVirtualParameters, and then fills the controls through
' ShowVirtualParameters. The mbInit flag is held True while controls are filled from code, so
' their change handlers don't write half-loaded values back. The RowFilter of mdvStopParams and
' mdvStopOptions is shared state keyed by stop name, and each method resets it before it reads row
' 0.
#Region "Imports"

Imports AlbeTix
Imports INSStops = AlbeTix.INSStops
Imports System.ComponentModel
Imports C1.Win.C1TrueDBGrid
Imports OTUtility2008
Imports OTUtility2008.modDBUtils
Imports OTUtility2008.modCommonFunctions
Imports OTUtility2008.modUtility
Imports OTBrokerageUtility2008

#End Region

Partial Public Class ctlTradePlanEditor
    Inherits ctlBase
#Region " Private Constants "

    ''' <summary>
    ''' Back color for the virtuals grid split when the grid is disabled; white is used when it is
    ''' enabled.
    ''' </summary>
    Private ReadOnly LOCKED_COLOR As Color
    ''' <summary>
    ''' Stop-name key used to filter the parameter and option views when a condition has no stop,
    ''' and the name shown when no virtual is selected.
    ''' </summary>
    Friend Const NO_CONDITION As String = "No Condition"
#End Region

#Region " Form Data "

    ''' <summary>
    ''' Plan being edited; both update methods exit while it is Nothing, and its steps and
    ''' conditions are indexed by the values from GetCurrentSelections.
    ''' </summary>
    Private moTradePlan As ITradePlan

    ''' <summary>
    ''' Shows and edits the VBA rule text when the selected virtual is VBA_CONDITION.
    ''' </summary>
    Private WithEvents moTextEditorControl As Editor.TextEditorControl

    ''' <summary>
    ''' Table on which AcceptChanges is called after each stop parameter value is copied into
    ''' mdvStopParams.
    ''' </summary>
    Private mdtStopParams As DataTable

#End Region

#Region " SetVirtual "

    ''' <summary>
    ''' Saves the stop option controls into the filtered options row, then writes parameters and
    ''' options onto the selected condition's stop if the selected virtual row is enabled; for a
    ''' disabled row it only redisplays that virtual's stored values.
    ''' </summary>
    Private Sub UpdateStopData()

        If moTradePlan Is Nothing Then Exit Sub
        ' mbInit is True while controls are filled from code, so this change handler must not push
        ' those values back.
        If mbInit Then Exit Sub
        If tdbVirtuals.SelectedRows.Count = 0 Then Exit Sub

        Const bCheckData As Boolean = True

        Dim idx As Integer
        Dim iOrderIdx As Integer
        Dim iCondIdx As Integer

        Dim bEnabled As Boolean
        Dim bShow As Boolean

        Dim oCondition As ITradeCondition

        Dim oStop As CStopBase

        Dim sCondition As String

        ' Uses the first selected grid row; an index past the view's end makes the method stop
        ' here.
        idx = tdbVirtuals.SelectedRows(0)

        If idx >= mdvVirtuals.Count Then Exit Sub
        bEnabled = CBool(mdvVirtuals(idx)("Enabled"))

        sCondition = CStr(mdvVirtuals(idx)("Condition"))

        ' mdvStopOptions is filtered to the current stop name, so row 0 holds that stop's options;
        ' with no matching row the controls are not saved. Select Case True takes the first
        ' checked option button, and if none is checked EntryCalcOption is left as it was.
        If mdvStopOptions.Count > 0 Then
            Select Case True
                Case optEntryHighLow.Checked = True
                    mdvStopOptions(0)("EntryCalcOption") = enuEntryCalcOptions.TP_ENTRYCALC_HIGHLOW
                Case optEntryClose.Checked = True
                    mdvStopOptions(0)("EntryCalcOption") = enuEntryCalcOptions.TP_ENTRYCALC_CLOSE
                Case optEntryEntry.Checked = True
                    mdvStopOptions(0)("EntryCalcOption") = enuEntryCalcOptions.TP_ENTRYCALC_ENTRY
                Case optEntryOpen.Checked = True
                    mdvStopOptions(0)("EntryCalcOption") = enuEntryCalcOptions.TP_ENTRYCALC_NEXTOPEN
            End Select

            mdvStopOptions(0)("UseClose") = optClosePrice.Checked
            mdvStopOptions(0)("UseInitialOrderLevel") = optInitialOrderLevel.Checked
            mdvStopOptions(0)("UseThreshold") = optUseThreshold.Checked
            ' StopUnit is stored one-based while the combo index is zero-based: index 0 stores 1,
            ' and ShowVirtualParameters subtracts 1 again.
            mdvStopOptions(0)("StopUnit") = Me.cmbVirtualUnits.SelectedIndex + 1
        End If

        ' Outputs the step index and the condition index; a negative value means no step or order
        ' is selected.
        GetCurrentSelections(iCondIdx, iOrderIdx, bShow)
        If iCondIdx < 0 Or iOrderIdx < 0 Then Exit Sub

        oCondition = moTradePlan.Steps(iCondIdx).Conditions(iOrderIdx)

        ' Ticking No Condition clears the stop before the enabled check, so the stop-writing block
        ' below is skipped.
        If chkNoCondition.Checked Then
            oCondition.Stop = Nothing
        End If

        If bEnabled Then
            If Not (oCondition.Stop Is Nothing) Then
                If oCondition.Stop.Compiled Then
                    oStop = oCondition.Stop
                    ' Parameter i is taken from row i of the filtered parameter view, so the row
                    ' order must match the stop's parameter order.
                    For i As Integer = 0 To mdvStopParams.Count - 1
                        oStop.ParameterValue(i) = CSng(mdvStopParams(i)("Value"))
                    Next i
                    oStop.EntryCalcOption = CType(mdvStopOptions(0)("EntryCalcOption"), enuEntryCalcOptions)
                    oStop.UseClosePrice = optClosePrice.Checked
                    oStop.Unit = CType(cmbVirtualUnits.SelectedIndex + 1, enuPriceUnit)
                    oCondition.UseInitialOrderLevel = optInitialOrderLevel.Checked
                    ' Using a threshold means the stop is not always active, so the flag is the
                    ' inverse of the threshold option.
                    oCondition.StopAlwaysActive = Not optUseThreshold.Checked
                    oCondition.Stop = oStop
                End If
            End If
            ' Rule conditions take their text from the VBARule column of the current options row.
            If oCondition.VirtualType = ITradeCondition.enuVirtualType.VIRTUALTYPE_RULE Then
                oCondition.VBARule = CStr(mdvStopOptions(0)("VBARule"))
            End If
           
            ' Passing True as bCheckData, as every successful update in this file does.
            ConditionDataChanged(bCheckData)
         
        Else
            ' Nothing is written to the condition; the controls are reloaded from the stored rows
            ' under mbInit so their events don't call back in.
            mbInit = True
            Try
                ShowVirtualParameters(sCondition)
            Finally
                mbInit = False
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Works in two phases: it copies the order controls into row 0 of mdvOrderParams, then applies
    ''' quantity, ATR default, order action, order type and, for an enabled row, offsets, TIF, route
    ''' and trigger settings to the selected condition. Each path that changes the condition ends in
    ''' ConditionDataChanged.
    ''' </summary>
    Private Sub UpdateOrderData()

        If moTradePlan Is Nothing Then Exit Sub
        If mbInit Then Exit Sub

        Const bCheckData As Boolean = True

        Dim aActions() As IOrder.enuOrderAction
        Dim aTIFs() As IOrder.enuTimeInForce
        Dim aRoutes() As String
        Dim bAllorNone As Boolean

        Dim bEnabled As Boolean
        Dim bShow As Boolean

        Dim iOrderIdx As Integer
        Dim iCondStepIdx As Integer
        Dim eOrderType As IOrder.enuOrderType
        Dim iRowIdx As Integer

        ' With no selected order row, bEnabled stays False and eOrderType keeps its default, so
        ' the method ends in the redisplay branch.
        If tdbOrders.SelectedRows.Count > 0 Then
            iRowIdx = tdbOrders.SelectedRows(0)
            If iRowIdx >= mdvOrders.Count Then Exit Sub
            bEnabled = CBool(mdvOrders(iRowIdx)("Enabled"))
            eOrderType = CType(mdvOrders(iRowIdx)("TypeValue"), IOrder.enuOrderType)

            ' Fills the allowed actions, routes and TIFs for this order type. The TIF and route
            ' combo indexes are used as indexes into these arrays, so the combos must list items
            ' in the same order.
            moOrderSupport.GetOrderTypeSupport(eOrderType, aActions, aRoutes, aTIFs, bAllorNone)

            ' CDbl and CInt raise an exception on non-numeric text, so these text boxes must hold
            ' numbers by this point.
            Me.mdvOrderParams(0)("StopQuantity") = CDbl(Me.txtStopQuantity.Text)
            ' Each Offset column takes the units combo index and each Direction column the offset
            ' combo index; the condition fields further down use the same pairing.
            Me.mdvOrderParams(0)("StopOffset") = Me.cmbStopUnits.SelectedIndex
            Me.mdvOrderParams(0)("StopDirection") = Me.cmbStopOffset.SelectedIndex
            Me.mdvOrderParams(0)("LimitQuantity") = CDbl(Me.txtLimitQuantity.Text)
            Me.mdvOrderParams(0)("LimitOffset") = Me.cmbLimitUnits.SelectedIndex
            Me.mdvOrderParams(0)("LimitDirection") = Me.cmbLimitOffset.SelectedIndex
            Me.mdvOrderParams(0)("TrailQuantity") = CDbl(Me.txtTrailQuantity.Text)
            Me.mdvOrderParams(0)("TrailOffset") = Me.cmbTrailUnits.SelectedIndex
            Me.mdvOrderParams(0)("TrailDirection") = Me.cmbTrailOffset.SelectedIndex
            Me.mdvOrderParams(0)("ATRPeriods") = CInt(Me.txtOrderATRPeriods.Text)
            Me.mdvOrderParams(0)("TimeInForce") = aTIFs(cmbOrderTIFs.SelectedIndex)
            Me.mdvOrderParams(0)("PeriodsInForce") = CInt(Me.txtPeriodsInForce.Text)
            Me.mdvOrderParams(0)("OrderRoute") = aRoutes(cmbOrderRoutes.SelectedIndex)
            Me.mdvOrderParams(0)("UseOutOfSession") = chkUseOutOfSession.Checked
            Me.mdvOrderParams(0)("AllorNone") = chkAllorNone.Checked
            Me.mdvOrderParams(0)("UseTimeTrigger") = chkTimeTrigger.Checked
            Me.mdvOrderParams(0)("TriggerTime") = Me.ctlTimePicker.Value

        End If

        GetCurrentSelections(iCondStepIdx, iOrderIdx, bShow)
        If iCondStepIdx < 0 Or iOrderIdx < 0 Then Exit Sub
        Dim oCondition As ITradeCondition

        Dim oStep As ITradeStep = moTradePlan.Steps(iCondStepIdx)
        oCondition = oStep.Conditions(iOrderIdx)
        ' Set before the action checks, so the percentage is kept even when the order is switched
        ' to none.
        oCondition.QuantityPercent = CSng(Me.txtQuantityPercent.Text)

        ' A zero or negative ATR period count falls back to COrderUtils.DefaultATRPeriods; for
        ' example, 0 becomes that default.
        If oCondition.ATRPeriods <= 0 Then
            oCondition.ATRPeriods = COrderUtils.DefaultATRPeriods
        End If

        ' The first true case wins, so a ticked No Order box takes priority over the buy and sell
        ' options.
        Select Case True
            ' Applies only while the condition still has an order type; a condition that is
            ' already NONE goes on to the buy and sell cases.
            Case Not (oCondition.OrderType = IOrder.enuOrderType.ORDERTYPE_NONE) And chkNoOrder.Checked
                ' Change to no order and blank out any order info except the %
                oCondition.OrderType = IOrder.enuOrderType.ORDERTYPE_NONE
                ConditionDataChanged(bCheckData)
                Exit Sub
            Case optOrderActionBuy.Checked = True
                ' In the first step a buy opens a position; in later steps a buy on a long step is
                ' BUY and on a short step is BUYTOCOVER.
                If iCondStepIdx = 0 Then
                    oCondition.OrderAction = IOrder.enuOrderAction.ORDERACTION_BUY
                ElseIf oStep.IsLong = True Then
                    oCondition.OrderAction = IOrder.enuOrderAction.ORDERACTION_BUY
                Else
                    oCondition.OrderAction = IOrder.enuOrderAction.ORDERACTION_BUYTOCOVER
                End If
                ' A condition without an order becomes a market order with the first supported
                ' TIF, the default route and default parameters, and the method returns before
                ' reading the order controls.
                If oCondition.OrderType = IOrder.enuOrderType.ORDERTYPE_NONE Then
                    oCondition.OrderType = IOrder.enuOrderType.ORDERTYPE_MARKET
                    Me.moOrderSupport.GetOrderTypeSupport(oCondition.OrderType, aActions, aRoutes, aTIFs, bAllorNone)
                    oCondition.OrderTIF = aTIFs(0)
                    oCondition.OrderRoute = COrderUtils.DefaultRoute
                    SetOrderParameters(oCondition)
                    ConditionDataChanged(bCheckData)
                    Exit Sub
                End If
            Case optOrderActionSell.Checked = True
                ' In the first step a sell opens a short position; later long steps use SELL and
                ' short steps use SELLSHORT.
                If iCondStepIdx = 0 Then
                    oCondition.OrderAction = IOrder.enuOrderAction.ORDERACTION_SELLSHORT
                ElseIf oStep.IsLong = True Then
                    oCondition.OrderAction = IOrder.enuOrderAction.ORDERACTION_SELL
                Else
                    oCondition.OrderAction = IOrder.enuOrderAction.ORDERACTION_SELLSHORT
                End If
                If oCondition.OrderType = IOrder.enuOrderType.ORDERTYPE_NONE Then
                    oCondition.OrderType = IOrder.enuOrderType.ORDERTYPE_MARKET
                    Me.moOrderSupport.GetOrderTypeSupport(oCondition.OrderType, aActions, aRoutes, aTIFs, bAllorNone)
                    oCondition.OrderTIF = aTIFs(0)
                    oCondition.OrderRoute = COrderUtils.DefaultRoute
                    SetOrderParameters(oCondition)
                    ConditionDataChanged(bCheckData)
                    Exit Sub
                End If
        End Select

        ' bEnabled comes from the selected order row; a disabled row only refreshes the order
        ' controls.
        If bEnabled Then


            If Not (oCondition.OrderType = IOrder.enuOrderType.ORDERTYPE_NONE) Then
                ' Market orders carry no stop or limit offset, so both are zeroed.
                If COrderUtils.IsMarketOrder(oCondition.OrderType) Then
                    oCondition.StopOffset = 0
                    oCondition.LimitOffset = 0
                    oCondition.StopOffset = 0
                    oCondition.LimitOffset = 0
                End If

                If COrderUtils.IsStopOrder(oCondition.OrderType) Then
                    If oCondition.StopOffsetUnit = IOrder.enuOffsetUnit.ORDEROFFSETUNIT_NONE Then
                        oCondition.StopOffset = 0
                    End If
                    ' The combo index is cast straight to the enum, so the combo items must follow
                    ' the enum's value order.
                    oCondition.StopOffsetUnit = CType(cmbStopUnits.SelectedIndex, IOrder.enuOffsetUnit)
                    oCondition.StopOffset = CDbl(txtStopQuantity.Text)
                    oCondition.StopOffsetDirection = CType(cmbStopOffset.SelectedIndex, IOrder.enuOffsetDirection)
                    ' A dollar offset of zero or less falls back to the current close; for
                    ' example, 0 entered with dollar units stores mdCurrentClose.
                    If oCondition.StopOffsetUnit = IOrder.enuOffsetUnit.ORDEROFFSETUNIT_DOLLARS And oCondition.StopOffset <= 0 Then
                        oCondition.StopOffset = Me.mdCurrentClose
                    End If
                End If

                If COrderUtils.IsLimitOrder(oCondition.OrderType) Then
                    If oCondition.LimitOffsetUnit = IOrder.enuOffsetUnit.ORDEROFFSETUNIT_NONE Then
                        oCondition.LimitOffset = 0
                    End If
                    oCondition.LimitOffsetUnit = CType(cmbLimitUnits.SelectedIndex, IOrder.enuOffsetUnit)
                    oCondition.LimitOffset = CDbl(txtLimitQuantity.Text)
                    oCondition.LimitOffsetDirection = CType(cmbLimitOffset.SelectedIndex, IOrder.enuOffsetDirection)
                    ' Same dollar fallback as the stop offset: a zero or negative limit offset
                    ' becomes mdCurrentClose.
                    If oCondition.LimitOffsetUnit = IOrder.enuOffsetUnit.ORDEROFFSETUNIT_DOLLARS And oCondition.LimitOffset <= 0 Then
                        oCondition.LimitOffset = Me.mdCurrentClose
                    End If
                End If

                If COrderUtils.IsTrailingOrder(oCondition.OrderType) Then
                    If oCondition.TrailOffsetUnit = IOrder.enuOffsetUnit.ORDEROFFSETUNIT_NONE Then
                        oCondition.TrailOffset = 0
                    End If
                    oCondition.TrailOffsetUnit = CType(cmbTrailUnits.SelectedIndex, IOrder.enuOffsetUnit)
                    oCondition.TrailOffset = CDbl(txtTrailQuantity.Text)
                    oCondition.TrailOffsetDirection = CType(cmbTrailOffset.SelectedIndex, IOrder.enuOffsetDirection)
                    ' Same dollar fallback for trailing offsets.
                    If oCondition.TrailOffsetUnit = IOrder.enuOffsetUnit.ORDEROFFSETUNIT_DOLLARS And oCondition.TrailOffset <= 0 Then
                        oCondition.TrailOffset = Me.mdCurrentClose
                    End If
                End If

                oCondition.ATRPeriods = CInt(txtOrderATRPeriods.Text)
                ' TIF and route are looked up in the arrays for the selected row's order type,
                ' matching the indexes stored in mdvOrderParams above.
                oCondition.OrderTIF = aTIFs(cmbOrderTIFs.SelectedIndex)
                oCondition.TimeLimit = CInt(txtPeriodsInForce.Text)
                oCondition.OrderRoute = aRoutes(cmbOrderRoutes.SelectedIndex)
                oCondition.UseOutOfSession = chkUseOutOfSession.Checked
                oCondition.AllorNone = chkAllorNone.Checked
                oCondition.TriggerAtTime = chkTimeTrigger.Checked
                oCondition.TriggerTime = Me.ctlTimePicker.Value
            End If

            ConditionDataChanged(bCheckData)

        Else
            mbInit = True
            Try
                ' Redisplays the order parameters for the row's order type under mbInit, so
                ' control events don't re-enter this method.
                ShowOrderParameters(eOrderType, False, False)
            Finally
                mbInit = False
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Clears every Enabled flag in the virtuals table, then enables and selects the row named by
    ''' the condition's stop or VBA rule. It loads the condition's values into the views and
    ''' controls and sets which stop frames are editable from the lock state, the stop's compile
    ''' state and whether mdelAddParam is set.
    ''' </summary>
    Private Sub ShowVirtualData(ByVal oCondition As AlbeTix.ITradeCondition, _
                                ByVal bLocked As Boolean)

        Dim i As Integer
        Dim sCondition As String = Nothing
        ' A separate view over mdtVirtuals, so filtering here doesn't change the rows or indexes
        ' of mdvVirtuals that the grid uses.
        Dim dv As New DataView(mdtVirtuals)

        If oCondition Is Nothing Then Exit Sub

        If mdvVirtuals Is Nothing Then Exit Sub
        If moGridVirtuals Is Nothing Then Exit Sub

        Me.fraVirtuals.Enabled = True

        '*** If we are here it means that a step/order is selected, at a minimum
        dv.RowFilter = "[Enabled] = True"
        With dv
            ' With the Enabled = True filter, clearing a row's flag drops it from the view, so
            ' dv(0) is always the next enabled row and the loop ends when the view is empty.
            Do While dv.Count > 0
                dv(0)("Enabled") = False
            Loop
        End With

        Debug.Assert(mdvVirtuals.Count > 0)
        '*** Now select the current virtual (if any)
        '*** this should also show the parameters.

        If oCondition.ConditionType = ITradeCondition.enuConditionType.STOP_CONDITION _
            Or oCondition.ConditionType = ITradeCondition.enuConditionType.TIME_STOP_CONDITION Then
            ' Only stop and time-stop conditions get a name; any other condition type leaves
            ' sCondition Nothing and takes the no-condition branch. A stop virtual uses its stop
            ' name and anything else uses VBA_CONDITION.
            If oCondition.VirtualType = ITradeCondition.enuVirtualType.VIRTUALTYPE_STOP Then
                sCondition = oCondition.StopInfo.sName
            Else
                sCondition = VBA_CONDITION
            End If

        End If

        If Not (sCondition Is Nothing) Then
            chkNoCondition.Checked = False
            ' When no row matches the name, no row is enabled and the loop below selects nothing.
            dv.RowFilter = "[Condition] = '" & modDBUtils.SQLFixup(sCondition) & "'"
            If dv.Count > 0 Then
                dv(0)("Enabled") = True
                ' With the Show box ticked, the chosen row is made visible even if it was hidden.
                If Me.chkVirtualsShow.Checked And Not CBool(dv(0)("Show")) Then
                    dv(0)("Show") = True
                End If
            End If
            ' The enabled row's grid index has to be found in mdvVirtuals, because positions in dv
            ' differ from grid positions.
            For i = 0 To mdvVirtuals.Count - 1
                If CBool(mdvVirtuals(i)("Enabled")) Then
                    moGridVirtuals.SelectRow(i)
                    Exit For
                End If
            Next i
        Else
            chkNoCondition.Checked = True
            moGridVirtuals.ClearRowSelections()
            moGridVirtuals.UpdateRowSelections(True)
            sCondition = NO_CONDITION
        End If

        ' Order matters: the condition's values must be copied into the views before
        ' ShowVirtualParameters fills the controls from them.
        SetVirtualParameters(oCondition)
        ShowVirtualParameters(sCondition)

        ' A set mdelAddParam disables editing in the same way as a lock.
        chkNoCondition.Enabled = Not bLocked AndAlso (mdelAddParam Is Nothing)
        tdbVirtuals.Enabled = Not bLocked

        ' Stop frames need a compiled stop, and AndAlso skips Compiled when Stop is Nothing. The
        ' adjust frame also needs CalcOptionUsed, and the threshold frame needs ActiveOptionUsed.
        fraAdjustEntryStop.Enabled = Not (oCondition.Stop Is Nothing) AndAlso oCondition.Stop.Compiled AndAlso Not bLocked AndAlso (mdelAddParam Is Nothing)

        fraAdjustStop.Enabled = Not (oCondition.Stop Is Nothing) AndAlso oCondition.Stop.Compiled AndAlso oCondition.Stop.CalcOptionUsed AndAlso Not bLocked AndAlso (mdelAddParam Is Nothing)
        fraBaseStop.Enabled = Not (oCondition.Stop Is Nothing) AndAlso oCondition.Stop.Compiled AndAlso Not bLocked AndAlso (mdelAddParam Is Nothing) AndAlso (mdelAddParam Is Nothing)
        fraThresholdStop.Enabled = Not (oCondition.Stop Is Nothing) AndAlso oCondition.Stop.Compiled AndAlso oCondition.Stop.ActiveOptionUsed AndAlso Not bLocked AndAlso (mdelAddParam Is Nothing)

        cmbVirtualUnits.Enabled = Not (oCondition.Stop Is Nothing) AndAlso oCondition.Stop.Compiled AndAlso Not bLocked AndAlso (mdelAddParam Is Nothing)
        cmdStopDefaults.Enabled = Not (oCondition.Stop Is Nothing) AndAlso oCondition.Stop.Compiled AndAlso Not bLocked AndAlso (mdelAddParam Is Nothing)

        If tdbVirtuals.Enabled = True Then
            tdbVirtuals.Splits(0).Style.BackColor = Color.White
        Else
            tdbVirtuals.Splits(0).Style.BackColor = LOCKED_COLOR
        End If

    End Sub

    ''' <summary>
    ''' Copies the stored parameter and option rows for the condition's stop back onto its stop
    ''' object and condition flags, reversing SetVirtualParameters. The rows are keyed by the stop's
    ''' Name, and the view must hold at least NumParameters rows. Both filters stay set to that name
    ''' afterward.
    ''' </summary>
    Private Sub GetVirtualParameters(ByVal oCondition As AlbeTix.ITradeCondition)

        Dim i As Integer
        Dim oStop As CStopBase = Nothing
        Dim sCondition As String

        If Not (oCondition.Stop Is Nothing) Then
            oStop = oCondition.Stop
            sCondition = oStop.Name
        Else
            sCondition = NO_CONDITION
        End If

        mdvStopParams.RowFilter = "[StopName] = '" & modDBUtils.SQLFixup(sCondition) & "'"
        mdvStopOptions.RowFilter = "[StopName] = '" & modDBUtils.SQLFixup(sCondition) & "'"

        ' With no stop, or no stored parameter rows, the condition is left unchanged.
        If Not (oStop Is Nothing) AndAlso mdvStopParams.Count > 0 Then
            For i = 0 To oStop.NumParameters - 1
                oStop.ParameterValue(i) = CSng(mdvStopParams(i)("Value"))
            Next i
            oStop.EntryCalcOption = CType(mdvStopOptions(0)("EntryCalcOption"), enuEntryCalcOptions)
            oStop.UseClosePrice = CBool(mdvStopOptions(0)("UseClose"))
            oStop.Unit = CType(mdvStopOptions(0)("StopUnit"), enuPriceUnit)
            oCondition.UseInitialOrderLevel = CBool(mdvStopOptions(0)("UseInitialOrderLevel"))
            oCondition.StopAlwaysActive = Not CBool(mdvStopOptions(0)("UseThreshold"))
            oCondition.Stop = oStop
        End If

    End Sub

    ''' <summary>
    ''' Chooses the view key from VirtualType: a stop uses StopInfo.sName, a rule uses VBA_CONDITION
    ''' and anything else uses NO_CONDITION. It then copies a compiled stop's values, or the rule
    ''' text, into the filtered rows and leaves the filters set for ShowVirtualParameters.
    ''' </summary>
    Private Sub SetVirtualParameters(ByVal oCondition As AlbeTix.ITradeCondition)

        Dim i As Integer
        Dim sCondition As String

        If oCondition.VirtualType = ITradeCondition.enuVirtualType.VIRTUALTYPE_STOP Then
            sCondition = oCondition.StopInfo.sName
        ElseIf oCondition.VirtualType = ITradeCondition.enuVirtualType.VIRTUALTYPE_RULE Then
            sCondition = VBA_CONDITION
        Else
            sCondition = NO_CONDITION
        End If

        mdvStopParams.RowFilter = "[StopName] = '" & modDBUtils.SQLFixup(sCondition) & "'"
        mdvStopOptions.RowFilter = "[StopName] = '" & modDBUtils.SQLFixup(sCondition) & "'"

        If mdvStopOptions.Count > 0 Then
            If oCondition.VirtualType = ITradeCondition.enuVirtualType.VIRTUALTYPE_STOP Then
                If Not (oCondition.Stop Is Nothing) Then
                    If oCondition.Stop.Compiled Then
                        If mdvStopParams.Count > 0 Then
                            For i = 0 To oCondition.Stop.NumParameters - 1
                                mdvStopParams(i)("Value") = oCondition.Stop.ParameterValue(i)
                                ' Commits each copied value so the parameter rows show no pending
                                ' edits.
                                mdtStopParams.AcceptChanges()
                            Next i
                        End If
                        mdvStopOptions(0)("EntryCalcOption") = oCondition.Stop.EntryCalcOption
                        mdvStopOptions(0)("UseClose") = oCondition.Stop.UseClosePrice
                        mdvStopOptions(0)("UseInitialOrderLevel") = oCondition.UseInitialOrderLevel
                        mdvStopOptions(0)("UseThreshold") = Not oCondition.StopAlwaysActive
                        ' The unit is stored as is; ShowVirtualParameters subtracts 1 to get the
                        ' combo index.
                        mdvStopOptions(0)("StopUnit") = oCondition.Stop.Unit
                    End If
                End If
            End If
            If oCondition.VirtualType = ITradeCondition.enuVirtualType.VIRTUALTYPE_RULE Then
                ' A Nothing rule is stored as an empty string, so later CStr reads of VBARule get
                ' text.
                If Not oCondition.VBARule Is Nothing Then
                    mdvStopOptions(0)("VBARule") = oCondition.VBARule
                Else
                    mdvStopOptions(0)("VBARule") = ""
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Filters both views by name and fills the controls from options row 0. Any name other than
    ''' VBA_CONDITION, compared case-insensitively, shows the stop parameter frame; the VBA name
    ''' shows the rule editor with its text. With no options row the stop frame is shown and the
    ''' controls keep their values.
    ''' </summary>
    Private Sub ShowVirtualParameters(ByVal sCondition As String)

        mdvStopParams.RowFilter = "[StopName] = " & "'" & modDBUtils.SQLFixup(sCondition) & "'"
        mdvStopOptions.RowFilter = "[StopName] = " & "'" & modDBUtils.SQLFixup(sCondition) & "'"
        If mdvStopOptions.Count > 0 Then
            If StrComp(sCondition, VBA_CONDITION, CompareMethod.Text) <> 0 Then
                fraStopParams.Visible = True
                fraVBAEditor.Visible = False
                ' An entry option value outside these four cases leaves the option buttons
                ' unchanged.
                Select Case CType(mdvStopOptions(0)("EntryCalcOption"), enuEntryCalcOptions)
                    Case enuEntryCalcOptions.TP_ENTRYCALC_HIGHLOW
                        optEntryHighLow.Checked = True
                    Case enuEntryCalcOptions.TP_ENTRYCALC_CLOSE
                        optEntryClose.Checked = True
                    Case enuEntryCalcOptions.TP_ENTRYCALC_ENTRY
                        optEntryEntry.Checked = True
                    Case enuEntryCalcOptions.TP_ENTRYCALC_NEXTOPEN
                        optEntryOpen.Checked = True
                End Select

                optClosePrice.Checked = CBool(mdvStopOptions(0)("UseClose"))
                ' Both buttons of each pair are set explicitly, so the pair always matches the
                ' stored flag.
                optHighLowPrice.Checked = Not (optClosePrice.Checked)
                optInitialOrderLevel.Checked = CBool(mdvStopOptions(0)("UseInitialOrderLevel"))
                optLastOrderLevel.Checked = Not (optInitialOrderLevel.Checked)
                optUseThreshold.Checked = CBool(mdvStopOptions(0)("UseThreshold"))
                optIgnoreThreshold.Checked = Not (optUseThreshold.Checked)
                ' For example, a stored StopUnit of 1 selects combo index 0.
                cmbVirtualUnits.SelectedIndex = CInt(mdvStopOptions(0)("StopUnit")) - 1
            Else
                fraStopParams.Visible = False
                fraVBAEditor.Visible = True
                moTextEditorControl.Refresh()

                moTextEditorControl.Text = CStr(mdvStopOptions(0)("VBARule"))
            End If
        Else
            fraStopParams.Visible = True
            fraVBAEditor.Visible = False
        End If

    End Sub

#End Region

#Region " SetOrder "

#End Region

End Class
