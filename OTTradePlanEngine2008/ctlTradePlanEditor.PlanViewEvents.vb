#Region "Imports"
Imports AlbeTix
Imports OTEditor2008
Imports System.ComponentModel
Imports OTUtility2008
#End Region

Partial Public Class ctlTradePlanEditor
	Inherits AlbeTix.ctlBase

#Region "Form Translation"
	''' <summary>
	''' Every caption and tooltip goes through TL, so the English text passed here is the lookup
	''' key. Changing a literal changes which translation is found.
	''' </summary>
	Protected Overrides Sub TranslateForm()
		'Trade Plan View
		fraTradePlanView.Text = TL("Trade Plan View")
		fraVirtuals.Text = TL("Virtual Conditions")
		chkNoCondition.Text = TL(NO_CONDITION)

		'Stop Parameters()
		fraStopParams.Text = TL("Stop Parameters")
		fraAdjustEntryStop.Text = TL("Adjust entry stop level based on:")
		lblPriorBar.Text = TL("Prior Bar:")
		lblCurrentBar.Text = TL("Current Bar:")

		fraAdjustStop.Text = TL("Adjust stop after entry  based on:")

		' VB string literals have no escape sequences, so "High\Low" keeps a literal backslash in
		' both the key and the shown text.
		optHighLowPrice.Text = TL("High\Low Prices")
		optClosePrice.Text = TL("Close Prices")

		optEntryHighLow.Text = TL("High\Low Price")
		optEntryClose.Text = TL("Close Price")
		optEntryEntry.Text = TL("Entry Price")
		optEntryOpen.Text = TL("Open Price")

		fraBaseStop.Text = TL("Base stop level on:")
		optInitialOrderLevel.Text = TL("Initial Order Level")
		optLastOrderLevel.Text = TL("Last Order Level")

		fraThresholdStop.Text = TL("Threshold setting:")
		optUseThreshold.Text = TL("Use Threshold")
		optIgnoreThreshold.Text = TL("Ignore Threshold")


		lblUnits.Text = TL("Units:")

		'Orders
		fraOrders.Text = TL("Orders")

		'Trade
		lblTrade.Text = TL("Trade:")
		optOrderActionBuy.Text = TL("Buy")
		optOrderActionSell.Text = TL("Sell")

		lblQuantityPercent.Text = TL("Percent:")
		chkNoOrder.Text = TL("No Order")

		lblStopQuantity.Text = TL("Stop Quantity:")
		lblLimitQuantity.Text = TL("Limit Quantity:")
		lblTrailQuantity.Text = TL("Trail Quantity:")

		lblStopUnits.Text = TL("Stop Units:")
		lblLimitUnits.Text = TL("Limit Units:")
		lblTrailUnits.Text = TL("Trail Units:")

		lblStopOffset.Text = TL("Stop Offset:")
		lblLimitOffset.Text = TL("Limit Offset:")
		lblTrailOffset.Text = TL("Trail Offset:")

		lblATRPeriods.Text = TL("ATR Periods:")
		lblTimeInForce.Text = TL("Time in Force:")
		lblPeriodsInForce.Text = TL("Periods in Force:")
		lblOrderRoute.Text = TL("Order Route:")

		lblTimeTrigger.Text = TL("Time Trigger:")
		chkTimeTrigger.Text = TL("Use time trigger.")
		lblUSEastern.Text = TL("US Eastern")

		lblAllorNone.Text = TL("All or None:")
		chkAllorNone.Text = TL("Use All or None fill option.")

		fraVirtualTiedOptions.Text = TL("Orders tied to virtual condition options:")
		chkUseOutOfSession.Text = TL("Update level based on after-session trading.")

		'Tool tips
		ttMain.SetToolTip(tdbTPView, TL("Trade Plan display of steps and their conditions."))
		ttMain.SetToolTip(tdbVirtuals, TL("All available virtual conditions to add to trade plan."))
		ttMain.SetToolTip(chkVirtualsShow, TL("Show only virtual conditions that are tagged to show."))

		ttMain.SetToolTip(tdbStopParams, TL("Parameters for the selected virtual condition above."))
		ttMain.SetToolTip(optHighLowPrice, TL("Use high\low prices to adjust stop level."))
		ttMain.SetToolTip(optClosePrice, TL("Use close prices to adjust stop level."))
		ttMain.SetToolTip(cmbVirtualUnits, TL("Available units that level can be calculated from."))
		ttMain.SetToolTip(txtQuantityPercent, TL("The percentage of starting quantity to trade in this step."))

		ttMain.SetToolTip(chkOrdersShow, TL("Show only order types that are tagged to show."))
		ttMain.SetToolTip(tdbOrders, TL("All avaliable order types to add to trade plan."))
		ttMain.SetToolTip(txtOrderATRPeriods, TL("Number of periods to calculate ATR units for orders."))
		ttMain.SetToolTip(cmbOrderTIFs, TL("Available order time in force values."))
		ttMain.SetToolTip(txtPeriodsInForce, TL("The number of periods order is active for before it is cancelled."))
		ttMain.SetToolTip(cmbOrderRoutes, TL("The available order routes to route the order through."))
	End Sub
