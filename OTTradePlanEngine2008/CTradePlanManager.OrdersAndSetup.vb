' Places broker orders for trade plan conditions and prepares, starts, adopts, stores and deletes
' trade plans. ProcessOrder turns one condition and its price series into order details, then
' replaces an order already out, or cancels the symbol's orders and places a new one; ResetOrder
' clears a condition when a replace fails. SetupTradePlan binds a plan to a series, sets its entry
' level and default quantity, and fills empty price offsets through EnsureActualPriceUnit.
' StartTradePlan swaps the plan into the active cache, subscribes to ticks and hands it to
' ProcessPlan. DoPositionCheck fits an inactive plan to an open position, and the last three
' methods write plan data to the brokerage database.
Option Strict On
Option Explicit On

Imports OTUtility2008.modGlobal
Imports OTUtility2008.modLog
Imports OTUtility2008.modDBUtils
Imports OTCore2008
Imports OTCore2008.modTradeLibrary
Imports OTCore2008.modDataPoint
Imports OTCore2008.modGlobal
Imports OTVBA2008.modVBAUtils
Imports OTBrokerageUtility2008
Imports OTBrokerageUtility2008.COrderUtils
Imports OTBrokerageUtility2008.CDBUtils
Imports OTBrokerageUtility2008.CLogUtils
Imports dao

