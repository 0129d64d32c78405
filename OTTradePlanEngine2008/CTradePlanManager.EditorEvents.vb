' Implements the trade plan manager's interface methods and handles events raised by the template
' manager, template editor and trade plan editor forms. Synchronisation walks the active plan
' cache. It checks each running plan's last open order and its position quantity against the
' broker's collections, and removes plans that no longer match. Validation chains symbol, plan,
' strategy and execution checks, and TranslatePlan changes order time-in-force values to ones the
' client supports before templates are edited. Template handlers save, load, delete and list
' templates, and keep the setup selector, the manager list and the editor list in step. Every
' event handler logs errors through a native-exception filter and clears Err, so exceptions do not
' reach the form that raised the event.
Imports System.Collections.Specialized
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTBrokerageUtility2008
Imports OTBrokerageUtility2008.CLogUtils
Imports OTTradePlanEngine2008.CVBAUtils

Partial Public Class CTradePlanManager
#Region "Custom Types"
	Implements AlbeTix.ITradePlanManager
	Implements AlbeTix.IOrderEventsNotify
	Implements AlbeTix.IPositionEventsNotify
	Implements AlbeTix.IOTDataNotifyTicks
	Implements AlbeTix.INSAnalyzeNotify
#End Region

#Region "Member Variables"

       Private mbFlag As Boolean
#End Region

