' Holds a trade plan: an ordered list of trade steps for one account and symbol, where each step's
' conditions name, by list index, the step that follows when they fire. Editing calls (insert,
' remove, set direction, change a next-step pointer) push direction and quantity percentage
' forward along those links through EnsureNextStep, and ValidateConditionNextStep later checks
' that the signed quantities still add up. The plan is written to and read from a binary stream,
' cloned, compared field by field, and checked against the broker's order support and the current
' market data. GetStateInfo turns the plan into a state record of levels and bar positions for one
' data period, built from the stop, offset and fill prices of its conditions.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTBrokerageUtility2008
Imports OTUtility2008

Public Class CTradePlan
	Inherits MarshalByRefObject
	Implements ITradePlan

       ''' <summary>
       ''' Returning Nothing from InitializeLifetimeService gives a remoted instance no lease, so it
       ''' is not released by lease expiry while a remote caller still holds it. Exceptions accepted
       ''' by the native-exception filter are logged together with the native stack text that the
       ''' filter fills in.
       ''' </summary>
       Public Overrides Function InitializeLifetimeService() As Object
           Dim sStack As String = String.Empty
           Try
               Return Nothing
           Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sStack)
               Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
           End Try
       End Function
#Region " State Data "
	''' <summary>
	''' Steps in plan order; a step's position in this list is the number that conditions store in
	''' NextStep, so inserting or removing shifts what those numbers refer to. Most link-following
	''' code here skips NextStep values of 0 or less, and ValidateConditionNextStep treats them as a
	''' flat position.
	''' </summary>
	Private mcolTradeSteps As New ArrayList

	' General Info
	Private msAccountName As String = ""
	''' <summary>
	''' Account, symbol, country, exchange, symbol type, periodicity and compression are not part of
	''' the binary record; FromBinary takes them as arguments and Clone copies them through the
	''' properties.
	''' </summary>
	Private msSymbol As String = ""
	Private msCountry As String = ""
	Private msExchange As String = ""
	Private mnSymbolType As enuSymbolType
	Private mnPeriodicity As enuPeriodicity
	Private mnCompression As Int16

	Private msTradePlanBase As String = ""
	''' <summary>
	''' mnCurrentStep indexes mcolTradeSteps directly in IsLong, GetStateInfo and
	''' ValidateCurrentData, so it must stay within 0 to NumSteps - 1 whenever those run on a
	''' non-empty plan.
	''' </summary>
	Private mnCurrentStep As Integer
	Private mnPreviousStep As Integer
	Private mfInitialQuantity As System.Single
	Private mdInitialOrderLevel As Double

	Private mbActive As Boolean
	Private mbStarted As Boolean
	Private mbCompleted As Boolean
	''' <summary>
	''' Neither this flag nor mdDateProcessed is written by ToBinary, so both live only in memory;
	''' Clone copies this flag but not the processed date.
	''' </summary>
	Private mbUpdateInDB As Boolean

	Private mdStartDate As Date
	Private mdCompletedDate As Date
	Private mdDateProcessed As Date

#End Region

