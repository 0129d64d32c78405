' Builds, checks and starts trade plans for one symbol from a template, and opens the editors for
' templates and running plans, as part of CTradePlanManager. The two creation methods share the
' same steps: they check the shutdown flag, the price data, the order action, the entry bar and
' the price; they refuse when a position or an active plan already exists; then they pick a
' template, size the quantity, call SetupTradePlan, validate, assign the default route and call
' StartTradePlan. CreateTradePlanAutoEx finds the symbol's current price data and last bar, then
' passes the work to CreateTradePlanAuto. The main shared state is moActiveCache.
' HasActiveTradePlan and EditTradePlan read it, and the creators and ClearCompletedPlan remove
' entries from it. The template editor field holds its form only while that dialog is open.
Imports System.Collections.Generic
Imports System.IO
Imports C1.Win.C1TrueDBGrid
Imports OTBrokerageUtility2008
Imports AlbeTix
Imports OTUtility2008
Imports stdole
Imports OTVBA2008

Partial Public Class CTradePlanManager
    Implements ITradePlanManager,
        IOrderEventsNotify,
        IPositionEventsNotify,
        IOTDataNotifyTicks,
        INSAnalyzeNotify

#Region "Local Variables"

#End Region

#Region "Trade Plan Manager Interface Implementation"

    ' CreateTradePlanAuto
    ' Creates a trade plan in code and starts it
    ' oDP : PriceData component
    ' nEntryRec : Record on price data that represents the last bar inserted
    ' dEntryPrice : The price to enter the market
    ' sProfile : Active profile
    ' sTemplate : Template to use, can be null and the system will try to find the correct template
    ' sAccountName : Account that will use the plan
    ' nOrderAction : buy or sell, this overrides what the template contains
    ' fQuantity : The quantity of shares to trade
    Private Function CreateTradePlanAuto(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal sTemplate As String, ByVal sAccountName As String, _
        ByVal nOrderAction As AlbeTix.IOrder.enuOrderAction, ByVal fQuantity As Single, ByVal bEdit As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlanAuto

        ' Returns True only after StartTradePlan has run. Every earlier exit returns False with a
        ' translated message in sError, so no plan is started unless every check and validation
        ' passes.
        Dim oTemplate As ITradePlanTemplate
        Dim oPlan As ITradePlan

        Dim oTradeSize As CTradeSize
        Dim oStep As ITradeStep
        Dim oCondition As ITradeCondition
        Dim nAutoLotSizing As CTradeSize.TypeTradeSizeParameters

        Dim oIni As CIni
        Dim oPosition As IPosition
        Dim oPlanClone As ITradePlan
        Dim oErrorType As ITradePlan.enuValidationError

        Dim oSymbol As INSSymbol

        Dim nShareMultiplier As Integer

        ' A Boolean function that returns here gives False. The same is true of the Exit Function
        ' guards in the other methods, so callers cannot tell a shutdown from a plain "no".
        If mbDisposing Then
            ' OT is exiting !
            sError = TL("OT is exiting cannot start a plan.")
            Return False
        End If

        If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
            ' No data points, no plan
            sError = TL("Data could not be loaded for the symbol.")
            Return False
        End If

        ' Because this uses And rather than AndAlso, both comparisons are always evaluated. Only
        ' enuOAAutoBuy and enuOAAutoSell get through, which is why the later choice between the
        ' long and short plan needs just one test.
        If Not nOrderAction = IOrder.enuOrderAction.enuOAAutoBuy And Not nOrderAction = IOrder.enuOrderAction.enuOAAutoSell Then
            ' No order action set.
            sError = TL("TradePlan does not start with a Buy or Sell Short order action.")
            Return False
        End If

        ' The entry bar must lie between 1 and NumRec - 1. For example, with NumRec = 500, values
        ' 1 to 499 pass, while 0 and 500 are rejected. Index 0 is refused even though it is a
        ' valid record.
        If nEntryRec <= 0 Or nEntryRec >= oDP.NumRec Then
            sError = TL("Entry record given (%1) is invalid as it either exceeds the number of records or is a negative number.", nEntryRec)
            Return False
        End If

        If dEntryPrice <= 0 Then
            sError = TL("Last price given (%1) is invalid as it is a at (0) or is a negative number.", dEntryPrice)
            Return False
        End If

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAuto function called.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

        ' Check if the plan already exists for this symbol.
        If moClient.OpenPositionCollection.ContainsPosition(sAccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType) Then
            oPosition = moClient.OpenPositionCollection.Position(sAccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

            ' Absolute values are summed so that short (negative) and pending quantities cannot
            ' cancel each other out. For example, CloseableQuantity 0 with PendingSellQuantity
            ' -100 gives 100, which is greater than 0, so the plan is refused.
            If Math.Abs(oPosition.CloseableQuantity) + Math.Abs(oPosition.PendingBuyQuantity) + Math.Abs(oPosition.PendingSellQuantity) + Math.Abs(oPosition.AggregateQuantity) > 0 Then
                sError = TL("An open position exists for symbol '%1'.  Close the position first!", oDP.Symbol)
                Return False
            End If

        End If

        ' HasActiveTradePlan also returns True for a completed plan still in the cache. A finished
        ' plan therefore blocks a new one until ClearCompletedPlan removes it, and the Remove call
        ' below only clears plans that got past this check.
        If HasActiveTradePlan(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType) Then
            sError = TL("An active plan already exists for symbol '%1'." & vbNewLine & "Also ensure you are not editing a plan for this symbol.", oDP.Symbol)
            Return False
        End If

        ' Make sure no plan is hanging around in the cache
        moActiveCache.Remove(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

        ' Now load the template
        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAuto loading template.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

        ' An explicit template name must match a file at TemplatePath & name & TemplateExtension,
        ' or creation fails. With no name, DetermineTemplate chooses one from the default template
        ' name, the profile, the symbol and the timeframe.
        If sTemplate IsNot Nothing AndAlso sTemplate.Length > 0 Then
            If File.Exists(CTradePlanUtils.TemplatePath & sTemplate & CTradePlanUtils.TemplateExtension) Then
                ' File exists so use it
                oTemplate = LoadTemplate(sTemplate)
            Else
                ' File doesn't exist.
                sError = TL("Could not find trade plan template '%1'", sTemplate)
                Return False
            End If
        Else
            ' We don't have a template name
            oTemplate = DetermineTemplate(msDefaultTemplate, sProfile, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression)
        End If
        ' No default template yet (a new install has none): as in the real-mode setup, the user is sent to make one.
        If oTemplate Is Nothing Then
            sError = TL("Could not load default trade plan template '%1'. " & vbCrLf & "Go to Edit-->Trade Plans and select a new default template.", msDefaultTemplate)
            Return False
        End If
        ' enuOAAutoBuy takes the template's long plan. Any other value can only be enuOAAutoSell
        ' at this point, so it takes the short plan.
        If nOrderAction = IOrder.enuOrderAction.enuOAAutoBuy Then
            ' Buy order
            oPlan = oTemplate.LongPlan
        Else
            oPlan = oTemplate.ShortPlan
        End If

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAuto trade plan loaded (Template: {2}.", oDP.Symbol, oDP.Exchange, oPlan.TradePlanBase), CLogUtils.enuLogFrequency.enuLogOnce)

        ' A negative quantity means size it automatically.
        If fQuantity < 0 Then
            If moOTUtility.GetSymbolInfo(oDP.Symbol, oDP.Country, oSymbol) = False Then
                sError = TL("Symbol object could not be obtained for symbol '%1'.", oDP.Symbol)
                Return False
            End If

            ' Only nShareMultiplier is read back from CurrentOrderDetails. The other output
            ' positions are given Nothing, and the multiplier is then passed into the CTradeSize
            ' built for the entry bar's date and price.
            moOTUtility.CurrentOrderDetails(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, Nothing, Nothing, nShareMultiplier, Nothing, Nothing)
            oTradeSize = New CTradeSize(oSymbol, oDP.Date(nEntryRec), dEntryPrice, nShareMultiplier, moClient.OrderSupport(oDP.SymbolType), sProfile)
            oTradeSize.UpdateAccount(moClient.DefaultAccount.AccountName)

            ' The profile's INI store is open only long enough for LoadParameters to read the
            ' "AllocationControl" settings, and it is disposed right after.
            oIni = New CIni(CDBUtils.ProfileDBPath(sProfile), CDBUtils.INITableName)
            nAutoLotSizing = oTradeSize.LoadParameters(oIni, "AllocationControl", oDP)
            oIni.Dispose()


            ' The sized quantity replaces the negative request. From here on, fQuantity is the
            ' value written to the plan.
            fQuantity = oTradeSize.GetDefaultMethodQuantity(oDP, nAutoLotSizing)
        End If

        ' Zero takes the template's quantity.
        If fQuantity = 0 Then fQuantity = oPlan.InitialQuantity

        ' With fQuantity = 0 and a template InitialQuantity of 100, the line above sets fQuantity
        ' to 100. This assignment then writes 100 back, so the log line and the With block below
        ' both see 100.
        oPlan.InitialQuantity = fQuantity

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAuto TradePlan quantity set (Quantity: {2}).", oDP.Symbol, oDP.Exchange, oPlan.InitialQuantity), CLogUtils.enuLogFrequency.enuLogOnce)

        ' Assign data to plan from template
        SetupTradePlan(oPlan, oDP, False, dEntryPrice, nOrderAction)

        ' Validate and ValidateForExecution run on a clone, while the client check and
        ' StartTradePlan use oPlan itself. The clone is made after SetupTradePlan, so it carries
        ' the entry price and order action.
        oPlanClone = oPlan.Clone(mcolAllStops, moOTUtility)

        ' The third argument lets mbOverrideBrokerStopRequirement turn off the broker-stop
        ' requirement here. CreateTradePlanFromFulcrum always passes True.
        If Not oPlanClone.Validate(moClient.OrderSupport(oDP.SymbolType), True, Not mbOverrideBrokerStopRequirement, oErrorType, sError) Then Return False

        ' Validate the plan against the client
        If Not moClient.ValidateTradePlan(oPlan, sError) Then Return False

        ' Validate the plan for execution
        If Not oPlanClone.ValidateForExecution(moClient.OrderSupport(oDP.SymbolType), oDP, moOTUtility.IndicatorLib, moOTUtility.Mode, True, oErrorType, sError) Then Return False

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAuto TradePlan validated.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

        ' Every condition that places an order, meaning its OrderType is not enuOTNone, is sent
        ' through the client's default route. Conditions with no order keep the route they had.
        For Each oStep In oPlan.Steps
            For Each oCondition In oStep.Conditions
                If CType(oCondition, ITradePlanOrder).OrderType <> IOrder.enuOrderType.enuOTNone Then
                    CType(oCondition, ITradePlanOrder).OrderRoute = moClient.RouteCollection.DefaultRoute.Name
                End If
            Next
        Next

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAuto TradePlan routes set.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

        ' The account, quantity, symbol and timeframe are written onto oPlan after validation and
        ' just before StartTradePlan, so the started plan carries the caller's account and the
        ' data's symbol and timeframe.
        With oPlan
            .AccountName = sAccountName
            .InitialQuantity = fQuantity
            .Symbol = oDP.Symbol
            .Country = oDP.Country
            .Exchange = oDP.Exchange
            .SymbolType = oDP.SymbolType
            .Periodicity = oDP.Periodicity
            .Compression = oDP.Compression

            StartTradePlan(oPlan)

            CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAuto TradePlan started.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

            Return True
        End With

    End Function

    ''' <summary>
    ''' Wrapper for callers that have only a symbol and country. It loads price data in the chart's
    ''' current timeframe, takes the last bar as the entry, and passes bEdit = True on to
    ''' CreateTradePlanAuto.
    ''' </summary>
    Private Function CreateTradePlanAutoEx(ByVal sProfile As String, ByVal sTemplate As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sAccountName As String, ByVal nOrderAction As AlbeTix.IOrder.enuOrderAction, ByVal fQuantity As Single, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlanAutoEx

        Dim dEntryDate As Date
        Dim dEntryPrice As Double
        Dim nEntryRec As Integer
        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity
        Dim oDP As CNSDPBase
        Dim oSymbol As INSSymbol

        ' The Boolean result of GetSymbolInfo is not used. Success is judged only by whether
        ' oSymbol came back as Nothing.
        moOTUtility.GetSymbolInfo(sSymbol, sCountry, oSymbol)

        If Not oSymbol Is Nothing Then
            CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAutoEx function called.", oSymbol.Symbol, oSymbol.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

            ' The timeframe used is whatever moOTUtility reports as current, not one stored with
            ' the symbol.
            moOTUtility.GetCurrentPC(nPeriodicity, nCompression)
            oDP = moDataManager.GetDP(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, nPeriodicity, nCompression)

            If Not oDP Is Nothing AndAlso oDP.NumRec > 0 Then
                ' GetLastBarInfo fills the entry record, date and price. CreateTradePlanAuto then
                ' checks the record against 1 to NumRec - 1 and the price against > 0.
                moDataManager.GetLastBarInfo(oDP, nEntryRec, dEntryDate, dEntryPrice)

                ' The inner call's result and sError are passed straight back. The final Return
                ' False is reached only through the two error branches.
                Return CreateTradePlanAuto(oDP, nEntryRec, dEntryPrice, sProfile, sTemplate, sAccountName, nOrderAction, fQuantity, True, sError)
            Else
                sError = TL("Data could not be loaded for the symbol '%1'", sSymbol)
            End If
        Else
            sError = TL("The symbol object could not be loaded for '%1'", sSymbol)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Follows the same steps as CreateTradePlanAuto, with three differences. A zero quantity is
    ''' not replaced by the template's. Validate always enforces the broker-stop requirement. In sim
    ''' mode, a lone Fulcrum entry condition gets its stop offset set to the entry price, rounded to
    ''' the tick size before SetupTradePlan runs.
    ''' </summary>
    Private Function CreateTradePlanFromFulcrum(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal nOrderAction As AlbeTix.IOrder.enuOrderAction, ByVal fQuantity As Single, ByVal bEdit As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlanFromFulcrum

        Dim oTemplate As ITradePlanTemplate
        Dim oPlan As ITradePlan

        Dim oTradeSize As CTradeSize
        Dim oStep As ITradeStep
        Dim oCondition As ITradeCondition
        Dim nAutoLotSizing As CTradeSize.TypeTradeSizeParameters

        Dim oIni As CIni
        Dim oPosition As IPosition
        Dim oPlanClone As ITradePlan
        Dim oErrorType As ITradePlan.enuValidationError
        Dim dEntryForTrailingStopOffset As Double

        Dim oSymbol As INSSymbol

        Dim nShareMultiplier As Integer

        If mbDisposing Then
            ' OT is exiting !
            sError = TL("OT is exiting cannot start a plan.")
            Return False
        End If

        If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
            ' No data points, no plan
            sError = TL("Data could not be loaded for the symbol.")
            Return False
        End If

        If Not nOrderAction = IOrder.enuOrderAction.enuOAAutoBuy And Not nOrderAction = IOrder.enuOrderAction.enuOAAutoSell Then
            ' No order action set.
            sError = TL("TradePlan does not start with a Buy or Sell Short order action.")
            Return False
        End If

        If nEntryRec <= 0 Or nEntryRec >= oDP.NumRec Then
            sError = TL("Entry record given (%1) is invalid as it either exceeds the number of records or is a negative number.", nEntryRec)
            Return False
        End If

        If dEntryPrice <= 0 Then
            sError = TL("Last price given (%1) is invalid as it is a at (0) or is a negative number.", dEntryPrice)
            Return False
        End If

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanFromFulcrum function called.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

        ' Check if the plan already exists for this symbol.
        If moClient.OpenPositionCollection.ContainsPosition(sAccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType) Then
            oPosition = moClient.OpenPositionCollection.Position(sAccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

            If Math.Abs(oPosition.CloseableQuantity) + Math.Abs(oPosition.PendingBuyQuantity) + Math.Abs(oPosition.PendingSellQuantity) + Math.Abs(oPosition.AggregateQuantity) > 0 Then
                sError = TL("An open position exists for symbol '%1'.  Close the position first!", oDP.Symbol)
                Return False
            End If

        End If

        If HasActiveTradePlan(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType) Then
            sError = TL("An active plan already exists for symbol '%1'." & vbNewLine & "Also ensure you are not editing a plan for this symbol.", oDP.Symbol)
            Return False
        End If

        ' Make sure no plan is hanging around in the cache
        moActiveCache.Remove(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

        ' Now load the template
        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanFromFulcrum loading template.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

        If sTemplate IsNot Nothing AndAlso sTemplate.Length > 0 Then
            If File.Exists(CTradePlanUtils.TemplatePath & sTemplate & CTradePlanUtils.TemplateExtension) Then
                ' File exists so use it
                oTemplate = LoadTemplate(sTemplate)
            Else
                ' File doesn't exist.
                sError = TL("Could not find trade plan template '%1'", sTemplate)
                Return False
            End If
        Else
            ' We don't have a template name
            oTemplate = DetermineTemplate(msDefaultTemplate, sProfile, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression)
        End If
        If nOrderAction = IOrder.enuOrderAction.enuOAAutoBuy Then
            ' Buy order
            oPlan = oTemplate.LongPlan
        Else
            oPlan = oTemplate.ShortPlan
        End If

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanFromFulcrum trade plan loaded (Template: {2}.", oDP.Symbol, oDP.Exchange, oPlan.TradePlanBase), CLogUtils.enuLogFrequency.enuLogOnce)

        ' A negative quantity is sized automatically, exactly as in CreateTradePlanAuto.
        If fQuantity < 0 Then
            If moOTUtility.GetSymbolInfo(oDP.Symbol, oDP.Country, oSymbol) = False Then
                sError = TL("Symbol object could not be obtained for symbol '%1'.", oDP.Symbol)
                Return False
            End If

            moOTUtility.CurrentOrderDetails(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, Nothing, Nothing, nShareMultiplier, Nothing, Nothing)
            oTradeSize = New CTradeSize(oSymbol, oDP.Date(nEntryRec), dEntryPrice, nShareMultiplier, moClient.OrderSupport(oDP.SymbolType), sProfile)
            oTradeSize.UpdateAccount(moClient.DefaultAccount.AccountName)

            oIni = New CIni(CDBUtils.ProfileDBPath(sProfile), CDBUtils.INITableName)
            nAutoLotSizing = oTradeSize.LoadParameters(oIni, "AllocationControl", oDP)
            oIni.Dispose()


            fQuantity = oTradeSize.GetDefaultMethodQuantity(oDP, nAutoLotSizing)
        End If

        ' Unlike CreateTradePlanAuto, a zero quantity is written unchanged here, so the template's
        ' InitialQuantity is overwritten with 0.
        oPlan.InitialQuantity = fQuantity

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanFromFulcrum TradePlan quantity set (Quantity: {2}).", oDP.Symbol, oDP.Exchange, oPlan.InitialQuantity), CLogUtils.enuLogFrequency.enuLogOnce)

        'temporary, save entry price for trailing stop offset initialization
        dEntryForTrailingStopOffset = COrderUtils.RoundPrice(dEntryPrice, oDP.TickSize)

        ' Assign data to plan from template
        SetupTradePlan(oPlan, oDP, False, dEntryPrice, nOrderAction)

        oPlanClone = oPlan.Clone(mcolAllStops, moOTUtility)

        ' The third argument is fixed at True, so mbOverrideBrokerStopRequirement has no effect on
        ' this path.
        If Not oPlanClone.Validate(moClient.OrderSupport(oDP.SymbolType), True, True, oErrorType, sError) Then Return False

        ' Validate the plan against the client
        If Not moClient.ValidateTradePlan(oPlan, sError) Then Return False

        ' Validate the plan for execution
        If Not oPlanClone.ValidateForExecution(moClient.OrderSupport(oDP.SymbolType), oDP, moOTUtility.IndicatorLib, moOTUtility.Mode, True, oErrorType, sError) Then Return False

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanFromFulcrum TradePlan validated.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

        For Each oStep In oPlan.Steps
            For Each oCondition In oStep.Conditions
                If CType(oCondition, ITradePlanOrder).OrderType <> IOrder.enuOrderType.enuOTNone Then
                    CType(oCondition, ITradePlanOrder).OrderRoute = moClient.RouteCollection.DefaultRoute.Name
                End If
            Next
        Next

        CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanFromFulcrum TradePlan routes set.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

        ' Set the trailing stop to the entry price. 
        If moOTUtility.SimMode Then
            ' This sim-mode change applies only when the first step has exactly one condition and
            ' that condition is of the Fulcrum type. Plans of any other shape are started as
            ' SetupTradePlan left them.
            oStep = oPlan.Steps(0)
            If oStep.NumConditions = 1 Then
                oCondition = oStep.Conditions(0)
                If oCondition.ConditionType = ITradeCondition.enuConditionType.enuCTFulcrum Then
                    ' enuOTMarketAtOpen is first changed to enuOTMarketOnOpen, so the next test
                    ' covers both order types.
                    If CType(oCondition, ITradePlanOrder).OrderType = IOrder.enuOrderType.enuOTMarketAtOpen Then
                        CType(oCondition, ITradePlanOrder).OrderType = IOrder.enuOrderType.enuOTMarketOnOpen
                    End If
                    If CType(oCondition, ITradePlanOrder).OrderType = IOrder.enuOrderType.enuOTMarketOnOpen Then
                        ' The offset is the entry price rounded by COrderUtils.RoundPrice to
                        ' oDP.TickSize, taken before SetupTradePlan. SetupTradePlan itself
                        ' received the unrounded dEntryPrice.
                        CType(oCondition, ITradePlanOrder).StopOffset = dEntryForTrailingStopOffset
                    End If
                End If
            End If
        End If

        ' As in CreateTradePlanAuto, the identifying fields are set after validation and the
        ' sim-mode change, and then the plan is started.
        With oPlan
            .AccountName = sAccountName
            .InitialQuantity = fQuantity
            .Symbol = oDP.Symbol
            .Country = oDP.Country
            .Exchange = oDP.Exchange
            .SymbolType = oDP.SymbolType
            .Periodicity = oDP.Periodicity
            .Compression = oDP.Compression

            StartTradePlan(oPlan)

            CLogUtils.LogIt(String.Format("{0}, {1}: CreateTradePlanAuto TradePlan started.", oDP.Symbol, oDP.Exchange), CLogUtils.enuLogFrequency.enuLogOnce)

            Return True
        End With

    End Function

    ''' <summary>
    ''' Opens the template editor modally for a template looked up by file name. It returns True
    ''' only when the dialog closes with OK. A missing name and an unknown name give different
    ''' messages in sError.
    ''' </summary>
    Private Function EditTemplate(ByVal sTemplate As String, ByRef sError As String) As Boolean Implements ITradePlanManager.EditTemplate

        Dim colTemplateNames As Specialized.StringCollection
        Dim oOrderSupport As IOrderSupport
        Dim nEntryType As AlbeTix.ITradePlan.enuEntryType
        Dim nResult As DialogResult
        Dim oTemplate As ITradePlanTemplate
        Dim oInfo As IWindowInfo

        If mbDisposing Then Exit Function

        ' With no connected client, the base order support from COrderUtils configures the editor,
        ' so templates can still be edited.
        If Not moClient Is Nothing Then
            oOrderSupport = moClient.OrderSupport
        Else
            oOrderSupport = COrderUtils.GetBaseOrderSupport
        End If

        oTemplate = LoadTemplate(sTemplate)

        If oTemplate Is Nothing Then
            If Not sTemplate Is Nothing AndAlso sTemplate.Length > 0 Then
                sError = TL("Template '%1' does not exist!", sTemplate)
            Else
                sError = TL("Template name to load not given!")
            End If
            Return False
        End If

        TemplateNames(colTemplateNames)
        moOTUtility.MainWindowDetails(oInfo)

        ' moTemplateEditor holds the form only for the length of this call. It is shut down and
        ' set to Nothing after the dialog closes, whatever the result.
        moTemplateEditor = New frmTemplateEditor()
        moTemplateEditor.StartPosition = FormStartPosition.CenterScreen
        moTemplateEditor.Initialize(oOrderSupport, mcolAllStops, colTemplateNames, False, "", oInfo.Handle, Nothing)
        ' This overload passes the loaded oTemplate object itself to the editor. The ByRef
        ' overloads pass a clone. In every overload the editor also gets its own copy of the long
        ' plan.
        moTemplateEditor.EditTemplate(oTemplate, 0, 0, True, False, AlbeTix.ITradePlan.enuEntryType.enuETLongShort, oTemplate.CopyLongPlan(mcolAllStops, moOTUtility), True)

        ' ShowDialog blocks until the user closes the editor, so GetValues and Shutdown below run
        ' only after editing has finished.
        nResult = moTemplateEditor.ShowDialog

        ' GetValues writes the edited values back into oTemplate only on OK. On Cancel, nothing is
        ' read back from the editor.
        If nResult = DialogResult.OK Then
            ' Get the details of the trade plan
            moTemplateEditor.GetValues(oTemplate, nEntryType)
        End If

        ' Shut down
        moTemplateEditor.Shutdown()
        moTemplateEditor = Nothing

        If nResult = DialogResult.OK Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Edits a template object that the caller supplies. The editor works on a clone, and because
    ''' oTemplate is ByRef, GetValues fills it only when the user presses OK. A Nothing template
    ''' returns False without opening a form.
    ''' </summary>
    Private Function EditTemplate(ByRef oTemplate As AlbeTix.ITradePlanTemplate) As Boolean Implements ITradePlanManager.EditTemplate

        Dim colTemplateNames As Specialized.StringCollection
        Dim oOrderSupport As IOrderSupport
        Dim nEntryType As AlbeTix.ITradePlan.enuEntryType
        Dim nResult As DialogResult
        Dim oInfo As IWindowInfo

        If oTemplate Is Nothing Then Exit Function

        If Not moClient Is Nothing Then
            oOrderSupport = moClient.OrderSupport
        Else
            oOrderSupport = COrderUtils.GetBaseOrderSupport
        End If

        TemplateNames(colTemplateNames)
        moOTUtility.MainWindowDetails(oInfo)

        moTemplateEditor = New frmTemplateEditor()
        moTemplateEditor.StartPosition = FormStartPosition.CenterScreen
        moTemplateEditor.Initialize(oOrderSupport, mcolAllStops, colTemplateNames, False, "", oInfo.Handle, Nothing)
        ' Giving the editor a clone means a cancelled dialog leaves the caller's template exactly
        ' as it was.
        moTemplateEditor.EditTemplate(oTemplate.Clone(mcolAllStops, moOTUtility), 0, 0, True, False, AlbeTix.ITradePlan.enuEntryType.enuETLongShort, oTemplate.CopyLongPlan(mcolAllStops, moOTUtility), True)

        nResult = moTemplateEditor.ShowDialog

        If nResult = DialogResult.OK Then
            ' Get the details of the trade plan
            moTemplateEditor.GetValues(oTemplate, nEntryType)
        End If

        ' Shut down
        moTemplateEditor.Shutdown()
        moTemplateEditor = Nothing

        If nResult = DialogResult.OK Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Strategy-building variant. It opens the editor in the mode set by the True flag, with a
    ''' strategy name and a delegate for adding strategy-finder parameters. nEntryType is both
    ''' passed in and, on OK, passed back.
    ''' </summary>
    Private Function EditTemplate(ByRef oTemplate As AlbeTix.ITradePlanTemplate, ByRef nEntryType As AlbeTix.ITradePlan.enuEntryType, ByVal sStrategyName As String, ByVal delAddParam As AlbeTix.CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean Implements ITradePlanManager.EditTemplate

        Dim colTemplateNames As Specialized.StringCollection
        Dim oOrderSupport As IOrderSupport
        Dim nResult As DialogResult
        Dim oInfo As AlbeTix.IWindowInfo

        If oTemplate Is Nothing Then Exit Function

        If Not moClient Is Nothing Then
            oOrderSupport = moClient.OrderSupport
        Else
            oOrderSupport = COrderUtils.GetBaseOrderSupport
        End If

        TemplateNames(colTemplateNames)
        moOTUtility.MainWindowDetails(oInfo)

        moTemplateEditor = New frmTemplateEditor()
        moTemplateEditor.StartPosition = FormStartPosition.CenterScreen

        ' delAddParam goes to the editor here. When it is set, the editor's results are not copied
        ' back, as handled below.
        moTemplateEditor.Initialize(oOrderSupport, mcolAllStops, colTemplateNames, True, sStrategyName, oInfo.Handle, delAddParam)
        moTemplateEditor.EditTemplate(oTemplate.Clone(mcolAllStops, moOTUtility), 0, 0, True, False, nEntryType, oTemplate.CopyLongPlan(mcolAllStops, moOTUtility), True)

        nResult = moTemplateEditor.ShowDialog

        ' When a delegate is supplied, OK returns True but leaves oTemplate and nEntryType
        ' untouched. Only when delAddParam is Nothing are the results copied back through
        ' GetValues.
        If nResult = DialogResult.OK Then
            ' Get the details of the trade plan
            If delAddParam Is Nothing Then
                moTemplateEditor.GetValues(oTemplate, nEntryType)
            End If
        End If

        ' Shut down
        moTemplateEditor.Shutdown()
        moTemplateEditor = Nothing

        If nResult = DialogResult.OK Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Opens a modeless editor on a copy of the running plan for oDP's symbol. It returns True once
    ''' the window is shown, not when editing ends. The plan must be in moActiveCache, active, and
    ''' in the same periodicity and compression as oDP.
    ''' </summary>
    Private Function EditTradePlan(ByVal oDP As CNSDPBase, ByVal dCurrentPrice As Double, ByVal bEdit As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.EditTradePlan
        Dim colTemplateNames As Specialized.StringCollection
        Dim oPlan As ITradePlan
        Dim oOrderSupport As IOrderSupport
        Dim dtNow As Date
        Dim nPeriodicty As enuPeriodicity
        Dim nRec As Integer

        If mbDisposing Then Exit Function

        If Not oDP Is Nothing AndAlso oDP.NumRec > 0 Then
            ' Start by checking that a trade plan editor is not open.
            If Not moTradePlanSetup Is Nothing Then
                ' When moTradePlanSetup is already open, it is restored and brought to the front,
                ' and the method returns False without setting sError.
                moTradePlanSetup.WindowState = FormWindowState.Normal
                moTradePlanSetup.BringToFront()
                Return False
            End If

            If moActiveCache.Contains(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType) Then
                ' First clone the trade plan from the active cache
                oPlan = moActiveCache.GetPlan(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType).Clone(mcolAllStops, moOTUtility)

                ' Check that the plan has the same timeframe as the current timeframe
                If Not oPlan.Periodicity = oDP.Periodicity Or Not oPlan.Compression = oDP.Compression Then
                    sError = TL("The current timeframe does not match the timeframe the trade plan for this symbol was created in.")
                    Return False
                End If

                ' The Active test runs on the clone, which was copied from the cached plan just
                ' above.
                If Not oPlan.Active Then
                    sError = TL("The trade plan is no longer active and cannot be edited.")
                    Return False
                End If

                ' A price of zero or less means the caller had none, so the close details of the
                ' last bar are used as the editor's current price.
                If dCurrentPrice <= 0 Then
                    moDataManager.GetLastBarInfo(oDP, nRec, dtNow, dCurrentPrice)
                End If

                oOrderSupport = moClient.OrderSupport(oDP.SymbolType)

                ' Initialize the template object
                TemplateNames(colTemplateNames)

                ' Get the trade plan object
                moTradePlanEditor = New frmTradePlanEditor
                ' The editor gets order support for this symbol type, not the client's default
                ' order support that EditTemplate uses.
                moTradePlanEditor.Initialize(oOrderSupport, mcolAllStops, dCurrentPrice, True, moOTUtility.ActiveChartHandle)

                ' Start the editor
                moTradePlanEditor.EditTradePlan(oPlan, 0, 0, False)
                ' Show does not block, so moTradePlanEditor stays set after this method returns.
                moTradePlanEditor.Show()
            Else
                ' The trade plan doesn't exist in the active cache
                sError = TL("The trade plan does not exist anymore so it cannot be edited.")
                Return False
            End If

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Removes a plan from the active cache and deletes it under the client's name, but only once
    ''' the plan reports Completed. Running plans and symbols not in the cache are left alone.
    ''' </summary>
    Private Sub ClearCompletedPlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) Implements ITradePlanManager.ClearCompletedPlan
        Dim oPlan As ITradePlan

        If mbDisposing Then Exit Sub

        ' Check that the trade plan exists
        If moActiveCache.Contains(sSymbol, sCountry, sExchange, nSymbolType) Then
            oPlan = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nSymbolType)
            ' Once cleared, a completed plan no longer makes HasActiveTradePlan return True, so a
            ' new plan can be created for the symbol.
            If oPlan.Completed Then
                ' Remove from the active cache
                moActiveCache.Remove(sSymbol, sCountry, sExchange, nSymbolType)
                DeleteTradePlan(oPlan, moClient.Name)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when a plan exists for the symbol and is either completed or still active. Only
    ''' a plan that is neither completed nor active, or no plan at all, gives False.
    ''' </summary>
    Private Function HasActiveTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements ITradePlanManager.HasActiveTradePlan
        Dim oPlan As ITradePlan
        Dim nRec As Integer
        Dim nStep As Integer
        Dim bCompleted As Boolean

        If mbDisposing Then Exit Function

        oPlan = GetActiveTradePlan(sSymbol, sCountry, sExchange, nSymbolType, bCompleted, nRec, nStep)

        If Not oPlan Is Nothing Then
            ' The completed flag comes from GetActiveTradePlan rather than from the plan object,
            ' and it takes precedence over oPlan.Active.
            If bCompleted Then
                ' Plan is completed
                Return True
            Else
                Return oPlan.Active
            End If
        Else
            Return False
        End If
    End Function

    ' NumActiveTradeplans
    ' Return the number of plans running at the moment on an account
    ' sAccountName : Name of account that plans were started for
    Private Function NumActiveTradeplans(ByVal sAccountName As String) As Integer Implements ITradePlanManager.NumActiveTradeplans
        ' The arrays are filled only because ActiveTradeplanSymbols needs them. Just the count it
        ' returns is used, and it is 0 when shutting down.
        Dim nSymbolType() As enuSymbolType
        Dim sSector() As String
        Dim sIndustry() As String
        Dim sSymbol() As String
        Dim nNumTradePlans As Integer

        If mbDisposing Then Exit Function

        nNumTradePlans = ActiveTradeplanSymbols(sAccountName, sSymbol, sSector, sIndustry, nSymbolType)

        Return nNumTradePlans
    End Function

#End Region    ' Trade Plan Manager Interface Implementation

End Class
