' Decides, on each data update for one trade plan step, whether a condition of that step should
' send an order, and watches orders that were already sent. ProcessConditions is the entry point.
' It first lets OrderChanged detect a filled order or a stale one. It then asks TestVirtuals for a
' triggered stop or indicator condition, falls back to FindClosestDependent for conditions tied to
' a virtual level, and otherwise sends every immediate-order condition. OrderChanged runs once
' more at the end. The chosen condition's stop or limit offset is written before ProcessOrder
' sends it, and paper-based clients also get loss and profit stop levels pushed into the order
' notification.
Option Strict On

Imports AlbeTix.modMain
Imports AlbeTix.modLocalize
Imports OTUtility2008.modMain
Imports OTUtility2008.modMathUtils
Imports OTBrokerageUtility2008
Imports OTBrokerageUtility2008.COrderUtils
Imports OTBrokerageUtility2008.CLogUtils

Partial Public Class CTradePlanManager
	Implements AlbeTix.ITradePlanManager, AlbeTix.IOrderEventsNotify, AlbeTix.IPositionEventsNotify, AlbeTix.IOTDataNotifyTicks, AlbeTix.INSAnalyzeNotify

	''' <summary>
	''' Returns True only when OrderChanged finds a satisfied condition on a filled step, with
	''' nNextStep then set from that condition. Otherwise it returns False, including when sending
	''' fails. Both record indices must lie in 0..NumRec-1, or nothing is done.
	''' </summary>
	Private Function ProcessConditions(ByVal oTradePlan As AlbeTix.ITradePlan, ByVal nStep As Integer, ByVal sAccountName As String, ByVal fInitialQuantity As Single, ByVal nStepStartRec As Integer, ByVal nCurrentRec As Integer, ByVal oCurrentStep As AlbeTix.ITradeStep, ByVal oDP As AlbeTix.CNSDPBase, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, ByVal bLong As Boolean, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByVal oNotification As AlbeTix.IOrderNotification, ByVal dCurrentClose As Double, ByRef nNextStep As Integer, ByRef bInitialOrderRejected As Boolean) As Boolean
		' DESCRIPTION: This function will be continually called over the life of the trade as the client is processing both historical and real time data. This function updates the conditions to the latest date on every call and then checks to see if the conditions are satisfied. If they are, then we send an order to the server

		Dim oTradeCondition, oVirtualCondition As AlbeTix.ITradeCondition

		' Nothing is evaluated while the manager is being torn down, and the Boolean result stays
		' at its default of False.
		If mbDisposing Then
			Return False
		End If

		If oDP IsNot Nothing Then

			If oDP.NumRec > 0 Then

				If nStepStartRec >= 0 And nStepStartRec <= oDP.NumRec - 1 Then

					If nCurrentRec >= 0 And nCurrentRec <= oDP.NumRec - 1 Then

						' Make sure that no orders have been submitted or satisfied yet...
						If OrderChanged(oCurrentStep, oDP, nStepStartRec, nCurrentRec, sAccountName, nNextStep) Then Return True

						' Only this function will attempt to find the next virtual condition that equals the stop level in the tick data.
						oVirtualCondition = TestVirtuals(oTradePlan, oCurrentStep, nStep, nStepStartRec, nCurrentRec, oDP, dInitialOrderLevel, dRecentOrderLevel, bLong, anLongScore, anShortScore, oNotification, dCurrentClose)

						' Virtual-dependent conditions are looked at only when TestVirtuals chose
						' nothing, so a directly triggered stop or indicator condition takes
						' priority over them.
						If oVirtualCondition Is Nothing Then
							' Only call if there is not another trigger from testvirtuals
							oVirtualCondition = FindClosestDependent(oTradePlan, oCurrentStep, nStep, nStepStartRec, nCurrentRec, oDP, dInitialOrderLevel, dRecentOrderLevel, bLong, anLongScore, anShortScore, dCurrentClose)
						End If

						' So if there's one condition that should be chosen, then we're going to send that order - if there is not, then we check the conditions to see if any trigger a trade.
						If oVirtualCondition IsNot Nothing Then
							' A failed send ends the call before the second OrderChanged check.
							' Only a failure on the first step (nStep = 0) flags the initial order
							' as rejected.
							If Not ProcessOrder(sAccountName, fInitialQuantity, nStepStartRec, dInitialOrderLevel, dRecentOrderLevel, dCurrentClose, oCurrentStep, oVirtualCondition, oDP) Then
								bInitialOrderRejected = (nStep = 0)
								Return False
							End If
							If moClient.PaperBased Then CType(oVirtualCondition, AlbeTix.ITradePlanOrder).ReplacePlaced = False
						Else
							' When no virtual condition was chosen, every immediate-order
							' condition in the step is sent on this call. The loop stops at the
							' first one that fails to send, so the conditions after it stay
							' unsent.
							For Each oTradeCondition In oCurrentStep.Conditions
								If oTradeCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.otImmediateOrder Then
									If Not ProcessOrder(sAccountName, fInitialQuantity, nStepStartRec, dInitialOrderLevel, dRecentOrderLevel, dCurrentClose, oCurrentStep, oTradeCondition, oDP) Then
										bInitialOrderRejected = (nStep = 0)
										Return False
									End If
									If moClient.PaperBased Then CType(oTradeCondition, AlbeTix.ITradePlanOrder).ReplacePlaced = False
								End If
							Next oTradeCondition
						End If

						' Check If Order Changed After Advancing Virtual Condition
						If OrderChanged(oCurrentStep, oDP, nStepStartRec, nCurrentRec, sAccountName, nNextStep) Then Return True
					End If
				End If
			End If
		End If

	End Function

	''' <summary>
	''' Scans the step's stop-breach and indicator-break conditions that are not virtual-dependent,
	''' and returns the one to advance or Nothing. Among triggered conditions, the one at the
	''' earliest record wins, and a tie on the same record goes to the level nearest that bar's
	''' open. A VBA virtual that tests true replaces the current choice. It returns Nothing at once
	''' if the plan becomes inactive during the scan.
	''' </summary>
	Private Function TestVirtuals(ByVal oTradePlan As AlbeTix.ITradePlan, ByVal oCurrentStep As AlbeTix.ITradeStep, ByVal nStep As Integer, ByVal nStepStartRec As Integer, ByVal nCurrentRec As Integer, ByVal oDP As AlbeTix.CNSDPBase, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, ByVal bLong As Boolean, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByVal oNotification As AlbeTix.IOrderNotification, ByVal dCurrentClose As Double) As AlbeTix.ITradeCondition

		' Check If Virtual Condition Was Triggered.
		' New code to find the virtual condition that was touched.

		Dim oVirtualCondition, oCondition As AlbeTix.ITradeCondition, nCurrentCondRec, nCondStartRec, nCondTestRec, i As Integer
		Dim dImmOffset, dVirtualStopLevel As Double
		Dim nScaledTickStopDistance As Single
		Dim bCondSatisfied As Boolean
		Dim dLastPrice As Double
		Dim sError As String
		Dim nTickOffset, nTickStopDistance As Integer
		Dim bImmFound As Boolean
		Dim dImmediateBestStopLevel As Double
		Dim dLastBarVolume As Double
		Dim bLast As Boolean

		If mbDisposing Then
			Return Nothing
		End If

		If moClient Is Nothing Then Return Nothing

		' nCurrentCondRec holds the record of the best trigger so far. Because it starts at the
		' current record, a trigger reported at a later record is never chosen.
		nCurrentCondRec = nCurrentRec
		nCondTestRec = nCurrentRec

		For i = 0 To oCurrentStep.NumConditions - 1

			If moClient.PaperBased Then
				' Paper-based runs let pending events run between conditions. Since that can
				' change the plan's state, Active is checked again right after.
				goProcess.DoEvents(True)
			End If

			If Not oTradePlan.Active Then Exit Function

			oCondition = oCurrentStep.ConditionByIndex(i)
			nCondTestRec = nCurrentRec

			If oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.otStopLevelBreached Or oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.otIndicatorBreak Then
				If Not IsVirtualDependent(oCondition) Then
					' A condition edited after the step began is evaluated only from the bar that
					' matches its edit date; otherwise it is evaluated from the step's first bar.
					' A negative start record, or one after the current record, skips the
					' condition.
					If oCondition.DateModified > oCurrentStep.StartDate Then
						nCondStartRec = FindRecordByDate(oDP, oCondition.DateModified)
					Else
						nCondStartRec = nStepStartRec
					End If
					If nCondStartRec >= 0 And nCurrentRec >= nCondStartRec Then

						If oCondition.VirtualType = AlbeTix.ITradeCondition.enuVirtualType.otVirtualOff Then

							' Conditions whose order is being adjusted are left out of this pass.
							If Not CType(oCondition, AlbeTix.ITradePlanOrder).Adjusting Then

								bCondSatisfied = False

								If moClient.PaperBased AndAlso moOTUtility.SimMode Then

									' In simulated paper mode the tick-level test is used only on
									' the bar where the condition starts, and later bars use the
									' bar-based TestStop.
									If nCondStartRec = nCurrentRec Then
										bCondSatisfied = oCondition.TestTickStop(oDP, moOTUtility.IndicatorLib, bLong, nCondStartRec, anLongScore, anShortScore, nCondTestRec, dInitialOrderLevel, dRecentOrderLevel, dCurrentClose, dVirtualStopLevel, dImmOffset, nScaledTickStopDistance, bImmFound, nTickOffset)
									Else
										bCondSatisfied = oCondition.TestStop(oDP, moOTUtility.IndicatorLib, bLong, nCondStartRec, anLongScore, anShortScore, nCondTestRec, dInitialOrderLevel, dRecentOrderLevel, dVirtualStopLevel, dImmOffset, bImmFound, nScaledTickStopDistance, nTickStopDistance)
									End If

								Else
									bCondSatisfied = oCondition.TestTickStop(oDP, moOTUtility.IndicatorLib, bLong, nCondStartRec, anLongScore, anShortScore, nCondTestRec, dInitialOrderLevel, dRecentOrderLevel, dCurrentClose, dVirtualStopLevel, dImmOffset, nScaledTickStopDistance, bImmFound, nTickOffset)
								End If

								If bCondSatisfied Then
									LogIt(String.Format("{0}, {1}: Virtual {2} triggered (Threshold: {3}, DateTriggered: {4}, TriggerLevel: {5}, LastPrice: {6})", oTradePlan.Symbol, oTradePlan.Exchange, CType(oCondition.Stop, AlbeTix.CPlottableBase).Name, nScaledTickStopDistance, oDP.Date(nCondTestRec), dVirtualStopLevel, dCurrentClose), CLogUtils.enuLogFrequency.otLogDaily)
									' Example: the best so far is at record 50 with level 101, and
									' bar 50 opens at 100. A new trigger on record 50 at 99.5 is
									' 0.5 from the open against 1.0, so it replaces the best. A
									' trigger on record 49 replaces it outright, and one on record
									' 51 is ignored.
									If nCondTestRec <= nCurrentCondRec Then
										If dVirtualStopLevel > 0 And bImmFound Then
											If nCondTestRec = nCurrentCondRec And dImmediateBestStopLevel > 0 Then
												dLastPrice = oDP.Open(nCondTestRec)
												dLastBarVolume = System.Math.Abs(dVirtualStopLevel - dLastPrice)
												bLast = (dLastBarVolume < System.Math.Abs(dImmediateBestStopLevel - dLastPrice))
											Else
												bLast = True
											End If
										Else
											' When the test gives no positive level or no
											' immediate trigger, the condition is taken only while
											' no level has been chosen yet.
											bLast = (dImmediateBestStopLevel = 0)
										End If
										If bLast Then
											LogIt(String.Format("{0}, {1}: Virtual {2} chosen for advancement (Trade Plan: {3}, DateTriggered: {4}, TriggerLevel: {5})", oTradePlan.Symbol, oTradePlan.Exchange, CType(oCondition.Stop, AlbeTix.CPlottableBase).Name, oTradePlan.TradePlanBase, oDP.Date(nCondTestRec), dVirtualStopLevel), CLogUtils.enuLogFrequency.otLogDaily)
											oVirtualCondition = oCondition
											dImmediateBestStopLevel = dVirtualStopLevel
											nCurrentCondRec = nCondTestRec
										End If
									End If
								Else
									If Not bImmFound AndAlso IsVirtualDependent(oCondition) Then
										If CType(oCondition, AlbeTix.ITradePlanOrder).OrderSubmitted Then
											If Not moClient.CancelOrder(CType(oCondition, AlbeTix.ITradePlanOrder).OrderNumber, sError) Then
												LogIt(String.Concat(String.Format("{0}, {1}: Could not cancel order on condition tied to virtual level (Trade Plan: {2})!", oTradePlan.Symbol, oTradePlan.Exchange, oTradePlan.TradePlanBase), vbCrLf, "Error was: ", sError), CLogUtils.enuLogFrequency.otLogDaily)
											End If
										End If
									End If
									LogIt(String.Format("{0}, {1}: Virtual {2} tested (Trade Plan: {3}, Threshold: {4}, LastBarDate: {5}, StopLevel: {6}, LastPrice: {7}, Active: {8})", oTradePlan.Symbol, oTradePlan.Exchange, oCondition.StopInfo.sName, oTradePlan.TradePlanBase, nScaledTickStopDistance, oDP.Date(nCondTestRec), dVirtualStopLevel, dCurrentClose, bImmFound), CLogUtils.enuLogFrequency.otLogDaily)
								End If

								' For paper-based clients, a long position's loss stop in the
								' notification only moves up and its profit stop only moves down;
								' a short position's move the other way. A level equal within
								' 0.00001 also counts as a move, and a stored level of zero or
								' less is replaced outright. Example: long, stored loss stop 95.0,
								' new level 96.0 gives 96.0.
								If moClient.PaperBased And dVirtualStopLevel > 0 And bImmFound Then
									If oCondition.Stop.StopLossType Then

										If oNotification.LossStopLevel <= 0 Then
											oNotification.LossStopLevel = dVirtualStopLevel
										ElseIf bLong And CompareDoubles(dVirtualStopLevel, oNotification.LossStopLevel, 0.00001) >= 0 Then
											oNotification.LossStopLevel = dVirtualStopLevel
										ElseIf Not bLong And CompareDoubles(dVirtualStopLevel, oNotification.LossStopLevel, 0.00001) <= 0 Then
											oNotification.LossStopLevel = dVirtualStopLevel
										End If

									Else
										If oNotification.ProfitStopLevel <= 0 Then
											oNotification.ProfitStopLevel = dVirtualStopLevel
										ElseIf bLong And CompareDoubles(dVirtualStopLevel, oNotification.ProfitStopLevel, 0.00001) <= 0 Then
											oNotification.ProfitStopLevel = dVirtualStopLevel
										ElseIf Not bLong And CompareDoubles(dVirtualStopLevel, oNotification.ProfitStopLevel, 0.00001) >= 0 Then
											oNotification.ProfitStopLevel = dVirtualStopLevel
										End If

									End If
								End If

							End If
						Else
							' A VBA virtual that tests true becomes the choice without the record
							' comparison and clears the best level. A later stop-type trigger at
							' or before its record can then still replace it.
							If oCondition.VirtualType = AlbeTix.ITradeCondition.enuVirtualType.otVirtualVBA Then
								If oCondition.TestVBA(oDP, moOTUtility.IndicatorLib, moOTUtility.Mode, nStep, i, nCondStartRec, anLongScore, anShortScore, nCondTestRec) Then
									oVirtualCondition = oCondition
									dImmediateBestStopLevel = 0
									nCurrentCondRec = nCondTestRec
								End If
							End If
						End If
					End If
				End If
			End If
		Next i

		If oVirtualCondition IsNot Nothing Then
			' Stop-on-quote orders take the winning level as a price-offset stop, and that level
			' is 0 when a VBA virtual won.
			If CType(oVirtualCondition, AlbeTix.ITradePlanOrder).OrderType = AlbeTix.IOrder.enuOrderType.otStopOnQuoteOrder Then
				CType(oVirtualCondition, AlbeTix.ITradePlanOrder).StopOffset = dImmediateBestStopLevel
				CType(oVirtualCondition, AlbeTix.ITradePlanOrder).StopOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.otPriceOffset
			End If
		End If

		Return oVirtualCondition

	End Function

	''' <summary>
	''' Among virtual-dependent conditions, keeps the one with the best level. For loss stops a long
	''' position prefers the highest level and a short the lowest; for profit stops the reverse. The
	''' first positive, immediate level found while the market is open is taken without comparison.
	''' Each condition that becomes the choice gets its stop or limit offset overwritten with its
	''' level, even if a later condition then replaces it.
	''' </summary>
	Private Function FindClosestDependent(ByVal oTradePlan As AlbeTix.ITradePlan, ByVal oCurrentStep As AlbeTix.ITradeStep, ByVal nStep As Integer, ByVal nStepStartRec As Integer, ByVal nCurrentRec As Integer, ByVal oDP As AlbeTix.CNSDPBase, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, ByVal bLong As Boolean, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByVal dCurrentClose As Double) As AlbeTix.ITradeCondition
		Dim i, nCondStartRec, nCondTestRec As Integer
		Dim oVirtualCondition, oCondition As AlbeTix.ITradeCondition
		Dim bCondSatisfied, bMarketClosed, bImmFound As Boolean
		Dim dVirtualStopLevel, dDependentLossLevel, dImmOffset As Double
		Dim nScaledTickStopDistance As Single
		Dim nTickOffset As Integer

		For i = 0 To oCurrentStep.NumConditions - 1

			' Get Out If Not Active
			If Not oTradePlan.Active Then Exit Function

			' Get The Condition
			oCondition = oCurrentStep.Conditions(i)

			' Not Virtual, Carry On
			If Not IsVirtualDependent(oCondition) Then Continue For

			' Initial Record
			nCondTestRec = nCurrentRec

			' No Condition Satisfied Yet
			bCondSatisfied = False

			' Find Trigger Level For Latest Time Of Each Virtual Condition
			If oCondition.DateModified > oCurrentStep.StartDate Then
				nCondStartRec = FindRecordByDate(oDP, oCondition.DateModified)
			Else
				nCondStartRec = nStepStartRec
			End If

			' The test's Boolean result is not used; only the level, the immediate flag and the
			' tick offset it leaves are read below.
			oCondition.TestTickStop(oDP, moOTUtility.IndicatorLib, bLong, nCondStartRec, anLongScore, anShortScore, nCondTestRec, dInitialOrderLevel, dRecentOrderLevel, dCurrentClose, dVirtualStopLevel, dImmOffset, nScaledTickStopDistance, bImmFound, nTickOffset)

			' The market counts as closed when the current record is at or before nTickOffset. The
			' exception is the 100-day backtest profile when the clock is more than 15 minutes
			' past the close date built from the current bar's date.
			bMarketClosed = (nCurrentRec <= nTickOffset AndAlso Not ((goWorld.ProfileMode = AlbeTix.enuProfileMode.otBack100Days) And Now > CType(oDP, AlbeTix.COTDPBase).TradePeriodPC.MakeCloseDate(oDP.Date(nCurrentRec)).AddMinutes(15)))

			If dVirtualStopLevel > 0 And bImmFound And Not bMarketClosed Then
				' Example: long position, and the first candidate loss stop at 95 is taken. A
				' second loss stop at 96 beats it (96 > 95) and becomes the choice, while one at
				' 94 does not.
				If dDependentLossLevel > 0 Then
					If bLong Then
						If oCondition.Stop.StopLossType Then
							bCondSatisfied = dVirtualStopLevel > dDependentLossLevel
						Else
							bCondSatisfied = dVirtualStopLevel < dDependentLossLevel
						End If
					Else
						If oCondition.Stop.StopLossType Then
							bCondSatisfied = dVirtualStopLevel < dDependentLossLevel
						Else
							bCondSatisfied = dVirtualStopLevel > dDependentLossLevel
						End If
					End If
				Else
					bCondSatisfied = True
				End If
			End If

			If bCondSatisfied Then
				LogIt(String.Format("{0}, {1}: Virtual stop {2} with dependent order chosen for order submission (Trade Plan: {3}, Threshold: {4}, DateTriggered: {5}, TriggerLevel: {6}, CurrentClose: {7})", oTradePlan.Symbol, oTradePlan.Exchange, CType(oCondition.Stop, AlbeTix.CPlottableBase).Name, oTradePlan.TradePlanBase, nScaledTickStopDistance, oDP.Date(nCondTestRec), dVirtualStopLevel, dCurrentClose), CLogUtils.enuLogFrequency.otLogDaily)
				If IsStopOrder(CType(oCondition, AlbeTix.ITradePlanOrder).OrderType) Then CType(oCondition, AlbeTix.ITradePlanOrder).StopOffset = dVirtualStopLevel
				If IsLimitOrder(CType(oCondition, AlbeTix.ITradePlanOrder).OrderType) Then CType(oCondition, AlbeTix.ITradePlanOrder).LimitOffset = dVirtualStopLevel
				oVirtualCondition = oCondition
				dDependentLossLevel = dVirtualStopLevel
			Else
				LogIt(String.Format("{0}, {1}: Virtual stop {2} with dependent order not chosen for order submission (Trade Plan: {3}, Threshold: {4}, DateTriggered: {5}, TriggerLevel: {6}, CurrentClose: {7})", oTradePlan.Symbol, oTradePlan.Exchange, CType(oCondition.Stop, AlbeTix.CPlottableBase).Name, oTradePlan.TradePlanBase, nScaledTickStopDistance, oDP.Date(nCondTestRec), dVirtualStopLevel, dCurrentClose), CLogUtils.enuLogFrequency.otLogDaily)
			End If

		Next i

		Return oVirtualCondition

	End Function

	''' <summary>
	''' Returns True only on a step with a filled order, after stamping the first satisfied
	''' condition with the current bar's date and setting nNextStep from it. On a step with a
	''' submitted order it cancels a non-market order that has outlived its time limit and returns
	''' False.
	''' </summary>
	Private Function OrderChanged(ByVal oCurrentStep As AlbeTix.ITradeStep, ByVal oDP As AlbeTix.CNSDPBase, ByVal nStepStartRec As Integer, ByVal nCurrentRec As Integer, ByVal sAccountName As String, ByRef nNextStep As Integer) As Boolean

		' Check the time on a generic order that has a time limit on it. If the order is too old then we cancel it because it is stale and has taken too long to fill

		Dim nTimeLimit, nTimeAge As Integer
		Dim oCondition, oTimedCondition As AlbeTix.ITradeCondition
		Dim oTradePlanDP As AlbeTix.IOTDP
		Dim oAlert As OTBrokerageUI2008.frmAlert
		Dim sError As String

		If oDP Is Nothing Then Exit Function
		If oDP.NumRec < 0 Then Exit Function

		If oCurrentStep.HasFilledOrder Then
			For Each oCondition In oCurrentStep.Conditions
				If oCondition.Satisfied Then
					oCondition.DateSatisfied = oDP.Date(nCurrentRec)
					nNextStep = oCondition.NextStep
					Return True
				End If
			Next oCondition
		ElseIf oCurrentStep.HasSubmittedOrder Then
			For Each oCondition In oCurrentStep.Conditions
				' When several submitted non-market conditions exist, the last one in the list
				' supplies both the time limit and the order to cancel.
				If CType(oCondition, AlbeTix.ITradePlanOrder).OrderSubmitted And Not IsMarketOrder(CType(oCondition, AlbeTix.ITradePlanOrder).OrderType) Then
					nTimeLimit = CType(oCondition, AlbeTix.ITradePlanOrder).TimeLimit
					oTimedCondition = oCondition
				End If
			Next oCondition
			If nTimeLimit > 0 Then
				oTradePlanDP = CType(oDP, AlbeTix.IOTDP)
				' The age counts TBO units from the step's first bar, both ends included. TBO 10
				' at the start and 12 now gives 3, which exceeds a limit of 2 and cancels the
				' order. A limit of zero or less never cancels.
				nTimeAge = oTradePlanDP.TBO(nCurrentRec) - oTradePlanDP.TBO(nStepStartRec) + 1
				If nTimeAge > nTimeLimit Then
					' Order Has Been In Too Long - Toss It
					If Not moClient.CancelOrder(CType(oTimedCondition, AlbeTix.ITradePlanOrder).OrderNumber, sError) Then
						' A failed cancel only shows an alert with the returned error text for 60;
						' the step is not advanced here.
						oAlert = New OTBrokerageUI2008.frmAlert
						oAlert.ShowAlert(TL("Canceling Order Failed!"), TL("Canceling Trade Plan Order for '%1' failed with reason: '%2'.", oDP.Symbol, LTrim(sError)), 60)
					End If
				End If
			End If
		End If

	End Function

End Class
