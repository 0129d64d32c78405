Option Strict On
Option Explicit On

Imports OTUtility2008
Imports AlbeTix
Imports OTBrokerageUtility2008

Partial Public Class ctlTradePlanEditor
    Inherits AlbeTix.ctlBase

    ''' <summary>
    ''' Saves grid layouts, show flags and panel height to the INI, then releases the data. The
    ''' flags must be saved while the tables still exist.
    ''' </summary>
    Friend Sub Terminate(ByVal oIni As CIni)

        '**************************************************************************************
        'Name: Terminate
        'Purpose: This procedure is called to terminate me
        '
        '
        'Date       Reason
        '06/15/2006 Initial Generation
        '**************************************************************************************
        Dim oRow As DataRow


        mdelAddParam = Nothing

        'Delete all of the VBA files created by the editor
        CVBAUtils.DeleteAllVBAFiles(AlbeTix.enuMode.enuEditPlan, _
                                                VBA_EDIT_PLAN, "", "", _
                                                AlbeTix.enuSymbolType.None)

        'Remove handlers from the add, delete, insert, etc. options
        RemoveHandler mnuInsertStep.Click, AddressOf InsertTradeStep
        RemoveHandler mnuDeleteStep.Click, AddressOf DeleteTradeStep
        RemoveHandler mnuAddCondition.Click, AddressOf AddCondition
        RemoveHandler mnuRemoveCondition.Click, AddressOf RemoveCondition

        'Save the positions of the columns on the grid
        CGrid.SaveGrid(oIni, tdbTPView)
        CGrid.SaveGrid(oIni, tdbVirtuals)
        CGrid.SaveGrid(oIni, tdbStopParams)
        CGrid.SaveGrid(oIni, tdbOrders)

        'Save the show and don't show virtual and orders data
        If Not mdtVirtuals Is Nothing Then
            For Each oRow In mdtVirtuals.Rows
                ' Show flags are read from the rows here, before the tables are disposed below.
                oIni.SaveData(INI_SECTION_EDITOR, INI_ITEM_VIRTUAL_SHOW & CStr(oRow("Condition")), CBool(oRow("Show")))
            Next
            mdtVirtuals.Dispose()
        End If
        If Not mdtOrders Is Nothing Then
            For Each oRow In mdtOrders.Rows
                oIni.SaveData(INI_SECTION_EDITOR, INI_ITEM_VIRTUAL_SHOW & CStr(oRow("Order Type")), CBool(oRow("Show")))
            Next
            mdtOrders.Dispose()
        End If
        oIni.SaveData(INI_SECTION_EDITOR, INI_ITEM_SHOW_VIRTUALS, chkVirtualsShow.Checked)
        oIni.SaveData(INI_SECTION_EDITOR, INI_ITEM_SHOW_ORDERS, chkOrdersShow.Checked)

        'Save the panel height
        oIni.SaveData(INI_SECTION_EDITOR, INI_ITEM_PANEL_HEIGHT, pnlBottom.Height)

        'Terminate all data
        If Not mdtTradePlan Is Nothing Then mdtTradePlan.Dispose()
        ' mdtVirtuals and mdtOrders were disposed above; only their views are disposed here.
        If Not mdvVirtuals Is Nothing Then mdvVirtuals.Dispose()
        If Not mdtStopParams Is Nothing Then mdtStopParams.Dispose()
        If Not mdvOrders Is Nothing Then mdvOrders.Dispose()

        mdtTradePlan = Nothing
        mdtVirtuals = Nothing
        mdtStopParams = Nothing
        mdtOrders = Nothing
        mdvVirtuals = Nothing
        mdvOrders = Nothing
        moGridTradePlan = Nothing
        moGridVirtuals = Nothing
        moGridStopParams = Nothing
        moGridOrders = Nothing

    End Sub

    Friend Sub EditTradePlan(ByRef oTradePlan As AlbeTix.ITradePlan, _
                                    ByVal nSelectedStep As Integer, _
                                    ByVal nSelectedCondition As Integer, _
                                    ByVal bReapply As Boolean)

        '**************************************************************************************
        'Name: EditTradePlan
        'Parameters: oTradePlan - Trade plan to edit
        '            nSelectedStep - The currently selected trade step
        '            nSelectedCondition - The currently selected trade condition
        'Purpose: This procedure is called to set which trade plan is going to be edited 
        'Date       Reason
        '06/21/2006 Initial Generation
        '**************************************************************************************
        Dim nStep As Integer
        Dim nCondition As Integer
        Dim oStep As AlbeTix.ITradeStep
        Dim sID As String

        'Set the trade plan
        moTradePlan = oTradePlan

        'Set the reapply menu
        mnuStartStep.Visible = bReapply
        mnuStartStep.Enabled = bReapply

        'Clear the collections and dataviews
        mcolStopParams.Clear()
        ' Cleared before the new plan is loaded so no table from the previous plan remains under a
        ' key the new plan reuses.
        mcolStopOptions.Clear()
        mcolOrderParams.Clear()

        'Loop through each step
        For nStep = 0 To moTradePlan.NumSteps - 1
            oStep = moTradePlan.Steps(nStep)

            'Loop through each condition in the step
            For nCondition = 0 To oStep.NumConditions - 1
                'Add each stop and order parameters to the collections
                sID = nStep & "_" & nCondition
                ' Each condition gets its own copies of the base tables. For example, the second
                ' condition of the first step is stored under "0_1".
                mcolStopParams.Add(sID, mdtStopParamsBase.Copy())
                mcolStopOptions.Add(sID, mdtStopOptionsBase.Copy())
                mcolOrderParams.Add(sID, mdtOrderParamsBase.Copy())
            Next
        Next

        'Delete all open editor data files since we are switching to a new trade plan
        CVBAUtils.DeleteAllVBAFiles(AlbeTix.enuMode.enuEditPlan, _
                                                VBA_EDIT_PLAN, "", "", _
                                                AlbeTix.enuSymbolType.None)

        'Display the trade plan
        DisplayTradePlan(moTradePlan, COrderUtils.DefaultRoute, nSelectedStep, nSelectedCondition)

    End Sub

    ''' <summary>
    ''' Reads only the first selected grid row. A step row returns its step number and -1 for the
    ''' condition. With no selection the results are -1, -1 and False.
    ''' </summary>
    Friend Sub GetCurrentSelections(ByRef nStep As Integer, ByRef nCondition As Integer, ByRef bLocked As Boolean)

        '**************************************************************************************
        'Name: GetCurrentSelections
        'Parameters: nStep - The step currently selected
        '            nCondition - The condition currently selected
        'Purpose: This procedure is called to get what step and condition is currently selected
        'Date       Reason
        '06/26/2006 Initial Generation
        '**************************************************************************************
        Dim nRow As Integer

        'Get the row that is currently selected
        If tdbTPView.SelectedRows.Count > 0 Then
            nRow = tdbTPView.SelectedRows(0)
            nStep = CInt(tdbTPView.Columns("StepNumber").CellValue(nRow))
            nCondition = CInt(tdbTPView.Columns("ConditionNumber").CellValue(nRow))
            bLocked = CBool(tdbTPView.Columns("Locked").CellValue(nRow))
        Else
            nStep = -1
            nCondition = -1
            bLocked = False
        End If

    End Sub

    Friend Sub ConditionDataChanged(ByVal nStep As Integer, ByVal nCondition As Integer)

        '**************************************************************************************
        'Name: ConditionDataChanged
        'Purpose: This procedure is called when the data in the condition (virtuals, 
        '         orders) is changed but trade steps and conditions don't need to be rebuilt
        '
        'Date       Reason
        '06/28/2006 Initial Generation
        '05/28/2008 Removed Trim on saving to parameter values since
        '           spaces can be valid in the future
        '**************************************************************************************
        Dim oCondition As AlbeTix.ITradeCondition
        Dim bLocked As Boolean
        Dim nCurrentStep As Integer
        Dim nCurrentCondition As Integer

        If moTradePlan Is Nothing Then Exit Sub
        If mbInit Then Exit Sub

        ' mbInit is a reentry guard. Grid updates made below can raise events that call back in
        ' here, and while mbInit is set those calls return at once. The Finally clears it even
        ' when a step throws.
        mbInit = True
        Try
            ' Both indexes must exist in the plan; nothing here checks their range.
            oCondition = moTradePlan.Steps(nStep).Conditions(nCondition)

            'If we are already displaying the data there must be no changes
            GetCurrentSelections(nCurrentStep, nCurrentCondition, bLocked)
            ' The panels are redrawn only when the changed condition is the selected one. The grid
            ' row below is updated either way.
            If nStep = nCurrentStep And nCondition = nCurrentCondition Then
                ' Runs before the panels are shown, so they are built for the condition's current
                ' type.
                EnsureConditionType(oCondition)

                'Show the virtual and order data
                ShowVirtualData(oCondition, bLocked)
                ShowOrderData(oCondition, bLocked)
            End If

            UpdateCondition(nStep, _
                        nCondition, _
                        oCondition.ConditionDescription, _
                        oCondition.OrderDescription(moOrderSupport.DefaultRoute), _
                        oCondition.QuantityPercent, _
                        oCondition.NextStep, _
                        oCondition.OrderAction)
        Finally
            mbInit = False
        End Try

    End Sub

    ''' <summary>
    ''' SelectRow takes a grid row index, and condition rows sit between step rows. So nStep equals
    ''' the row index only while no earlier step has conditions. For example, if step 0 holds two
    ''' conditions, step 1 is row 3.
    ''' </summary>
    Friend Sub SetSelectedStep(ByVal nStep As Integer)

        '**************************************************************************************
        'Name: SetSelectedStep
        'Parameters: nStep - Step to be selected
        'Purpose: This procedure is called to set the currently selected step
        'Date       Reason
        '07/24/2006 Initial Generation
        '**************************************************************************************

        'Select the step
        moGridTradePlan.SelectRow(nStep)

    End Sub

    ''' <summary>
    ''' Rebuilds every row of mdtTradePlan from the plan. Each step gets one row with condition
    ''' number -1, followed by one row per condition, and then the requested row is reselected.
    ''' Nothing changes if either the plan or the table is Nothing.
    ''' </summary>
    Private Sub DisplayTradePlan(ByVal oTradePlan As AlbeTix.ITradePlan, _
                                    ByVal sDefaultRoute As String, _
                                    ByVal nSelectStep As Integer, _
                                    ByVal nSelectCondition As Integer)

        '**************************************************************************************
        'Name: DisplayTradePlan
        'Parameters: oTradePlan - Trade plan to display
        'Purpose: This procedure is called to display the trade plan in the editor
        'Date       Reason
        '06/20/2006 Initial Generation
        '**************************************************************************************
        Dim oStep As AlbeTix.ITradeStep
        Dim oCondition As AlbeTix.ITradeCondition
        ' For Each gives no index, so nStep and nCondition start at 0 and are counted by hand.
        ' These counts become StepNumber and ConditionNumber in the rows.
        Dim nStep As Integer
        Dim nCondition As Integer
        Dim bLocked As Boolean
        Dim bStepLocked As Boolean
        Dim fPercent As Single
        Dim nCount As Integer

        If oTradePlan Is Nothing Then Exit Sub
        If mdtTradePlan Is Nothing Then Exit Sub

        'Clear all rows of the datatable
        mdtTradePlan.Clear()

        'Clear the selection in the grid
        moGridTradePlan.SelectRow(-1)

        'Loop through the trade steps in the trade plan
        For Each oStep In oTradePlan.Steps
            'Steps before the current step are locked
            bStepLocked = oTradePlan.CurrentStep > nStep

            'Display a row for the step (condition = "" and condition number = -1)
            If nStep > 0 Then
                ' A step row carries no order, so it gets an empty order text, Next -1 and Buy.
                ' Every step before CurrentStep is locked along with all its conditions. For
                ' example, with CurrentStep 2, steps 0 and 1 are locked.
                AddTradePlanRow(oStep.Description, "", -1, nStep, -1, oStep.QuantityPercent, oStep.IsLong, IOrder.enuOrderAction.OrderActionBuy, bStepLocked)
            Else
                'The first step is the initial order
                AddTradePlanRow(TL("Initial Order"), "", -1, nStep, -1, oStep.QuantityPercent, oStep.IsLong, IOrder.enuOrderAction.OrderActionBuy, bStepLocked)
            End If

            'Loop through each condition and show it in the same step row
            For Each oCondition In oStep.Conditions
                'Switch and three button conditions use their own percent, all others the step's percent
                If oCondition.ConditionType = ITradeCondition.enuConditionType.ConditionSwitch Or oCondition.ConditionType = ITradeCondition.enuConditionType.ConditionThreeButton Then
                    ' A step at 50 with a switch condition at 25 shows 25 on the switch row and 50
                    ' on its other condition rows.
                    fPercent = oCondition.QuantityPercent
                Else
                    fPercent = oStep.QuantityPercent
                End If

                'Check to see if the order has been submitted
                If oCondition.OrderSubmitted Then
                    'For types like market orders that once you submit them they are done don't bother with these editing different values
                    bLocked = Not COrderUtils.IsAdjustable(oCondition.OrderType)
                Else
                    bLocked = False
                End If

                'Add the step to the data table with the condition number
                AddTradePlanRow(oCondition.ConditionDescription, oCondition.OrderDescription(sDefaultRoute), oCondition.NextStep, _
                    nStep, nCondition, fPercent, oStep.IsLong, oCondition.OrderAction, bLocked Or bStepLocked)
                nCondition += 1
            Next

            nStep += 1
            ' Condition numbers restart at 0 for each step, so they are only unique within a step.
            nCondition = 0
        Next

        'Loop through all of the rows in the table looking for the step to select
        For nCount = 0 To mdtTradePlan.Rows.Count - 1
            'Look for the step/condition that should be selected
            If CInt(mdtTradePlan.Rows(nCount)("StepNumber")) = nSelectStep And _
                        CInt(mdtTradePlan.Rows(nCount)("ConditionNumber")) = nSelectCondition Then
                'Select the step
                moGridTradePlan.SelectRow(nCount)
                ' Only the first matching row is selected. Passing -1 as the condition selects the
                ' step row. If nothing matches, the selection stays cleared from above.
                Exit For
            End If
        Next

    End Sub


    Private Sub ConditionDataChanged(ByVal bUpdateDescription As Boolean)

        '**************************************************************************************
        'Name: ConditionDataChanged
        'Purpose: This procedure is called when the data in the condition (virtuals, 
        '         orders) is changed but trade steps and conditions don't need to be rebuilt
        '
        'Date       Reason
        '06/28/2006 Initial Generation
        '05/28/2008 Removed Trim on saving to parameter values since
        '           spaces can be valid in the future
        '**************************************************************************************
        Dim oCondition As AlbeTix.ITradeCondition
        Dim oNextCond As AlbeTix.ITradeCondition
        Dim nStep As Integer
        Dim nCondition As Integer
        Dim nCurrentStep As Integer
        Dim nCurrentCondition As Integer
        Dim bLocked As Boolean

        If moTradePlan Is Nothing Then Exit Sub
        If mbInit Then Exit Sub

        ' Same reentry guard as the public overload. The Exit Sub taken when nothing usable is
        ' selected still passes through Finally, so mbInit is always reset.
        mbInit = True
        Try
            GetCurrentSelections(nCurrentStep, nCurrentCondition, bLocked)
            ' A step row carries -1 as its condition number, so this also exits when a step, not a
            ' condition, is selected.
            If nCurrentStep < 0 Or nCurrentCondition < 0 Then Exit Sub

            'Get the current virtual and order data and set it
            oCondition = moTradePlan.Steps(nCurrentStep).Conditions(nCurrentCondition)

            EnsureConditionType(oCondition)

            ShowVirtualData(oCondition, bLocked)
            ShowOrderData(oCondition, bLocked)
            ' Runs before the later steps are touched, so the current condition's next step is in
            ' the plan before percents are copied.
            NextStepUpdated(nCurrentStep, nCurrentCondition, bUpdateDescription)

            'Loop through any steps after this one starting with the next step
            'All condition after this step get the next step's quantity percent
            For nStep = nCurrentStep + 1 To moTradePlan.NumSteps - 1
                'Loop through each condition in the step
                For nCondition = 0 To moTradePlan.Steps(nStep).NumConditions - 1
                    oNextCond = moTradePlan.Steps(nStep).Conditions(nCondition)
                    ' Insert and remove never renumber a NextStep of 0. Conditions holding 0 in
                    ' later steps take their own step's quantity percent. For example, if step 3
                    ' is at 40, each such condition in step 3 becomes 40.
                    If oNextCond.NextStep = 0 Then
                        oNextCond.QuantityPercent = moTradePlan.Steps(nStep).QuantityPercent
                        'Show the fact that the condition has changed
                        If bUpdateDescription Then
                            UpdateCondition(nStep, _
                                            nCondition, _
                                            oNextCond.ConditionDescription, _
                                            oNextCond.OrderDescription(moOrderSupport.DefaultRoute), _
                                            oNextCond.QuantityPercent, _
                                            oNextCond.NextStep, _
                                            oNextCond.OrderAction)
                        End If
                    End If
                Next
            Next

            'Show the fact that the step has changed
            If bUpdateDescription Then
                UpdateCondition(nCurrentStep, _
                                nCurrentCondition, _
                                oCondition.ConditionDescription, _
                                oCondition.OrderDescription(moOrderSupport.DefaultRoute), _
                                oCondition.QuantityPercent, _
                                oCondition.NextStep, _
                                oCondition.OrderAction)
            End If
            RaiseEvent OnRefreshChart()
        Finally
            mbInit = False
        End Try

    End Sub

    ''' <summary>
    ''' Step is always written as 0. Rows are found by StepNumber and ConditionNumber, with -1 in
    ''' ConditionNumber marking a step row.
    ''' </summary>
    Private Sub AddTradePlanRow(ByVal sConditionDesc As String, _
                                ByVal sOrderDesc As String, _
                                ByVal nNextStep As Integer, _
                                ByVal nStepNumber As Integer, _
                                ByVal nConditionNumber As Integer, _
                                ByVal fPercent As Single, _
                                ByVal bLong As Boolean, _
                                ByVal nOrderAction As AlbeTix.IOrder.enuOrderAction, _
                                ByVal bLocked As Boolean)

        '**************************************************************************************
        'Name: AddTradePlanRow
        'Parameters: sConditionDesc - Description of the step or condition
        '            sOrderDesc - Order description
        '            nNextStep - Number of the next step
        '            nStepNumber - Number of the step
        '            nConditionNumber - Number of the condition
        '            bLocked - The step is being reapplied or an order has been submitted or filled
        'Purpose: This procedure is called to add a step to the grid
        'Date       Reason
        '06/26/2006 Initial Generation
        '**************************************************************************************
        Dim drStep As DataRow

        'Get the new step row
        drStep = mdtTradePlan.NewRow

        'Set the values
        drStep("Step") = 0
        drStep("Condition") = sConditionDesc
        drStep("Order") = sOrderDesc
        drStep("Next") = nNextStep
        drStep("StepNumber") = nStepNumber
        drStep("ConditionNumber") = nConditionNumber
        drStep("Percent") = fPercent
        drStep("Long") = bLong
        drStep("OrderAction") = nOrderAction
        drStep("Locked") = bLocked

        'Add it
        mdtTradePlan.Rows.Add(drStep)

    End Sub

    Private Function CurrentSelectedType() As enuTradePlanSelection

        '**************************************************************************************
        'Name: CurrentSelectedType
        'Purpose: This function is called to get whether a step or a condition is currently selected
        'Date          Reason
        '06/26/2006    Initial Generation
        '**************************************************************************************
        Dim nStep As Integer
        Dim nCondition As Integer
        Dim bLocked As Boolean

        GetCurrentSelections(nStep, nCondition, bLocked)

        ' The condition is tested first because a condition row also carries a step number of 0 or
        ' more.
        If nCondition > -1 Then
            Return enuTradePlanSelection.enuTradeCondition
        End If

        If nStep > -1 Then
            Return enuTradePlanSelection.enuTradeStep
        End If

        Return enuTradePlanSelection.enuNone

    End Function

    ''' <summary>
    ''' Returns the Next value held in the grid row for this step and condition, which is where an
    ''' edit of the next step lands. Returns 0 when no row matches.
    ''' </summary>
    Private Function NextStep(ByVal nStepIndex As Integer, _
                                ByVal nConditionIndex As Integer) As Integer

        '**************************************************************************************
        'Name: NextStep
        'Parameters: nStepIndex - Index of the step
        '            nConditionIndex - Index of the condition
        'Purpose: This function is called to get the next step for the specified condition
        'Date       Reason
        '06/27/2006 Initial Generation
        '**************************************************************************************
        Dim dvTradePlan As DataView

        dvTradePlan = New DataView(mdtTradePlan)
        dvTradePlan.RowFilter = "[StepNumber] = " & nStepIndex & " AND " & _
                                "[ConditionNumber] = " & nConditionIndex

        'Get the next step of the step
        If dvTradePlan.Count > 0 Then
            NextStep = CInt(dvTradePlan(0)("Next"))
            dvTradePlan.Dispose()
        Else
            dvTradePlan.Dispose()
            Return 0
        End If

    End Function

    Private Sub UpdateStep(ByVal nStepIndex As Integer, _
                                ByVal sDescription As String, _
                                ByVal fQuantityPercent As Single, _
                                ByVal bLong As Boolean)

        '**************************************************************************************
        'Name: UpdateStep
        'Parameters: nStepIndex - Index of the step
        '            sDescription - Description of the step
        '            bLong - True if the current step is long and false if short
        'Purpose: This procedure is called to update the description of a step
        'Date       Reason
        '07/22/2006 Initial Generation
        '**************************************************************************************
        Dim bChanged As Boolean
        Dim dvTradePlan As DataView

        dvTradePlan = New DataView(mdtTradePlan)
        ' Step rows are the ones with condition number -1. The grid is refreshed only if the
        ' description, percent or direction actually differs.
        dvTradePlan.RowFilter = "[StepNumber] = " & nStepIndex & _
                                " And [ConditionNumber] = -1"

        'There should only be one matching step
        If dvTradePlan.Count > 0 Then
            'Set the description and percent
            If CStr(dvTradePlan(0)("Condition")) <> sDescription Then
                dvTradePlan(0)("Condition") = sDescription
                bChanged = True
            End If
            If CSng(dvTradePlan(0)("Percent")) <> fQuantityPercent Then
                dvTradePlan(0)("Percent") = fQuantityPercent
                bChanged = True
            End If
            If CBool(dvTradePlan(0)("Long")) <> bLong Then
                dvTradePlan(0)("Long") = bLong
                bChanged = True
            End If
        End If

        dvTradePlan.Dispose()

        'Refresh the grid if the data changed
        If bChanged Then tdbTPView.Refresh()

    End Sub

    Private Sub UpdateCondition(ByVal nStepIndex As Integer, _
                            ByVal nConditionIndex As Integer, _
                            ByVal sVirtualDesc As String, _
                            ByVal sOrderDesc As String, _
                            ByVal fQuantityPercent As Single, _
                            ByVal nNextStep As Integer, _
                            ByVal nOrderAction As AlbeTix.IOrder.enuOrderAction)

        '**************************************************************************************
        'Name: UpdateCondition
        'Parameters: nStepIndex - Index of the step
        '            nConditionIndex - Index of the condition
        '            sVirtualDesc - Description of the condition
        '            sOrderDesc - Description of the order
        '            fQuantityPercent - Percent of the position to use in the order
        '            nNextStep - Next step after the step
        '            nOrderAction - Action the order is taking BUY, SELL, BUY_TO_COVER, etc.
        'Purpose: This procedure is called to upate the description of a condition
        'Date       Reason
        '06/27/2006 Initial Generation
        '06/15/2006 Added order action
        '**************************************************************************************
        Dim dvTradePlan As DataView

        dvTradePlan = New DataView(mdtTradePlan)
        dvTradePlan.RowFilter = "[StepNumber] = " & nStepIndex & " And " & _
                    "[ConditionNumber] = " & nConditionIndex

        ' AcceptChanges applies to every row of mdtTradePlan, not just this one, so the whole
        ' table is left with no pending changes.
        If dvTradePlan.Count > 0 Then
            dvTradePlan(0)("Condition") = sVirtualDesc
            dvTradePlan(0)("Order") = sOrderDesc
            dvTradePlan(0)("Percent") = fQuantityPercent
            dvTradePlan(0)("Next") = nNextStep
            dvTradePlan(0)("OrderAction") = nOrderAction

            'Show the fact that this was changed by changing the accept changes property
            mdtTradePlan.AcceptChanges()
        End If
        dvTradePlan.Dispose()

    End Sub

    Private Sub InsertTradeStep(ByVal sender As Object, ByVal e As System.EventArgs)

        '**************************************************************************************
        'Name: InsertTradeStep
        'Purpose: This procedure is called when the option to insert a trade step is selected
        '         A new step is inserted after the selected step
        'Date       Reason
        '07/16/2006 Initial Generation
        '**************************************************************************************
        Dim sMessage As String = ""
        Dim bLocked As Boolean
        Dim nStep As Integer
        Dim nCondition As Integer

        ' The When filter runs before the stack unwinds, while GetExceptionPointers still
        ' describes the exception. Exceptions for which FilterNativeException returns False are
        ' not caught here; the other menu handlers use the same pattern. With nothing selected,
        ' nStep is -1 and AddTradeStep appends the step at the end.
        Try
            'Get the currently selected step
            GetCurrentSelections(nStep, nCondition, bLocked)

            'Add the step
            AddTradeStep(nStep)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMessage)
            'Log the error
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try

    End Sub

    Private Sub DeleteTradeStep(ByVal sender As Object, ByVal e As System.EventArgs)

        '**************************************************************************************
        'Name: DeleteTradeStep
        'Purpose: This procedure is called when the option to delete a trade step is selected
        'Date       Reason
        '07/16/2006 Initial Generation
        '**************************************************************************************
        Dim sMessage As String = ""
        Dim bLocked As Boolean
        Dim nStep As Integer
        Dim nCondition As Integer

        Try
            GetCurrentSelections(nStep, nCondition, bLocked)

            If nStep < 0 Then
                MsgBox(TL("Please select a step to remove before trying to remove a step."), MsgBoxStyle.Information, TL("No Step Selected"))
                Exit Sub
            End If

            ' bLocked comes from the selected row, so selecting a locked condition blocks deleting
            ' its whole step.
            If bLocked Then
                MsgBox(TL("The selected step is locked due to an order being submitted or filled within in it."), MsgBoxStyle.Information, TL("Selected Step Locked"))
                Exit Sub
            End If

            'Remove the currently selected step
            RemoveTradeStep(nStep)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMessage)
            'Log the error
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try

    End Sub
    Private Sub StartTradeStep(ByVal sender As Object, ByVal e As System.EventArgs)

        '**************************************************************************************
        'Name: StartTradeStep
        'Purpose: This procedure is called when the option to start a trade step is selected
        'Date       Reason
        '07/24/2006 Initial Generation
        '02/04/2008 Allow initial order to be started from
        '**************************************************************************************
        Dim sMessage As String = ""
        Dim bLocked As Boolean
        Dim nStep As Integer
        Dim nCondition As Integer

        Try
            GetCurrentSelections(nStep, nCondition, bLocked)

            If nStep < 0 Then
                MsgBox(TL("Please select a step to start from."), MsgBoxStyle.Information, TL("No Step Selected"))
                Exit Sub
            End If

            ' Step 0 can be started from as long as it has not completed.
            If moTradePlan.Steps(nStep).Completed Then
                MsgBox(TL("You cannot start from this step as it has already completed or been used."), MsgBoxStyle.Information, TL("Invalid Start Step"))
                Exit Sub
            End If

            'Start from the currently selected step with the full quantity
            moTradePlan.Steps(nStep).QuantityPercent = 100
            UpdateOrderData()
            ' CurrentStep is set before DisplayTradePlan because each row's lock is computed from
            ' it. After this, every step before nStep shows as locked.
            moTradePlan.CurrentStep = nStep

            'Display the trade plan
            DisplayTradePlan(moTradePlan, moOrderSupport.DefaultRoute, nStep, nCondition)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMessage)
            'Log the error
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try

    End Sub

    Private Sub AddCondition(ByVal sender As Object, ByVal e As System.EventArgs)

        '**************************************************************************************
        'Name: AddCondition
        'Purpose: This procedure is called when the option to add a condition is selected
        'Date       Reason
        '06/26/2006 Initial Generation
        '02/08/2008 Removed line that would set the first condition's percent
        '           to the trade step's percent
        '05/28/2008 Removed setting of ATR percent/periods since there were changes
        '           in COrderUtils with multiple ATR parameters
        '**************************************************************************************
        Dim sMessage As String = ""
        Dim oStep As AlbeTix.ITradeStep
        Dim oCondition As AlbeTix.ITradeCondition
        Dim bLocked As Boolean
        Dim nStep As Integer
        Dim nCondition As Integer
        Dim sID As String

        Try
            GetCurrentSelections(nStep, nCondition, bLocked)

            If nStep < 0 Then
                MsgBox(TL("Please selected a step to add the condition under before trying to add a condition."), MsgBoxStyle.Information, TL("No Step Selected"))
                Exit Sub
            End If

            ' bLocked comes from the selected row, so a locked condition row also blocks adding to
            ' its step.
            If bLocked Then
                MsgBox(TL("You cannot add a condition to this trade step as it already has completed."), MsgBoxStyle.Information, TL("Step Completed"))
                Exit Sub
            End If

            'Get the currently selected step
            oStep = moTradePlan.Steps(nStep)
            oCondition = New CTradeCondition
            oCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
            'Set the quantity percent to the step's quantity percent
            If nStep = 0 Then
                oCondition.QuantityPercent = COrderUtils.DefaultQuantityPercent
            Else
                oCondition.QuantityPercent = oStep.QuantityPercent
            End If
            ' Step 0 is the initial order, so its new condition takes the default percent and
            ' targets step 1. A condition added to a later step takes that step's percent and a
            ' NextStep of 0.
            If nStep = 0 Then
                oCondition.NextStep = 1
            Else
                oCondition.NextStep = 0
            End If
            oCondition.ATRPeriods = COrderUtils.DefaultATRPeriods
            oStep.AddCondition(oCondition)

            'Add the paramter lists for the stop and exit parameters to the collections
            sID = nStep & "_" & oStep.NumConditions - 1
            ' The key uses the new condition's index, since & binds looser than the subtraction.
            ' For example, step 1 with three conditions gives "1_2". Tables are only created when
            ' the key is new, so tables already stored at that position are kept.
            If Not mcolStopParams.Contains(sID) Then
                'Add the dataviews for the stop and exit parameters
                mcolStopParams.Add(sID, mdtStopParamsBase.Copy())
                mcolStopOptions.Add(sID, mdtStopOptionsBase.Copy())
                mcolOrderParams.Add(sID, mdtOrderParamsBase.Copy())
            End If

            'Display the trade plan
            DisplayTradePlan(moTradePlan, moOrderSupport.DefaultRoute, nStep, oStep.NumConditions - 1)
            ' Runs after DisplayTradePlan has selected the new condition, because it works on the
            ' current selection.
            ConditionDataChanged(True)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMessage)
            'Log the error
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try

    End Sub

    Private Sub RemoveCondition(ByVal sender As Object, ByVal e As System.EventArgs)

        '**************************************************************************************
        'Name: RemoveCondition
        'Purpose: This procedure is called when the option to remove a condition is selected
        'Date       Reason
        '06/26/2006 Initial Generation
        '06/26/2006 Added handler for remove condition 
        '**************************************************************************************
        Dim sMessage As String = ""
        Dim oStep As AlbeTix.ITradeStep
        Dim oCondition As AlbeTix.ITradeCondition
        Dim bLocked As Boolean
        Dim nStep As Integer
        Dim nCondition As Integer

        Try
            If CurrentSelectedType = enuTradePlanSelection.enuTradeCondition Then
                GetCurrentSelections(nStep, nCondition, bLocked)
                If bLocked Then
                    MsgBox(TL("The current condition cannot be edited due to an order in it being submitted or filled."), MsgBoxStyle.Information, TL("Condition Locked"))
                    Exit Sub
                End If

                'Get the currently selected step
                oStep = moTradePlan.Steps(nStep)
                oCondition = oStep.Conditions(nCondition)
                oStep.RemoveCondition(oCondition)
                ' Runs after the removal so the per-step state is worked out from the shorter
                ' condition list.
                moTradePlan.UpdateAllSteps()

                'Display the trade plan
                If nCondition > 0 Then
                    ' Selects the condition before the removed one and refreshes its data.
                    ' Removing condition 0 selects the step row instead, which has no condition
                    ' data to show.
                    DisplayTradePlan(moTradePlan, moOrderSupport.DefaultRoute, nStep, nCondition - 1)
                    ConditionDataChanged(True)
                Else
                    DisplayTradePlan(moTradePlan, moOrderSupport.DefaultRoute, nStep, -1)
                End If
            Else
                MsgBox(TL("Please select the condition you want to remove from the plan view before trying to remove a condition."), MsgBoxStyle.Information, TL("No Condition Selected"))
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMessage)
            'Log the error
            LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try

    End Sub

    
    ''' <summary>
    ''' The new step copies the plan's direction and starts at 0 percent. A negative index appends
    ''' it at the end; otherwise it goes right after the selected step.
    ''' </summary>
    Private Sub AddTradeStep(ByVal nSelectedStep As Integer)

        '**************************************************************************************
        'Name: AddTradeStep
        'Parameters: nSelectedStep - The step after which the new step is inserted
        'Purpose: This procedure is called to add a trade step
        'Date       Reason
        '06/27/2006 Initial Generation
        '**************************************************************************************
        Dim oStep As AlbeTix.ITradeStep
        Dim oCondition As AlbeTix.ITradeCondition
        Dim nStep As Integer

        'Add the trade step to the trade plan and displaying it
        oStep = New CTradeStep
        oStep.IsLong = moTradePlan.IsLong
        oStep.QuantityPercent = 0
        If nSelectedStep < 0 Then
            moTradePlan.AddTradeStep(oStep)
            nSelectedStep = moTradePlan.NumSteps - 2
        Else
            moTradePlan.InsertTradeStep(nSelectedStep + 1, oStep)
        End If
        'Go through the trade plan's steps after the inserted step
        'and increment each next step by one
        For nStep = nSelectedStep + 2 To moTradePlan.NumSteps - 1
            ' Only conditions in steps after the new one are renumbered, and 0 is kept. For
            ' example, inserting after step 1 puts the new step at 2, and a condition now in step
            ' 3 that pointed to 3 points to 4.
            For Each oCondition In moTradePlan.Steps(nStep).Conditions
                If oCondition.NextStep <> 0 Then oCondition.NextStep += 1
            Next
        Next
        ' Selects the step row of the new step.
        DisplayTradePlan(moTradePlan, moOrderSupport.DefaultRoute, nSelectedStep + 1, -1)

    End Sub

    Private Sub RemoveTradeStep(ByVal nStepIndex As Integer)

        '**************************************************************************************
        'Name: RemoveTradeStep
        'Parameters:  nStepIndex - Index of the step to remove
        'Purpose: This procedure is called to remove a trade step from the trade plan
        'Date       Reason
        '06/27/2006 Initial Generation
        '12/14/2007 Reset percent of step to zero since it represents a fraction
        '**************************************************************************************
        Dim oStep As AlbeTix.ITradeStep
        Dim oCondition As AlbeTix.ITradeCondition
        Dim nStep As Integer

        moTradePlan.RemoveTradeStep(nStepIndex)

        'Reset the percent of the new first step if the first step was removed and another exists
        If nStepIndex = 0 AndAlso moTradePlan.NumSteps > 0 Then
            oStep = moTradePlan.Steps(nStepIndex)
            ' When step 0 is removed, the step that becomes first has its percent reset to 0, the
            ' same value a new step starts with.
            oStep.QuantityPercent = 0
        End If

        'Go through the trade plan's steps from the removed step on
        'and decrement each next step by one
        For nStep = nStepIndex To moTradePlan.NumSteps - 1
            For Each oCondition In moTradePlan.Steps(nStep).Conditions
                ' Steps from the removed index on have each moved down one, so their non-zero
                ' targets are lowered by one. For example, after removing step 2, a condition now
                ' in step 2 that pointed to 4 points to 3.
                If oCondition.NextStep <> 0 Then oCondition.NextStep -= 1
            Next
        Next

        'Display the trade plan
        If moTradePlan.NumSteps > nStepIndex Then
            ' Selects the step that took the removed one's place, or the one before it when the
            ' last step was removed. When the plan becomes empty this passes -1 and no row is
            ' selected.
            DisplayTradePlan(moTradePlan, moOrderSupport.DefaultRoute, nStepIndex, -1)
        Else
            DisplayTradePlan(moTradePlan, moOrderSupport.DefaultRoute, nStepIndex - 1, -1)
        End If

    End Sub

    Private Sub NextStepUpdated(ByVal nStepIndex As Integer, _
                                ByVal nConditionIndex As Integer, _
                                ByVal bUpdateDescription As Boolean)

        '**************************************************************************************
        'Name: NextStepUpdated
        'Parameters: nStepIndex - Index of the step
        '            nConditionIndex - Index of the condition
        '            bUpdateDescription - True if the description should be updated in the grid
        '                                 False is none of the nothing but the values will change
        'Purpose: This procedure is called to update the next step of a condition
        'Date       Reason
        '06/27/2006 Initial Generation
        '07/16/2006 Added parameter bUpdateCondition to control updating of condition
        '           since when clicking on a step it will be called twice and the second
        '           time the condition is no longer valid.
        '07/22/2006 Included updating the description of a step
        '02/04/2008 Removed code that updated the next step's quantity percent
        '**************************************************************************************
        Dim oNextStep As AlbeTix.ITradeStep
        Dim oConditionCurrent As AlbeTix.ITradeCondition
        Dim oStepCurrent As AlbeTix.ITradeStep
        Dim nNextStep As Integer

        ' The target read from the grid row is pushed into the plan, so here the grid is the
        ' source and the plan follows it. This block is skipped when no condition is selected, but
        ' UpdateAllSteps below runs either way.
        If nStepIndex >= 0 And nConditionIndex >= 0 Then
            'Get the next step of the step
            nNextStep = NextStep(nStepIndex, nConditionIndex)

            'Set the next step for the condition and the step
            moTradePlan.UpdateNextStep(nStepIndex, nConditionIndex, nNextStep)

            'Show the changed data for the conditions
            oStepCurrent = moTradePlan.Steps(nStepIndex)
            oConditionCurrent = oStepCurrent.Conditions(nConditionIndex)
            If bUpdateDescription Then
                UpdateCondition(nStepIndex, _
                                nConditionIndex, _
                                oConditionCurrent.ConditionDescription, _
                                oConditionCurrent.OrderDescription(moOrderSupport.DefaultRoute), _
                                oConditionCurrent.QuantityPercent, _
                                oConditionCurrent.NextStep, _
                                oConditionCurrent.OrderAction)
            End If

            'If there is a next step show new change in the next step too
            If nNextStep > 0 And nNextStep <= moTradePlan.NumSteps - 1 Then
                ' Target 0 and indexes past the last step never refresh a step row. For example,
                ' with 4 steps only targets 1 to 3 do.
                oNextStep = moTradePlan.Steps(nNextStep)
                UpdateStep(nNextStep, oNextStep.Description, oNextStep.QuantityPercent, oNextStep.IsLong)
            End If
        End If

        'Update all steps to mark when editing a plan the last step and when using the plan what was traded
        moTradePlan.UpdateAllSteps()

    End Sub

    ''' <summary>
    ''' Adding a condition stays enabled even for a locked step, because AddCondition itself rejects
    ''' a locked row.
    ''' </summary>
    Private Sub SelectedStepChanged(ByVal nStepIndex As Integer, ByVal bLocked As Boolean)

        '**************************************************************************************
        'Name: SelectedStepChanged
        'Parameters: nStepIndex - Index of step
        'Purpose: This procedure is called when the step changes
        'Date       Reason
        '06/26/2006 Initial Generation
        '02/09/2008 Added call to refresh the chart when switching to selecting 
        '           a step instead of a condition.
        '**************************************************************************************

        'Disable the virtual parameters and order grids since a step is selected
        fraVirtuals.Enabled = False
        fraOrders.Enabled = False

        'Enable option to add a condition to the current step
        mnuAddCondition.Enabled = True

        'Disable option to remove a condition since it can't be removedif a step is selected
        mnuRemoveCondition.Enabled = False

        ' The chart is refreshed here as well, because no condition data runs ConditionDataChanged
        ' when a step row is selected.
        RaiseEvent OnRefreshChart()

    End Sub

    Private Sub SelectedConditionChanged(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal bLocked As Boolean)

        '**************************************************************************************
        'Name: SelectedConditionChanged
        'Parameters: nStepIndex - Index of step
        '            nConditionIndex  - Index of condition
        'Purpose: This procedure is called when the condition changes
        'Date       Reason
        '06/15/2006 Initial Generation
        '02/09/2008 Fixed problem where if stop or exit reason were the same string
        '           as the virtual or order description (a common occurence)
        '           updating was not working properly.
        '**************************************************************************************
        Dim sID As String

        'Enable the virtual parameters and order grids since a condition is selected
        fraVirtuals.Enabled = True
        fraOrders.Enabled = True

        ' The key is the step index and condition index joined by an underscore, the same form
        ' EditTradePlan and AddCondition use. For example, step 2 condition 1 gives "2_1". The
        ' stored tables therefore follow a position in the plan, not a condition object.
        sID = nStepIndex & "_" & nConditionIndex
        ' If any one of the three collections lacks the key, all three entries for it are replaced
        ' with fresh copies of the base tables. Whatever the other two held is discarded, so the
        ' three collections always hold a matching set for a key.
        If Not mcolStopParams.Contains(sID) Or Not mcolStopOptions.Contains(sID) Or Not mcolOrderParams.Contains(sID) Then
            mcolStopParams.Remove(sID)
            mcolStopOptions.Remove(sID)
            mcolOrderParams.Remove(sID)
            mcolStopParams.Add(sID, mdtStopParamsBase.Copy())
            mcolStopOptions.Add(sID, mdtStopOptionsBase.Copy())
            mcolOrderParams.Add(sID, mdtOrderParamsBase.Copy())
        End If
        ' CType does not copy the table, so the module fields and the views built on them edit the
        ' same tables stored in the collections.
        mdtStopParams = CType(mcolStopParams.Item(sID), System.Data.DataTable)
        mdvStopParams = New DataView(mdtStopParams)
        'Sort the parameter grid
        mdvStopParams.Sort = "[Parameter Num] Asc"

        'Set the options datatable
        mdtStopOptions = CType(mcolStopOptions.Item(sID), System.Data.DataTable)
        mdvStopOptions = New DataView(mdtStopOptions)

        'Set the reapply datatable
        mdtOrderParams = CType(mcolOrderParams.Item(sID), System.Data.DataTable)
        mdvOrderParams = New DataView(mdtOrderParams)

        'Set the grid of parameters
        tdbStopParams.SetDataBinding(mdvStopParams, "", True)

        ' False leaves the grid descriptions as they are. Moving the selection only refreshes the
        ' panels, the next step and the later quantity percents.
        ConditionDataChanged(False)

        'Add/Remove Step/Condition menu options are enabled when a condition is selected
        mnuAddCondition.Enabled = True
        mnuRemoveCondition.Enabled = True

    End Sub
End Class