#Region "ITradePlanManager Interface Implementation - Methods"
	''' <summary>
	''' Matches cached trade plans against the broker's open orders and positions. A plan is dropped
	''' when its pending order is gone or when the position size differs from what its current step
	''' expects. Bad plans are only collected during the scan and are deleted afterwards, so the
	''' cache is not altered while its CachedPlans are being enumerated.
	''' </summary>
	Private Sub SynchTradePlans() Implements AlbeTix.ITradePlanManager.SynchTradePlans
		Dim colBadPlans As New ArrayList
		Dim nQuantity As Single
		Dim oDialog As OTBrokerageUI2008.frmAlert
		Dim oStep As AlbeTix.ITradeStep
		Dim oOrder As AlbeTix.ITradePlanOrder
		Dim oPos As AlbeTix.IPosition
		Dim oTradePlan As AlbeTix.ITradePlan
		Dim sMessage As String

		' Without a client or an active cache there is nothing to match against, so no plan is
		' touched.
		If moClient Is Nothing Then Exit Sub
		If moActiveCache Is Nothing Then Exit Sub

		For Each oTradePlan In moActiveCache.CachedPlans
               ' Only running plans are checked; inactive or completed plans are kept as they are.
               If oTradePlan.Active = True And oTradePlan.Completed = False Then

                   '' first check if the last order still exists
                   oOrder = oTradePlan.LastOrder(False, 0, 0)

                   ' A plan with no last order, or whose last order is already filled, skips the
                   ' order check and goes straight to the quantity check.
                   If Not oOrder Is Nothing Then
                       If oOrder.OrderFilled = False Then
                           '' check that the open order still exists by searching for order number 
                           '' or token
                           If moClient.OpenOrderCollection.ContainsOrder(oOrder.OrderNumber) = False Then
                               ' The order counts as missing only when the open order collection
                               ' finds it by neither its order number nor its token.
                               If moClient.OpenOrderCollection.ContainsOrder(oOrder.OrderToken) = False Then
                                   '' we haven't found the order
                                   LogIt(String.Format("{0}, {1}: Trade Plan removed because its open order could not be found (Order Number: {2}, Order Token: {3}).", oTradePlan.Symbol, oTradePlan.Exchange, oOrder.OrderNumber, oOrder.OrderToken), CLogUtils.enuLogFrequency.cnEnd)
                                   sMessage = TL("Trade Plan for symbol '%1' has an order that does not exist anymore.", oTradePlan.Symbol) & vbCrLf
                                   sMessage &= TL("Please re-apply a Trade Plan.")
                                   Dim oAlert As OTBrokerageUI2008.frmAlert
                                   oAlert = New OTBrokerageUI2008.frmAlert()
                                   ' The background alert only informs the user; the plan itself
                                   ' is removed later, in the deletion loop.
                                   oAlert.ShowAlert(TL("TradePlan Mismatch!"), sMessage, AlbeTix._enuAlertType.cnAlertBackground)

                                   colBadPlans.Add(oTradePlan)
                               End If
                           End If

                       End If
                   End If

                   ' A plan already marked bad for a missing order skips the quantity check, so it
                   ' enters colBadPlans once and the user gets a single alert for it.
                   If colBadPlans.Contains(oTradePlan) = False Then

                       ' The current step supplies the percentage of the initial quantity that the
                       ' plan expects to hold at this point.
                       oStep = oTradePlan.Steps(oTradePlan.CurrentStep)

                       ' When the broker reports no position for the plan's account, symbol,
                       ' country, exchange and symbol type, the quantity check is skipped and the
                       ' plan is kept.
                       If moClient.OpenPositionCollection.ContainsPosition(oTradePlan.AccountName, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType) Then
                           oPos = moClient.OpenPositionCollection.Position(oTradePlan.AccountName, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)
                           ' The absolute value lets short positions compare with the positive
                           ' plan quantity; for example, an aggregate of -100 gives 100. When the
                           ' aggregate is zero, the closeable quantity is used instead.
                           nQuantity = Math.Abs(oPos.AggregateQuantity)
                           If nQuantity = 0 Then
                               nQuantity = Math.Abs(oPos.CloseableQuantity)
                           End If
                           'If OTs Trade Plan quantity does not equal brokers position quantity, we want to cancel the Trade Plan (user must reapply Trade Plan)
                           If nQuantity <> oTradePlan.InitialQuantity * oStep.QuantityPercent / 100 Then
                               ' The expected size is InitialQuantity times the step's
                               ' QuantityPercent divided by 100. For example, 200 initial shares
                               ' at a 50 percent step expect 100, so a position of 100 passes and
                               ' 150 marks the plan for removal. The comparison is exact on Single
                               ' values.
                               LogIt(String.Format("{0}, {1}: Trade Plan removed because its current quantity does not match broker's position quantity (Position Quantity: {2}, Trade Plan Quantity: {3}).", oTradePlan.Symbol, oTradePlan.Exchange, nQuantity, oTradePlan.InitialQuantity * (oStep.QuantityPercent / 100)), CLogUtils.enuLogFrequency.cnEnd)
                               sMessage = TL("Trade Plan for symbol '%1' does not match the quantity with broker's position.", oTradePlan.Symbol) & vbCrLf
                               sMessage &= TL("Please re-apply a Trade Plan.")
                               oDialog = New OTBrokerageUI2008.frmAlert()

                               oDialog.ShowAlert(TL("TradePlan Mismatch!"), sMessage, AlbeTix._enuAlertType.cnAlertBackground)
                               colBadPlans.Add(oTradePlan)
                           End If
                       End If
                   End If

               End If
		Next

		' For each bad plan: delete its stored plan for this client, drop it from the active cache
		' by symbol, country, exchange and symbol type, then redraw that symbol's chart.
		For Each oTradePlan In colBadPlans
			DeleteTradePlan(oTradePlan, moClient.Name)
			moActiveCache.Remove(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)
			moOTUtility.RefreshChart(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)
		Next
       End Sub


       ''' <summary>
       ''' Interface entry point that delegates directly to CleanVBADirectory.
       ''' </summary>
       Private Sub ClearVBAFolder() Implements AlbeTix.ITradePlanManager.ClearVBAFolder
           CleanVBADirectory()
       End Sub

       ''' <summary>
       ''' Returns True only when every applicable check passes. Each failing step exits early, so
       ''' the function returns the default False, with nError and sError describing the first
       ''' failure. Checks run in this order: symbol (live accounts only), the plan's own Validate,
       ''' the client's strategy check, and then, for symbols with no plan already in the active
       ''' cache, execution validation against chart data.
       ''' </summary>
       Private Function ValidateTradePlan(ByVal oTradePlan As AlbeTix.ITradePlan, ByVal oOrderSupport As AlbeTix.IOrderSupport, ByVal bRequireBrokerStop As Boolean, ByVal bValidateQuantity As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements AlbeTix.ITradePlanManager.ValidateTradePlan
           Dim oTradePlanCopy As AlbeTix.ITradePlan

           ' Starts from cnOK so callers see success unless a later step overwrites it.
           nError = ITradePlan.enuValidationError.cnOK
           ' Paper-based clients skip symbol validation.
           If moClient.PaperBased = False Then
               If ValidateSymbol(oTradePlan, moClient, nError, sError) = False Then
                   Exit Function
               End If
           End If

           If oTradePlan.Validate(oOrderSupport, False, bRequireBrokerStop, nError, sError) = False Then
               Exit Function
           End If

           ' A rejection by the client's strategy check is reported as cnStrategyError; sError
           ' keeps the text the client wrote.
           If moClient.ValidateTradePlan(oTradePlan, sError) = False Then
               nError = ITradePlan.enuValidationError.cnStrategyError
               Exit Function
           End If
           Dim oPlan As AlbeTix.ITradePlan
           oPlan = oTradePlan

           ' Execution validation happens only when no plan for this symbol is already in the
           ' active cache; otherwise the earlier checks alone decide.
           If moActiveCache.Contains(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType) = False Then
               Dim oDP As AlbeTix.CNSDPBase
               ' The data provider is requested for the plan's symbol, periodicity and
               ' compression, so the check runs on the matching bar series.
               oDP = moDataManager.GetDP(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType, oPlan.Periodicity, oPlan.Compression)

               ' At least one record is required; a missing or empty provider yields cnDataMissing
               ' with a localized message naming the symbol.
               If oDP Is Nothing = False AndAlso oDP.NumRec > 0 Then
                   ' Execution validation runs on a clone built with the full stop list, so the
                   ' plan object passed in is not the one checked against data.
                   oTradePlanCopy = oTradePlan.Clone(mcolAllStops, moOTUtility)

                   ' Any failure here is reported as cnInvalidTradePlan, replacing whatever code
                   ' ValidateForExecution set, while sError keeps its text.
                   If oTradePlanCopy.ValidateForExecution(moClient.OrderSupport(oDP.SymbolType), _
                                                                          oDP, moOTUtility.IndicatorLib, moOTUtility.Mode, bValidateQuantity, nError, sError) = False Then

                       nError = ITradePlan.enuValidationError.cnInvalidTradePlan
                       Exit Function
                   End If
               Else
                   nError = ITradePlan.enuValidationError.cnDataMissing
                   sError = TL("Could not obtain data for validation!  Please ensure you have data for symbol '%1'.", oPlan.Symbol)
                   Exit Function
               End If
           End If

           Return True
       End Function

       ''' <summary>
       ''' Changes the plan's order conditions in place so that each time-in-force is one the client
       ''' supports for the plan's symbol type. Conditions whose order type is unsupported are left
       ''' untouched, and nothing happens when there is no client.
       ''' </summary>
       Private Sub TranslatePlan(ByRef oTradePlan As AlbeTix.ITradePlan) Implements AlbeTix.ITradePlanManager.TranslatePlan
           Dim oOrderSupport As AlbeTix.IOrderSupport
           Dim oCondition As AlbeTix.ITradeCondition
           Dim oStep As AlbeTix.ITradeStep
           Dim nAction() As AlbeTix.IOrder.enuOrderAction
           Dim nTimeInForce() As AlbeTix.IOrder.enuTimeInForce
           Dim sQuantityDescriptor() As String
           Dim bCanModifyOrder As Boolean

           If moClient Is Nothing Then Exit Sub
           oOrderSupport = moClient.OrderSupport(oTradePlan.SymbolType)
           For Each oStep In oTradePlan.Steps
               For Each oCondition In oStep.Conditions
                   ' Only open-order and order-filled conditions are treated as orders, so only
                   ' these are cast to ITradePlanOrder.
                   If (oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cnOpenOrder Or _
                       oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.cnOrderFilled) Then

                       If oOrderSupport.IsOrderTypeSupported(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType) = True Then
                           ' When the time-in-force is unsupported for that order type, it is
                           ' replaced by the first entry (index 0) of the time-in-force list the
                           ' client returns for the type.
                           If oOrderSupport.IsOrderTIFSupported(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType, DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderTIF) = False Then
                               oOrderSupport.GetOrderTypeSupport(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType, nAction, sQuantityDescriptor, nTimeInForce, bCanModifyOrder)
                               DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderTIF = nTimeInForce(0)
                           End If
                       End If
                   End If
               Next
           Next
       End Sub
#End Region

#Region "ITradePlanManager Interface Implementation - Properties"
       ''' <summary>
       ''' Stores the brokerage database object handed in by the host; no getter is exposed.
       ''' </summary>
       Private WriteOnly Property BrokerageDB() As Object Implements AlbeTix.ITradePlanManager.BrokerageDB
           Set(ByVal Value As Object)
               moBrokerageDB = Value
           End Set
       End Property

       ''' <summary>
       ''' Name of the default template, kept current by the template manager's default-changed
       ''' handler.
       ''' </summary>
       Private ReadOnly Property DefaultTemplate() As String Implements AlbeTix.ITradePlanManager.DefaultTemplate
           Get
               Return msDefaultTemplate
           End Get
       End Property
       ''' <summary>
       ''' Serves both the Plot and GraphObject interface members. It looks up the plot registered
       ''' for a chart ID and returns Nothing when that chart has none.
       ''' </summary>
       Private ReadOnly Property Plot(ByVal sChartID As String) As AlbeTix.CGraphBase Implements AlbeTix.ITradePlanManager.Plot, AlbeTix.ITradePlanManager.GraphObject
           Get
               If mcolTradePlanPlots.Contains(sChartID) = True Then
                   Return DirectCast(mcolTradePlanPlots(sChartID), AlbeTix.CGraphBase)
               End If

               Return Nothing

           End Get
       End Property

       Private ReadOnly Property FulcrumManager() As AlbeTix.IFulcrumManager Implements AlbeTix.ITradePlanManager.FulcrumManager
           Get
               Return moFulcrumManager
           End Get
       End Property
#End Region

#Region "Template Manager Form Event Handlers"
       ''' <summary>
       ''' Event handler for when trade plan manager should clone a template trade plan
       ''' </summary>
       ''' <param name="oSourcePlan">Trade Plan template to clone</param>
       ''' <param name="oClone">Newly cloned trade plan (returned by handler)</param>
       Private Sub moTemplateManager_OnCloneTradePlan(ByVal oSourcePlan As AlbeTix.ITradePlan, ByRef oClone As AlbeTix.ITradePlan) Handles moTemplateManager.OnCloneTradePlan
           ' sStackTrace is handed to the exception filter, and its contents are appended to the
           ' logged stack trace; every handler below uses the same pattern.
           Dim sStackTrace As String = String.Empty
           Try
               ' On failure, oClone keeps whatever the caller passed in, because the error is
               ' logged and swallowed here.
               oClone = oSourcePlan.Clone(mcolAllStops, moOTUtility)
           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               ' Only exceptions the filter accepts are caught. The error is logged with both
               ' managed and native stack text, and Err is cleared so the raising form sees no
               ' error.
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' Ignores Nothing. Otherwise it writes the new default under the TradePlans section of the
       ''' brokerage database's INI table, then updates the in-memory name that DefaultTemplate
       ''' returns. If saving throws, msDefaultTemplate keeps its old value.
       ''' </summary>
       Private Sub moTemplateManager_OnDefaultTemplateChanged(ByVal sDefault As String) Handles moTemplateManager.OnDefaultTemplateChanged
           Dim sStackTrace As String = String.Empty
           Try
               If (sDefault Is Nothing) = False Then
                   With New OTUtility2008.CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
                       .SaveData("TradePlans", INI_ITEM_DEFAULT_PLAN, sDefault)
                       .Dispose()
                   End With
                   msDefaultTemplate = sDefault
               End If

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' Loads a named template for the template manager. When a setup form is open, its symbol
       ''' type is applied to both plans. The long plan is then copied, both plans are translated,
       ''' and the template is opened for editing with the copy result as the load-success flag.
       ''' </summary>
       Private Sub moTemplateManager_OnLoadTemplate(ByVal sTemplate As String) Handles moTemplateManager.OnLoadTemplate
           Dim sStackTrace As String = String.Empty
           Try
               Dim sEditTemplate As AlbeTix.ITradePlanTemplate
               Dim bLoadSuccess As Boolean
               'load template
               sEditTemplate = LoadTemplate(sTemplate)

               'set symbol type
               If moTradePlanSetup Is Nothing = False Then
                   sEditTemplate.LongPlan.SymbolType = moTradePlanSetup.SymbolType
                   ' The short plan takes the same symbol type as the long plan, so TranslatePlan
                   ' below looks up order support for one symbol type on both sides.
                   sEditTemplate.ShortPlan.SymbolType = sEditTemplate.LongPlan.SymbolType
               End If

               bLoadSuccess = sEditTemplate.CopyLongPlan(mcolAllStops, moOTUtility)
               TranslatePlan(sEditTemplate.LongPlan)
               TranslatePlan(sEditTemplate.ShortPlan)
               moTemplateManager.EditTemplate(sEditTemplate, True, bLoadSuccess)

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try

       End Sub


       ''' <summary>
       ''' Deletes the stored template first, then removes it from the setup selector when one is
       ''' open; if deletion throws, the selector is left unchanged.
       ''' </summary>
       Private Sub moTemplateManager_OnRemoveTemplate(ByVal sTemplate As String) Handles moTemplateManager.OnRemoveTemplate
           Dim sStackTrace As String = String.Empty
           Try
               'remove template
               DeleteTemplate(sTemplate)

               'remove from selector
               If moTradePlanSetup Is Nothing = False Then
                   moTradePlanSetup.RemoveTemplate(sTemplate)
               End If

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' Newly created templates have their order time-in-force values adjusted to what the client
       ''' supports before the manager continues with them.
       ''' </summary>
       Private Sub moTemplateManager_OnTemplateCreated(ByRef oTradePlan As AlbeTix.ITradePlan) Handles moTemplateManager.OnTemplateCreated
           Dim sStackTrace As String = String.Empty
           Try
               TranslatePlan(oTradePlan)

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' Tears down the template manager when its session closes. The template editor is also shut
       ''' down and released, unless the manager was in strategy editing. Returns early if the
       ''' manager is already released.
       ''' </summary>
       Private Sub moTemplateManager_SessionClosed() Handles moTemplateManager.OnSessionClosed
           Dim sStackTrace As String = String.Empty
           Try
               If moTemplateManager Is Nothing Then Exit Sub
               If moTemplateManager.StrategyEdit = False Then
                   moTemplateEditor.Shutdown()
                   moTemplateEditor = Nothing
               End If
               moTemplateManager.Shutdown()
               moTemplateManager = Nothing

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub
#End Region

#Region "Template Editor Event Handlers"
       ''' <summary>
       ''' Shows the name dialog, owned by the trade plan editor. On OK, the editor's template is
       ''' named and saved, and the refreshed name list is pushed to the setup selector, the
       ''' template manager (if open) and the editor itself. The dialog is disposed whether the user
       ''' confirms or cancels.
       ''' </summary>
       Private Sub moTemplateEditor_OnSaveAsTemplate() Handles moTemplateEditor.OnSaveAsTemplate
           Dim sStackTrace As String = String.Empty
           Try
               Dim oDialog As frmTemplate
               Dim nResponse As System.Windows.Forms.DialogResult
               Dim oTemplate As AlbeTix.ITradePlanTemplate
               Dim nEntryType As ITradePlan.enuEntryType
               Dim asTemplates As StringCollection
               oDialog = New frmTemplate
               nResponse = oDialog.ShowDialog(moTradePlanEditor)
               If nResponse = DialogResult.OK Then
                   moTemplateEditor.GetValues(oTemplate, nEntryType)
                   oDialog.GetValues(oTemplate.TemplateName)
                   SaveNewTemplate(oTemplate)
                   ' TemplateNames fills asTemplates after the save, so the new name is included
                   ' in every list updated below.
                   TemplateNames(asTemplates)
                   If moTradePlanSetup Is Nothing = False Then
                       moTradePlanSetup.AddTemplate(oTemplate.TemplateName)
                   End If
                   If moTemplateManager Is Nothing = False Then
                       moTemplateManager.UpdateTemplateList(asTemplates, msDefaultTemplate)
                   End If
                   moTemplateEditor.AddTemplate(oTemplate.TemplateName)
               End If
               oDialog.Dispose()


           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' Saves the edited template, then runs setup again with the long or short plan according to
       ''' the setup's IsLong, passing the long-plan copy result as the load flag.
       ''' </summary>
       Private Sub moTemplateEditor_OnUpdateTemplate() Handles moTemplateEditor.OnUpdateTemplate
           Dim sStackTrace As String = String.Empty
           Try
               Dim nEntryType As ITradePlan.enuEntryType
               Dim oTemplate As AlbeTix.ITradePlanTemplate
               Dim bLoadSuccess As Boolean
               moTemplateEditor.GetValues(oTemplate, nEntryType)
               UpdateTemplate(oTemplate)
               bLoadSuccess = oTemplate.CopyLongPlan(mcolAllStops, moOTUtility)
               If moTradePlanSetup Is Nothing = False Then
                   If moTradePlanSetup.IsLong = True Then
                       moTradePlanSetup.SetupTradePlan(oTemplate.LongPlan, False, bLoadSuccess)
                   Else
                       moTradePlanSetup.SetupTradePlan(oTemplate.ShortPlan, False, bLoadSuccess)
                   End If
               End If

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' GetValues is called first only to obtain the editor's current entry type; the template it
       ''' returns is replaced by the loaded one. Both plans are translated before the template is
       ''' opened, and the editor's own IsDialog state is passed back unchanged.
       ''' </summary>
       Private Sub moTemplateEditor_OnLoadTemplate(ByVal sTemplate As String) Handles moTemplateEditor.OnLoadTemplate
           Dim sStackTrace As String = String.Empty
           Try
               Dim nEntryType As ITradePlan.enuEntryType
               Dim oTradePlan As AlbeTix.ITradePlanTemplate

               moTemplateEditor.GetValues(oTradePlan, nEntryType)
               oTradePlan = LoadTemplate(sTemplate)
               TranslatePlan(oTradePlan.LongPlan)
               TranslatePlan(oTradePlan.ShortPlan)
               moTemplateEditor.EditTemplate(oTradePlan, 0, 0, True, False, nEntryType, oTradePlan.CopyLongPlan(mcolAllStops, moOTUtility), moTemplateEditor.IsDialog)

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' Opens the template manager modally, centred and parented to the main window handle, with
       ''' the current names and default. Once ShowDialog returns, names are read again because the
       ''' manager can remove templates, and the editor list is refreshed. Does nothing while
       ''' mbDisposing is set.
       ''' </summary>
       Private Sub moTemplateEditor_OnManageTemplates() Handles moTemplateEditor.OnManageTemplates
           Dim sStackTrace As String = String.Empty
           Try
               Dim asTemplates As StringCollection

               If mbDisposing = True Then Exit Sub
               Dim sHwnd As AlbeTix.IWindowInfo
               TemplateNames(asTemplates)
               moOTUtility.MainWindowDetails(sHwnd)
               moTemplateManager = New frmTemplateManager
               moTemplateManager.StartPosition = FormStartPosition.CenterScreen
               moTemplateManager.Initialize(Nothing, True, sHwnd.Handle)
               moTemplateManager.UpdateTemplateList(asTemplates, msDefaultTemplate)
               moTemplateManager.ShowDialog()
               'reload editor list
               TemplateNames(asTemplates)
               moTemplateEditor.UpdateTemplateList(asTemplates)

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       Private Sub moTemplateEditor_OnCloneTradePlan(ByVal oSourcePlan As AlbeTix.ITradePlan, ByRef oClone As AlbeTix.ITradePlan) Handles moTemplateEditor.OnCloneTradePlan
           Dim sStackTrace As String = String.Empty
           Try
               oClone = oSourcePlan.Clone(mcolAllStops, moOTUtility)
           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' mcolAllStops maps the stop name to the string that CreateStop takes; oStop is left
       ''' unchanged if the lookup or the creation throws.
       ''' </summary>
       Private Sub moTemplateEditor_OnCreateStop(ByRef oStop As AlbeTix.CStopBase, ByVal sName As String) Handles moTemplateEditor.OnCreateStop
           Dim sStackTrace As String = String.Empty
           Try
               oStop = moOTUtility.CreateStop(CStr(mcolAllStops(sName)))

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub
#End Region

#Region "Trade Plan Editor Event Handlers"
       ''' <summary>
       ''' Delegates to ValidateTradePlan with quantity validation off; results reach the editor
       ''' only through nError and sError, because the Boolean return is discarded. A broker stop is
       ''' required only when the editor asks for one and mbOverrideBrokerStopRequirement is False;
       ''' for example, True And Not True gives False.
       ''' </summary>
       Private Sub moTradePlanEditor_OnValidateTradePlan(ByVal oTradePlan As AlbeTix.ITradePlan, ByVal oOrderSupport As AlbeTix.IOrderSupport, ByVal bRequireBrokerStop As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) Handles moTradePlanEditor.OnValidateTradePlan
           Dim sStackTrace As String = String.Empty
           Try
               ValidateTradePlan(oTradePlan, oOrderSupport, bRequireBrokerStop And Not mbOverrideBrokerStopRequirement, False, nError, sError)

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' Reads the plan being edited so its chart can be refreshed. The editor is shut down and
       ''' released only when no setup form is open; otherwise it is kept.
       ''' </summary>
       Private Sub moTradePlanEditor_OnCancelEdit() Handles moTradePlanEditor.OnCancelEdit
           Dim sStackTrace As String = String.Empty
           Try
               Dim oTradePlan As AlbeTix.ITradePlan
               moTradePlanEditor.GetValues(oTradePlan)
               If moTradePlanSetup Is Nothing Then
                   moTradePlanEditor.Shutdown()
                   moTradePlanEditor = Nothing
               End If
               moOTUtility.RefreshChart(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub

       ''' <summary>
       ''' With a setup form open, the edited plan goes back to setup with the setup's current
       ''' CopyLongPlan flag. Otherwise the editor is closed and the plan is restarted only if it is
       ''' still in the active cache. A plan that completed meanwhile gets a message and no chart
       ''' refresh.
       ''' </summary>
       Private Sub moTradePlanEditor_OnUpdateTradePlan() Handles moTradePlanEditor.OnUpdateTradePlan
           Dim sStackTrace As String = String.Empty
           Try
               Dim oTradePlan As AlbeTix.ITradePlan
               moTradePlanEditor.GetValues(oTradePlan)
               If moTradePlanSetup Is Nothing = False Then
                   moTradePlanSetup.SetupTradePlan(oTradePlan, True, moTradePlanSetup.CopyLongPlan)
               Else
                   'method was run outside of the context of the TP setup, just save it and close it without returning to anything else
                   moTradePlanEditor.Shutdown()
                   moTradePlanEditor = Nothing
                   If moActiveCache.Contains(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType) = True Then
                       StartTradePlan(oTradePlan)
                   Else
                       MsgBox(TL("The trade plan you were editing has completed while changes were being made.") & vbCrLf & TL("The changes you have made cannot be saved due to the completion."), MsgBoxStyle.Information, TL("Trade Plan Submission Failure"))
                       Exit Sub
                   End If


                   moOTUtility.RefreshChart(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)

               End If

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try

       End Sub

       ''' <summary>
       ''' Redraws the chart for the symbol of the plan currently in the editor.
       ''' </summary>
       Private Sub moTradePlanEditor_OnRefreshChart() Handles moTradePlanEditor.OnRefreshChart
           Dim sStackTrace As String = String.Empty
           Try
               Dim oTradePlan As AlbeTix.ITradePlan
               moTradePlanEditor.GetValues(oTradePlan)
               moOTUtility.RefreshChart(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try

       End Sub

       ''' <summary>
       ''' Uses the same stop lookup as the template editor's handler, for stops added in the trade
       ''' plan editor.
       ''' </summary>
       Private Sub moTradePlanEditor_OnCreateStop(ByRef oStop As AlbeTix.CStopBase, ByVal sName As String) Handles moTradePlanEditor.OnCreateStop
           Dim sStackTrace As String = String.Empty
           Try
               oStop = moOTUtility.CreateStop(CStr(mcolAllStops(sName)))

           Catch ex As Exception When FilterNativeException(IntPtr.Zero, sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
               Err.Clear()
           End Try
       End Sub
#End Region

   End Class
