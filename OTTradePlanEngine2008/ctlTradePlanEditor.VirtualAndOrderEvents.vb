' Handles the trade plan editor's grid and control events for virtual conditions (stops and VBA
' rules) and for orders, writing each edit back into the trade condition selected in the plan.
' Most handlers first ask GetCurrentSelections for a step index and a condition index, leave when
' either is negative, and then read or change moTradePlan.Steps(step).Conditions(condition).
' Checkbox columns in the grids are committed at once with UpdateData, so the row-level
' AfterUpdate handlers can rebuild the condition from the enabled row of mdtVirtuals or mdtOrders
' and then call ConditionDataChanged. The shared mbInit flag keeps handlers that test it from
' running while code is itself setting controls. When the mdelAddParam delegate is set, the grids
' switch from editing to picking parameters.
Imports AlbeTix
Imports OTEditor2008

Imports OTUtility2008
Imports OTVBA2008
Imports OTCore2008
Imports OTReportingEngine2008

Imports System.Data
Imports System.Runtime.InteropServices
Imports C1.Win.C1TrueDBGrid
Imports OTBrokerageUI2008
Imports OTBrokerageUtility2008

Partial Public Class ctlTradePlanEditor
    Inherits ctlBase

#Region "VIRTUALS"
    ''' <summary>
    ''' Only the Enabled and Show checkbox columns are committed here, and StrComp with
    ''' CompareMethod.Text matches the field name in any letter case. Committing at once means a
    ''' toggle reaches the row without the user leaving it, so tdbVirtuals_AfterUpdate can react
    ''' right away.
    ''' </summary>
    Private Sub tdbVirtuals_AfterColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbVirtuals.AfterColUpdate
        Dim sNativeInfo As String = String.Empty
        Try
            If (StrComp("ENABLED", e.Column.DataColumn.DataField, CompareMethod.Text) = 0) _
            Or ((StrComp("SHOW", e.Column.DataColumn.DataField, CompareMethod.Text) = 0)) Then
                Me.tdbVirtuals.UpdateData()
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' The When filter runs before the stack unwinds and fills sNativeInfo. Exceptions it
            ' rejects are not caught here and pass on to the caller; accepted ones are logged with
            ' the native details appended after the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the selected condition's virtual mode from whichever row of mdtVirtuals is enabled.
    ''' Only dv(0) is read, so if several rows were enabled, the first one in view order wins.
    ''' </summary>
    Private Sub tdbVirtuals_AfterUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbVirtuals.AfterUpdate

        Dim sNativeInfo As String = String.Empty
        Try
            Dim dv As New DataView(mdtVirtuals)
            Dim lenabled As Boolean
            Dim lptr As Integer, lparent As Integer

            GetCurrentSelections(lparent, lptr, lenabled)
            ' A negative step or condition index means nothing is selected yet, so the condition
            ' is left as it is.
            If (lparent < 0) Or (lptr < 0) Then
                'this will be resolved when the next row is updated
                Exit Sub
            End If


            'select the active condition from the tradeplan object
            Dim oUpdate As ITradeCondition = moTradePlan.Steps(lparent).Conditions(lptr)

            '...filter the table and search for an enabled status (there should be only one)
            dv.RowFilter = "[Enabled] = True"

            '...new condition should have a filled dataview and the enabled row selected
            If dv.Count > 0 Then
                ' The Condition text picks one of three modes. NO_CONDITION clears the stop and
                ' sets VirtualType to -1. VBA_CONDITION clears the stop and switches to VBA logic.
                ' Any other text is treated as a stop name and handed to OnCreateStop together
                ' with the condition's Stop.
                Dim sCondition As String = CStr(dv(0)("Condition"))
                If (StrComp(sCondition, NO_CONDITION, CompareMethod.Text) = 0) Then
                    oUpdate.Stop = Nothing
                    oUpdate.VirtualType = -1
                ElseIf (StrComp(sCondition, VBA_CONDITION, CompareMethod.Text) = 0) Then
                    oUpdate.Stop = Nothing
                    oUpdate.VirtualType = ITradeCondition.enuVirtualType.VBALogic
                Else
                    'get the stop object
                    RaiseEvent OnCreateStop(oUpdate.Stop, sCondition)
                    'add the parameters based on the master parameter list
                    GetVirtualParameters(oUpdate)
                    'turn on virtual mode
                    oUpdate.VirtualType = ITradeCondition.enuVirtualType.Stop
                End If
            Else
                'no more enabled virtuals
                oUpdate.Stop = Nothing
                ' -1 is the same "no virtual" value that NO_CONDITION sets above, so unchecking
                ' the last row and choosing NO_CONDITION leave the condition in the same state.
                oUpdate.VirtualType = -1
            End If
            dv.Dispose()

            'repaint
            ConditionDataChanged(True)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Checks each edited stop parameter as a Single. Bad text does not cancel the update; instead
    ''' the column text is set back to e.OldValue.
    ''' </summary>
    Private Sub tdbStopParams_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbStopParams.BeforeColUpdate
        Dim sNativeInfo As String = String.Empty

        Try
            ' A negative bookmark means no row, and is not validated.
            If (tdbStopParams.Bookmark < 0) Then Exit Sub

            'key off the datatype to validate
            If (Not CGrid.ValidateGridData(e, Type.GetType("System.Single"), CStr(tdbStopParams.Columns(e.ColIndex).Text))) Then
                'bad data; use the previous
                tdbStopParams.Columns(e.ColIndex).Text = CStr(e.OldValue)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub


    ''' <summary>
    ''' Every committed parameter cell change is pushed into the trade plan through UpdateStopData.
    ''' </summary>
    Private Sub tdbStopParams_AfterColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbStopParams.AfterColUpdate
        Dim sNativeInfo As String = String.Empty
        Try
            UpdateStopData()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub tdbStopParams_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbStopParams.MouseUp
        Dim sNativeInfo As String = String.Empty
        Dim lenabled As Boolean
        Dim lptr As Integer, lparent As Integer

        Try

            ' A mouse-up only does something while a parameter-pick delegate is set; at other
            ' times clicks in the parameter grid are ignored here.
            If mdelAddParam Is Nothing Then Exit Sub

            GetCurrentSelections(lparent, lptr, lenabled)
            If (lparent < 0) Or (lptr < 0) Then
                'this will be resolved when the next row is updated
                Exit Sub
            End If


            ' The condition name is read from the virtuals grid's current row and the parameter
            ' name from the parameter grid's current row, so both grids need a current row.
            Dim sConditionName As String = CStr(Me.tdbVirtuals.Columns("Condition").CellValue(Me.tdbVirtuals.Row))
            Dim sParameterName As String = CStr(Me.tdbStopParams.Columns("Parameter Name").CellValue(Me.tdbStopParams.Row))
            ' sParams has seven slots, 0 to 6; only 3 to 6 are filled and 0 to 2 stay Nothing. The
            ' step and condition are shown one-based, so step index 0 and condition index 2 become
            ' "Step 1" and "Condition 3".
            Dim sParams(6) As String
            sParams(3) = "Step " & (lparent + 1).ToString
            sParams(4) = "Condition " & (lptr + 1).ToString
            sParams(5) = sConditionName
            sParams(6) = sParameterName
            ' The picked parameter is offered to the delegate as a numeric field.
            mdelAddParam.Invoke(sParams, enuFieldType.NumericField, False, 0, 0, 0)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    '*******************************************************************
    'comboBox
    Private Sub cmbVirtualUnits_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeInfo As String = String.Empty

        Try
            ' A unit change reaches the plan through UpdateStopData, the same path as a parameter
            ' edit.
            UpdateStopData()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    ''' <summary>
    ''' All seven option and check controls share this one handler. For radio buttons, WinForms
    ''' raises CheckedChanged on both the button being cleared and the one being set, so one click
    ''' can run UpdateStopData twice.
    ''' </summary>
    Private Sub Virtuals_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
    Handles optInitialOrderLevel.CheckedChanged, _
    chkNoCondition.CheckedChanged, _
    optUseThreshold.CheckedChanged, _
    optEntryClose.CheckedChanged, _
    optEntryHighLow.CheckedChanged, optEntryOpen.CheckedChanged, _
    optEntryEntry.CheckedChanged

        Dim sNativeInfo As String = String.Empty

        Try
            UpdateStopData()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Resets the stop parameters to the defaults of a freshly created stop of the same name. It
    ''' returns at once while mbInit is set.
    ''' </summary>
    Private Sub cmdStopDefaults_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdStopDefaults.Click
        Dim sNativeInfo As String = String.Empty

        Try
            If mbInit Then Exit Sub

            'use the stop masterlist to reset the stop parameters
            Dim lIdx As Integer
            Dim osp As CStopBase = Nothing
            ' The stop name comes from the first parameter row; if the view is empty, nothing is
            ' reset.
            If Me.mdvStopParams.Count > 0 Then
                Dim sStopName As String = CStr(mdvStopParams(0)("StopName"))

                'for stops only
                RaiseEvent OnCreateStop(osp, sStopName)
                ' If no handler supplies a stop object for the name, the parameters are left
                ' unchanged.
                If osp Is Nothing Then Exit Sub
                With osp
                    ' Row lIdx receives parameter lIdx, so the view must hold at least
                    ' NumParameters rows, in parameter order. Each assignment is accepted at once,
                    ' so the table keeps no pending changes.
                    For lIdx = 0 To .NumParameters - 1
                        mdvStopParams(lIdx)("Value") = .ParameterFixedValue(lIdx)
                        mdtStopParams.AcceptChanges()
                    Next
                    ' mbInit is raised while the option controls are set, so handlers that test it
                    ' return early. The inner Finally clears it even if setting a control throws.
                    ' UpdateStopData then runs once, after all the controls hold the defaults.
                    mbInit = True
                    Try
                        Select Case .EntryCalcOption
                            Case INSStops.enuEntryCalcOptions.enHighLow
                                optEntryHighLow.Checked = True
                            Case INSStops.enuEntryCalcOptions.enClose
                                optEntryClose.Checked = True
                            Case INSStops.enuEntryCalcOptions.enEntry
                                optEntryEntry.Checked = True
                            Case INSStops.enuEntryCalcOptions.enOpen
                                optEntryOpen.Checked = True
                        End Select
                        optClosePrice.Checked = .UseClosePrice
                        optInitialOrderLevel.Checked = False
                        optUseThreshold.Checked = True
                        ' Unit is one-based while the combo index is zero-based: Unit 1 selects
                        ' item 0, and Unit 3 selects item 2.
                        cmbVirtualUnits.SelectedIndex = .Unit - 1
                        ' The temporary stop is disposed here, because only its default values
                        ' were needed.
                        .Dispose()
                    Finally
                        mbInit = False
                    End Try
                    'update the grid and trade plan structure
                    UpdateStopData()
                End With
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    '*******************************************************************
    '   RULES EDITOR FUNCTIONS
    Private Sub moTextEditorControl_DocumentChanged(ByVal sender As System.Object, ByVal e As Editor.Document.DocumentEventArgs)
        ' Copies the editor text into the selected condition on each document change.
        Dim sNativeInfo As String = String.Empty

        Dim lenabled As Boolean
        Dim lptr As Integer, lparent As Integer

        Try
            GetCurrentSelections(lparent, lptr, lenabled)
            If (lparent < 0) Or (lptr < 0) Then
                'this will be resolved when the next row is updated
                Exit Sub
            End If
            ' select the active condition from the trade plan object
            Dim oUpdate As ITradeCondition = moTradePlan.Steps(lparent).Conditions(lptr)
            'store the current document text
            oUpdate.VBARule = e.Document.TextContent.Trim
            ' The rule is trimmed before it is stored, so leading and trailing whitespace is
            ' dropped both on the condition and in the first row of mdvStopOptions. That view must
            ' have at least one row.
            mdvStopOptions(0)("VBARule") = oUpdate.VBARule

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub cmdApply_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Applying the rule is left wholly to ApplyVBA.
            ApplyVBA()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

#End Region

#Region "TDBGrid Orders"

    Private Sub moGridOrders_SelectionChanged() Handles moGridOrders.SelectionChanged
        Dim sNativeInfo As String = String.Empty

        Dim lenabled As Boolean
        Dim lptr As Integer, lparent As Integer, liIdx As Integer

        Try
            ' mbInit blocks re-entry while this handler runs. It is set before the inner Try, so
            ' the Finally clears it on every way out, including the early Exit Sub below.
            If (mbInit) Then Exit Sub
            mbInit = True
            Try
                If tdbOrders.SelectedRows.Count > 0 Then
                    'only looking at the current row
                    liIdx = tdbOrders.SelectedRows(0)

                    ' Only the first selected row is used. An index outside the view, such as -1,
                    ' is skipped.
                    If liIdx < 0 OrElse Me.mdvOrders.Count <= liIdx Then
                        'initial show, no row
                    Else
                        lenabled = CBool(Me.mdvOrders(liIdx)("Enabled"))
                        Dim lOrderType As IOrder.enuOrderType = CInt(Me.mdvOrders(liIdx)("TypeValue"))
                        ' An enabled row shows the stored order data of the selected condition. A
                        ' disabled row only shows the parameters for its own order type, with both
                        ' flags False. Note that lenabled is then overwritten by
                        ' GetCurrentSelections before ShowOrderData uses it.
                        If lenabled Then
                            GetCurrentSelections(lparent, lptr, lenabled)
                            If (lparent < 0) Or (lptr < 0) Then
                                'this will be resolved when the next row is updated
                                Exit Sub
                            End If
                            'select the active condition from the tradeplan object
                            Dim oShow As ITradeCondition = moTradePlan.Steps(lparent).Conditions(lptr)
                            ShowOrderData(oShow, lenabled)
                        Else
                            ShowOrderParameters(lOrderType, False, False)
                        End If

                    End If

                End If
            Finally
                mbInit = False
            End Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try


    End Sub


    Private Sub chkOrdersShow_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkOrdersShow.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        'reset Grid and select the type if not null

        Dim lenabled As Boolean
        Dim lptr As Integer, lparent As Integer, lIdx As Integer

        Try

            'this determines which orders display in the DB Grid
            If mdvOrders Is Nothing Then
                'nothing
            Else
                ' When checked, only rows marked Show are listed, and the caption names the other
                ' choice, "Show All". When unchecked, the empty filter lists every row and the
                ' caption reads "Show Selected".
                If chkOrdersShow.Checked Then
                    chkOrdersShow.Text = TL("Show All")
                    mdvOrders.RowFilter = "[Show] = True"
                Else
                    chkOrdersShow.Text = TL("Show Selected")
                    mdvOrders.RowFilter = ""
                End If

                GetCurrentSelections(lparent, lptr, lenabled)
                If (lparent < 0) Or (lptr < 0) Then
                    'this will be resolved when the next row is updated
                    Exit Sub
                End If

                'select the active condition from the tradeplan object
                Dim oShow As ITradeCondition = moTradePlan.Steps(lparent).Conditions(lptr)

                'if initial order mode, also pick the first enabled order (might want to show all down the road if OCO rules apply)
                If ((oShow.ConditionType = ITradeCondition.enuConditionType.Entry) Or (oShow.ConditionType = ITradeCondition.enuConditionType.Exit)) _
                AndAlso (CType(oShow, ITradePlanOrder).OrderType <> IOrder.enuOrderType.NOORDERTYPE) Then
                    ' For an entry or exit condition that has an order type, the type is turned
                    ' into its display string. The first row whose Order Type text matches it,
                    ' ignoring case, is then selected. lIdx counts rows of the filtered view, so a
                    ' type hidden by the Show filter selects nothing.
                    Dim sType As String = OTBrokerageUtility2008.COrderUtils.OrderTypeToString(CType(oShow, ITradePlanOrder).OrderType)
                    'this also will find the first order in the list
                    For lIdx = 0 To mdvOrders.Count - 1
                        If StrComp(CStr(mdvOrders(lIdx)("Order Type")), sType, CompareMethod.Text) = 0 Then
                            'bingo
                            moGridOrders.SelectRow(lIdx)
                            Exit For
                        End If
                    Next
                End If

            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    ''' <summary>
    ''' Makes the Enabled column of the orders grid behave like a single choice. Before the new
    ''' value is committed, every row enabled in mdtOrders is cleared. Checking a row therefore
    ''' leaves only that row enabled, and unchecking it leaves none.
    ''' </summary>
    Private Sub tdbOrders_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbOrders.BeforeColUpdate

        Dim sNativeInfo As String = String.Empty

        Dim dv As DataView
        Dim row As DataRowView

        Try
            If mdelAddParam Is Nothing Then
                If (StrComp("ENABLED", e.Column.DataColumn.DataField, CompareMethod.Text) = 0) Then
                    'enable previous order
                    dv = New DataView(mdtOrders)
                    dv.RowFilter = "[Enabled] = True"
                    If dv.Count > 0 Then
                        For Each row In dv
                            row("Enabled") = False
                        Next
                    End If
                End If
            Else
                ' While a parameter-pick delegate is set, every column edit in the orders grid is
                ' cancelled.
                e.Cancel = True
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    ''' <summary>
    ''' Same immediate commit as the virtuals grid, so tdbOrders_AfterUpdate runs on each Enabled or
    ''' Show toggle.
    ''' </summary>
    Private Sub tdbOrders_AfterColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOrders.AfterColUpdate
        Dim sNativeInfo As String = String.Empty
        Try
            If (StrComp("ENABLED", e.Column.DataColumn.DataField, CompareMethod.Text) = 0) _
            Or ((StrComp("SHOW", e.Column.DataColumn.DataField, CompareMethod.Text) = 0)) Then
                Me.tdbOrders.UpdateData()
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the selected condition's order from the enabled row of mdtOrders. With no trade
    ''' plan loaded, nothing happens.
    ''' </summary>
    Private Sub tdbOrders_AfterUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbOrders.AfterUpdate


        Dim sNativeInfo As String = String.Empty
        Dim lenabled As Boolean
        Dim lptr As Integer, lparent As Integer

        Try
            If moTradePlan Is Nothing Then
                Exit Sub
            End If

            Dim dv As New DataView(mdtOrders)
            GetCurrentSelections(lparent, lptr, lenabled)
            If (lparent < 0) Or (lptr < 0) Then
                'this will be resolved when the next row is updated
                Exit Sub
            End If

            'select the active condition from the tradeplan object
            Dim oUpdate As ITradeCondition
            Dim oStep As ITradeStep = moTradePlan.Steps(lparent)
            oUpdate = oStep.Conditions(lptr)
            '...filter the table and search for an enabled status (there should be only one)
            dv.RowFilter = "[Enabled] = True"

            '...new condition should have a filled dataview and the enabled row selected
            If dv.Count > 0 Then
                ' A condition moving from no order type to a real order starts with TimeLimit 0.
                ' An existing order keeps its time limit when only its type changes.
                If CType(oUpdate, ITradePlanOrder).OrderType = IOrder.enuOrderType.NOORDERTYPE Then
                    CType(oUpdate, ITradePlanOrder).TimeLimit = 0
                End If
                ' TypeValue of the first enabled row becomes the order type. Parameters, action
                ' and offsets are only set when that type is a real order.
                CType(oUpdate, ITradePlanOrder).OrderType = CInt(dv(0)("TypeValue"))

                If CType(oUpdate, ITradePlanOrder).OrderType <> IOrder.enuOrderType.NOORDERTYPE Then
                    'populate the ordering parameters dataview
                    GetOrderParameters(oUpdate)

                    ' The action follows the step's position and direction: step 0 opens the
                    ' position and every later step closes it. A long plan gets Buy at step 0 and
                    ' Sell afterwards. A short plan gets Sell_Short at step 0 and Buy_To_Cover
                    ' afterwards, so step index 2 of a short plan gets Buy_To_Cover.
                    If oStep.IsLong Then
                        If lparent = 0 Then
                            CType(oUpdate, ITradePlanOrder).OrderAction = IOrder.enuOrderAction.Buy
                        Else
                            CType(oUpdate, ITradePlanOrder).OrderAction = IOrder.enuOrderAction.Sell
                        End If
                    Else
                        If lparent = 0 Then
                            CType(oUpdate, ITradePlanOrder).OrderAction = IOrder.enuOrderAction.Sell_Short
                        Else
                            CType(oUpdate, ITradePlanOrder).OrderAction = IOrder.enuOrderAction.Buy_To_Cover
                        End If
                    End If
                    'the Locked row column is updated automatically
                    'set these to a default

                    'and set the initial order to the current close, but only if the order types are standard offsets
                    If OTBrokerageUtility2008.COrderUtils.IsStopOrder(CType(oUpdate, ITradePlanOrder).OrderType) Then
                        ' A nominal stop offset of zero or less is seeded with mdCurrentClose; for
                        ' example, offset 0 with a close of 25.40 becomes 25.40. Offsets in other
                        ' units, or ones already positive, are kept. The limit and trailing
                        ' offsets below follow the same rule, each only for order types of that
                        ' kind.
                        If CType(oUpdate, ITradePlanOrder).StopOffsetUnit = IOrder.enuOffsetUnit.Nominal And CType(oUpdate, ITradePlanOrder).StopOffset <= 0 Then
                            CType(oUpdate, ITradePlanOrder).StopOffset = mdCurrentClose 'these initial values are populated as market orders
                        End If
                    End If
                    If OTBrokerageUtility2008.COrderUtils.IsLimitOrder(CType(oUpdate, ITradePlanOrder).OrderType) Then
                        If CType(oUpdate, ITradePlanOrder).LimitOffsetUnit = IOrder.enuOffsetUnit.Nominal And CType(oUpdate, ITradePlanOrder).LimitOffset <= 0 Then
                            CType(oUpdate, ITradePlanOrder).LimitOffset = mdCurrentClose 'these initial values are populated as market orders
                        End If
                    End If
                    If OTBrokerageUtility2008.COrderUtils.IsTrailingOrder(CType(oUpdate, ITradePlanOrder).OrderType) Then
                        If CType(oUpdate, ITradePlanOrder).TrailOffsetUnit = IOrder.enuOffsetUnit.Nominal And CType(oUpdate, ITradePlanOrder).TrailOffset <= 0 Then
                            CType(oUpdate, ITradePlanOrder).TrailOffset = mdCurrentClose 'these initial values are populated as market orders
                        End If
                    End If
                End If
            Else
                'no more enabled orders
                CType(oUpdate, ITradePlanOrder).OrderType = IOrder.enuOrderType.NOORDERTYPE
            End If

            ' The early Exit Sub above returns before reaching this Dispose.
            dv.Dispose()

            'repaint
            ConditionDataChanged(True)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    ''' <summary>
    ''' A lime green back color marks Buy as the chosen action. Only the button being checked calls
    ''' UpdateOrderData, so switching between Buy and Sell updates the order once, not twice.
    ''' </summary>
    Private Sub optOrderActionBuy_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optOrderActionBuy.CheckedChanged
        Dim sNativeInfo As String = String.Empty

        Try
            If Me.optOrderActionBuy.Checked Then
                Me.optOrderActionBuy.BackColor = Color.LimeGreen
                UpdateOrderData()
            Else
                ' Setting BackColor to Nothing gives Color.Empty, so the button falls back to its
                ' parent's background.
                Me.optOrderActionBuy.BackColor = Nothing
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    Private Sub optOrderActionSell_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optOrderActionSell.CheckedChanged
        Dim sNativeInfo As String = String.Empty

        Try
            If Me.optOrderActionSell.Checked Then
                ' Tomato marks Sell as the chosen action, mirroring the Buy handler.
                Me.optOrderActionSell.BackColor = Color.Tomato
                UpdateOrderData()
            Else
                Me.optOrderActionSell.BackColor = Nothing
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    ''' <summary>
    ''' Any change to the no-order box rewrites the order through UpdateOrderData.
    ''' </summary>
    Private Sub chkNoOrder_CheckChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkNoOrder.CheckedChanged
        Dim sNativeInfo As String = String.Empty

        Try
            'just call the update function
            UpdateOrderData()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    ''' <summary>
    ''' The out-of-session, time-trigger and all-or-none boxes share one handler, and each change
    ''' rewrites the order through UpdateOrderData.
    ''' </summary>
    Private Sub chkOrderParam_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles chkUseOutOfSession.CheckedChanged, chkTimeTrigger.CheckedChanged, chkAllorNone.CheckedChanged
        Dim sNativeInfo As String = String.Empty

        Try
            'just call the update function
            UpdateOrderData()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub


#End Region
    '*************************************************
    ' Common
    Private Sub OrderData_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
    Handles txtPeriodsInForce.KeyPress, txtOrderATRPeriods.KeyPress, txtQuantityPercent.KeyPress, txtStopQuantity.KeyPress, txtLimitQuantity.KeyPress, txtTrailQuantity.KeyPress
        Dim sNativeInfo As String = String.Empty

        Try
            Dim txtObject As TextBox
            txtObject = CType(sender, TextBox)

            ' Characters from "-" to "9" in code order pass, which covers "-", ".", "/" and the
            ' digits. Backspace, "." and "," are also let through, and any other key is marked
            ' handled so it is not typed. For example, "a" is blocked, while "," passes only by
            ' the second test.
            If (Asc(e.KeyChar) < Asc("-")) Or (Asc(e.KeyChar) > Asc("9")) Then
                If (Asc(e.KeyChar) <> Asc(vbBack)) And (Asc(e.KeyChar) <> Asc(".")) And (Asc(e.KeyChar) <> Asc(",")) Then
                    e.Handled = True
                End If
            End If

            ' Focus is put back on the text box the key was typed into.
            txtObject.Focus()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

End Class