#Region " Interface Implementation "
	''' <summary>
	''' Writes the plan header in the order listed below and then each step through its own
	''' ToBinary. FromBinary reads the same fields in the same order, so any change here must be
	''' mirrored there or existing streams will be misread. Dates are stored as OLE Automation
	''' doubles.
	''' </summary>
	Private Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements ITradePlan.ToBinary
		'    sTradePlanBase As String              Trade plan's base (Main Plan)
		'    bActive As Boolean                    Is plan active?
		'    bStarted As Boolean                   Is plan started (does first step have entry?)
		'    bCompleted As Boolean                 Is plan completed (reached end and last step has exit as an entry)?
		'    dStartDate As Date                    Start date of plan
		'    dCompletedDate As Date                First completed date of plan
		'    nCurrentStep As Integer               Currently pending step in the plan
		'    nPreviousStep As Integer              Most recent completed step in the plan (after a step is added and current step is incremented)
		'    fInitialQuantity As Single            Starting quantity (number of shares or contracts) of the first step
		'    dInitialOrderLevel As Double          Level of the order for trade entry of the first step
		'    nNumSteps As Integer                  Number of trade steps in the plan that follow
		'    TradeStep Structure						   1 to n occurrences (as determined by previous variable)

		If msTradePlanBase Is Nothing Then msTradePlanBase = ""
		' BinaryWriter.Write(String) rejects Nothing, which is why the base is replaced by an
		' empty string just before this write.
		oWriter.Write(msTradePlanBase)
		oWriter.Write(mbActive)
		oWriter.Write(mbStarted)
		oWriter.Write(mbCompleted)
		oWriter.Write(mdStartDate.ToOADate)
		oWriter.Write(mdCompletedDate.ToOADate)
		oWriter.Write(mnCurrentStep)
		oWriter.Write(mnPreviousStep)
		oWriter.Write(mfInitialQuantity)
		oWriter.Write(mdInitialOrderLevel)
		' The count comes before the steps so FromBinary knows how many step records follow; a
		' plan with no steps writes 0 and nothing after it.
		oWriter.Write(mcolTradeSteps.Count)
		Dim oTradeStep As ITradeStep
		For Each oTradeStep In mcolTradeSteps
			oTradeStep.ToBinary(oWriter)
		Next
	End Sub
	''' <summary>
	''' Restores a plan from a stream written by ToBinary, taking the symbol and chart settings from
	''' the caller. Each step is created as a CTradeStep and reads its own record, using colStops
	''' and oOTUtility to re-attach stops. Steps are appended to whatever the list already holds, so
	''' reading into a plan that already has steps keeps those in front of the new ones.
	''' </summary>
	Private Sub FromBinary(ByVal sAccountName As String, _
												  ByVal sSymbol As String, _
												  ByVal sCountry As String, _
												  ByVal sExchange As String, _
												  ByVal nSymbolType As enuSymbolType, _
												  ByVal nPeriodicity As enuPeriodicity, _
												  ByVal nCompression As Int16, _
												  ByVal colStops As SortedList, _
												  ByVal oOTUtility As IOTUtility, _
												  ByVal oReader As System.IO.BinaryReader) Implements ITradePlan.FromBinary
		msAccountName = sAccountName
		msSymbol = sSymbol
		msCountry = sCountry
		msExchange = sExchange
		mnSymbolType = nSymbolType
		mnPeriodicity = nPeriodicity
		mnCompression = nCompression

		msTradePlanBase = oReader.ReadString
		mbActive = oReader.ReadBoolean
		mbStarted = oReader.ReadBoolean
		mbCompleted = oReader.ReadBoolean
		mdStartDate = Date.FromOADate(oReader.ReadDouble)
		mdCompletedDate = Date.FromOADate(oReader.ReadDouble)
		mnCurrentStep = oReader.ReadInt32
		mnPreviousStep = oReader.ReadInt32
		mfInitialQuantity = oReader.ReadSingle
		mdInitialOrderLevel = oReader.ReadDouble
		Dim nNumSteps As Int32 = oReader.ReadInt32
		' A stored count of 0 or less reads no step records.
		For iStep As Integer = 0 To nNumSteps - 1
			Dim oTradeStep As ITradeStep = New CTradeStep
			oTradeStep.FromBinary(oReader, colStops, oOTUtility)
			mcolTradeSteps.Add(oTradeStep)
		Next
	End Sub

	''' <summary>
	''' Appends without touching any NextStep, direction or quantity; Clone relies on this, adding
	''' steps one by one in index order so the copied NextStep numbers still line up.
	''' </summary>
	Private Sub AddTradeStep(ByVal oTradeStep As ITradeStep) Implements ITradePlan.AddTradeStep
		mcolTradeSteps.Add(oTradeStep)
	End Sub

	''' <summary>
	''' Inserts a step at nIndex. Before the insert, every condition whose NextStep equals nIndex
	''' sets the new step's direction and quantity through EnsureNextStep; if several do, the last
	''' one visited decides. NextStep numbers are not renumbered, so afterwards those conditions
	''' point at the new step, and the step that was at nIndex sits at nIndex + 1.
	''' </summary>
	Private Sub InsertTradeStep(ByVal nIndex As Integer, ByVal oNewStep As ITradeStep) Implements ITradePlan.InsertTradeStep
		For Each oTradeStep As ITradeStep In Steps
			For Each oTradeCondition As ITradeCondition In oTradeStep.Conditions
				If oTradeCondition.NextStep = nIndex Then
					EnsureNextStep(oTradeStep, oTradeCondition, oNewStep)
				End If
			Next
		Next
		' ArrayList.Insert accepts nIndex equal to Count, which appends; a negative or larger
		' index throws ArgumentOutOfRangeException.
		mcolTradeSteps.Insert(nIndex, oNewStep)
	End Sub

	''' <summary>
	''' Removes the step at nIndex, then recomputes the direction and quantity of each step still
	''' targeted by a condition. NextStep values are not renumbered, so they are read against the
	''' shortened list.
	''' </summary>
	Private Sub RemoveTradeStep(ByVal nIndex As Integer) Implements ITradePlan.RemoveTradeStep
		Dim ReferencedSteps As New ArrayList
		mcolTradeSteps.RemoveAt(nIndex)
		For Each oTradeStep As ITradeStep In Steps
			For Each oTradeCondition As ITradeCondition In oTradeStep.Conditions
				' Only targets in 1 to NumSteps - 1 are recomputed. ReferencedSteps lets each
				' target be set once, from the first condition linking to it in step and condition
				' order; later conditions linking to the same step are ignored.
				If oTradeCondition.NextStep > 0 And oTradeCondition.NextStep <= NumSteps - 1 And Not ReferencedSteps.Contains(oTradeCondition.NextStep) Then
					Dim oStep As ITradeStep = Steps(oTradeCondition.NextStep)
					EnsureNextStep(oTradeStep, oTradeCondition, oStep)
					ReferencedSteps.Add(oTradeCondition.NextStep)
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Re-derives each step's direction from its order conditions and pushes direction and quantity
	''' forward along the NextStep links. Steps are taken in index order, so by the time a step's
	''' links are followed, earlier steps that lead to it have already set its direction and
	''' quantity.
	''' </summary>
	Private Sub UpdateAllSteps() Implements ITradePlan.UpdateAllSteps
		For nStepIndex As Integer = 0 To NumSteps - 1
			Dim oStep As ITradeStep = Steps(nStepIndex)
			' Conditions are walked from last to first, so when a step has several order
			' conditions, the first one's action is the one left in IsLong.
			For nConditionIndex As Integer = oStep.NumConditions - 1 To 0 Step -1
				Dim oCondition As ITradeCondition = oStep.Conditions(nConditionIndex)
				If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
					' BUY and SELL mark the step long; any other action marks it short.
					oStep.IsLong = CType(oCondition, ITradePlanOrder).OrderAction = IOrder.enuOrderAction.enumBUY Or CType(oCondition, ITradePlanOrder).OrderAction = IOrder.enuOrderAction.enumSELL
				End If
				' Only forward links, whose target index is greater than this step's, are
				' followed, which keeps a chain that loops back from being pushed round again;
				' NextStep 0 and out-of-range values are skipped.
				If oCondition.NextStep > 0 And oCondition.NextStep <= NumSteps - 1 And oCondition.NextStep > nStepIndex Then
					Dim oStep2 As ITradeStep = Steps(oCondition.NextStep)
					EnsureNextStep(oStep, oCondition, oStep2)
				End If
			Next
		Next
	End Sub

	' This will update the next step if the next step is not referenced by any other condition. This is used when the next step pointer is changed by the automated trading or the 
	' trade plan editor
	Private Sub UpdateNextStep(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal nNextStep As Integer) Implements ITradePlan.UpdateNextStep
		' Negative step, condition or target indexes make the call do nothing. Otherwise the
		' condition's NextStep is set to nNextStep at the end in every case. The target step's
		' direction and quantity are recomputed only when nNextStep is a valid step above 0 and at
		' most one condition points at it before the change. Example: if two conditions already
		' lead to step 3, moving a third condition to step 3 leaves step 3's settings alone and
		' only changes the pointer.
		If nStepIndex >= 0 And nConditionIndex >= 0 And nNextStep >= 0 Then
			Dim oStep As ITradeStep = CType(mcolTradeSteps(nStepIndex), ITradeStep)
			Dim oCondition As ITradeCondition = oStep.Conditions(nConditionIndex)

			If nNextStep > 0 Then
				Dim nCount As Integer = GetReferenceCount(nNextStep)
				If nCount <= 1 And nNextStep <= mcolTradeSteps.Count - 1 Then
					Dim oNextStep As ITradeStep = CType(mcolTradeSteps(nNextStep), ITradeStep)
					EnsureNextStep(oStep, oCondition, oNextStep)
					' After the target is recomputed, the whole plan is re-aligned to the action
					' of step 0's first condition. That condition is cast to ITradePlanOrder, so
					' it must be an order here.
					SetDirection(CType(Steps(0).Conditions(0), ITradePlanOrder).OrderAction)
				End If
			End If
			oCondition.NextStep = nNextStep
		End If
	End Sub

	' This will set the next step's direction and quantity to match the entry action (inverse, same, etc.)
	Private Sub EnsureNextStep(ByVal oCurrentStep As ITradeStep, ByVal oCondition As ITradeCondition, ByVal oNextStep As ITradeStep) Implements ITradePlan.EnsureNextStep
		' Position-closed and end-of-plan conditions pass the current step's direction and
		' quantity percentage through unchanged; any other condition is treated as an order.
		If oCondition.ConditionType = ITradeCondition.enuConditionType.ctPositionClosed Then
			oNextStep.IsLong = oCurrentStep.IsLong
			oNextStep.QuantityPercent = oCurrentStep.QuantityPercent
		ElseIf oCondition.ConditionType = ITradeCondition.enuConditionType.ctEndTradePlan Then
			oNextStep.IsLong = oCurrentStep.IsLong
			oNextStep.QuantityPercent = oCurrentStep.QuantityPercent
		Else
			' The order quantity either adds to the position or offsets it. Adding (BUY or COVER
			' while long, SHORT or SELL while short) gives current plus order on the same side.
			' Offsetting (SELL or SHORT while long, BUY or COVER while short) gives the absolute
			' difference and flips the side only when the order is larger than the position.
			' Examples: long 100% with SELL 40% gives long 60%; long 100% with SELL 150% gives
			' short 50%; long 100% with SELL 100% gives 0% and stays long. An action matching none
			' of the four cases leaves oNextStep unchanged.
			Dim fNetQuantity As Single
			Dim fTotalQuantity As Single = System.Math.Abs(oCurrentStep.QuantityPercent - CType(oCondition, ITradePlanOrder).QuantityPercent)
			fNetQuantity = oCurrentStep.QuantityPercent + CType(oCondition, ITradePlanOrder).QuantityPercent
			If (CType(oCondition, ITradePlanOrder).OrderAction() = IOrder.enuOrderAction.enumBUY Or CType(oCondition, ITradePlanOrder).OrderAction() = IOrder.enuOrderAction.enumCOVER) And oCurrentStep.IsLong Then
				oNextStep.QuantityPercent = fNetQuantity
				oNextStep.IsLong = oCurrentStep.IsLong
			End If
			If (CType(oCondition, ITradePlanOrder).OrderAction() = IOrder.enuOrderAction.enumSHORT Or CType(oCondition, ITradePlanOrder).OrderAction() = IOrder.enuOrderAction.enumSELL) And Not oCurrentStep.IsLong Then
				oNextStep.QuantityPercent = fNetQuantity
				oNextStep.IsLong = oCurrentStep.IsLong
			End If
			If (CType(oCondition, ITradePlanOrder).OrderAction() = IOrder.enuOrderAction.enumSHORT Or CType(oCondition, ITradePlanOrder).OrderAction() = IOrder.enuOrderAction.enumSELL) And oCurrentStep.IsLong Then
				oNextStep.QuantityPercent = fTotalQuantity
				If CType(oCondition, ITradePlanOrder).QuantityPercent > oCurrentStep.QuantityPercent Then
					oNextStep.IsLong = Not oCurrentStep.IsLong
				Else
					oNextStep.IsLong = oCurrentStep.IsLong
				End If
			End If
			If (CType(oCondition, ITradePlanOrder).OrderAction() = IOrder.enuOrderAction.enumBUY Or CType(oCondition, ITradePlanOrder).OrderAction() = IOrder.enuOrderAction.enumCOVER) And Not oCurrentStep.IsLong Then
				oNextStep.QuantityPercent = fTotalQuantity
				If CType(oCondition, ITradePlanOrder).QuantityPercent > oCurrentStep.QuantityPercent Then
					oNextStep.IsLong = Not oCurrentStep.IsLong
				Else
					oNextStep.IsLong = oCurrentStep.IsLong
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Counts the conditions, across every step and including the one being edited, whose NextStep
	''' equals nNextStep; passing 0 counts the conditions that have no following step.
	''' </summary>
	Private Function GetReferenceCount(ByVal nNextStep As Integer) As Integer Implements ITradePlan.GetReferenceCount
		Dim nCount As Integer
		For Each oStep As ITradeStep In mcolTradeSteps
			For Each oTradeCondition As ITradeCondition In oStep.Conditions
				If oTradeCondition.NextStep = nNextStep Then nCount += 1
			Next
		Next
		Return nCount
	End Function

	''' <summary>
	''' Builds a new plan with the same field values and a clone of each step, made with colStops
	''' and oOTUtility so stops can be re-created for the copy. The processed date is not copied and
	''' stays at its default, so CompareTo reports the copy as different whenever the source has a
	''' processed date set.
	''' </summary>
	Private Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradePlan Implements ITradePlan.Clone
		Dim oTradePlan As ITradePlan = New CTradePlan
		oTradePlan.AccountName = msAccountName
		oTradePlan.Symbol = msSymbol
		oTradePlan.Country = msCountry
		oTradePlan.Exchange = msExchange
		oTradePlan.SymbolType = mnSymbolType
		oTradePlan.Periodicity = mnPeriodicity
		oTradePlan.Compression = mnCompression
		oTradePlan.CurrentStep = mnCurrentStep
		oTradePlan.PreviousStep = mnPreviousStep
		oTradePlan.InitialQuantity = mfInitialQuantity
		oTradePlan.InitialOrderLevel = mdInitialOrderLevel
		oTradePlan.TradePlanBase = msTradePlanBase
		oTradePlan.Active = mbActive
		oTradePlan.Started = mbStarted
		oTradePlan.Completed = mbCompleted
		oTradePlan.StartDate = mdStartDate
		oTradePlan.CompletedDate = mdCompletedDate
		oTradePlan.UpdateInDB = mbUpdateInDB

		For Each oTradeStep As ITradeStep In mcolTradeSteps
			oTradePlan.AddTradeStep(oTradeStep.Clone(colStops, oOTUtility))
		Next
		Return oTradePlan
	End Function

	''' <summary>
	''' Compares field by field in the fixed order below and returns the first non-zero result, then
	''' compares the steps pairwise. Each comparison calls the other plan's value against this
	''' plan's, so a positive result means the other plan's value sorts after this one's. The step
	''' loop runs only once NumSteps has compared equal, so both lists have the same length there;
	''' equal plans return 0, including plans with no steps.
	''' </summary>
	Private Function CompareTo(ByVal oTradePlan As ITradePlan) As Integer Implements ITradePlan.CompareTo
		Dim nResults As Integer

		' String.CompareTo is culture-sensitive, and a Nothing string on the other plan throws
		' here. The Country and Exchange setters store empty text instead of Nothing, but account,
		' symbol and base are stored as given.
		nResults = oTradePlan.AccountName.CompareTo(msAccountName)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.Active.CompareTo(mbActive)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.Completed.CompareTo(mbCompleted)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.CompletedDate.CompareTo(mdCompletedDate)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.Compression.CompareTo(mnCompression)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.Country.CompareTo(msCountry)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.CurrentStep.CompareTo(mnCurrentStep)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.ProcessedDate.CompareTo(mdDateProcessed)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.Exchange.CompareTo(msExchange)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.InitialQuantity.CompareTo(mfInitialQuantity)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.InitialOrderLevel.CompareTo(mdInitialOrderLevel)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.NumSteps.CompareTo(NumSteps)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.Periodicity.CompareTo(mnPeriodicity)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.PreviousStep.CompareTo(mnPreviousStep)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.Started.CompareTo(mbStarted)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.StartDate.CompareTo(mdStartDate)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.Symbol.CompareTo(msSymbol)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.SymbolType.CompareTo(mnSymbolType)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.TradePlanBase.CompareTo(msTradePlanBase)
		If nResults <> 0 Then Return nResults
		nResults = oTradePlan.UpdateInDB.CompareTo(mbUpdateInDB)
		If nResults <> 0 Then Return nResults
		For iStep As Integer = 0 To oTradePlan.NumSteps - 1
			nResults = oTradePlan.Steps(iStep).CompareTo(CType(mcolTradeSteps(iStep), ITradeStep))
			If nResults <> 0 Then Return nResults
		Next

		Return (nResults)
	End Function

	' The function returns information that is relative to the current symbol's Data Period
	Private Function GetStateInfo(ByVal oDP As CNSDPBase, _
															 ByVal oIndicatorLib As CIndicatorLibBase, _
															 ByVal bEditMode As Boolean, _
															 ByVal fAdjusterValue As Single, _
															 ByVal nEditCurrentStep As Integer, _
															 ByVal nEditCurrentCondition As Integer, _
															 ByVal nEndRec As Integer, _
															 ByVal dEndDate As Date, _
															 ByVal dLastClose As Double) As ITradePlan.TypeTradePlanState Implements ITradePlan.GetStateInfo

		' Fills a state record for the data period oDP: rows for the live conditions of the entry
		' step, one bar index for each step up to mnCurrentStep, and the level and type of the
		' order that opened the position. Step rows and bar indexes are added only when the plan's
		' periodicity and compression match oDP's; the last-order part and the summary flags are
		' filled either way. Outside edit mode the entry step is mnCurrentStep with condition
		' index 0; in edit mode the editor's step and condition are used.
		Dim nEntryConditionIndex, nConditionIndex, nIndCondStep As Integer, nEntryStep, nEndOfTradeStep, nEntryRec As Integer
		Dim dRecentOrderLevel, dEntryPrice As Double
		Dim oIndCondition, oNextIndCondition As ITradeCondition
		Dim tStateInfo As ITradePlan.TypeTradePlanState
		Dim oNextTradeStep As ITradeStep = Nothing

		Dim tNullState As ITradePlan.TypeTradePlanState
		' An empty plan returns the default record, with bExists False; the only other such return
		' is for a negative entry step below.
		If mcolTradeSteps.Count <= 0 Then Return tNullState
		' The recent order level is the fill or submit price of the latest filled order that leads
		' on, or an estimate from step 0 when there is none; it is the base for the stop and
		' offset levels below.
		dRecentOrderLevel = GetRecentOrderLevel(oDP, nEndRec)
		If mnPeriodicity = oDP.Periodicity And mnCompression = oDP.Compression Then
			If Not bEditMode Then
				nEntryStep = mnCurrentStep
				tStateInfo.bOrderFilled = (Steps(0).Completed)
			Else
				nEntryStep = nEditCurrentStep
				nEntryConditionIndex = nEditCurrentCondition
				tStateInfo.bOrderFilled = False
			End If
			' The entry bar comes from the start date of mnCurrentStep, even in edit mode; when
			' that date has no matching bar, nEndRec is used instead.
			nEntryRec = COrderUtils.FindRecordByDate(oDP, Steps(mnCurrentStep).StartDate)
			If nEntryRec < 0 Then nEntryRec = nEndRec
			'Add condition (exist or next)
			If nEntryStep = 0 Then
				AddConditionsToState(oDP, Steps(nEntryStep), oIndicatorLib, dRecentOrderLevel, dLastClose, nEntryRec, nEndRec, nEntryStep, bEditMode, tStateInfo)
				' When step 0 has no order-and-stop or end-plan condition and the selected
				' condition index is valid, the step reached through that condition is added too,
				' so the state also holds the rows of the step that follows.
				If Not HasVirtuals(Steps(nEntryStep)) AndAlso (nEntryConditionIndex >= 0 AndAlso (Steps(nEntryStep).NumConditions - 1) >= nEntryConditionIndex) Then
					If Steps(nEntryStep).Conditions(nEntryConditionIndex).NextStep < NumSteps Then
						AddConditionsToState(oDP, Steps(Steps(nEntryStep).Conditions(nEntryConditionIndex).NextStep), oIndicatorLib, dRecentOrderLevel, dLastClose, nEntryRec, nEndRec, Steps(nEntryStep).Conditions(nEntryConditionIndex).NextStep, bEditMode, tStateInfo)
					End If
				End If
			ElseIf nEntryStep > 0 Then
				AddConditionsToState(oDP, Steps(nEntryStep), oIndicatorLib, dRecentOrderLevel, dLastClose, nEntryRec, nEndRec, nEntryStep, bEditMode, tStateInfo)
			Else
				Return (tNullState)
			End If

			' One bar index for each step from 0 through mnCurrentStep: the bar of the step's
			' start date when it has started, otherwise nEndRec. Example: with mnCurrentStep 2,
			' three records are added.
			For i As Integer = 0 To mnCurrentStep
				oNextTradeStep = CType(mcolTradeSteps(i), ITradeStep)

				If oNextTradeStep.Started Then
					nEndOfTradeStep = COrderUtils.FindRecordByDate(oDP, oNextTradeStep.StartDate)
					If nEndOfTradeStep < 0 Then nEndOfTradeStep = nEndRec
					tStateInfo.AddStepRecord(nEndOfTradeStep)
				Else
					tStateInfo.AddStepRecord(nEndRec)
				End If

			Next
		End If

		' The last order is looked for in three tiers: the latest filled order with a following
		' step, then the latest filled or submitted one, then the first order condition of step 0.
		' PriorOrder sets the step and condition indexes to -1 when it finds nothing, and the
		' step-0 scan overwrites them when it succeeds.
		oNextIndCondition = CType(PriorOrder(True, nIndCondStep, nConditionIndex), ITradeCondition)
		If oNextIndCondition Is Nothing Then
			oNextIndCondition = CType(PriorOrder(False, nIndCondStep, nConditionIndex), ITradeCondition)
			If oNextIndCondition Is Nothing Then
				For nCondi As Integer = 0 To Steps(0).NumConditions - 1
					oIndCondition = Steps(0).Conditions(nCondi)
					If oIndCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder _
					Or oIndCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
						oNextIndCondition = oIndCondition
						nIndCondStep = 0
						nConditionIndex = nCondi
						Exit For
					End If
				Next
			End If
		End If

		If Not oNextIndCondition Is Nothing Then
			' The entry price is reported when IsVirtualDependent is False for the order or the
			' order has filled. A non-adjusting order reports its executed price, or its submitted
			' price when it has not executed; an adjusting order gets a level computed from its
			' offsets against dEntryPrice at the entry bar.
			If Not COrderUtils.IsVirtualDependent(oNextIndCondition) Or CType(oNextIndCondition, ITradePlanOrder).OrderFilled Then
				If oNextIndCondition.UseInitialOrderLevel() Then
					dEntryPrice = InitialOrderLevel
				Else
					dEntryPrice = dRecentOrderLevel
				End If

				If Not CType(oNextIndCondition, ITradePlanOrder).Adjusting Then
					If CType(oNextIndCondition, ITradePlanOrder).ExecutedPrice > 0 Then
						tStateInfo.dLastEntryPrice = CType(oNextIndCondition, ITradePlanOrder).ExecutedPrice
					Else
						tStateInfo.dLastEntryPrice = CType(oNextIndCondition, ITradePlanOrder).SubmittedPrice
					End If
				Else
					GetOrderLevel(CType(oNextIndCondition, ITradePlanOrder), oDP, dLastClose, nEntryRec, dEntryPrice, True, tStateInfo.dLastEntryPrice, 0)
				End If
				' Stop-profit orders report a second, linked level; passing Nothing as the price
				' argument discards the first output, so only the stop level lands in
				' dLastOrderChildLevel.
				If CType(oNextIndCondition, ITradePlanOrder).OrderType = IOrder.enuOrderType.enumStopProfit Then
					tStateInfo.bLastOrderHasChild = True
					tStateInfo.sLastOrderChildAbbrev = TL("ST")
					GetOrderLevel(CType(oNextIndCondition, ITradePlanOrder), oDP, dLastClose, nEntryRec, dEntryPrice, True, Nothing, tStateInfo.dLastOrderChildLevel)
				End If
				' A price still at 0 or below, such as that of an unsubmitted order, is computed
				' from offsets, but only when the plan's chart settings match oDP, since nEntryRec
				' is only set on that path.
				If tStateInfo.dLastEntryPrice <= 0 And mnPeriodicity = oDP.Periodicity And mnCompression = oDP.Compression Then
					GetOrderLevel(CType(oNextIndCondition, ITradePlanOrder), oDP, dLastClose, nEntryRec, dEntryPrice, True, tStateInfo.dLastEntryPrice, 0)
				End If
				tStateInfo.sLastOrderAbbrev = COrderUtils.OrderAbbreviation(CType(oNextIndCondition, ITradePlanOrder).OrderType)
				' Direction comes from the step at mnCurrentStep, not from the order found above.
				tStateInfo.bLong = IsLong
				tStateInfo.nLastOrderStep = nIndCondStep
				tStateInfo.nLastOrderIndex = nConditionIndex
			End If
		End If

		' These summary fields are set on every non-empty return, so bExists True marks a record
		' built from a plan.
		tStateInfo.nPeriodicity = mnPeriodicity
		tStateInfo.nCompression = mnCompression
		tStateInfo.bActive = mbActive
		tStateInfo.bCompleted = mbCompleted
		tStateInfo.bExists = True
		tStateInfo.bEditMode = bEditMode
		Return (tStateInfo)
	End Function

	' Returns the most recent order that has a next step, and its step and condition index
	Private Function PriorOrder(ByVal bFilled As Boolean, ByRef nLastOrderStep As Integer, ByRef nLastOrderCondition As Integer) As ITradePlanOrder Implements ITradePlan.PriorOrder
		' Scans every condition in step-then-condition order and keeps the last match, so "most
		' recent" means the highest position in the plan, not the latest in time. With bFilled
		' True only filled orders match; with False, submitted ones count too. An order must also
		' have NextStep above 0. When nothing matches, both indexes are set to -1 and Nothing is
		' returned.
		Dim bMatch As Boolean
		Dim nConditionIndex, nStepIndex As Integer
		Dim oCondition As ITradeCondition
		Dim oPriorCondition As ITradeCondition = Nothing
		For nStepIndex = 0 To NumSteps - 1
			Dim oStep As ITradeStep = Steps(nStepIndex)
			For nConditionIndex = 0 To oStep.NumConditions - 1
				oCondition = oStep.Conditions(nConditionIndex)
				If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
					If bFilled Then
						bMatch = CType(oCondition, ITradePlanOrder).OrderFilled
					Else
						bMatch = CType(oCondition, ITradePlanOrder).OrderFilled Or CType(oCondition, ITradePlanOrder).OrderSubmitted
					End If
					If bMatch And oCondition.NextStep > 0 Then
						oPriorCondition = oCondition
						nLastOrderStep = nStepIndex
						nLastOrderCondition = nConditionIndex
					End If
				End If
			Next
		Next
		If oPriorCondition Is Nothing Then
			nLastOrderStep = -1
			nLastOrderCondition = -1
		End If
		Return oPriorCondition
	End Function

	' Returns the most recent order, and its step and condition index
	Private Function LastOrder(ByVal bFilled As Boolean, ByRef nLastOrderStep As Integer, ByRef nLastOrderCondition As Integer) As ITradePlanOrder Implements ITradePlan.LastOrder
		' Same scan as PriorOrder but without the NextStep requirement, so an order that ends the
		' plan can be returned. Example: a filled exit at step 3 with NextStep 0 is returned here
		' but skipped by PriorOrder.
		Dim bMatch As Boolean
		Dim nConditionIndex, nStepIndex As Integer
		Dim oCondition As ITradeCondition
		Dim oLastCondition As ITradeCondition = Nothing
		For nStepIndex = 0 To NumSteps - 1
			Dim oStep As ITradeStep = Steps(nStepIndex)
			For nConditionIndex = 0 To oStep.NumConditions - 1
				oCondition = oStep.Conditions(nConditionIndex)
				If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
					If bFilled Then
						bMatch = CType(oCondition, ITradePlanOrder).OrderFilled
					Else
						bMatch = CType(oCondition, ITradePlanOrder).OrderFilled Or CType(oCondition, ITradePlanOrder).OrderSubmitted
					End If
					If bMatch Then
						oLastCondition = oCondition
						nLastOrderStep = nStepIndex
						nLastOrderCondition = nConditionIndex
					End If
				End If
			Next
		Next
		If oLastCondition Is Nothing Then
			nLastOrderStep = -1
			nLastOrderCondition = -1
		End If
		Return oLastCondition
	End Function

	''' <summary>
	''' Returns the executed price of the latest filled order that leads on, its submitted price
	''' when it has not executed, or the step-0 estimate when there is no such order. When oDP is
	''' Nothing or has no bars, the function ends without Return and yields 0.
	''' </summary>
	Private Function GetRecentOrderLevel(ByVal oDP As CNSDPBase, ByVal nEndRec As Integer) As Double Implements ITradePlan.GetRecentOrderLevel
		If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then
			Dim oOrder As ITradePlanOrder
			' The literal index arguments are ByRef targets that VB copies into temporaries, so
			' the indexes PriorOrder reports are discarded.
			oOrder = PriorOrder(True, 0, 0)
			If oOrder IsNot Nothing Then
				If oOrder.ExecutedPrice > 0 Then
					Return oOrder.ExecutedPrice
				End If
				Return oOrder.SubmittedPrice
			End If
			Return GetInitialOrderLevel(oDP, nEndRec)
		End If
	End Function

	''' <summary>
	''' Works like GetRecentOrderLevel, but only steps before nStep are searched, so asking for step
	''' 2 looks at the fills of steps 0 and 1; when none is found it falls back to the step-0
	''' estimate at nEndRec.
	''' </summary>
	Private Function GetOrderLevel(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nEndRec As Integer) As Double Implements ITradePlan.GetOrderLevel
		Dim nConditionIndex, nStepIndex As Integer
		Dim oCondition As ITradeCondition
		Dim oLastCondition As ITradeCondition = Nothing
		For nStepIndex = 0 To nStep - 1
			Dim oStep As ITradeStep = Steps(nStepIndex)
			For nConditionIndex = 0 To oStep.NumConditions - 1
				oCondition = oStep.Conditions(nConditionIndex)
				If (oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop) AndAlso (CType(oCondition, ITradePlanOrder).OrderFilled And oCondition.NextStep > 0) Then
					oLastCondition = oCondition
				End If
			Next
		Next
		If oLastCondition IsNot Nothing Then
			If CType(oLastCondition, ITradePlanOrder).ExecutedPrice > 0 Then
				Return CType(oLastCondition, ITradePlanOrder).ExecutedPrice
			End If
			Return CType(oLastCondition, ITradePlanOrder).SubmittedPrice
		End If
		Return GetInitialOrderLevel(oDP, nEndRec)
	End Function

	' Sets the order actions of all steps to follow the direction of the entry action
	Private Sub SetDirection(ByVal nEntryAction As IOrder.enuOrderAction) Implements ITradePlan.SetDirection
		' Rewrites every order action in the plan so the trade follows nEntryAction, then pushes
		' direction and quantity forward. Nothing changes for an empty plan, for an action of
		' NONE, or when step 0 does not hold exactly one condition that is an order; those checks
		' run at index 0, before any step is touched.
		If mcolTradeSteps.Count <= 0 Then Exit Sub
		If nEntryAction = IOrder.enuOrderAction.enumNONE Then Exit Sub

		Dim nOppositeEntry, nOppositeExit, nOriginalAction, nExit As IOrder.enuOrderAction
		' Only BUY and SHORT fill in the mapping. For BUY the opposite entry is SHORT, the
		' opposite exit COVER and the exit SELL; for SHORT each of these is mirrored.
		If nEntryAction = IOrder.enuOrderAction.enumBUY Then
			nOppositeEntry = IOrder.enuOrderAction.enumSHORT
			nOppositeExit = IOrder.enuOrderAction.enumCOVER
			nExit = IOrder.enuOrderAction.enumSELL
		ElseIf nEntryAction = IOrder.enuOrderAction.enumSHORT Then
			nOppositeEntry = IOrder.enuOrderAction.enumBUY
			nOppositeExit = IOrder.enuOrderAction.enumSELL
			nExit = IOrder.enuOrderAction.enumCOVER
		End If

		Dim nStepIndex As Integer
		Dim oCondition As ITradeCondition
		Dim oNextStep, oStep As ITradeStep
		For nStepIndex = 0 To mcolTradeSteps.Count - 1
			oStep = CType(mcolTradeSteps(nStepIndex), ITradeStep)
			If nStepIndex = 0 AndAlso oStep.NumConditions <> 1 Then Exit Sub
			If nStepIndex = 0 AndAlso oStep.Conditions(0).ConditionType <> ITradeCondition.enuConditionType.ctOrder AndAlso oStep.Conditions(0).ConditionType <> ITradeCondition.enuConditionType.ctOrderAndStop Then Exit Sub
			If nStepIndex = 0 Then
				' Step 0 takes its direction straight from the entry action.
				oStep.IsLong = nEntryAction = IOrder.enuOrderAction.enumBUY Or nEntryAction = IOrder.enuOrderAction.enumCOVER
			End If
			For Each oCondition In oStep.Conditions
				If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
					nOriginalAction = CType(oCondition, ITradePlanOrder).OrderAction
					If nStepIndex <> 0 Then
						' And binds tighter than Or, so this reads (long and BUY entry) or (short
						' and SHORT entry). A step on the entry's side swaps opposite entries for
						' the entry and opposite exits for the exit, leaving other actions alone.
						' A step on the other side has all its orders set to nOppositeExit, so a
						' long step in a SHORT plan gets SELL and a short step in a BUY plan gets
						' COVER.
						If oStep.IsLong And nEntryAction = IOrder.enuOrderAction.enumBUY Or Not oStep.IsLong And nEntryAction = IOrder.enuOrderAction.enumSHORT Then
							If CType(oCondition, ITradePlanOrder).OrderAction = nOppositeEntry Then
								CType(oCondition, ITradePlanOrder).OrderAction = nEntryAction
							ElseIf CType(oCondition, ITradePlanOrder).OrderAction = nOppositeExit Then
								CType(oCondition, ITradePlanOrder).OrderAction = nExit
							End If
						ElseIf oStep.IsLong Then
							If nEntryAction = IOrder.enuOrderAction.enumBUY Then
								CType(oCondition, ITradePlanOrder).OrderAction = nExit
							Else
								CType(oCondition, ITradePlanOrder).OrderAction = nOppositeExit
							End If
						Else
							CType(oCondition, ITradePlanOrder).OrderAction = nOppositeExit
						End If
					Else
						CType(oCondition, ITradePlanOrder).OrderAction = nEntryAction
					End If
					' When an action changed, the matching price offsets are mirrored as well, so
					' a stop placed above entry for one side sits below entry for the other; stop,
					' limit and trailing offsets are each flipped when their type test matches.
					If nOriginalAction.CompareTo(CType(oCondition, ITradePlanOrder).OrderAction) <> 0 Then
						If COrderUtils.IsStopOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
							CType(oCondition, ITradePlanOrder).StopOffsetDirection = DetermineReverseOffset(CType(oCondition, ITradePlanOrder).StopOffsetDirection)
						End If
						If COrderUtils.IsLimitOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
							CType(oCondition, ITradePlanOrder).LimitOffsetDirection = DetermineReverseOffset(CType(oCondition, ITradePlanOrder).LimitOffsetDirection)
						End If
						If COrderUtils.IsTrailingOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
							CType(oCondition, ITradePlanOrder).TrailOffsetDirection = DetermineReverseOffset(CType(oCondition, ITradePlanOrder).TrailOffsetDirection)
						End If
					End If
				End If
				' Forward links are followed within the same pass, so a later step's IsLong has
				' already been set from its predecessors before its own orders are rewritten in
				' the branch above.
				If oCondition.NextStep > 0 And oCondition.NextStep <= NumSteps - 1 And oCondition.NextStep > nStepIndex Then
					oNextStep = Steps(oCondition.NextStep)
					EnsureNextStep(oStep, oCondition, oNextStep)
				End If
			Next
		Next
		' UpdateAllSteps then re-reads IsLong from the rewritten actions and propagates direction
		' and quantity again across the whole plan.
		UpdateAllSteps()
	End Sub

	' Attaches or detaches the stops of the conditions according to the available stops
	Private Function EnsureConditions(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As Boolean Implements ITradePlan.EnsureConditions
		' Matches stop-based conditions to the stops in colStops, keyed by stop name. A condition
		' whose stop is no longer listed loses it, and a condition without a stop whose name is
		' listed gets a freshly created, compiled stop set up from its saved StopInfo. Returns
		' True when any condition changed; a plan with no steps returns False because the function
		' ends without Return.
		Dim bChanged As Boolean
		If NumSteps > 0 Then
			Dim nParam As Integer
			Dim oCondition As ITradeCondition
			Dim oStop As CStopBase
			Dim oStep As ITradeStep
			Dim tStopInfo As ITradeCondition.TypeStopInfo
			For Each oStep In Steps
				For Each oCondition In oStep.Conditions
					If (oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctEndTradePlan) AndAlso oCondition.VirtualType = ITradeCondition.enuVirtualType.vtStop Then
						If oCondition.Stop IsNot Nothing Then
							If Not colStops.ContainsKey(oCondition.StopInfo.sName) Then
								oCondition.Stop = Nothing
								bChanged = True
							End If
						ElseIf colStops.ContainsKey(oCondition.StopInfo.sName) Then
							' The value stored under the name is passed to CreateStop as text; a
							' stop that is not created or not compiled is left off and does not
							' count as a change.
							oStop = oOTUtility.CreateStop(CStr(colStops(oCondition.StopInfo.sName)))
							If oStop IsNot Nothing AndAlso CType(oStop, CStopBase).Compiled Then
								tStopInfo = oCondition.StopInfo
								' Saved values are copied by position, and only where the name at
								' that position matches the stop's parameter name, ignoring case.
								' Example: if saved parameter 1 has a different name from the
								' stop's parameter 1, the stop keeps its own default for it.
								For nParam = 0 To tStopInfo.nNumParams - 1
									If StrComp(tStopInfo.asParamNames(nParam), CType(oStop, CPlottableBase).ParameterName(nParam), CompareMethod.Text) = 0 Then
										CType(oStop, CPlottableBase).ParameterValue(nParam) = tStopInfo.afParamValues(nParam)
									End If
								Next
								oStop.EntryCalcOption = tStopInfo.nEntryCalcOption
								oStop.UseClosePrice = tStopInfo.bUseClosePrice
								oStop.Unit = tStopInfo.nUnit
								oCondition.Stop = oStop
								bChanged = True
							End If
						End If
					End If
				Next
			Next
			Return bChanged
		End If
	End Function

	''' <summary>
	''' Checks that the plan has at least one step, then each step with its own Validate, then each
	''' of that step's conditions through ValidateCondition. It stops at the first failure, with its
	''' code in nError and its message in sError; checks run in step order, so the reported problem
	''' is the earliest in the plan.
	''' </summary>
	Private Function Validate(ByVal oOrderSupport As IOrderSupport, ByVal bOmniPilot As Boolean, ByVal bRequireBrokerStop As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlan.Validate
		nError = ITradePlan.enuValidationError.veNone
		Dim nConditionIndex, nStepIndex As Integer
		Dim oStep As ITradeStep
		If mcolTradeSteps Is Nothing OrElse mcolTradeSteps.Count <= 0 Then
			sError = TL("There are not enough trade steps in the trade plan.") & vbCrLf & TL("For a trade plan to be submitted there must be at least (%1) step.", 1)
			nError = ITradePlan.enuValidationError.veNumSteps
			Return False
		End If
		For nStepIndex = 0 To mcolTradeSteps.Count - 1
			oStep = CType(mcolTradeSteps(nStepIndex), ITradeStep)
			If Not oStep.Validate(nStepIndex, mcolTradeSteps.Count, oOrderSupport.PaperBased, bOmniPilot, bRequireBrokerStop, msSymbol, msExchange, sError) Then
				nError = ITradePlan.enuValidationError.veStep
				Return False
			End If
			For nConditionIndex = 0 To oStep.NumConditions - 1
				If Not ValidateCondition(nStepIndex, nConditionIndex, oOrderSupport, nError, sError) Then
					Return False
				End If
			Next
		Next
		Return True
	End Function

	''' <summary>
	''' Broker support for the order is checked before the next-step quantity, so an unsupported
	''' order is reported even when its link is also wrong.
	''' </summary>
	Private Function ValidateCondition(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal oOrderSupport As IOrderSupport, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlan.ValidateCondition
		nError = ITradePlan.enuValidationError.veNone
		If Not ValidateConditionOrder(nStepIndex, nConditionIndex, oOrderSupport, sError) Then
			nError = ITradePlan.enuValidationError.veOrder
			Return False
		End If
		If Not ValidateConditionNextStep(nStepIndex, nConditionIndex, sError) Then
			nError = ITradePlan.enuValidationError.veNextStep
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Runs extra checks before a plan is sent. Step 0's first condition is taken as the entry
	''' order and cast to ITradePlanOrder; the position counts as long only for a BUY entry. The
	''' entry level is the plan's initial order level, or the last close when that level is 0 or
	''' below. A plan with no steps passes.
	''' </summary>
	Private Function ValidateForExecution(ByVal oOrderSupport As IOrderSupport, ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal nMode As enuMode, ByVal bValidateQuantity As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlan.ValidateForExecution
		Dim bTriggered, bLong As Boolean
		Dim dAllocated, dBuyingPower, dEquity, dExitPrice, dCash, dMaxAllocation, dExitLevel, dEntryLevel, dMargin As Double
		Dim fExitPercent As Single
		Dim nConditionIndex, nExitType, nConditionCount, nLastRec, nHitRec, nStepCount As Integer
		If NumSteps > 0 Then
			Dim oCondition, oEntryCondition As ITradeCondition
			Dim oEntryStep As ITradeStep = Steps(0)
			oEntryCondition = oEntryStep.Conditions(0)
			bLong = CType(oEntryCondition, ITradePlanOrder).OrderAction = IOrder.enuOrderAction.enumBUY
			nLastRec = oDP.NumRec - 1
			nHitRec = nLastRec
			If InitialOrderLevel <= 0 Then
				dEntryLevel = oDP.Close(nLastRec)
			Else
				dEntryLevel = InitialOrderLevel
			End If
			Dim oNextStep, oStep As ITradeStep
			' This check runs only for a live market entry during the session. Each order-and-stop
			' condition of the step the entry leads to is tested against the last bar, as if
			' entered at dEntryLevel. The plan is rejected when a stop or script condition would
			' fire straight away.
			If CType(oEntryCondition, ITradePlanOrder).OrderType = IOrder.enuOrderType.enumMarket AndAlso (Not nMode = enuMode.enumBacktest And Not nMode = enuMode.enumSimulation) AndAlso oDP.TradePeriod(Periodicity, Compression).InSession(Now) Then
				oNextStep = Steps(oEntryCondition.NextStep)
				For nConditionIndex = 0 To oNextStep.NumConditions - 1
					oCondition = oNextStep.Conditions(nConditionIndex)
					If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
						If oCondition.VirtualType = ITradeCondition.enuVirtualType.vtStop AndAlso oCondition.Stop IsNot Nothing Then
							If oCondition.TestTickStop(oDP, oIndicatorLib, bLong, nLastRec, Nothing, Nothing, nHitRec, dEntryLevel, dEntryLevel, oDP.Close(nLastRec), dExitPrice, dExitLevel, fExitPercent, bTriggered, nExitType) Then
								nError = ITradePlan.enuValidationError.veCondition
								sError = TL("Step (%1) has a condition (%2) that can be hit immediately after submitting this plan.", oEntryCondition.NextStep + 1, nConditionIndex + 1) & vbCrLf & TL("Make sure to adjust this condition outside the range or time limit of the current bar to prevent this scenario.")
								Return False
							End If
						ElseIf oCondition.VirtualType = ITradeCondition.enuVirtualType.vtVBA AndAlso oCondition.TestVBA(oDP, oIndicatorLib, nMode, oEntryCondition.NextStep, nConditionIndex, nLastRec, Nothing, Nothing, nHitRec) Then
							nError = ITradePlan.enuValidationError.veCondition
							sError = TL("Step (%1) has an OmniScript condition (%2) that can be hit immediately after submitting this plan.", oEntryCondition.NextStep + 1, nConditionIndex + 1) & vbCrLf & TL("Make sure to change the script to prevent this scenario.")
							Return False
						End If
					End If
				Next
			End If
			' Each order's share count is InitialQuantity times its percentage, and anything below
			' 1 is rejected. Example: an initial quantity of 10 and 5% gives 0.5, so the plan
			' fails. The condition number in the message counts only the step's order conditions,
			' so it can differ from the condition's position when other condition types come
			' first.
			If bValidateQuantity Then
				If InitialQuantity <= 0 Then
					nError = ITradePlan.enuValidationError.veStep
					sError = TL("The Trade Plan has no initial quantity set plese enter the initial quantity.")
					Return False
				End If
				For Each oStep In Steps
					For Each oCondition In oStep.Conditions
						If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
							If InitialQuantity * (CType(oCondition, ITradePlanOrder).QuantityPercent / 100) < 1 Then
								nError = ITradePlan.enuValidationError.veCondition
								sError = TL("Step (%1) condition (%2) has an order that will not succeed due a quantity less than 1 share\contract.", nStepCount + 1, nConditionCount + 1) & vbCrLf & TL("Make sure your initial quantity is enough to prevent this or remove the condition.")
								Return False
							End If
							nConditionCount += 1
						End If
					Next
					nConditionCount = 0
					nStepCount += 1
				Next
				' A broker account at step 0 is checked for room. The ceiling is equity times
				' MaxLeverage percent, and the plan fails when CompareDoubles, with tolerance
				' 0.00001, reports allocated funds at or above it. Example: equity 50,000 and
				' leverage 200 give a ceiling of 100,000.
				If Not oOrderSupport.PaperBased AndAlso CurrentStep = 0 Then
					oOrderSupport.GetAccountSupport(AccountName, dCash, dEquity, dBuyingPower, dMargin, dAllocated)
					dMaxAllocation = dEquity * (oOrderSupport.MaxLeverage / 100)
					If CompareDoubles(dAllocated, dMaxAllocation, 0.00001) >= 0 Then
						sError = TL("You are already at or above your maximum allocation for this broker.") & vbCrLf & _
							TL("Please close some positions to free up enough equity for new positions.")
						nError = ITradePlan.enuValidationError.veOrder
						Return False
					End If
				End If
			End If
		End If
		Return True
	End Function

	''' <summary>
	''' Backtest and simulation always pass. In live mode the data counts as current when the trade
	''' date of Now equals the date of the last bar. If it does not, the plan fails when any
	''' condition of a step reached from the current step's conditions needs current data; the
	''' current step's own conditions are not checked here.
	''' </summary>
	Private Function ValidateCurrentData(ByVal oDP As CNSDPBase, ByVal oOTUtility As IOTUtility) As Boolean Implements ITradePlan.ValidateCurrentData
		If oOTUtility.Mode = enuMode.enumBacktest OrElse oOTUtility.Mode = enuMode.enumSimulation Then
			Return True
		End If
		Dim bCurrent As Boolean
		Dim oNextCondition, oCondition As ITradeCondition
		Dim oStep, oNextStep As ITradeStep
		Dim oTradePeriod As INSTradePeriodPC = oDP.TradePeriod(Periodicity, Compression)
		bCurrent = oTradePeriod.MakeTradeDate(Now) = oDP.Date(oDP.NumRec - 1)
		If Not bCurrent Then
			oStep = Steps(CurrentStep)
			For Each oCondition In oStep.Conditions
				If oCondition.NextStep <= 0 Then Continue For
				oNextStep = Steps(oCondition.NextStep)
				For Each oNextCondition In oNextStep.Conditions
					If oNextCondition.NeedsCurrentData() Then
						Return False
					End If
				Next
			Next
		End If
		Return True
	End Function

	''' <summary>
	''' Single-condition form of the check above: stale data fails only when oCondition itself needs
	''' current data.
	''' </summary>
	Private Function ValidateCurrentData(ByVal oDP As CNSDPBase, ByVal oOTUtility As IOTUtility, ByVal oCondition As ITradeCondition) As Boolean Implements ITradePlan.ValidateCurrentData
		If oOTUtility.Mode = enuMode.enumBacktest OrElse oOTUtility.Mode = enuMode.enumSimulation Then
			Return True
		End If
		Dim bCurrent As Boolean
		Dim oTradePeriod As INSTradePeriodPC = oDP.TradePeriod(Periodicity, Compression)
		bCurrent = oTradePeriod.MakeTradeDate(Now) = oDP.Date(oDP.NumRec - 1)
		If Not bCurrent AndAlso oCondition.NeedsCurrentData() Then
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' True as soon as any condition reports Adjusting. Every condition is cast to ITradePlanOrder
	''' here, so each must implement it; with no steps the function ends without Return and yields
	''' False.
	''' </summary>
	Private Function IsBeingAdjusted() As Boolean Implements ITradePlan.IsBeingAdjusted
		If mcolTradeSteps IsNot Nothing AndAlso mcolTradeSteps.Count > 0 Then
			Dim oCondition As ITradeCondition
			Dim oStep As ITradeStep
			For Each oStep In Steps
				For Each oCondition In oStep.Conditions
					If CType(oCondition, ITradePlanOrder).Adjusting Then
						Return True
					End If
				Next
			Next
			Return False
		End If
	End Function

	' Swaps the comparison operators in the OmniScript rules of the conditions
	Private Sub InvertVBA() Implements ITradePlan.InvertVBA
		' Swaps every < for > and every > for < in the script rules of order-and-stop and end-plan
		' conditions. Example: a rule holding ">=" ends up with "<=". Rules that are Nothing or
		' empty are left alone, and running the method twice restores the original text.
		Dim nChar As Integer
		Dim oCondition As ITradeCondition
		Dim oStep As ITradeStep
		Dim sInverted As String
		Dim sRule As String = ""
		sInverted = ""
		If mcolTradeSteps IsNot Nothing Then
			If mcolTradeSteps.Count <= 0 Then Exit Sub
			For Each oStep In Steps
				For Each oCondition In oStep.Conditions
					If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop OrElse oCondition.ConditionType = ITradeCondition.enuConditionType.ctEndTradePlan Then
						If oCondition.VirtualType = ITradeCondition.enuVirtualType.vtVBA Then
							sRule = oCondition.VBARule
							If sRule IsNot Nothing AndAlso sRule.Length > 0 Then
								sInverted = ""
								For nChar = 0 To sRule.Length - 1
									Select Case True
										Case StrComp(sRule.Chars(nChar), "<", CompareMethod.Text) = 0
											sInverted &= ">"
										Case StrComp(sRule.Chars(nChar), ">", CompareMethod.Text) = 0
											sInverted &= "<"
										Case Else
											sInverted &= sRule.Chars(nChar)
									End Select
								Next
								oCondition.VBARule = sInverted
							End If
						End If
					End If
				Next
			Next
		End If
	End Sub

	Private Property AccountName() As String Implements ITradePlan.AccountName
		Get
			Return msAccountName
		End Get
		Set(ByVal value As String)
			msAccountName = value
		End Set
	End Property

	Private Property Symbol() As String Implements ITradePlan.Symbol
		Get
			Return msSymbol
		End Get
		Set(ByVal value As String)
			msSymbol = value
		End Set
	End Property

	''' <summary>The symbol's country; a symbol without one (Nothing) is kept as the empty text that the plan's table and comparisons take.</summary>
	Private Property Country() As String Implements ITradePlan.Country
		Get
			Return msCountry
		End Get
		Set(ByVal value As String)
			msCountry = If(value, "")
		End Set
	End Property

	Private Property Exchange() As String Implements ITradePlan.Exchange
		Get
			Return msExchange
		End Get
		Set(ByVal value As String)
			msExchange = If(value, "")
		End Set
	End Property

	Private Property SymbolType() As enuSymbolType Implements ITradePlan.SymbolType
		Get
			Return mnSymbolType
		End Get
		Set(ByVal value As enuSymbolType)
			mnSymbolType = value
		End Set
	End Property

	Private Property Periodicity() As enuPeriodicity Implements ITradePlan.Periodicity
		Get
			Return mnPeriodicity
		End Get
		Set(ByVal value As enuPeriodicity)
			mnPeriodicity = value
		End Set
	End Property

	Private Property Compression() As Int16 Implements ITradePlan.Compression
		Get
			Return mnCompression
		End Get
		Set(ByVal value As Int16)
			mnCompression = value
		End Set
	End Property

	Private Property TradePlanBase() As String Implements ITradePlan.TradePlanBase
		Get
			Return msTradePlanBase
		End Get
		Set(ByVal value As String)
			msTradePlanBase = value
		End Set
	End Property

	Private Property Active() As Boolean Implements ITradePlan.Active
		Get
			Return mbActive
		End Get
		Set(ByVal value As Boolean)
			mbActive = value
		End Set
	End Property

	Private Property Started() As Boolean Implements ITradePlan.Started
		Get
			Return mbStarted
		End Get
		Set(ByVal value As Boolean)
			mbStarted = value
		End Set
	End Property

	Private Property StartDate() As Date Implements ITradePlan.StartDate
		Get
			Return mdStartDate
		End Get
		Set(ByVal value As Date)
			mdStartDate = value
		End Set
	End Property

	Private Property Completed() As Boolean Implements ITradePlan.Completed
		Get
			Return mbCompleted
		End Get
		Set(ByVal value As Boolean)
			mbCompleted = value
		End Set
	End Property

	Private Property CompletedDate() As Date Implements ITradePlan.CompletedDate
		Get
			Return mdCompletedDate
		End Get
		Set(ByVal value As Date)
			mdCompletedDate = value
		End Set
	End Property

	Private Property ProcessedDate() As Date Implements ITradePlan.ProcessedDate
		Get
			Return mdDateProcessed
		End Get
		Set(ByVal value As Date)
			mdDateProcessed = value
		End Set
	End Property

	Private Property InitialQuantity() As Single Implements ITradePlan.InitialQuantity
		Get
			Return mfInitialQuantity
		End Get
		Set(ByVal value As Single)
			mfInitialQuantity = value
		End Set
	End Property

	Private Property InitialOrderLevel() As Double Implements ITradePlan.InitialOrderLevel
		Get
			Return mdInitialOrderLevel
		End Get
		Set(ByVal value As Double)
			mdInitialOrderLevel = value
		End Set
	End Property

	Private Property CurrentStep() As Integer Implements ITradePlan.CurrentStep
		Get
			Return mnCurrentStep
		End Get
		Set(ByVal value As Integer)
			mnCurrentStep = value
		End Set
	End Property

	Private Property PreviousStep() As Integer Implements ITradePlan.PreviousStep
		Get
			Return mnPreviousStep
		End Get
		Set(ByVal value As Integer)
			mnPreviousStep = value
		End Set
	End Property

	''' <summary>
	''' Ends without Return when the list is Nothing, which yields 0.
	''' </summary>
	Private ReadOnly Property NumSteps() As Integer Implements ITradePlan.NumSteps
		Get
			If mcolTradeSteps IsNot Nothing Then
				Return mcolTradeSteps.Count
			End If
		End Get
	End Property

	''' <summary>
	''' Returns a new array on each call, so adding or removing through it does not touch the plan,
	''' though the step objects are shared. Loops that index Steps(i) repeatedly build a fresh array
	''' each time.
	''' </summary>
	Private ReadOnly Property Steps() As ITradeStep() Implements ITradePlan.Steps
		Get
			Return CType(mcolTradeSteps.ToArray(GetType(ITradeStep)), ITradeStep())
		End Get
	End Property

	''' <summary>
	''' Serves both Item and StepByIndex; an index outside the list throws
	''' ArgumentOutOfRangeException.
	''' </summary>
	Private ReadOnly Property Item(ByVal nIndex As Integer) As ITradeStep Implements ITradePlan.Item, ITradePlan.StepByIndex
		Get
			Return CType(mcolTradeSteps(nIndex), ITradeStep)
		End Get
	End Property

	''' <summary>
	''' Direction of the step at mnCurrentStep; False when there are no steps, since the getter then
	''' ends without Return.
	''' </summary>
	Private ReadOnly Property IsLong() As Boolean Implements ITradePlan.IsLong
		Get
			If mcolTradeSteps IsNot Nothing AndAlso mcolTradeSteps.Count > 0 Then
				Dim oStep As ITradeStep = CType(mcolTradeSteps(mnCurrentStep), ITradeStep)
				Return oStep.IsLong
			End If
		End Get
	End Property

	Private Property UpdateInDB() As Boolean Implements ITradePlan.UpdateInDB
		Get
			Return mbUpdateInDB
		End Get
		Set(ByVal value As Boolean)
			mbUpdateInDB = value
		End Set
	End Property
#End Region

#Region " Private Methods "
	''' <summary>
	''' Routes a virtual condition by type: stops get computed levels, and script conditions get a
	''' fixed row with zero levels. Any other virtual type adds nothing.
	''' </summary>
	Private Sub AddVirtualToState(ByVal oCondition As ITradeCondition, ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal nEndRec As Integer, ByVal nEntryRec As Integer, ByVal dRecentOrderLevel As Double, ByVal dCurrentClose As Double, ByVal bLong As Boolean, ByVal nStep As Integer, ByVal nConditionIndex As Integer, ByRef tStateInfo As ITradePlan.TypeTradePlanState)
		Select Case oCondition.VirtualType
			Case ITradeCondition.enuVirtualType.vtStop
				AddVirtualStopToState(oCondition, oDP, oIndicatorLib, nEndRec, nEntryRec, dRecentOrderLevel, dCurrentClose, bLong, nStep, nConditionIndex, tStateInfo)
			Case ITradeCondition.enuVirtualType.vtVBA
				tStateInfo.AddCondition(nConditionIndex, nStep, "OS", 0, 0, False, True, True, -1, True, False)
		End Select
	End Sub

	''' <summary>
	''' Computes a stop condition's levels from the entry bar and adds one row for it, plus a linked
	''' threshold row when the stop has a threshold and is not always active. Nothing is added when
	''' the condition has no stop, or when the entry bar is negative or after nEndRec.
	''' </summary>
	Private Sub AddVirtualStopToState(ByVal oCondition As ITradeCondition, ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal nEndRec As Integer, ByVal nEntryRec As Integer, ByVal dRecentOrderLevel As Double, ByVal dCurrentClose As Double, ByVal bLong As Boolean, ByVal nStep As Integer, ByVal nConditionIndex As Integer, ByRef tStateInfo As ITradePlan.TypeTradePlanState)
		If oCondition.Stop Is Nothing Then Exit Sub
		Dim bActive, bPriceBased As Boolean
		Dim fEntryLevel As Single
		Dim tExitInfo As INSStops.TypeExitInfo
		If nEntryRec >= 0 And nEndRec >= nEntryRec Then
			' The initial order level is used only when the condition asks for it and it is above
			' 0; otherwise the recent order level, narrowed to Single, is the entry price.
			If oCondition.UseInitialOrderLevel And mdInitialOrderLevel > 0 Then
				fEntryLevel = CSng(mdInitialOrderLevel)
			Else
				fEntryLevel = CSng(dRecentOrderLevel)
			End If
			' A completed plan evaluates the stop up to the bar of its completion date, falling
			' back to nEndRec when that date has no bar.
			If Completed Then
				tExitInfo.nExitBar = COrderUtils.FindRecordByDate(oDP, CompletedDate)
				If tExitInfo.nExitBar < 0 Then tExitInfo.nExitBar = nEndRec
			Else
				tExitInfo.nExitBar = nEndRec
			End If
			oCondition.Stop.CalculateExit(bLong, oDP, oIndicatorLib, nEntryRec, fEntryLevel, True, Nothing, Nothing, tExitInfo)
			' All four levels are rounded to the data's tick size before they are used.
			tExitInfo.fCurrentLossLevel = CSng(COrderUtils.RoundPrice(tExitInfo.fCurrentLossLevel, oDP.TickSize))
			tExitInfo.fNextLossLevel = CSng(COrderUtils.RoundPrice(tExitInfo.fNextLossLevel, oDP.TickSize))
			tExitInfo.fCurrentProfitLevel = CSng(COrderUtils.RoundPrice(tExitInfo.fCurrentProfitLevel, oDP.TickSize))
			tExitInfo.fNextProfitLevel = CSng(COrderUtils.RoundPrice(tExitInfo.fNextProfitLevel, oDP.TickSize))
			' When IsVirtualDependent and UseOutOfSession are both true, the next levels are
			' promoted into the current ones.
			If COrderUtils.IsVirtualDependent(oCondition) And oCondition.UseOutOfSession Then
				tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
				tExitInfo.fCurrentProfitLevel = tExitInfo.fNextProfitLevel
			End If
			' A level of 0 or below means the stop has no price on that side, so bPriceBased is
			' True when either the loss side or the profit side has one.
			bPriceBased = tExitInfo.fCurrentLossLevel > 0 Or tExitInfo.fCurrentProfitLevel > 0
			bActive = tExitInfo.bActive Or oCondition.StopAlwaysActive
			' For order-and-stop conditions with a stop or limit order, a submitted order keeps
			' the row active only when its offset unit is price. Example: a submitted limit order
			' with a non-price offset unit shows the row inactive even when the stop itself is
			' active.
			If bActive AndAlso oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
				If COrderUtils.IsStopOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
					bActive = bActive And (Not CType(oCondition, ITradePlanOrder).OrderSubmitted Or CType(oCondition, ITradePlanOrder).StopOffsetUnit = IOrder.enuOffsetUnit.enumPrice)
				ElseIf COrderUtils.IsLimitOrder(CType(oCondition, ITradePlanOrder).OrderType) Then
					bActive = bActive And (Not CType(oCondition, ITradePlanOrder).OrderSubmitted Or CType(oCondition, ITradePlanOrder).LimitOffsetUnit = IOrder.enuOffsetUnit.enumPrice)
				End If
			End If
			' The row shows whichever of the loss and profit levels is higher, both now and for
			' the next bar. The threshold row points back to this row through nNumConditions - 1,
			' so it must be added directly after it.
			tStateInfo.AddCondition(nConditionIndex, nStep, CType(oCondition.Stop, CPlottableBase).Abbreviation, System.Math.Max(tExitInfo.fCurrentLossLevel, tExitInfo.fCurrentProfitLevel), System.Math.Max(tExitInfo.fNextLossLevel, tExitInfo.fNextProfitLevel), bPriceBased, oCondition.Stop.StopLossType, bActive, -1, True, False)
			If oCondition.Stop.HasThreshold And Not oCondition.StopAlwaysActive Then
				tStateInfo.AddCondition(nConditionIndex, nStep, TL("TH"), tExitInfo.fThreshold, tExitInfo.fThreshold, bPriceBased, oCondition.Stop.StopLossType, bActive, tStateInfo.nNumConditions - 1, True, True)
			End If
		End If
	End Sub

	''' <summary>
	''' Computes an order's price from its offsets relative to dEntry at bar nStepStartRec, using
	''' the offset set that belongs to its type. For a type that matches none of the cases, the
	''' outputs are left untouched, so callers see whatever they passed in.
	''' </summary>
	Private Sub GetOrderLevel(ByVal oTradePlanOrder As ITradePlanOrder, ByVal oDP As CNSDPBase, ByVal dCurrentClose As Double, ByVal nStepStartRec As Integer, ByVal dEntry As Double, ByVal bRoundToTick As Boolean, ByRef dPrice As Double, ByRef dStopPrice As Double)
		With oTradePlanOrder
			Select Case True
				' Stop-profit is tested first because it fills both outputs, the limit level into
				' dPrice and the stop level into dStopPrice; Select Case True takes only the first
				' matching case.
				Case .OrderType = IOrder.enuOrderType.enumStopProfit
					dPrice = COrderUtils.GetPriceFromOffset(oDP, nStepStartRec, .ATRPeriods, .LimitOffset, .LimitOffsetDirection, .LimitOffsetUnit, dEntry, bRoundToTick)
					dStopPrice = COrderUtils.GetPriceFromOffset(oDP, nStepStartRec, .ATRPeriods, .StopOffset, .StopOffsetDirection, .StopOffsetUnit, dEntry, bRoundToTick)
				Case COrderUtils.IsLimitOrder(.OrderType)
					dPrice = COrderUtils.GetPriceFromOffset(oDP, nStepStartRec, .ATRPeriods, .LimitOffset, .LimitOffsetDirection, .LimitOffsetUnit, dEntry, bRoundToTick)
				Case COrderUtils.IsStopOrder(.OrderType)
					dPrice = COrderUtils.GetPriceFromOffset(oDP, nStepStartRec, .ATRPeriods, .StopOffset, .StopOffsetDirection, .StopOffsetUnit, dEntry, bRoundToTick)
				Case COrderUtils.IsTrailingOrder(.OrderType)
					dPrice = COrderUtils.GetPriceFromOffset(oDP, nStepStartRec, .ATRPeriods, .TrailOffset, .TrailOffsetDirection, .TrailOffsetUnit, dEntry, bRoundToTick)
				' A market order has no offset: it uses its executed price when it has one,
				' otherwise dCurrentClose.
				Case COrderUtils.IsMarketOrder(.OrderType)
					If oTradePlanOrder.ExecutedPrice <= 0 Then
						dPrice = dCurrentClose
					Else
						dPrice = oTradePlanOrder.ExecutedPrice
					End If
			End Select
		End With
	End Sub

	''' <summary>
	''' Asks the broker support, in order, whether the order's type, its action for that type, its
	''' time in force and its route are supported, and returns the message for the first failure.
	''' Conditions that are not orders pass.
	''' </summary>
	Private Function ValidateConditionOrder(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal oOrderSupport As IOrderSupport, ByRef sError As String) As Boolean
		Dim oCondition As ITradeCondition
		Dim oStep As ITradeStep = Steps(nStepIndex)
		oCondition = oStep.Conditions(nConditionIndex)
		If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
			If Not oOrderSupport.IsOrderTypeSupported(CType(oCondition, ITradePlanOrder).OrderType) Then
				sError = TL("Step (%1), Condition (%2) has an invalid order type, please correct.", nStepIndex + 1, nConditionIndex + 1)
				Return False
			End If
			If Not oOrderSupport.IsOrderActionSupported(CType(oCondition, ITradePlanOrder).OrderType, CType(oCondition, ITradePlanOrder).OrderAction) Then
				sError = TL("Step (%1), Condition (%2) has an invalid order action, please correct.", nStepIndex + 1, nConditionIndex + 1)
				Return False
			End If
			If Not oOrderSupport.IsOrderTIFSupported(CType(oCondition, ITradePlanOrder).OrderType, CType(oCondition, ITradePlanOrder).OrderTIF) Then
				sError = TL("Step (%1), Condition (%2) has an invalid order TIF, please correct.", nStepIndex + 1, nConditionIndex + 1)
				Return False
			End If
			If Not oOrderSupport.IsOrderRouteSupported(CType(oCondition, ITradePlanOrder).OrderType, CType(oCondition, ITradePlanOrder).OrderRoute) Then
				sError = TL("Step (%1), Condition (%2) has an invalid order route, please correct.", nStepIndex + 1, nConditionIndex + 1)
				Return False
			End If
		End If
		Return True
	End Function

	''' <summary>
	''' Checks that a condition leads to a step whose signed quantity equals the current step's plus
	''' or minus the order, with long positions positive and short ones negative. BUY and COVER add
	''' the order's percentage, SELL and SHORT subtract it, and NONE and non-order conditions expect
	''' no change; NextStep 0 or below stands for a flat position. Example: long 100% with SELL 150%
	''' must lead to a short 50% step, since 100 - 150 = -50, which is the step EnsureNextStep
	''' produces. Single values are compared exactly.
	''' </summary>
	Private Function ValidateConditionNextStep(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByRef sError As String) As Boolean
		Dim bValid As Boolean
		Dim fConditionQuantity, fCurrentQuantity, fNextQuantity As Single
		Dim oCondition As ITradeCondition
		Dim oStep As ITradeStep = Steps(nStepIndex)
		oCondition = oStep.Conditions(nConditionIndex)
		fCurrentQuantity = oStep.QuantityPercent
		If Not oStep.IsLong Then fCurrentQuantity = -fCurrentQuantity
		' The condition is cast to ITradePlanOrder before its type is checked, so every condition
		' that reaches here must implement it.
		fConditionQuantity = CType(oCondition, ITradePlanOrder).QuantityPercent
		Dim oNextStep As ITradeStep
		' sError is set in advance for the failure case and cleared at the end when the quantities
		' match. Example: long 100% with SELL 40% and NextStep 0 compares 0 with 60 and fails as
		' not closing the position.
		If oCondition.NextStep <= 0 Then
			fNextQuantity = 0
			sError = TL("Step %1, Condition %2 does not close out the position.", nStepIndex + 1, nConditionIndex + 1)
		Else
			If oCondition.NextStep >= mcolTradeSteps.Count Then
				sError = TL("Step %1, Condition %2 has an invalid Next Step value, it points to a step which does not exist.", nStepIndex + 1, nConditionIndex + 1)
				Return False
			End If
			oNextStep = Steps(oCondition.NextStep)
			fNextQuantity = oNextStep.QuantityPercent
			If Not oNextStep.IsLong Then fNextQuantity = -fNextQuantity
			sError = TL("Step (%1), Condition (%2) has an invalid Next Step. It points to a step with a different quantity.", nStepIndex + 1, nConditionIndex + 1)
		End If
		If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
			Select Case CType(oCondition, ITradePlanOrder).OrderAction
				Case IOrder.enuOrderAction.enumBUY
					bValid = fNextQuantity = fCurrentQuantity + fConditionQuantity
				Case IOrder.enuOrderAction.enumCOVER
					bValid = fNextQuantity = fCurrentQuantity + fConditionQuantity
				Case IOrder.enuOrderAction.enumSELL
					bValid = fNextQuantity = fCurrentQuantity - fConditionQuantity
				Case IOrder.enuOrderAction.enumSHORT
					bValid = fNextQuantity = fCurrentQuantity - fConditionQuantity
				Case IOrder.enuOrderAction.enumNONE
					bValid = fNextQuantity = fCurrentQuantity
				Case Else
					bValid = False
			End Select
		Else
			bValid = fNextQuantity = fCurrentQuantity
		End If
		If bValid Then sError = ""
		Return bValid
	End Function

	''' <summary>
	''' Mirrors an offset direction. Above and below swap for entry, close and open; above-high
	''' pairs with below-low, and above-low with below-high; plus swaps with minus. Any other value
	''' returns the enum's default, since the function then ends without Return.
	''' </summary>
	Private Function DetermineReverseOffset(ByVal nOffsetDirection As IOrder.enuOffsetDirection) As IOrder.enuOffsetDirection
		Select Case nOffsetDirection
			Case IOrder.enuOffsetDirection.enumAboveEntry
				Return IOrder.enuOffsetDirection.enumBelowEntry
			Case IOrder.enuOffsetDirection.enumBelowEntry
				Return IOrder.enuOffsetDirection.enumAboveEntry
			Case IOrder.enuOffsetDirection.enumAboveClose
				Return IOrder.enuOffsetDirection.enumBelowClose
			Case IOrder.enuOffsetDirection.enumBelowClose
				Return IOrder.enuOffsetDirection.enumAboveClose
			Case IOrder.enuOffsetDirection.enumAboveHigh
				Return IOrder.enuOffsetDirection.enumBelowLow
			Case IOrder.enuOffsetDirection.enumBelowLow
				Return IOrder.enuOffsetDirection.enumAboveHigh
			Case IOrder.enuOffsetDirection.enumAboveOpen
				Return IOrder.enuOffsetDirection.enumBelowOpen
			Case IOrder.enuOffsetDirection.enumBelowOpen
				Return IOrder.enuOffsetDirection.enumAboveOpen
			Case IOrder.enuOffsetDirection.enumAboveLow
				Return IOrder.enuOffsetDirection.enumBelowHigh
			Case IOrder.enuOffsetDirection.enumBelowHigh
				Return IOrder.enuOffsetDirection.enumAboveLow
			Case IOrder.enuOffsetDirection.enumPlus
				Return IOrder.enuOffsetDirection.enumMinus
			Case IOrder.enuOffsetDirection.enumMinus
				Return IOrder.enuOffsetDirection.enumPlus
		End Select
	End Function

	''' <summary>
	''' True when the step has an end-plan or order-and-stop condition, the two types that carry
	''' stops or scripts elsewhere in this class.
	''' </summary>
	Private Function HasVirtuals(ByVal oTradeStep As ITradeStep) As Boolean
		For Each oCondition As ITradeCondition In oTradeStep.Conditions
			If oCondition.ConditionType = ITradeCondition.enuConditionType.ctEndTradePlan Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
				Return True
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Adds the state rows for one step. Virtual conditions are evaluated from the later of the
	''' condition's modified date and the step's start date, so a condition edited after the step
	''' began starts its stop calculation at the edit. For steps after 0, adjustable plain orders
	''' add a price row unless they fire on the open or the close.
	''' </summary>
	Private Sub AddConditionsToState(ByVal oDP As CNSDPBase, ByVal oTradeStep As ITradeStep, ByVal oIndicatorLib As CIndicatorLibBase, ByVal dRecentOrderLevel As Double, ByVal dLastClose As Double, ByVal nStepStartRec As Integer, ByVal nEndRec As Integer, ByVal nCurrentStep As Integer, ByVal bEditMode As Boolean, ByRef tStateInfo As ITradePlan.TypeTradePlanState)
		Dim dOrderLevel, dPrice, dStopPrice As Double
		Dim dStartDate As Date
		Dim nConditionIndex, nStartRec As Integer
		Dim oCondition As ITradeCondition
		For nConditionIndex = 0 To oTradeStep.NumConditions - 1
			oCondition = oTradeStep.Conditions(nConditionIndex)
			If oCondition.ConditionType = ITradeCondition.enuConditionType.ctEndTradePlan Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
				If oCondition.DateModified > oTradeStep.StartDate Then
					dStartDate = oCondition.DateModified
				Else
					dStartDate = oTradeStep.StartDate
				End If
				nStartRec = COrderUtils.FindRecordByDate(oDP, dStartDate)
				If nStartRec < 0 Then nStartRec = nEndRec
				AddVirtualToState(oCondition, oDP, oIndicatorLib, nEndRec, nStartRec, dRecentOrderLevel, dLastClose, oTradeStep.IsLong, nCurrentStep, nConditionIndex, tStateInfo)
			End If
			If nCurrentStep > 0 AndAlso oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder AndAlso COrderUtils.IsAdjustable(CType(oCondition, ITradePlanOrder).OrderType) Then
				If oCondition.UseInitialOrderLevel Then
					dOrderLevel = InitialOrderLevel
				Else
					dOrderLevel = dRecentOrderLevel
				End If
				' Outside edit mode, a non-adjusting order shows its executed price, or else its
				' submitted price. Only when it has neither, or while editing or adjusting, is the
				' level computed from offsets against the step's starting bar.
				If Not CType(oCondition, ITradePlanOrder).Adjusting And Not bEditMode Then
					If CType(oCondition, ITradePlanOrder).ExecutedPrice > 0 Then
						dPrice = CType(oCondition, ITradePlanOrder).ExecutedPrice
					ElseIf CType(oCondition, ITradePlanOrder).SubmittedPrice > 0 Then
						dPrice = CType(oCondition, ITradePlanOrder).SubmittedPrice
					Else
						GetOrderLevel(CType(oCondition, ITradePlanOrder), oDP, dLastClose, nStepStartRec, dOrderLevel, True, dPrice, dStopPrice)
					End If
				Else
					GetOrderLevel(CType(oCondition, ITradePlanOrder), oDP, dLastClose, nStepStartRec, dOrderLevel, True, dPrice, dStopPrice)
				End If
				If Not CType(oCondition, ITradePlanOrder).OrderEvent = IOrder.enuOrderEvent.enumOnOpen And Not CType(oCondition, ITradePlanOrder).OrderEvent = IOrder.enuOrderEvent.enumOnClose Then
					tStateInfo.AddCondition(nConditionIndex, nCurrentStep, COrderUtils.OrderAbbreviation(CType(oCondition, ITradePlanOrder).OrderType), CSng(dPrice), 0, True, True, CType(oCondition, ITradePlanOrder).OrderSubmitted, -1, False, False)
					If CType(oCondition, ITradePlanOrder).OrderType = IOrder.enuOrderType.enumStopProfit Then
						' The stop leg of a stop-profit order is added as a child of the row just
						' added, linked through nNumConditions - 1.
						tStateInfo.AddCondition(nConditionIndex, nCurrentStep, TL("ST"), CSng(dStopPrice), 0, True, True, CType(oCondition, ITradePlanOrder).OrderSubmitted, tStateInfo.nNumConditions - 1, False, True)
					End If
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Estimates the entry level from step 0, using its start bar when it has started and nEndRec
	''' otherwise, or when the start date has no bar. The level is the close of that bar unless the
	''' first order condition of step 0 supplies one: its submitted price when above 0 and not
	''' adjusting, or else a level computed from its offsets against that close. With no steps the
	''' function ends without Return and yields 0.
	''' </summary>
	Private Function GetInitialOrderLevel(ByVal oDP As CNSDPBase, ByVal nEndRec As Integer) As Double
		Dim dClose, dOrderLevel As Double
		Dim nConditionIndex, nStartRec As Integer
		Dim oCondition As ITradeCondition
		Dim oOrder As ITradePlanOrder = Nothing
		If NumSteps > 0 Then
			Dim oStep As ITradeStep = Steps(0)
			If oStep.Started Then
				nStartRec = COrderUtils.FindRecordByDate(oDP, oStep.StartDate)
			Else
				nStartRec = nEndRec
			End If
			If nStartRec < 0 Then nStartRec = nEndRec
			dClose = oDP.Close(nStartRec)
			dOrderLevel = dClose
			If oStep.NumConditions > 0 Then
				For nConditionIndex = 0 To oStep.NumConditions - 1
					oCondition = oStep.Conditions(nConditionIndex)
					If oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderAndStop Then
						oOrder = oCondition
						Exit For
					End If
				Next
				If oOrder IsNot Nothing Then
					If oOrder.SubmittedPrice <= 0 Or oOrder.Adjusting Then
						GetOrderLevel(oOrder, oDP, dClose, nStartRec, dClose, True, dOrderLevel, 0)
					Else
						dOrderLevel = oOrder.SubmittedPrice
					End If
				End If
			End If
			Return dOrderLevel
		End If
	End Function
#End Region

   End Class
