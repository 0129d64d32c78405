' Implements the stop-adjustment, stop-conversion, stop-list refresh, account cleanup and
' template-handling members of the trade-plan manager interface. The stop members follow one
' pattern: check that oDP has records and the manager is not disposing, fetch the active trade
' plan for that symbol, index the step and condition, read the last bar from the data manager, and
' recalculate the stop from either the plan's initial or its recent order level. AdjustStop marks
' a condition as adjusting and saves its prior modification date. ReplaceStop later either commits
' the new level or rolls back using those saved values, then clears the adjusting flag. The
' template members work on files under the template path with the template extension, and
' mcolAllStops, which UpdateSDKCollections rebuilds, is passed to the clone, binary-read and
' editor calls.
#Region "Imports..."
Imports AlbeTix
Imports OTUtility2008
Imports OTBrokerageUtility2008
Imports System.IO

#End Region
Partial Public Class CTradePlanManager
	Implements ITradePlanManager
	Implements IOrderEventsNotify
	Implements IPositionEventsNotify
	Implements IOTDataNotifyTicks
	Implements INSAnalyzeNotify

#Region "ITradePlanManager Interface"

	''' <summary>
	''' Recalculates one stop condition's parameter, or its threshold when bThreshold is set,
	''' passing fStopLevel or fThreshold by reference into the stop's calculation. It returns
	''' without doing anything when oDP is null or empty, during disposal, when there is no active
	''' plan, or when the plan is completed.
	''' </summary>
	Private Sub AdjustStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer, ByVal bThreshold As Boolean, ByRef fThreshold As Single, ByRef fStopLevel As Single) Implements ITradePlanManager.AdjustStop
		Dim bShowing As Boolean
		Dim dtBar As DateTime
		Dim dOrderLevel As Double
		Dim nCurrentBar As Integer
		Dim fAdjustedPrice As Single

		Dim oTradePlan As ITradePlan
		Dim oStep As ITradeStep
		Dim oCondition As ITradeCondition

		If Not oDP Is Nothing Then
			If oDP.NumRec <= 0 Then Exit Sub
			If mbDisposing Then Exit Sub

			oTradePlan = Me.GetActiveTradePlan(oDP, bShowing, -1, -1)
			If Not oTradePlan Is Nothing Then
				If Not oTradePlan.Completed Then
					oStep = oTradePlan.Steps(nStep)
					oCondition = oStep.Conditions(nStopIndex)

					moDataManager.GetLastBarInfo(oDP, nCurrentBar, dtBar, dOrderLevel)
					' The initial order level is used only when the condition asks for it and the
					' plan actually has a positive one. For example, with InitialOrderLevel 0 the
					' recent order level at the current bar is used instead.
					If oCondition.UseInitialOrderLevel And oTradePlan.InitialOrderLevel > 0 Then 'TTP 2314
						fAdjustedPrice = oTradePlan.InitialOrderLevel
					Else
						fAdjustedPrice = oTradePlan.GetRecentOrderLevel(oDP, nCurrentBar)
					End If

					' Only the first call of an adjusting session copies DateModified into
					' PriorDateModified, so repeated calls keep the original date that ReplaceStop
					' restores on failure. Threshold-only calls leave the dates untouched.
					If Not oCondition.Adjusting Then
						oCondition.Adjusting = True
						If Not bThreshold Then oCondition.PriorDateModified = oCondition.DateModified
					End If

					If Not bThreshold Then
						' The condition is stamped with the last bar's date before the stop is
						' recalculated, which is why a failed ReplaceStop restores DateModified
						' from PriorDateModified.
						oCondition.DateModified = oDP.Date(nCurrentBar)
						oCondition.Stop.CalculateParam(fAdjustedPrice, fStopLevel, oDP, moOTUtility.IndicatorLib, nCurrentBar, nCurrentBar, oStep.IsLong)
					Else
						oCondition.Stop.CalculateThreshold(fAdjustedPrice, fThreshold, oDP, moOTUtility.IndicatorLib, nCurrentBar, nCurrentBar, oStep.IsLong)
					End If
					' The open setup or editor window is refreshed for this one condition only
					' when bShowing is set and the mode is not RT_SIM. The setup window takes
					' precedence over the editor.
					If bShowing And moOTUtility.Mode <> enuMode.RT_SIM Then 'ttp 4671
						If Not moTradePlanSetup Is Nothing Then
							moTradePlanSetup.UpdateCondition(nStep, nStopIndex)
						ElseIf Not moTradePlanEditor Is Nothing Then
							moTradePlanEditor.UpdateCondition(nStep, nStopIndex)
						End If
					End If

				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Commits a user-moved stop. It rounds the level to the tick size, recalculates the stop,
	''' checks that the new level would not fire at once, and for virtual dependent conditions
	''' replaces the broker order using the new offset. It returns True on success. On failure,
	''' sError may explain why, and the condition's date, parameters and offsets are rolled back. In
	''' both cases the adjusting state begun by AdjustStop is cleared and the plan or the open
	''' window is refreshed.
	''' </summary>
	Private Function ReplaceStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer, ByVal bThreshold As Boolean, ByRef fThreshold As Single, ByRef fStopLevel As Single, ByRef sError As String) As Boolean Implements ITradePlanManager.ReplaceStop
		Dim bShowing As Boolean
		Dim fAdjustedPrice As Single
		Dim dOrderLevel As Double
		Dim dtCompareDate As DateTime
		Dim nCurrentBar As Integer
		Dim dData As Double
		Dim fVirtualStop As Single
		Dim bAlwaysActive As Boolean
		Dim nQuantityMultiplier As Integer

		Dim oStep As ITradeStep
		Dim oCondition As ITradeCondition
		Dim bSafe As Boolean
		Dim dNewOffset As Double

		Dim oTradePlan As ITradePlan
		Dim bResult As Boolean

		If Not oDP Is Nothing Then
			If oDP.NumRec <= 0 Then Exit Function
			If mbDisposing Then Exit Function

			oTradePlan = Me.GetActiveTradePlan(oDP, bShowing, -1, -1)

			If Not oTradePlan Is Nothing Then
				If Not oTradePlan.Completed Then
					oStep = oTradePlan.Steps(nStep)
					oCondition = oStep.Conditions(nStopIndex)

					'TTP 1245-check to make sure it would not fire
					moDataManager.GetLastBarInfo(oDP, nCurrentBar, dtCompareDate, dOrderLevel)
					If oCondition.UseInitialOrderLevel And oTradePlan.InitialOrderLevel > 0 Then 'TTP 2314
						fAdjustedPrice = oTradePlan.InitialOrderLevel
					Else
						fAdjustedPrice = oTradePlan.GetRecentOrderLevel(oDP, nCurrentBar)
					End If

					' Rounding comes before the recalculation, so both the stop parameter and the
					' level passed to ReplaceOrder are tick-aligned.
					fStopLevel = COrderUtils.RoundPrice(fStopLevel, oDP.TickSize)
					If Not bThreshold Then
						oCondition.Stop.CalculateParam(fAdjustedPrice, fStopLevel, oDP, moOTUtility.IndicatorLib, nCurrentBar, nCurrentBar, oStep.IsLong)
					Else
						oCondition.Stop.CalculateThreshold(fAdjustedPrice, fThreshold, oDP, moOTUtility.IndicatorLib, nCurrentBar, nCurrentBar, oStep.IsLong)
					End If

					' Three cases decide whether the new level is accepted. An inactive plan past
					' step 0 is accepted without testing. At step 0 the fire test uses the
					' adjusted price. Later steps use the last bar's order level. bSafe is the
					' negation of that test.
					If Not oTradePlan.Active AndAlso oTradePlan.CurrentStep > 0 Then
						bSafe = True
					ElseIf oTradePlan.CurrentStep = 0 Then
						bSafe = Not oCondition.TestTickStop(oDP, Me.moOTUtility.IndicatorLib, oStep.IsLong, nCurrentBar, Nothing, Nothing, nCurrentBar, oTradePlan.InitialOrderLevel, oTradePlan.GetRecentOrderLevel(oDP, nCurrentBar), fAdjustedPrice, dNewOffset, dData, fVirtualStop, bAlwaysActive, nQuantityMultiplier)
					Else
						bSafe = Not oCondition.TestTickStop(oDP, Me.moOTUtility.IndicatorLib, oStep.IsLong, nCurrentBar, Nothing, Nothing, nCurrentBar, oTradePlan.InitialOrderLevel, oTradePlan.GetRecentOrderLevel(oDP, nCurrentBar), dOrderLevel, dNewOffset, dData, fVirtualStop, bAlwaysActive, nQuantityMultiplier)
					End If

					If bSafe Then
						' Only virtual dependent conditions need their broker order replaced; any
						' other condition succeeds as soon as its level is judged safe. The old
						' offset is kept in AdjustedOffset so the failure path can put it back.
						If (oCondition.ConditionType = ITradeCondition.enuConditionType.Dependent And COrderUtils.IsVirtualDependent(oCondition)) Then
							'use the new generated offset if virtual dependent suceeded......
							If COrderUtils.IsStopOrder(oCondition.OrderType) Then
								oCondition.AdjustedOffset = oCondition.StopOffset
								oCondition.StopOffset = dNewOffset
							End If

							If COrderUtils.IsLimitOrder(oCondition.OrderType) Then
								oCondition.AdjustedOffset = oCondition.LimitOffset
								oCondition.LimitOffset = dNewOffset
							End If
							' ReplaceOrder decides the final result. If it fails, bSafe is still
							' True, so the offset saved just above is restored in the rollback.
							bResult = ReplaceOrder(oDP, nStep, nStopIndex, fStopLevel, False, sError)
						Else
							bResult = True
						End If

					Else
						' bResult stays False on this path, so the rollback below runs with bSafe
						' False and the offsets are left alone.
						sError = TL("You cannot adjust this stop here as it will cause it to fire immediately.") & vbNewLine & TL("Please adjust it to a safer level.")

					End If
				End If
			End If

			' oCondition is only set once an active, uncompleted plan has been found. Without one,
			' the function returns False before any rollback, logging or refresh.
			If oCondition Is Nothing Then Return False

			If bResult Then
				If Not bThreshold Then oCondition.DateModified = oDP.Date(nCurrentBar)

				'TTP-3889 let the to trigger global change if there is a new date even though it can not be changed
				oCondition.Stop = oCondition.Stop

				' Every successful adjustment is logged with the symbol, exchange, stop name, plan
				' base, new level and modification date.
				CLogUtils.LogIt(String.Format("{0}, {1}: Virtual {2} adjusted by user (Trade Plan: {3}, New Stop Level: {4}, Bar Date: {5}).", _
				  oTradePlan.Symbol, _
				  oTradePlan.Exchange, _
				  oCondition.Stop.Name, _
				  oTradePlan.TradePlanBase, _
				  fStopLevel, _
				  oCondition.DateModified), CLogUtils.enuLogFrequency.Always)
			Else
				' This is the failure path, also reached when the new level would fire. It
				' restores the date saved by AdjustStop, copies the stored StopInfo parameter
				' values back over the live stop parameters, and restores the offset if one was saved.
				If Not bThreshold Then oCondition.DateModified = oCondition.PriorDateModified
				' Array.Copy copies NumParameters values, so StopInfo.afParamValues must hold at
				' least that many entries or the copy throws.
				Array.Copy(oCondition.StopInfo.afParamValues, oCondition.Stop.ArrParameterValue, oCondition.Stop.NumParameters)

				' Offsets are restored only when bSafe is True, because only on that path could
				' they have been overwritten with the new offset.
				If bSafe AndAlso COrderUtils.IsStopOrder(oCondition.OrderType) Then oCondition.StopOffset = oCondition.AdjustedOffset
				If bSafe AndAlso COrderUtils.IsLimitOrder(oCondition.OrderType) Then oCondition.LimitOffset = oCondition.AdjustedOffset
			End If
			' Setting PriorDateModified to a fixed date and clearing Adjusting ends the session,
			' so the next AdjustStop saves a fresh prior date.
			oCondition.PriorDateModified = New Date(1970, 1, 1)
			oCondition.Adjusting = False

			' A plan that is not on screen is saved through UpdateTradePlan under the client's
			' name. A plan that is on screen gets a window refresh instead, except in RT_SIM mode.
			If Not bShowing Then
				UpdateTradePlan(oTradePlan, moClient.Name)
			ElseIf moOTUtility.Mode <> enuMode.RT_SIM Then
				If Not moTradePlanSetup Is Nothing Then
					moTradePlanSetup.UpdateCondition(nStep, nStopIndex)
				ElseIf Not moTradePlanEditor Is Nothing Then
					moTradePlanEditor.UpdateCondition(nStep, nStopIndex)
				End If
			End If

			If Not bResult Then
				' After a failed replacement the chart is redrawn, so it reflects the rolled-back
				' stop.
				moOTUtility.RefreshChart(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
			End If
			Return bResult
		Else
			' Returning Nothing from a Boolean function yields False.
			Return Nothing
		End If

	End Function

	''' <summary>
	''' Opens a details window showing the computed current stop, the data value and the virtual
	''' stop for one price-based stop condition. It does nothing when bShowing is set, when no plan
	''' is found, or when the condition has no stop or a stop that is not price based.
	''' </summary>
	Private Sub ShowStopDetails(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer) Implements ITradePlanManager.ShowStopDetails
		Dim bShowing As Boolean
		Dim dCurrentStop As Double
		Dim dtBar As DateTime
		Dim dOrderLevel As Double, dData As Double
		Dim fVirtualStop As Single, nCurrentBar As Integer
		Dim nCompareBar As Integer
		Dim nQuantityMultiplier As Integer

		Dim oStep As ITradeStep
		Dim oCondition As ITradeCondition
		Dim oStopDetails As frmVirtualStopDetails
		Dim oTradePlan As ITradePlan = Nothing
		If Not oDP Is Nothing Then
			If oDP.NumRec <= 0 Then Exit Sub
			If mbDisposing Then Exit Sub


			oTradePlan = Me.GetActiveTradePlan(oDP, bShowing, -1, -1)
			If bShowing Then Exit Sub

			'also get the trade plan from the cache.....
			If moActiveCache.Contains(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType) Then oTradePlan = moActiveCache.GetPlan(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
			' A plan held in the active cache for this symbol replaces the one returned by
			' GetActiveTradePlan.
			If oTradePlan Is Nothing Then Exit Sub

			If Not oTradePlan.Completed Then
				oStep = oTradePlan.Steps(nStep)
				oCondition = oStep.Conditions(nStopIndex)

				If oCondition.Stop Is Nothing Then Exit Sub
				If Not oCondition.Stop.PriceBased Then Exit Sub

				moDataManager.GetLastBarInfo(oDP, nCurrentBar, dtBar, dOrderLevel)
				' The stop is evaluated from the bar on which the step started. When that date
				' lookup returns a negative index, the current bar is used instead.
				nCompareBar = COrderUtils.FindRecordByDate(oDP, oTradePlan.Steps(nStep).StartDate)
				If nCompareBar < 0 Then nCompareBar = nCurrentBar

				With oCondition
					' The return value of TestTickStop is ignored. Only the values it leaves in
					' dCurrentStop, dData and fVirtualStop are passed to the window.
					.TestTickStop(oDP, Me.moOTUtility.IndicatorLib, oStep.IsLong, nCompareBar, Nothing, Nothing, nCurrentBar, oTradePlan.InitialOrderLevel, oTradePlan.GetRecentOrderLevel(oDP, nCurrentBar), dOrderLevel, dCurrentStop, dData, fVirtualStop, .StopAlwaysActive, nQuantityMultiplier)
				End With

				oStopDetails = New frmVirtualStopDetails
				oStopDetails.ShowStopDetails(oCondition.Stop.Name, dCurrentStop, dData, fVirtualStop)

			End If
		End If

	End Sub

	''' <summary>
	''' Turns a virtual, price-based stop condition into a broker stop-limit order condition. Timed
	''' conditions become dependent, the order type is chosen from the stop kind and the order
	''' action, and the offset unit becomes Unit. The whole plan is then validated against the
	''' client's order support for the symbol type. If validation fails, the three changed fields
	''' are restored and False is returned.
	''' </summary>
	Private Function ConvertStopToOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByRef sError As String) As Boolean Implements ITradePlanManager.ConvertStopToOrder
		Dim bShowing As Boolean
		Dim eValidationError As ITradePlan.enuValidationError
		Dim eCurrentOrderType As IOrder.enuOrderType
		Dim eCurrentOffsetUnit As IOrder.enuOffsetUnit
		Dim eCurrentConditionType As ITradeCondition.enuConditionType
		Dim oOrderSupport As IOrderSupport

		Dim oStep As ITradeStep
		Dim oCondition As ITradeCondition
		Dim oTradePlan As ITradePlan

		If Not oDP Is Nothing Then
			If oDP.NumRec <= 0 Then Exit Function
			If mbDisposing Then Exit Function

			oTradePlan = Me.GetActiveTradePlan(oDP, bShowing, -1, -1)
			If Not oTradePlan Is Nothing Then
				If Not oTradePlan.Completed Then
					oStep = oTradePlan.Steps(nStep)
					oCondition = oStep.Conditions(nCondition)
					If oCondition.Stop Is Nothing Then
						sError = TL("There is no virtual stop to convert this condition to broker order based off this condition.")
						Return False
					Else
						If Not oCondition.Stop.PriceBased Then
							sError = TL("The stop on this virtual condition must be price based to have it translate into a broker order.")
							Return False
						End If
					End If

					'Assign the current order values so if in fail case we can switch back
					eCurrentOrderType = oCondition.OrderType
					' Only the order type, offset unit and condition type are saved, because these
					' are the only fields changed below.
					eCurrentOffsetUnit = oCondition.StopOffsetUnit
					eCurrentConditionType = oCondition.ConditionType

					'Convert the Condition to True Order condition, broker dependednt to its default brokerage order type
					If oCondition.ConditionType = ITradeCondition.enuConditionType.Timed Then oCondition.ConditionType = ITradeCondition.enuConditionType.Dependent
					' For stop-loss stops, a Buy or Cover action gives StopLimitBuy and any other
					' action gives StopLimitSell. For other stops the mapping is reversed; for
					' example, a Sell gives StopLimitBuy.
					If oCondition.Stop.StopLossType Then
						If oCondition.OrderAction = IOrder.enuOrderAction.Buy Or oCondition.OrderAction = IOrder.enuOrderAction.Cover Then
							oCondition.OrderType = IOrder.enuOrderType.StopLimitBuy
						Else
							oCondition.OrderType = IOrder.enuOrderType.StopLimitSell
						End If
					Else
						If oCondition.OrderAction = IOrder.enuOrderAction.Buy Or oCondition.OrderAction = IOrder.enuOrderAction.Cover Then
							oCondition.OrderType = IOrder.enuOrderType.StopLimitSell
						Else
							oCondition.OrderType = IOrder.enuOrderType.StopLimitBuy
						End If
					End If
					oCondition.StopOffsetUnit = IOrder.enuOffsetUnit.Unit

					oOrderSupport = moClient.OrderSupport(oDP.SymbolType)
					If Not oTradePlan.Validate(oOrderSupport, False, True, eValidationError, sError) Then
						oCondition.OrderType = eCurrentOrderType
						oCondition.StopOffsetUnit = eCurrentOffsetUnit
						oCondition.ConditionType = eCurrentConditionType
						Return False
					End If

					Return True
				End If
			End If
		End If

		' Reached when oDP is null, when there is no active plan, or when the plan is completed;
		' the returned Nothing becomes False.
		Return Nothing

	End Function
	''' <summary>
	''' Rebuilds mcolAllStops from the SDK stop collection, keeping only stops that can be created
	''' and report Compiled. It then checks every cached plan's conditions against the new list and
	''' saves each plan that EnsureConditions reports as changed, and finally passes the list to the
	''' open setup and editor windows. The progress text is set at the start and cleared at the end.
	''' </summary>
	Private Sub UpdateSDKCollections() Implements ITradePlanManager.UpdateSDKCollections
		Dim oStop As CStopBase
		Dim oTradePlan As ITradePlan
		Dim nStop As Integer
		Dim colSDKCollection As SortedList

		modMain.goProcess.ProcessMajor = TL("Updating stops in trade plans.")

		colSDKCollection = moOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.Stops)
		mcolAllStops.Clear()

		For nStop = 0 To colSDKCollection.Count - 1
			' Each stop is instantiated only to test Compiled. The list stores the original SDK
			' entry under its key, and the instance is disposed straight away.
			oStop = moOTUtility.CreateStop(colSDKCollection.GetByIndex(nStop))
			If Not oStop Is Nothing Then
				If oStop.Compiled Then mcolAllStops.Add(colSDKCollection.GetKey(nStop), colSDKCollection.GetByIndex(nStop))
			End If
			If Not oStop Is Nothing Then oStop.Dispose()
		Next nStop

		If Not moActiveCache Is Nothing Then
			For Each oTradePlan In moActiveCache.CachedPlans
				'for each plan, we need to make sure all conditions have updated stops
				'and that any stop param overrides have been cross checked.....
				If oTradePlan.EnsureConditions(mcolAllStops, moOTUtility) Then UpdateTradePlan(oTradePlan, moClient.Name)
			Next
		End If
		' The setup window's current plan is read back with GetValues, checked against the new
		' stop list, and the view is then refreshed.
		If Not moTradePlanSetup Is Nothing Then
			moTradePlanSetup.GetValues(oTradePlan)
			oTradePlan.EnsureConditions(mcolAllStops, moOTUtility)
			moTradePlanSetup.RefreshPlanView()
		End If
		If Not moTradePlanEditor Is Nothing Then moTradePlanEditor.UpdateSDKCollections(mcolAllStops, moOTUtility)

		modMain.goProcess.ProcessMajor = ""

	End Sub
	''' <summary>
	''' Deletes every stored trade plan for the account through a parameterised query, then removes
	''' the matching plans from the active cache and refreshes their charts. The account-name match
	''' in the cache is case-insensitive.
	''' </summary>
	Private Sub RemovePlansByAccount(ByVal sAccountName As String) Implements ITradePlanManager.RemovePlansByAccount
		Dim sSQL As String
		Dim oQuery As dao.QueryDef
		Dim nPlan As Integer, anCount As Integer
		Dim asSymbol() As String, asCountry() As String, asExchange() As String
		Dim aeType() As enuSymbolType
		Dim oTradePlan As ITradePlan

		' The account name is bound as a query parameter rather than concatenated into the SQL
		' text.
		sSQL = "PARAMETERS [pAccountName] Text; Delete From [TradePlans] Where [AccountName] = [pAccountName]"

		oQuery = moBrokerageDB.CreateQueryDef("", sSQL)
		oQuery.Parameters("pAccountName").Value = sAccountName
		oQuery.Execute()
		oQuery.Close()
		' Matching keys are collected first and removed in a second loop, so the cache is not
		' modified while For Each is enumerating it.
		nPlan = 0
		For Each oTradePlan In moActiveCache.CachedPlans
			If StrComp(oTradePlan.AccountName, sAccountName, CompareMethod.Text) = 0 Then
				' ReDim Preserve grows the four parallel arrays by one per match. With no matches
				' they stay Nothing, and the second loop runs zero times because nPlan is 0.
				ReDim Preserve asSymbol(nPlan), asCountry(nPlan), asExchange(nPlan), aeType(nPlan)

				asSymbol(nPlan) = oTradePlan.Symbol
				asCountry(nPlan) = oTradePlan.Country
				asExchange(nPlan) = oTradePlan.Exchange
				aeType(nPlan) = oTradePlan.SymbolType
				nPlan = nPlan + 1
			End If
		Next oTradePlan

		For anCount = 0 To nPlan - 1
			moActiveCache.Remove(asSymbol(anCount), asCountry(anCount), asExchange(anCount), aeType(anCount))
			moOTUtility.RefreshChart(asSymbol(anCount), asCountry(anCount), asExchange(anCount), aeType(anCount))
		Next

	End Sub
#End Region

#Region "Template Manipulation"

	''' <summary>
	''' Opens the template manager window, backed by a new template editor, listing the template
	''' names found on disk and passing msDefaultTemplate. Order support comes from the client when
	''' there is one, otherwise from the base order support. A modal call blocks until the window
	''' closes; a non-modal call returns True at once and leaves the window open.
	''' </summary>
	Private Function ManageTemplates(ByVal bModal As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.ManageTemplates
		If mbDisposing Then Exit Function

		Dim oOrderSupport As IOrderSupport
		Dim colNames As Specialized.StringCollection
		Dim oWinInfo As IWindowInfo

		'Get the order support
		If Not moClient Is Nothing Then
			oOrderSupport = moClient.OrderSupport(enuSymbolType.Undefined)
		Else
			oOrderSupport = COrderUtils.GetBaseOrderSupport
		End If

		' TemplateNames assigns a new collection to colNames, so colNames needs no prior
		' initialisation.
		Me.TemplateNames(colNames)

		moOTUtility.MainWindowDetails(oWinInfo)

		moTemplateManager = New frmTemplateManager
		moTemplateEditor = New frmTemplateEditor

		moTemplateManager.StartPosition = FormStartPosition.CenterScreen
		moTemplateEditor.Initialize(oOrderSupport, mcolAllStops, colNames, False, "", oWinInfo.Handle, Nothing)

		moTemplateManager.Initialize(moTemplateEditor, False, oWinInfo.Handle)

		moTemplateManager.UpdateTemplateList(colNames, msDefaultTemplate)

		If bModal Then
			' Closing the dialog ends the session: OnSessionClosed shuts the editor down and clears
			' both fields. The dialog itself is released here.
			Dim oManager As frmTemplateManager = moTemplateManager
			' A local reference is used because closing the session clears moTemplateManager while
			' the dialog is still being shown.
			oManager.ShowDialog()
			oManager.Dispose()
		Else
			moTemplateManager.Show()
		End If

		Return True

	End Function

	''' <summary>
	''' Checks a template and writes it to disk. It fails, setting sError, when the template is
	''' missing, has no name, or its name matches an existing template file name.
	''' </summary>
	Private Function SaveTemplate(ByVal oTemplate As ITradePlanTemplate, ByRef sError As String) As Boolean Implements ITradePlanManager.SaveTemplate
		If mbDisposing Then Exit Function

		If oTemplate Is Nothing Then
			sError = TL("Template object is not set!")
			Return False
		Else
			If oTemplate.TemplateName Is Nothing OrElse oTemplate.TemplateName.Length = 0 Then
				sError = TL("No template name specified on the template object!")
				Return False
			End If
		End If

		Dim colNames As Specialized.StringCollection
		Me.TemplateNames(colNames)

		' Duplicate names are rejected. For example, saving a template named Breakout when the
		' folder already holds a Breakout template file returns False.
		If colNames.Contains(oTemplate.TemplateName) Then
			sError = TL("A trade plan template already exists for the name '%1'.", oTemplate.TemplateName)
			Return False
		End If

		' StringCollection.Contains compares names exactly, so a name that differs only in case
		' passes the check above and, on a case-insensitive file system, reaches UpdateTemplate
		' here.
		Dim oFile As New FileInfo(CTradePlanUtils.TemplatePath & oTemplate.TemplateName & CTradePlanUtils.TemplateExtension)
		If oFile.Exists() Then
			UpdateTemplate(oTemplate)
		Else
			SaveNewTemplate(oTemplate)
		End If

		Return True

	End Function

	Private Function EmptyTemplate() As ITradePlanTemplate Implements ITradePlanManager.EmptyTemplate
		'Return an empty template object
		Return New CTradePlanTemplate
	End Function


	''' <summary>
	''' Builds a starter template and opens it modally in a new template editor. The template's long
	''' plan has a first step with one independent buy condition that leads to an empty second step,
	''' and its short plan is a clone of the long plan. The method returns True unless the manager
	''' is disposing.
	''' </summary>
	Private Function CreateTemplate(ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTemplate
		Dim colNames As Specialized.StringCollection
		Dim oOrderSupport As IOrderSupport
		Dim oWinInfo As IWindowInfo

		Dim oTemplate As ITradePlanTemplate = New CTradePlanTemplate
		Dim oTradePlan As ITradePlan = New CTradePlan
		Dim oFirstStep As ITradeStep = New CTradeStep
		Dim oCondition As ITradeCondition = New CTradeCondition
		Dim oSecondStep As ITradeStep = New CTradeStep

		If mbDisposing Then Exit Function

		oOrderSupport = COrderUtils.GetBaseOrderSupport()

		'Set Appropriate Parameters for Trade Plan
		oTradePlan.InitialQuantity = 100 'TT 1488; Always should be 100% not the 5000 generated by last line: DefaultQuantity

		'Set Appropriate Parameters for Trade Step
		oFirstStep.QuantityPercent = 0

		'Set Appropriate Parameters for Trade Conditions
		oCondition.ConditionType = ITradeCondition.enuConditionType.Independent
		oCondition.OrderType = IOrder.enuOrderType.LimitMarket
		oCondition.OrderTIF = IOrder.enuTimeInForce.GoodTillCanceled
		oCondition.OrderRoute = oOrderSupport.DefaultRoute
		oCondition.QuantityPercent = COrderUtils.DefaultQuantity
		oCondition.OrderAction = IOrder.enuOrderAction.Buy
		oCondition.NextStep = 1 'Force a circular linkage

		'Leave an empty condition with order not set: TTP 2804
		'Add this condition to the first step
		oFirstStep.AddCondition(oCondition)

		'Add Steps to the Trade Plan
		oTradePlan.AddTradeStep(oFirstStep)
		oTradePlan.AddTradeStep(oSecondStep)

		'Ensure the steps is correct after adding.
		oTradePlan.EnsureNextStep(oFirstStep, oCondition, oSecondStep)

		'Add Plans to the Template
		oTemplate.LongPlan = oTradePlan
		'clone it so that they are different if not already the same
		oTemplate.ShortPlan = oTradePlan.Clone(mcolAllStops, moOTUtility)

		'Detect if names are dups ttp-4005
		Me.TemplateNames(colNames)

		'Detect for main window, not to lock it up
		moOTUtility.MainWindowDetails(oWinInfo)

		'Edit Template (using template editor window)
		moTemplateEditor = New frmTemplateEditor()
		moTemplateEditor.StartPosition = FormStartPosition.CenterScreen
		Call moTemplateEditor.Initialize(oOrderSupport, mcolAllStops, colNames, False, "", oWinInfo.Handle, Nothing)
		moTemplateEditor.EditTemplate(oTemplate, 0, 0, True, True, ITradePlan.enuEntryType.ActualBasis, oTemplate.CopyLongPlan(mcolAllStops, moOTUtility), True)
		' ShowDialog blocks until editing ends, so the editor is disposed and moTemplateEditor is
		' cleared only after the window closes.
		moTemplateEditor.ShowDialog()

		moTemplateEditor.Dispose()
		moTemplateEditor = Nothing

		Return True

	End Function

	''' <summary>
	''' Lists the files in the template folder that match the template extension and returns their
	''' names without the extension. An empty folder gives an empty, non-null collection.
	''' </summary>
	Private Sub TemplateNames(ByRef colTemplates As Specialized.StringCollection) Implements ITradePlanManager.TemplateNames
		Dim sTemplate As String

		colTemplates = New Specialized.StringCollection()

		' Dir with a pattern starts a new search, and Dir() with no arguments returns the next
		' match, ending with an empty string. Because this search state is shared, no other Dir
		' call may run inside the loop.
		sTemplate = Dir(CTradePlanUtils.TemplatePath & "*" & CTradePlanUtils.TemplateExtension)
		Do While Len(sTemplate) > 0
			colTemplates.Add(Path.GetFileNameWithoutExtension(sTemplate))
			sTemplate = Dir()
		Loop

	End Sub

	Private Function TradePlanTemplate(ByVal sTemplateName As String) As ITradePlanTemplate Implements ITradePlanManager.TradePlanTemplate
		Return LoadTemplate(sTemplateName)
	End Function

	''' <summary>
	''' Reads a template from the stream with empty symbol fields, undefined symbol type and
	''' periodicity, and 0 for the numeric argument, resolving stops through mcolAllStops.
	''' </summary>
	Private Function TemplateFromBinary(ByVal oBin As System.IO.BinaryReader) As ITradePlanTemplate Implements ITradePlanManager.TemplateFromBinary
		Dim oTemplate As ITradePlanTemplate

		oTemplate = New CTradePlanTemplate
		oTemplate.FromBinary("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 0, mcolAllStops, moOTUtility, oBin)

		Return oTemplate
	End Function

	''' <summary>
	''' Reads a plan in the same way as TemplateFromBinary, with blank symbol details and stops
	''' resolved through mcolAllStops.
	''' </summary>
	Private Function TradePlanFromBinary(ByVal oBin As System.IO.BinaryReader) As ITradePlan Implements ITradePlanManager.TradePlanFromBinary
		Dim oPlan As ITradePlan

		oPlan = New CTradePlan
		oPlan.FromBinary("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 0, mcolAllStops, moOTUtility, oBin)

		Return oPlan
	End Function
	''' <summary>
	''' Converts a plan stored in an older binary format. The version label, compared
	''' case-insensitively through ToUpper, selects a reader that fills oPlan and the paired writer
	''' that is then called on it. An unrecognised label returns Nothing.
	''' </summary>
	Private Function TradePlanFromPriorBinary(ByVal oBin As System.IO.BinaryReader, sVersionFrom As String) As ITradePlan Implements ITradePlanManager.TradePlanFromPriorBinary
		Dim oPlan As ITradePlan

		oPlan = New CTradePlan()
		Select Case sVersionFrom.ToUpper
			Case "2007 PR2C"
				TradePlanFromBinary2007PR3A("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 1, moOTUtility, oBin, oPlan)
				TradePlanToBinary2007PR3A(oPlan, False, Nothing)
			Case "2007 PR3D"
				TradePlanFromBinary2007PR3E("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 1, moOTUtility, oBin, oPlan)
				TradePlanToBinary2007PR3E(oPlan, False, Nothing)
			Case "2007 PR3E"
				TradePlanFromBinary2007PR3I("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 1, moOTUtility, oBin, oPlan)
				TradePlanToBinary2007PR3I(oPlan, False, Nothing)
			Case "2007 PR3I"
				TradePlanFromBinary2007PR3K("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 1, moOTUtility, oBin, oPlan)
				TradePlanToBinary2007PR3K(oPlan, False, Nothing)
			Case Else
				oPlan = Nothing
		End Select

		Return oPlan
	End Function

	''' <summary>
	''' Both guards return Nothing, so callers must handle a null result when moOTUtility is not set
	''' or no template is given.
	''' </summary>
	Private Function CloneTemplate(ByVal oTemplate As ITradePlanTemplate) As ITradePlanTemplate Implements ITradePlanManager.CloneTemplate

		'Returns a clone of one template.

		If moOTUtility Is Nothing Then Return Nothing
		If oTemplate Is Nothing Then Return Nothing
		Return oTemplate.Clone(mcolAllStops, moOTUtility)
	End Function

	''' <summary>
	''' As with CloneTemplate, a null result means that moOTUtility is not set or that no plan was
	''' passed.
	''' </summary>
	Private Function CloneTradePlan(ByVal oTradePlan As ITradePlan) As ITradePlan Implements ITradePlanManager.CloneTradePlan
		'Returns a clone of one tradeplan.

		If moOTUtility Is Nothing Then Return Nothing
		If oTradePlan Is Nothing Then Return Nothing
		Return oTradePlan.Clone(mcolAllStops, moOTUtility)
	End Function

#End Region

End Class