Partial Public Class CTradePlanManager
    Implements AlbeTix.ITradePlanManager
    Implements AlbeTix.IOrderEventsNotify
    Implements AlbeTix.IPositionEventsNotify
    Implements AlbeTix.IOTDataNotifyTicks
    Implements AlbeTix.INSAnalyzeNotify

    ''' <summary>
    ''' Returns False through Exit Function when the client, step or condition is missing, the
    ''' series is empty, the start record is out of range, or a closing quantity has no position.
    ''' Returns True in cases that need no new order (already filled, cancel failed, replace placed
    ''' or not needed, a sibling already submitted). Otherwise it returns whether the new order was
    ''' accepted.
    ''' </summary>
    Private Function ProcessOrder(ByVal sAccountName As String, ByVal fInitialQuantity As Single, ByVal nStepStartRec As Integer, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, ByVal dCurrentClose As Double, ByVal oCurrentStep As AlbeTix.ITradeStep, ByVal oOrderCondition As AlbeTix.ITradeCondition, ByVal oDP As AlbeTix.CNSDPBase) As Boolean
        Const fNAME As String = "TradePlanManager::ProcessOrder"
        Dim bStopLoss As Boolean
        Dim bNoBrokerAdapter As Boolean
        Dim bShowWarning As Boolean
        Dim tPlaceOrderDetails As AlbeTix.IBrokerClient.TypePlaceOrderDetails
        Dim oAlert As OTBrokerageUI2008.frmAlert
        Dim oOC As AlbeTix.ITradeCondition
        Dim oOrder As AlbeTix.IOrder
        Dim oIni As OTUtility2008.CIni
        Dim oPos As AlbeTix.IPosition
        Dim sErr As String

        ' Exit Function leaves the Boolean result at its default, False.
        If moClient Is Nothing Then Exit Function
        If oCurrentStep Is Nothing Then Exit Function
        If oOrderCondition Is Nothing Then Exit Function

        If Not oDP Is Nothing Then
            If oDP.NumRec > 0 Then

                ' A filled condition counts as handled, so nothing is sent again.
                If oOrderCondition.OrderFilled Then Return True

                ' This order type sends no order of its own: it cancels every order for the symbol
                ' and then marks the condition satisfied, submitted and filled at the last bar's
                ' date. If the cancel fails, it returns True and leaves the condition unmarked.
                If oOrderCondition.OrderType = AlbeTix.IOrder.enuOrderType.PP_CancelAllOrders Then
                    If Not Me.CancelAllOrders(True, sAccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, Nothing) Then
                        Return True
                    End If
                    oOrderCondition.Satisfied = True
                    ' NumRec > 0 was checked above, so NumRec - 1 always indexes the last bar.
                    oOrderCondition.DateSatisfied = oDP.Date(oDP.NumRec - 1)

                    oOrderCondition.DateSubmitted = oOrderCondition.DateSatisfied
                    oOrderCondition.DateExecuted = oOrderCondition.DateSubmitted
                    oOrderCondition.OrderSubmitted = True
                    oOrderCondition.OrderFilled = True
                    Return True
                End If

                ' A submitted order may be touched again only if it is virtual-dependent or its
                ' type is adjustable; any other submitted order is left as it stands.
                If oOrderCondition.OrderSubmitted And _
                    Not COrderUtils.IsVirtualDependent(oOrderCondition) And _
                    Not COrderUtils.IsAdjustable(oOrderCondition.OrderType) Then Return True

                ' The step's start record must index an existing bar: with NumRec = 50, only 0
                ' through 49 pass.
                If nStepStartRec < 0 Or _
                    nStepStartRec > oDP.NumRec - 1 Then Exit Function

                ' bStopLoss stays False when the condition has no Stop object.
                If Not oOrderCondition.Stop Is Nothing Then
                    bStopLoss = oOrderCondition.Stop.StopLossType
                End If

                ' Copies the fields that do not depend on price. The stop, limit and trail prices
                ' are filled by GetOrderLevels below, and the quantity is set further down.
                With tPlaceOrderDetails
                    .sAccountName = sAccountName
                    .sSymbol = oDP.Symbol
                    .nPeriodicity = oDP.Periodicity
                    .nCompression = oDP.Compression
                    .nOrderAction = oOrderCondition.OrderAction
                    .nOrderType = oOrderCondition.OrderType
                    .nOrderTIF = oOrderCondition.OrderTIF
                    .sOrderRoute = oOrderCondition.OrderRoute
                    .nShowQuantity = oOrderCondition.ShowQuantity
                    .bStopLoss = bStopLoss
                    .bAllorNone = oOrderCondition.AllorNone
                    .bTimeTrigger = oOrderCondition.TriggerAtTime
                    .dTriggerTime = oOrderCondition.TriggerTime
                End With

                'make sure the level used is the READJUSTED tick level (prices could be jumping)
                GetOrderLevels(oOrderCondition, _
                    oDP, _
                    nStepStartRec, _
                    dInitialOrderLevel, _
                    dRecentOrderLevel, _
                    dCurrentClose, _
                    tPlaceOrderDetails)

                ' An order already out (adjustable or virtual-dependent, since others returned
                ' above) is replaced only when ReplaceOrder returns True for the new details. A
                ' broker replace that succeeds returns True. One that fails clears the condition
                ' and falls through, so a fresh order is placed instead. When no replace is
                ' needed, it returns True.
                If oOrderCondition.OrderSubmitted Then
                    If ReplaceOrder(oOrderCondition, _
                    tPlaceOrderDetails, oDP.TickSize, dCurrentClose) Then
                        oOrderCondition.ReplacePlaced = moClient.ReplaceOrder(oOrderCondition.OrderNumber, tPlaceOrderDetails, sErr)

                        If oOrderCondition.ReplacePlaced Then
                            Return oOrderCondition.ReplacePlaced
                        Else
                            ' After the reset, OrderSubmitted is False, so the sibling check below
                            ' does not stop on this condition.
                            ResetOrder(oOrderCondition)
                        End If
                    Else
                        Return True
                    End If
                End If

                ' Clears the symbol's existing orders before placing a new one. A failed cancel
                ' returns True, so no second order is stacked on the old ones.
                If Not Me.CancelAllOrders(COrderUtils.IsVirtualDependent(oOrderCondition), sAccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, Nothing) Then
                    Return True
                End If

                ' Only one condition in a step may have an order out: any submitted sibling blocks
                ' placement.
                For Each oOC In oCurrentStep.Conditions
                    If oOC.OrderSubmitted Then
                        Return True
                    End If
                Next oOC

                ' With no next step, the quantity covers the whole position: closeable -200,
                ' pending buy 100 and pending sell 0 give 200 + 100 + 0 = 300. Otherwise it is a
                ' percentage of the plan quantity: 500 at QuantityPercent 40 gives 500 * 0.4 =
                ' 200.
                If oOrderCondition.NextStep <= 0 Then
                    oPos = moClient.OpenPositionCollection.Position(sAccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
                    If oPos Is Nothing Then Exit Function
                    tPlaceOrderDetails.fQuantity = Math.Abs(oPos.CloseableQuantity) + Math.Abs(oPos.PendingBuyQuantity) + Math.Abs(oPos.PendingSellQuantity)
                Else
                    tPlaceOrderDetails.fQuantity = fInitialQuantity * (oOrderCondition.QuantityPercent / 100.0F)
                End If

                If Not oOrderCondition.Stop Is Nothing Then
                    bStopLoss = oOrderCondition.Stop.StopLossType
                End If

                ' For non-virtual adjustable dependent conditions, the stop and limit prices
                ' GetOrderLevels just computed are written back as absolute PriceUnit offsets. The
                ' condition then holds the actual levels sent, not relative offsets.
                If (oOrderCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.DepBreak_Adjustable Or _
                    oOrderCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.Dep_Adjustable_Trigger) AndAlso _
                    Not COrderUtils.IsVirtualDependent(oOrderCondition) Then

                    If COrderUtils.IsStopOrder(oOrderCondition.OrderType) Then
                        oOrderCondition.StopOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.PriceUnit
                        oOrderCondition.StopOffset = tPlaceOrderDetails.dStopPrice
                    End If

                    If COrderUtils.IsLimitOrder(oOrderCondition.OrderType) Then
                        oOrderCondition.LimitOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.PriceUnit
                        oOrderCondition.LimitOffset = tPlaceOrderDetails.dLimitPrice
                    End If
                End If

                ' The progress text is shown only while PlaceOrder runs and is cleared right after
                ' it returns.
                AlbeTix.modMain.goProcess.ProcessMajor = AlbeTix.modLocalize.TL("Placing '%1' order for '%2'.", COrderUtils.OrderTypeToString(tPlaceOrderDetails.nOrderType), tPlaceOrderDetails.sSymbol)
                '*** SENDS THE ORDER HERE
                oOrderCondition.OrderSubmitted = moClient.PlaceOrder(tPlaceOrderDetails, CType(oOrderCondition, CTradeCondition).msOrderToken)
                AlbeTix.modMain.goProcess.ProcessMajor = ""

                ' A success clears OrderError, so a later failure can raise the alert again.
                If oOrderCondition.OrderSubmitted Then
                    LogIt(String.Format("{0}, {1}: Trade Plan order submitted (Action: {2}, Type: {3}, TIF: {4}, Quantity: {5}, Token: {6})", oDP.Symbol, oDP.Exchange, COrderUtils.OrderActionToString(oOrderCondition.OrderAction), COrderUtils.OrderTypeToString(oOrderCondition.OrderType), COrderUtils.OrderTIFToString(oOrderCondition.OrderTIF), tPlaceOrderDetails.fQuantity, oOrderCondition.OrderToken), CLogUtils.enuLogFrequency.msGENERALINFO_LOG)
                    oOrderCondition.OrderError = False
                Else
                    ' On failure, a COrder copy of the details is built only to report the error
                    ' through OrderSubmissionError. The condition's OrderToken is put in as the
                    ' reason text.
                    LogIt(String.Format("{0}, {1}: Trade Plan order failed (Action: {2}, Type: {3}, TIF: {4}, Quantity: {5}, Token: {6})", oDP.Symbol, oDP.Exchange, COrderUtils.OrderActionToString(oOrderCondition.OrderAction), COrderUtils.OrderTypeToString(oOrderCondition.OrderType), COrderUtils.OrderTIFToString(oOrderCondition.OrderTIF), tPlaceOrderDetails.fQuantity, oOrderCondition.OrderToken), CLogUtils.enuLogFrequency.msGENERALINFO_LOG)

                    oOrder = New COrder
                    oOrder.Symbol = oDP.Symbol
                    oOrder.Country = oDP.Country
                    oOrder.Exchange = oDP.Exchange
                    oOrder.SymbolType = oDP.SymbolType
                    oOrder.Periodicity = tPlaceOrderDetails.nPeriodicity
                    oOrder.Compression = tPlaceOrderDetails.nCompression
                    oOrder.OrderAction = tPlaceOrderDetails.nOrderAction
                    oOrder.OrderType = tPlaceOrderDetails.nOrderType
                    oOrder.TimeInForce = tPlaceOrderDetails.nOrderTIF
                    oOrder.Route = tPlaceOrderDetails.sOrderRoute
                    oOrder.StopPrice = tPlaceOrderDetails.dStopPrice
                    oOrder.LimitPrice = tPlaceOrderDetails.dLimitPrice
                    oOrder.TrailOffset = tPlaceOrderDetails.dTrailOffset

                    moOTUtility.OrderSubmissionError(oOrder, AlbeTix.modLocalize.TL("Processing order for '%1' failed for reason: '%2'.", oDP.Symbol, oOrderCondition.OrderToken))

                    ' The alert is shown once per failure run: setting OrderError stops repeats
                    ' until a success clears it. For a paper-based client, the
                    ' ignore-paper-warnings option read from the brokerage INI can suppress it. In
                    ' that case OrderError stays False. For other clients bShowWarning stays
                    ' False, so the alert is shown.
                    If Not oOrderCondition.OrderError Then
                        bNoBrokerAdapter = moClient.PaperBased
                        If bNoBrokerAdapter Then
                            oIni = New OTUtility2008.CIni(BrokerageDBPath, INITableName)
                            bShowWarning = oIni.LoadData(INI_SECTION_OPTIONS, INI_ITEM_IGNORE_PAPER_WARNINGS, False)
                            oIni.Dispose()
                        End If
                        If Not bShowWarning Then
                            oAlert = New OTBrokerageUI2008.frmAlert
                            oAlert.ShowAlert(AlbeTix.modLocalize.TL("Processing Order Failed!"), AlbeTix.modLocalize.TL("Processing Trade Plan Order for '%1' failed for reason: '%2'.", oDP.Symbol, oOrderCondition.OrderToken), 60)
                            oOrderCondition.OrderError = True
                        End If
                    End If
                End If
                ' Returns the submission result whether the order was accepted or refused.
                Return oOrderCondition.OrderSubmitted
            End If
        End If

    End Function

    ''' <summary>
    ''' Puts the condition back into its never-submitted state. Tokens and numbers are set to empty,
    ''' prices to zero, flags to False, and both dates to 1/1/1970.
    ''' </summary>
    Private Sub ResetOrder(ByVal oOrder As AlbeTix.ITradePlanOrder)
        oOrder.OrderToken = ""
        oOrder.OrderNumber = ""
        oOrder.SubmittedPrice = 0.0#
        oOrder.ExecutedPrice = 0.0#
        oOrder.OrderFilled = False
        oOrder.OrderSubmitted = False
        oOrder.DateSubmitted = #1/1/1970#
        oOrder.DateExecuted = #1/1/1970#
        oOrder.ReplacePlaced = False
    End Sub

    ''' <summary>
    ''' Limit offsets are restored only when bStopPrice is False. Trailing offsets are always
    ''' restored. A type that is both stop and limit gets only the offset of the price that was
    ''' dragged (the one AdjustOrder saved): its limit offset when bStopPrice is False, else its
    ''' stop offset.
    ''' </summary>
    Private Sub RevertAdjustedLevels(ByVal oOrder As AlbeTix.ITradePlanOrder, ByVal bStopPrice As Boolean)
        If COrderUtils.IsLimitOrder(oOrder.OrderType) And Not bStopPrice Then
            oOrder.LimitOffset = oOrder.AdjustedOffset
        ElseIf COrderUtils.IsStopOrder(oOrder.OrderType) Then
            oOrder.StopOffset = oOrder.AdjustedOffset
        End If

        If COrderUtils.IsTrailingOrder(oOrder.OrderType) Then
            oOrder.TrailOffset = oOrder.AdjustedOffset
        End If
    End Sub

    'Preps the trade plan for Analysis
    Private Sub SetupTradePlan(ByVal oTradePlan As AlbeTix.ITradePlan, ByVal oDP As AlbeTix.CNSDPBase, ByVal bDragging As Boolean, ByRef dEntryPrice As Double, ByRef nOrderAction As AlbeTix.IOrder.enuOrderAction)
        Dim bConvertToStopMarket As Boolean
        Dim dLastCloseDate As Date
        Dim dLastClose As Double
        Dim nLastBarIndex As Integer
        Dim oIni As OTUtility2008.CIni
        Dim oOC As AlbeTix.ITradePlanOrder

        ' Setup needs a plan with at least one step and a series with at least one bar; otherwise
        ' nothing is changed, including the ByRef outputs.
        If oTradePlan Is Nothing Then Exit Sub
        If oTradePlan.NumSteps <= 0 Then Exit Sub ' make sure we have a plan...
        If oDP Is Nothing Then Exit Sub
        If oDP.NumRec <= 0 Then Exit Sub

        ' The plan takes its identity and timeframe from the series it will run on.
        oTradePlan.Symbol = oDP.Symbol
        oTradePlan.Country = oDP.Country
        oTradePlan.Exchange = oDP.Exchange
        oTradePlan.SymbolType = oDP.SymbolType
        oTradePlan.Periodicity = oDP.Periodicity
        oTradePlan.Compression = oDP.Compression

        ' GetLastBarInfo fills the last bar's index, date and close by reference. A negative index
        ' skips the conversion, translation, account and dragging steps below, but the entry level
        ' and quantity are still set.
        moDataManager.GetLastBarInfo(oDP, nLastBarIndex, dLastCloseDate, dLastClose)

        If nLastBarIndex >= 0 Then
            oIni = New OTUtility2008.CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
            ' When this brokerage INI option is on, a first step with a single
            ' Dep_Adjustable_Trigger condition becomes a StopMarket order before the plan is
            ' translated.
            bConvertToStopMarket = oIni.LoadData(INI_SECTION_OPTIONS, INI_ITEM_STOP_MARKET_CONVERT, False)
            oIni.Dispose()

            If bConvertToStopMarket Then
                If oTradePlan.Steps(0).NumConditions = 1 Then
                    If oTradePlan.Steps(0).Conditions(0).ConditionType = AlbeTix.ITradeCondition.enuConditionType.Dep_Adjustable_Trigger Then
                        oTradePlan.Steps(0).Conditions(0).OrderType = AlbeTix.IOrder.enuOrderType.StopMarket
                    End If
                End If
            End If

            Me.TranslatePlan(oTradePlan)

            If Not moClient Is Nothing Then
                ' Without a client, the plan keeps whatever account name it already had.
                oTradePlan.AccountName = moClient.DefaultAccount.AccountName
            End If

            If oTradePlan.Steps(0).NumConditions = 1 Then
                If oTradePlan.Steps(0).Conditions(0).ConditionType = AlbeTix.ITradeCondition.enuConditionType.Dep_Adjustable_Trigger Then
                    oOC = oTradePlan.Steps(0).Conditions(0)

                    ' When bDragging is set, the incoming dEntryPrice is compared with the last
                    ' close to choose the side. Above the close, a stop becomes a buy stop and a
                    ' limit becomes a sell limit at that price. Below the close, it becomes a sell
                    ' stop or a buy limit. An equal price changes nothing. Example: close 50.00,
                    ' entry 52.00, StopMarket gives Buy with StopOffset 52.00 in PriceUnit.
                    If bDragging Then
                        'Check for a level above or below the current close
                        If dEntryPrice > dLastClose Then
                            'Do a buy stop
                            If COrderUtils.IsStopOrder(oOC.OrderType) Then
                                nOrderAction = AlbeTix.IOrder.enuOrderAction.Buy
                                oOC.StopOffset = dEntryPrice
                                oOC.StopOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.PriceUnit
                            ElseIf COrderUtils.IsLimitOrder(oOC.OrderType) Then
                                nOrderAction = AlbeTix.IOrder.enuOrderAction.Sell
                                oOC.LimitOffset = dEntryPrice
                                oOC.LimitOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.PriceUnit
                            End If
                        ElseIf dEntryPrice < dLastClose Then
                            'Do a sell stop
                            If COrderUtils.IsStopOrder(oOC.OrderType) Then
                                nOrderAction = AlbeTix.IOrder.enuOrderAction.Sell
                                oOC.StopOffset = dEntryPrice
                                oOC.StopOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.PriceUnit
                            ElseIf COrderUtils.IsLimitOrder(oOC.OrderType) Then
                                nOrderAction = AlbeTix.IOrder.enuOrderAction.Buy
                                oOC.LimitOffset = dEntryPrice
                                oOC.LimitOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.PriceUnit
                            End If
                        End If

                    End If
                End If
            End If
        End If

        ' dEntryPrice is always overwritten here with the plan's order level at the last bar,
        ' rounded to the series tick size. The dragged value therefore only counts through the
        ' offsets set above.
        dEntryPrice = oTradePlan.GetRecentOrderLevel(oDP, nLastBarIndex)
        dEntryPrice = COrderUtils.RoundPrice(dEntryPrice, oDP.TickSize)

        ' Runs after the level is read, so zero price offsets are filled with the last close only
        ' for what follows.
        Me.EnsureActualPriceUnit(oTradePlan, dLastClose)

        oIni = New OTUtility2008.CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
        ' The plan's quantity comes from the "Default Quantity" setting, with 100 as the fallback
        ' passed to LoadData.
        oTradePlan.InitialQuantity = oIni.LoadData("Trade Plan Settings", "Default Quantity", 100.0F)
        oIni.Dispose()

    End Sub

    ''' <summary>
    ''' Clears Started, then checks the active cache, which is keyed by symbol, country, exchange
    ''' and type but not timeframe. An edit to a cached plan is accepted only if that plan is still
    ''' on the same step and not completed; the database is then updated and the old entry removed.
    ''' Otherwise a message is shown and the method exits without caching or starting the plan.
    ''' </summary>
    Private Sub StartTradePlan(ByVal oTradePlan As AlbeTix.ITradePlan)
        Const fNAME As String = "TradePlanManager::StartTradePlan"
        Dim sError As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim eSymbolType As AlbeTix.enuSymbolType
        Dim fPrice As Double
        Dim dStartDate As DateTime
        Dim ePeriodicity As AlbeTix.enuPeriodicity
        Dim nCompression As Short
        Dim nBarIndex As Integer
        Dim oDP As AlbeTix.CNSDPBase
        Dim oPlan As AlbeTix.ITradePlan

        oTradePlan.Started = False

        'Set this to allow us to make changes to the order...
        sSymbol = oTradePlan.Symbol
        sCountry = oTradePlan.Country
        sExchange = oTradePlan.Exchange
        eSymbolType = oTradePlan.SymbolType
        ePeriodicity = oTradePlan.Periodicity
        nCompression = oTradePlan.Compression

        'We can change up to the ENTER state..
        If moActiveCache.Contains(sSymbol, sCountry, sExchange, eSymbolType) Then
            oPlan = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, eSymbolType)

            If oPlan.CurrentStep = oTradePlan.CurrentStep And Not oPlan.Completed Then
                UpdateTradePlan(oTradePlan, moClient.Name)
                moActiveCache.Remove(sSymbol, sCountry, sExchange, eSymbolType)
            Else
                MsgBox(AlbeTix.modLocalize.TL("The trade plan you were editing has advanced while changes were being made.") & vbNewLine & AlbeTix.modLocalize.TL("The changes you have made cannot be saved due to the advance made."), MsgBoxStyle.Information, AlbeTix.modLocalize.TL("Trade Plan Submission Failure"))
                Exit Sub
            End If
        End If

        ' The edited plan takes the cache slot, whether it replaced an entry or is new.
        moActiveCache.Add(sSymbol, sCountry, sExchange, eSymbolType, oTradePlan)

        ' A VBA compile failure only shows a message: the plan is still made active and processed.
        If Not CVBAUtils.CompilePlan(moOTUtility.Mode, oTradePlan, sError) Then
            MsgBox(AlbeTix.modLocalize.TL("A compiler error was encountered with your VBA Script: '%1'", sError), MsgBoxStyle.Information, AlbeTix.modLocalize.TL("VBA Compiler Error"))
        End If

        oTradePlan.Active = True

        ' Passes Me, which implements IOTDataNotifyTicks, as the tick listener for the symbol.
        moDataManager.NotifyTicks(sSymbol, sCountry, sExchange, eSymbolType, Me)

        oDP = moDataManager.GetDP(sSymbol, sCountry, sExchange, eSymbolType, ePeriodicity, nCompression)
        ' fPrice receives the last close of the plan's own timeframe, which ProcessPlan gets as
        ' the current price.
        moDataManager.GetLastBarInfo(oDP, nBarIndex, dStartDate, fPrice)

        LogIt(String.Format("{0}, {1}: Trade Plan Started (Long: {2})", sSymbol, sExchange, oTradePlan.IsLong), CLogUtils.enuLogFrequency.msGENERALINFO_LOG)

        ProcessPlan(oTradePlan, oDP, fPrice)
    End Sub

    ''' <summary>
    ''' Walks every condition of every step. A stop or limit offset in PriceUnit that is zero or
    ''' negative is set to the last close: a StopLimit with both offsets at 0 and close 48.25 gets
    ''' 48.25 for both. Offsets in other units are left alone.
    ''' </summary>
    Private Sub EnsureActualPriceUnit(ByRef oTradePlan As AlbeTix.ITradePlan, ByVal dLastClose As Double)
        Dim oCondition As AlbeTix.ITradeCondition
        Dim oStep As AlbeTix.ITradeStep

        For Each oStep In oTradePlan.Steps
            For Each oCondition In oStep.Conditions
                If COrderUtils.IsStopOrder(oCondition.OrderType) Then
                    If oCondition.StopOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.PriceUnit And oCondition.StopOffset <= 0 Then
                        oCondition.StopOffset = dLastClose
                    End If
                End If

                If COrderUtils.IsLimitOrder(oCondition.OrderType) Then
                    If oCondition.LimitOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.PriceUnit And oCondition.LimitOffset <= 0 Then
                        oCondition.LimitOffset = dLastClose
                    End If
                End If

            Next oCondition
        Next oStep
    End Sub

    ''' <summary>
    ''' Fits an existing open position into an inactive plan that is not in the active cache. The
    ''' size is the absolute closeable quantity, or the absolute aggregate quantity when that is
    ''' zero. bApplied is only ever set to True, so the caller must start it at False.
    ''' </summary>
    Private Sub DoPositionCheck(ByRef oTradePlan As AlbeTix.ITradePlan, ByVal dDataEndDate As Date, ByRef bApplied As Boolean)
        Dim oTemplate As AlbeTix.ITradePlanTemplate
        Dim oPosition As AlbeTix.IPosition
        Dim nDefaultCompression As Short
        Dim ePeriodicity As AlbeTix.enuPeriodicity
        Dim fPositionSize As Single

        If oTradePlan Is Nothing Then Exit Sub
        If oTradePlan.NumSteps <= 0 Then Exit Sub ' make sure we have a plan...

        If moActiveCache.Contains(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType) Then Exit Sub

        If Not oTradePlan.Active Then
            If moClient.OpenPositionCollection.ContainsPosition(oTradePlan.AccountName, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType) Then
                oPosition = moClient.OpenPositionCollection.Position(oTradePlan.AccountName, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)

                fPositionSize = Math.Abs(oPosition.CloseableQuantity)

                If fPositionSize <= 0 Then
                    fPositionSize = Math.Abs(oPosition.AggregateQuantity)
                End If

                If fPositionSize > 0 Then
                    ePeriodicity = oTradePlan.Periodicity
                    nDefaultCompression = oTradePlan.Compression

                    'Here we should apply the template
                    If InStr(oTradePlan.TradePlanBase, "Signal:", CompareMethod.Text) <= 0 Then
                        oTemplate = LoadTemplate(oTradePlan.TradePlanBase)

                        ' The position counts as short when either quantity is negative.
                        If oPosition.AggregateQuantity < 0 Or oPosition.CloseableQuantity < 0 Then
                            oTradePlan = oTemplate.ShortPlan
                        Else
                            oTradePlan = oTemplate.LongPlan
                        End If
                    Else
                        If oPosition.AggregateQuantity < 0 Or oPosition.CloseableQuantity < 0 Then
                            oTradePlan.SetDirection(AlbeTix.IOrder.enuOrderAction.Sell)
                        Else
                            oTradePlan.SetDirection(AlbeTix.IOrder.enuOrderAction.Buy)
                        End If

                    End If

                    ' Account, symbol and the saved timeframe are written onto whichever plan
                    ' object is now current.
                    oTradePlan.AccountName = oPosition.AccountName
                    oTradePlan.Symbol = oPosition.Symbol
                    oTradePlan.Country = oPosition.Country
                    oTradePlan.Exchange = oPosition.Exchange
                    oTradePlan.SymbolType = oPosition.SymbolType
                    oTradePlan.Periodicity = ePeriodicity
                    oTradePlan.Compression = nDefaultCompression

                    oTradePlan.InitialOrderLevel = oPosition.EntryPrice 'THIS WOULD NEED TO BE ADJUSTED TO *PROPER UNITS..
                    oTradePlan.InitialQuantity = fPositionSize
                    ' Moves the plan past step 0: that step and its first condition are marked
                    ' started, filled and completed at dDataEndDate, with the position's entry
                    ' price as the executed price. This needs Steps(0) to have at least one
                    ' condition.
                    oTradePlan.CurrentStep = 1
                    oTradePlan.Started = True
                    oTradePlan.StartDate = dDataEndDate

                    oTradePlan.Steps(0).Started = True
                    oTradePlan.Steps(0).StartDate = dDataEndDate
                    oTradePlan.Steps(0).Completed = True
                    oTradePlan.Steps(0).CompletedDate = dDataEndDate

                    oTradePlan.Steps(0).Conditions(0).OrderSubmitted = True
                    oTradePlan.Steps(0).Conditions(0).DateSubmitted = dDataEndDate
                    oTradePlan.Steps(0).Conditions(0).OrderFilled = True
                    oTradePlan.Steps(0).Conditions(0).DateExecuted = dDataEndDate
                    oTradePlan.Steps(0).Conditions(0).Satisfied = True
                    oTradePlan.Steps(0).Conditions(0).DateSatisfied = dDataEndDate
                    oTradePlan.Steps(0).Conditions(0).ExecutedPrice = oPosition.EntryPrice

                    TranslatePlan(oTradePlan)

                    bApplied = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-serialises the template in the current record in place. It reads TradePlanData into a
    ''' CTradePlanTemplate, then writes it back through TemplateToBinary inside Edit and Update. At
    ''' EOF nothing happens.
    ''' </summary>
    Private Sub EnsureTemplate(ByVal oRS As dao.Recordset, ByVal sTemplateName As String)
        Dim oTemplate As AlbeTix.ITradePlanTemplate
        Dim oData As System.IO.BinaryReader

        If oRS.EOF Then Exit Sub

        oTemplate = New CTradePlanTemplate
        oData = CDBUtils.ReadBinaryData(oRS.Fields("TradePlanData"))

        oTemplate.FromBinary("", "", "", "", CType(-1, AlbeTix.enuSymbolType), CType(255, AlbeTix.enuPeriodicity), CType(0, Short), mcolAllStops, moOTUtility, oData)

        oRS.Edit()

        Me.TemplateToBinary(oTemplate, oRS.Fields("TradePlanData"))

        oRS.Update(dao.EditModeEnum.dbEditInProgress, False)

        ' The reader is closed only after the record update, because its data was read before the
        ' field was rewritten.
        oData.Close()
        oData = Nothing
    End Sub

    ''' <summary>
    ''' Writes each cached plan flagged UpdateInDB to the database under the client's name. With no
    ''' cache, nothing is written.
    ''' </summary>
    Private Sub EnsurePlansAreUpdated()
        Dim oTP As AlbeTix.ITradePlan

        If Not moActiveCache Is Nothing Then
            For Each oTP In moActiveCache.CachedPlans
                If oTP.UpdateInDB Then
                    UpdateTradePlan(oTP, moClient.Name)
                End If
            Next oTP
        End If
    End Sub

    ''' <summary>
    ''' Deletes the rows matching the broker and the plan's full key, including periodicity and
    ''' compression, unlike the active cache key. Text values go through SQLFixup; enum and numeric
    ''' values are built with CStr.
    ''' </summary>
    Private Sub DeleteTradePlan(ByVal oTradePlan As AlbeTix.ITradePlan, ByVal sBroker As String)
        Dim sFullSQL As String
        sFullSQL = "Delete From [TradePlans] Where [Brokerage] = '" & SQLFixup(sBroker) & "' AND " & _
               "      [Symbol] = '" & SQLFixup(oTradePlan.Symbol) & "' AND " & _
               "      [Country] = '" & SQLFixup(oTradePlan.Country) & "' AND " & _
               "      [Exchange] = '" & SQLFixup(oTradePlan.Exchange) & "' AND " & _
               "      [SymbolType] = " & CStr(oTradePlan.SymbolType) & " AND " & _
               "      [Periodicity] = " & CStr(oTradePlan.Periodicity) & " AND " & _
               "      [Compression] = " & CStr(oTradePlan.Compression)

        moBrokerageDB.Execute(sFullSQL)
    End Sub

End Class