#End Region

#Region "Control Events"
	''' <summary>
	''' Splits the width evenly between the two frames with a 4 pixel gap. For example, Width 800
	''' makes fraVirtuals 398 wide and puts fraOrders 402 pixels right of fraVirtuals.Left, also 398
	''' wide.
	''' </summary>
	Private Sub ctlTradePlanEditor_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sNatStack As String = String.Empty

		Try
			'adjust the size of the virtual and orders frames
			fraVirtuals.Width = CInt(Me.Width * 0.5) - 2
			fraOrders.Left = fraVirtuals.Left + fraVirtuals.Width + 4
			fraOrders.Width = fraVirtuals.Width
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub

	Private Sub Panels_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlOrders.Resize, pnlVirtuals.Resize
		Dim sNatStack As String = String.Empty

		Try
			Dim oPanel As Panel = sender

			' A display height exactly 2 less than the panel height is the case this file treats
			' as having no vertical scroll bar (see Controls_Resize).
			If oPanel.DisplayRectangle.Height = oPanel.Size.Height - 2 Then
				oPanel.Width = oPanel.Width
			End If
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub

	Private Sub Controls_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles fraStopParams.Resize, fraOrderParams.Resize
		Dim sNatStack As String = String.Empty

		Try
			Dim oFrame As Control = sender
			Dim oPanel As Panel = oFrame.Parent
			Dim iOffset As Integer = 0

			' If the panel's display height differs from its outer height less 2, a vertical
			' scroll bar is assumed and its width is kept clear.
			If oPanel.DisplayRectangle.Height <> oPanel.Size.Height - 2 Then iOffset = SystemInformation.VerticalScrollBarWidth
			' Example: a parent 300 wide with a 17 pixel scroll bar gives 300 - 17 - 8 = 275.
			oFrame.Width = oFrame.Parent.Width - iOffset - 8

			If oFrame Is fraStopParams Then
				tdbStopParams.Width = fraStopParams.Width - 8
				fraAdjustEntryStop.Width = fraStopParams.Width - 8
				fraAdjustStop.Width = fraStopParams.Width - 8
				fraBaseStop.Width = fraStopParams.Width - 8
				fraThresholdStop.Width = fraStopParams.Width - 8
				' Keeps the defaults button right-aligned, 6 pixels from the frame edge.
				cmdStopDefaults.Left = fraStopParams.Width - cmdStopDefaults.Width - 6
			End If

			If oFrame Is fraVBAEditor Then
				If moTextEditorControl IsNot Nothing Then moTextEditorControl.Width = fraVBAEditor.Width - 14
			End If

			If oFrame Is fraOrderParams Then fraVirtualTiedOptions.Width = fraOrderParams.Width - 8

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub
#End Region

#Region "tdbTPView Events"

	''' <summary>
	'''	tdbTPView row change event handler
	''' </summary>
	''' <remarks>This populates the Virtual tab. Other tabs are populated from this tab's DataCombo</remarks>
	Private Sub moGridTradePlan_SelectionChanged() Handles moGridTradePlan.SelectionChanged
		Dim sNatStack As String = String.Empty

		Try
			Dim iStep As Integer
			Dim iCondition As Integer
			Dim bNext As Boolean

			' get the current rows
			GetCurrentSelections(iStep, iCondition, bNext)

			' Is something selected?
			If iStep > -1 And iCondition = -1 Then
				SelectedStepChanged(iStep, bNext)
			ElseIf iCondition > -1 Then
				SelectedConditionChanged(iStep, iCondition, bNext)
			End If
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try

	End Sub

	''' <summary>
	'''	Set the "Step" value in the grid for display
	''' </summary>
	''' <remarks></remarks>
	Private Sub tdbTPView_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbTPView.FormatText
		Dim sNatStack As String = String.Empty
		Dim iStep As Integer
		Dim iCondition As Integer
		Dim iNext As Integer

		Try

			' Negative rows have no data row behind them, so they are left unformatted.
			If e.Row < 0 Then Exit Sub

			iStep = tdbTPView.Columns("StepNumber").CellValue(e.Row)
			iCondition = CInt(tdbTPView.Columns("ConditionNumber").CellValue(e.Row))

			' Next is only read for condition rows. For step rows iNext stays 0.
			If iCondition >= 0 Then iNext = CInt(tdbTPView.Columns("Next").CellValue(e.Row))

			Select Case e.Column.DataField.ToUpper()

				Case "STEP"
					If iCondition >= 0 Then
						e.Value = ""
					Else
						' Step numbers are stored 0-based and shown 1-based.
						e.Value = (iStep + 1).ToString
					End If

				Case "NEXT"
					If iCondition < 0 Then
						e.Value = ""
					Else
						'Set the text value to show the step number of the 'next' value. If the next value is = -1, then the step is 'end'
						If iNext > 0 Then
							e.Value = (iNext + 1).ToString
						Else
							e.Value = TL("End")
						End If
					End If

			End Select

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try


	End Sub

	''' <summary>
	'''	Set the color on a step row
	''' </summary>
	''' <remarks>
	''' Set to STEPCOLOR
	''' </remarks>
	Private Sub tdbTPView_FetchRowStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) Handles tdbTPView.FetchRowStyle
		Dim sNatStack As String = String.Empty

		Try

			Dim bLocked As Boolean = CBool(tdbTPView.Columns("Locked").CellValue(e.Row))

			'Set the lock color for rows that are locked for editing
			If bLocked Then
				e.CellStyle.BackColor = LOCKED_COLOR

			ElseIf CInt(tdbTPView.Columns("ConditionNumber").CellValue(e.Row)) < 0 Then
				'Set the step color for all rows that are steps.
				e.CellStyle.BackColor = STEPCOLOR
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub

	''' <summary>
	'''	Set the color on an invalid cell
	''' </summary>
	''' <remarks></remarks>
	Private Sub tdbTPView_FetchCellStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbTPView.FetchCellStyle
		Dim sNatStack As String = String.Empty

		Try
			'Get the current step and condition
			Dim iStep As Integer = tdbTPView.Columns("StepNumber").CellValue(e.Row)
			Dim iCondition As Integer = tdbTPView.Columns("ConditionNumber").CellValue(e.Row)
			Dim bOrder As Boolean = StrComp(e.Column.DataColumn.DataField, "ORDER", CompareMethod.Text) = 0
			Dim bNext As Boolean = StrComp(e.Column.DataColumn.DataField, "NEXT", CompareMethod.Text) = 0
			Dim eError As ITradePlan.enuValidationError

			'Don't validate for steps. Just the conditions in the steps
			If iCondition >= 0 Then
				' This runs for every cell of a condition row, so the whole condition is validated
				' once per painted cell. Only the ORDER or NEXT cell matching the error kind is
				' coloured.
				moTradePlan.ValidateCondition(iStep, iCondition, moOrderSupport, eError, "")

				'If there is an order error
				If (bOrder And eError = ITradePlan.enuValidationError.KorErrBadOrderDefinition) Or (bNext And eError = ITradePlan.enuValidationError.KorErrBadConditionNext) Then
					'Then set this cell style to the invalid color
					e.CellStyle.BackColor = INVALIDCOLOR
				End If
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub

	''' <summary>
	'''	tdbTPView grid mouse up event handler to delete step via popup menu
	''' </summary>
	''' <remarks></remarks>
	Private Sub tdbTPView_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles tdbTPView.MouseUp
		Dim sNatStack As String = String.Empty

		Try
			Dim iStep As Integer
			Dim iCondition As Integer
			Dim bNext As Boolean

			' get the current rows
			If e.Button = MouseButtons.Right Then

				GetCurrentSelections(iStep, iCondition, bNext)

				'Set if delete step menu should be visible
				mnuDeleteStep.Visible = ((iStep > -1) And (iCondition = -1) And Not bNext)

				'Set if delete condition menu should be visible
				If iStep >= 0 And iCondition >= 0 Then

					'Allow delete unless the selected condition has already been submitted.
					mnuRemoveCondition.Visible = Not bNext And Not CType(moTradePlan.Steps(iStep).Conditions(iCondition), ITradePlanOrder).OrderSubmitted

				End If

				'Show the popup menu
				If Not bNext AndAlso mdelAddParam Is Nothing Then mnuTradePlan.Show(tdbTPView, New Point(e.X, e.Y))

			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub

	''' <summary>
	'''	Handles grid's before column update event
	''' </summary>
	''' <remarks></remarks>
	Private Sub tdbTPView_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbTPView.BeforeColUpdate
		Dim sNatStack As String = String.Empty

		Try
			' The grid Bookmark is used directly as an index into mdtTradePlan.Rows, so grid rows
			' must stay in DataTable order.
			Dim iStep As Integer = CInt(mdtTradePlan.Rows(tdbTPView.Bookmark).Item("StepNumber"))
			Dim iCondition As Integer = CInt(mdtTradePlan.Rows(tdbTPView.Bookmark).Item("ConditionNumber"))
			Dim bLocked As Boolean = CBool(mdtTradePlan.Rows(tdbTPView.Bookmark).Item("Locked"))

			'If this is a condition (not a step)
			If iCondition >= 0 Then
				'If changing distination
				If StrComp(e.Column.DataColumn.DataField, "NEXT", CompareMethod.Text) = 0 Then

					' Conditions locked by a submitted order keep their Next value. The edit is
					' cancelled, not reverted later.
					If bLocked = True Then
						MsgBox(TL("This condition cannot be edited due to an order being submitted for it."), MsgBoxStyle.Information, TL("Condition Locked"))
						e.Cancel = True
						Exit Sub
					End If

					' The user types a 1-based step number and it is stored 0-based. Non-numeric
					' input becomes 0, which displays as "End".
					If Not IsNumeric(e.Column.DataColumn.Value) Then
						e.Column.DataColumn.Value = 0
					ElseIf CInt(e.Column.DataColumn.Value) <= 1 Then
						'set Next=0
						e.Column.DataColumn.Value = 0
					Else
						'decrement Next
						e.Column.DataColumn.Value = CInt(e.Column.DataColumn.Value) - 1
					End If
				End If
			Else
				' Edits on step rows are forced to 0.
				e.Column.DataColumn.Value = 0
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try

	End Sub

	''' <summary>
	'''	Handles grid's after column update event
	''' </summary>
	''' <remarks></remarks>
	Private Sub tdbTPView_AfterColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbTPView.AfterColUpdate
		Dim sNatStack As String = String.Empty

		Try
			' A negative Bookmark means no current data row, so there is nothing to update.
			If tdbTPView.Bookmark < 0 Then Exit Sub

			Dim iStep As Integer = CInt(mdtTradePlan.Rows(tdbTPView.Bookmark).Item("StepNumber"))
			Dim iCondition As Integer = CInt(mdtTradePlan.Rows(tdbTPView.Bookmark).Item("ConditionNumber"))

			' The plan is updated first, and only then is the grid rebuilt from it. The current
			' selection is read before the rebuild and passed in so the same row stays selected.
			NextStepUpdated(iStep, iCondition, True)

			' reload the grid
			Dim iCurStep As Integer
			Dim iCurCond As Integer
			Dim bCurNext As Boolean

			GetCurrentSelections(iCurStep, iCurCond, bCurNext)
			DisplayTradePlan(moTradePlan, moOrderSupport.DefaultRoute, iCurStep, iCurCond)

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub
#End Region

#Region "Virtual Condition Control Events"
	Private Sub lblLinkVirtualsInfo_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblLinkVirtualsInfo.LinkClicked
		Dim sNatStack As String = String.Empty

		Try
			' The file is opened from the application folder. Show command 1 is SW_SHOWNORMAL.
			CUtility.ShellExecute(0, Nothing, AppPath & VIRTUAL_NOTICE_FILE, Nothing, Nothing, 1)
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub

	''' <summary>
	'''	tdbVirtuals row change event handler
	''' </summary>
	''' <remarks>Populates the selected row</remarks>
	Private Sub moGridVirtuals_SelectionChanged() Handles moGridVirtuals.SelectionChanged
		Dim sNatStack As String = String.Empty

		Try

			Dim sString As String
			Dim bEnabled As Boolean
			Dim oCondition As ITradeCondition
			Dim iStep As Integer
			Dim iCondition As Integer
			Dim bTradePlanView As Boolean

			'Avoid recursion
			If mbInit Then Exit Sub

			mbInit = True
			' The inner Finally also runs on the Exit Sub below, so mbInit is always cleared.
			Try
				If tdbVirtuals.SelectedRows.Count > 0 Then
					' get the current stock and virtual
					Dim iRow As Integer = tdbVirtuals.SelectedRows(0)
					' SelectedRows indexes the filtered view mdvVirtuals, so the row is
					' bounds-checked against that view's count.
					If iRow >= 0 And mdvVirtuals.Count > iRow Then
						bEnabled = CBool(mdvVirtuals.Item(iRow).Item("Enabled"))
						sString = CStr(mdvVirtuals.Item(iRow).Item("Condition"))

						' The enabled virtual shows the selected plan condition's own data. Other
						' rows show parameters looked up by condition name.
						If bEnabled Then
							' get the current rows
							GetCurrentSelections(iStep, iCondition, bTradePlanView)
							' The plan is only read when a condition row is selected in the plan
							' grid.
							If iStep < 0 Or iCondition < 0 Then Exit Sub

							oCondition = moTradePlan.Steps(iStep).Conditions(iCondition)
							ShowVirtualData(oCondition, bTradePlanView)
						Else
							' set the parameter fields
							ShowVirtualParameters(sString)
						End If
					End If
				End If
			Finally
				mbInit = False
			End Try

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try

	End Sub

	''' <summary>
	'''	Changed the checked state of the show all check box
	''' </summary>
	''' <remarks></remarks>
	Private Sub chkVirtualsShow_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkVirtualsShow.CheckedChanged
		Dim sNatStack As String = String.Empty

		Try
			Dim iStep As Integer
			Dim iCondition As Integer
			Dim bNext As Boolean
			Dim oCondition As ITradeCondition
			Dim sCondition As String
			Dim iVirtual As Integer

			If mdvVirtuals Is Nothing Then Exit Sub

			'If Checked is True then show only the virtuals tagged to show
			If chkVirtualsShow.Checked Then
				chkVirtualsShow.Text = TL("Show All")
				mdvVirtuals.RowFilter = "[Show] = True"
			Else
				chkVirtualsShow.Text = TL("Show Selected")
				mdvVirtuals.RowFilter = ""
			End If

			'Select the row that matches the condition
			GetCurrentSelections(iStep, iCondition, bNext)
			If iStep < 0 Or iCondition < 0 Then Exit Sub
			oCondition = moTradePlan.Steps(iStep).Conditions(iCondition)
			' Only virtual and data-compare conditions have a matching row in the virtuals list.
			If oCondition.ConditionType <> ITradeCondition.enuConditionType.VirtualCond AndAlso oCondition.ConditionType <> ITradeCondition.enuConditionType.DataCompare Then Exit Sub

			' Standard virtuals are matched by stop name. All other virtual types share the single
			' VBA_CONDITION row.
			If oCondition.VirtualType = ITradeCondition.enuVirtualType.StandardVirtual Then
				sCondition = oCondition.StopInfo.sName
			Else
				sCondition = VBA_CONDITION
			End If

			'Find the virtual and select it
			For iVirtual = 0 To mdvVirtuals.Count - 1
				' The match ignores case, and the first matching row wins.
				If StrComp(CStr(mdvVirtuals.Item(iVirtual).Item("Condition")), sCondition, CompareMethod.Text) = 0 Then
					moGridVirtuals.SelectRow(iVirtual)
					Exit For
				End If
			Next

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try
	End Sub

	''' <summary>
	'''	tdbVirtuals BeforeColUpdate event handler - used to enable/disable virtual conditions
	''' </summary>
	''' <remarks>The virtual condition that's checked is the one that populates the grids. Updates are not allowed while an add parameter dialog is active.</remarks>
	Private Sub tdbVirtuals_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbVirtuals.BeforeColUpdate
		Dim sNatStack As String = String.Empty

		Try
			If mdelAddParam Is Nothing Then

				Dim oView As DataView
				Dim oRowView As DataRowView

				'Make sure no other condition is enabled if one is being enabled.
				If StrComp("ENABLED", e.Column.DataColumn.DataField, CompareMethod.Text) = 0 Then
					'We are changing the 'Enabled' cell
					oView = New DataView(mdtVirtuals)
					oView.RowFilter = "[Enabled] = True"
					If oView.Count > 0 Then
						'One is enabled, disable it so only one is enabled
						For Each oRowView In oView
							oRowView.Item("Enabled") = False
						Next
					End If
				End If

			Else
				' Virtuals cannot be edited while an add-parameter delegate is active.
				e.Cancel = True
			End If

		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNatStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, True)
		End Try

	End Sub
#End Region

End Class
