Option Strict On
Option Explicit On

''' <summary>
''' Provides interface for manipulating, testing, validating and drawing trade plans 
''' </summary>
''' <remarks>
''' </remarks>
<System.Runtime.InteropServices.Guid("484A1F5B-3437-4889-B2FE-99433AE5AD52")> _
Public Interface ITradePlanManager
    Inherits IDisposable

    ''' <summary>
    ''' Indicates existence of active trade plan
    ''' </summary>
    ''' <param name="sSymbol">Symbol of trade plan's security</param>
    ''' <param name="sCountry">Country of trade plan's security</param>
    ''' <param name="sExchange">Exchange of trade plan's security</param>
    ''' <param name="nSymbolType">Symbol type</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' There is at most one active trade plan for a given security.
    ''' If the security has an active trade plan the routine returns True, otherwise it returns False
    ''' </remarks>
    Function HasActiveTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                ByVal nSymbolType As enuSymbolType) As Boolean

    ''' <summary>
    ''' Number of active trade plans for a given account
    ''' </summary>
    ''' <param name="sAccountName">Account name</param>
    ''' <returns>Number of active trade plans in the given account</returns>
    ''' <remarks>
    ''' There is at most one active trade plan for a given security
    ''' </remarks>
    Function NumActiveTradeplans(ByVal sAccountName As String) As Integer

    ''' <summary>
    ''' Retrieves the symbols with active trade plans for the given account
    ''' </summary>
    ''' <param name="sAccountName">Account name</param>
    ''' <param name="asSymbols">Returned array of symbols</param>
    ''' <param name="asCountries">Returned array of countries</param>
    ''' <param name="asExchanges">Returned array of exchanges</param>
    ''' <param name="anSymbolTypes">Returned array of symbol types</param>
    ''' <returns>Integer indicator</returns>
    ''' <remarks>
    ''' The returned arrays provide access to the symbols, countries and exchanges of the selected positions.
    ''' An integer indicator is returned, providing the count of selected positions
    ''' </remarks>
    Function ActiveTradeplanSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, _
                                    ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer

    ''' <summary>
    ''' Provides access to active trade plan of given security in given account
    ''' </summary>
    ''' <param name="sAccountName">Account name</param>
    ''' <param name="sSymbol">Symbol of trade plan's security</param>
    ''' <param name="sCountry">Country of trade plan's security</param>
    ''' <param name="sExchange">Exchange of trade plan's security</param>
    ''' <param name="nSymbolType">Symbol type</param>
    ''' <returns>Trade plan or Nothing</returns>
    ''' <remarks>
    ''' If the given security's trade plan exists, it is returned.
    ''' Otherwise, Nothing is returned.
    ''' </remarks>
    Function ActiveTradePlan(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
                             ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan

    ''' <summary>
    ''' Creates a clone of an active tradeplan
    ''' </summary>
    ''' <param name="sAccountName">Account name</param>
    ''' <param name="sSymbol">Symbol of trade plan's security</param>
    ''' <param name="sCountry">Country of trade plan's security</param>
    ''' <param name="sExchange">Exchange of trade plan's security</param>
    ''' <param name="nSymbolType">Symbol type of trade plan's security</param>
    ''' <returns>Trade plan or Nothing</returns>
    ''' <remarks>
    ''' If the given security's trade plan exists, it is cloned and the clone is returned.
    ''' Otherwise, Nothing is returned.
    ''' </remarks>
    Function ActiveTradePlanClone(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
                             ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan

    ''' <summary>
    ''' Provides access to trade plan for a given security (disregarding account)
    ''' </summary>
    ''' <param name="sSymbol">Symbol of trade plan's security</param>
    ''' <param name="sCountry">Country of trade plan's security</param>
    ''' <param name="sExchange">Exchange of trade plan's security</param>
    ''' <param name="nSymbolType">Symbol type of trade plan's security</param>
    ''' <returns>Trade plan or Nothing</returns>
    ''' <remarks>
    ''' If the given security's trade plan exists, it is returned.
    ''' Otherwise, Nothing is returned.
    ''' </remarks>
    Function TradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                       ByVal nSymbolType As enuSymbolType) As ITradePlan

    ''' <summary>
    ''' Provides access to current trade plan state for a security
    ''' </summary>
    ''' <param name="oDP">Security's data provider</param>
    ''' <param name="fAdjuster">Adjuster for bar access</param>
    ''' <returns>Current state of trade plan</returns>
    ''' <remarks>
    ''' Illegal state checks are performed - if a state violation is encountered, an error is reported and the
    ''' current state returned as Nothing
    ''' </remarks>
    Function TradePlanState(ByVal oDP As CNSDPBase, ByVal fAdjuster As Single) As ITradePlan.TypeTradePlanState

    ''' <summary>
    ''' Creates a new trade plan for a given symbol
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nEntryRec">Bar index for the entry</param>
    ''' <param name="dEntryPrice">Entry point price</param>
    ''' <param name="nOrderAction">Entry order action</param>
    ''' <param name="bEdit">Indicator for immediate edit of created trade plan</param>
    ''' <param name="sProfile">Name of profile to use for trade plan</param>
    ''' <param name="bDragging">Indicator that the trade plan is being created via mouse dragging</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean result</returns>
    ''' <remarks>
    ''' A new trade plan is created, but the incoming parameters.  The contents of the trade plan are supplied by
    ''' the named profile.  If no profile is provided, the routine will use any profile matching the security symbol name.
    ''' If no symbol specific profile exists, the first saved profile will be used.  If no profile exists, the user
    ''' must design the contents directly with Edit.
    ''' </remarks>
    Function CreateTradePlan(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, _
                             ByVal nOrderAction As IOrder.enuOrderAction, ByVal bEdit As Boolean, ByVal sProfile As String, _
                             ByVal bDragging As Boolean, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Creates a new trade plan automatically
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nEntryRec">Bar index for the entry</param>
    ''' <param name="dEntryPrice">Entry point price</param>
    ''' <param name="sProfile">Name of profile to use for trade plan</param>
    ''' <param name="sTemplate">Name of trade plan template to use for trade plan</param>
    ''' <param name="sAccountName">Account name</param>
    ''' <param name="nOrderAction">Entry order action</param>
    ''' <param name="fQuantity">Order quantity (0 to use template specifications)</param>
    ''' <param name="bEdit">Indicator that trade plan should be validated and submitted for editing</param>
    ''' <param name="sError">Returned Error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' A new trade plan is created, but the incoming parameters.  The contents of the trade plan are supplied by
    ''' the named profile.  If no profile is provided, the routine will use any profile matching the security symbol name.
    ''' If no symbol specific profile exists, the first saved profile will be used.  If no profile exists, the user
    ''' must design the contents directly with Edit.
    ''' </remarks>
    Function CreateTradePlanAuto(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, _
                             ByVal sTemplate As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, _
                             ByVal fQuantity As Single, ByVal bEdit As Boolean, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Creates a new trade plan from a trade plan originally submitted to Fulcrum
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nEntryRec">Bar index for the entry</param>
    ''' <param name="dEntryPrice">Entry point price</param>
    ''' <param name="sProfile">Name of profile to use for trade plan</param>
    ''' <param name="sTemplate">Name of trade plan template to use for trade plan</param>
    ''' <param name="sAccountName">Account name</param>
    ''' <param name="nOrderAction">Entry order action</param>
    ''' <param name="fQuantity">Order quantity (0 to use template specifications)</param>
    ''' <param name="bEdit">Indicator that trade plan should be validated and submitted for editing</param>
    ''' <param name="sError">Returned Error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks></remarks>
    Function CreateTradePlanFromFulcrum(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, _
                             ByVal sTemplate As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, _
                             ByVal fQuantity As Single, ByVal bEdit As Boolean, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Creates a new trade plan automatically
    ''' </summary>
    ''' <param name="sProfile">Name of profile to use for trade plan</param>
    ''' <param name="sTemplate">Name of trade plan template to use for trade plan</param>
    ''' <param name="sSymbol">Security symbol value</param>
    ''' <param name="sCountry">Security country value</param>
    ''' <param name="sAccountName">Account name</param>
    ''' <param name="nOrderAction">Entry order action</param>
    ''' <param name="fQuantity">Order quantity (0 to use template specifications)</param>
    ''' <param name="sError">Returned Error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' This routine supports placement of trade plans with no graph involvement
    ''' </remarks>
    Function CreateTradePlanAutoEx(ByVal sProfile As String, ByVal sTemplate As String, ByVal sSymbol As String, _
                             ByVal sCountry As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, _
                             ByVal fQuantity As Single, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Submit a trade plan to Fulcrum for editing
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="dCurrentPrice">Price of most recent tick received for given security</param>
    ''' <param name="bEdit">Indicator that trade plan should be validated and submitted for editing</param>
    ''' <param name="sError">Returned Error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' This routine submits a trade plan to Fulcrum for editing.  If no trade plan exists for the security
    ''' a trade plan is created and submitted to Fulcrum.
    ''' If bEdit is set to True, the trade plan is refreshed with the most recent graph template contents.
    ''' </remarks>
    Function EditTradePlan(ByVal oDP As CNSDPBase, ByVal dCurrentPrice As Double, ByVal bEdit As Boolean, ByRef sError As String) As Boolean


    ''' <summary>
    ''' Removes any completed trade plan for a given symbol
    ''' </summary>
    ''' <param name="sSymbol">Trade plan's security symbol</param>
    ''' <param name="sCountry">Trade plan's security country</param>
    ''' <param name="sExchange">Trade plan's security exchange</param>
    ''' <param name="nSymbolType">Trade plan's security symbol type</param>
    ''' <remarks>
    ''' The given symbol's completed trade plan (if one exists) is deleted.  The history of the trade plan is automatically
    ''' saved by the trade plan and it history may be viewed from the Trade Plan History module.
    ''' The intent is that a user has examined the trade plan history before clearing the completed trade plan.
    ''' </remarks>
    Sub ClearCompletedPlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

    ''' <summary>
    ''' Closes the edit session of a trade plan in edit
    ''' </summary>
    ''' <param name="sSymbol">Trade plan's security symbol</param>
    ''' <param name="sCountry">Trade plan's security country</param>
    ''' <param name="sExchange">Trade plan's security exchange</param>
    ''' <param name="nSymbolType">Trade plan's security symbol type</param>
    ''' <remarks>
    ''' If the trade plan of the named security is active, inactive or complete, the routine does nothing.
    ''' If the trade plan is in edit, it is closed and no longer in edit.  If prior to closing it was active,
    ''' it returns to the active state, else it returns to the inactive state.
    ''' </remarks>
    Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

    ''' <summary>
    ''' Closes any trade plan that is in edit
    ''' </summary>
    ''' <remarks>
    ''' Ensures that any trade plan that gets placed into edit mode is no longer visible
    ''' </remarks>
    Sub CloseAnyEditSession()

    ''' <summary>
    ''' Provides the completed trade plans in the selected account
    ''' </summary>
    ''' <param name="sAccountName">Account name</param>
    ''' <param name="aoTradePlans">Returned list of complete trade plans</param>
    ''' <returns>Integer indicating number of completed trade plans in the account</returns>
    ''' <remarks>
    ''' The return value indicates the number of completed trade plans under the named account.
    ''' If the return is non-zero, the array returned from aoTradePlans will contain those trade plans
    ''' </remarks>
    Function CompletedPlans(ByVal sAccountName As String, ByRef aoTradePlans() As ITradePlan) As Integer

    ''' <summary>
    ''' Deletes the prior parameters on completed signals and re-calculates the trade plan.
    ''' </summary>
    ''' <param name="sSymbol">Symbol of trade plan's security</param>
    ''' <param name="sCountry">Country of trade plan's security</param>
    ''' <param name="sExchange">Exchange of trade plan's security</param>
    ''' <param name="nSymbolType">Symbol type of trade plan's security</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' If signals in the trade plan are complete with prior state information (based on a parameter value prior
    ''' to a change in the parameter file), this routine will delete the prior parameter settings for that signal and
    ''' re-perform the calculations for the signal.  It will also return to active state or remain in pending state
    ''' if that is the current state for the trade plan.  Note that if there are no signals complete with old state
    ''' data no action will be taken and the routine will simply return False to indicate no changes have been made.
    ''' </remarks>
    Function UnapplyTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                              ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Closes all current active, pending or inactive trade plans
    ''' </summary>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' Provides a method for liquidating a position that may have resulted from an active trade plan.
    ''' For pending trade plans the entry order is canceled and the trade plan moved to complete state.
    ''' For active trade plans the complete position is closed (based on typical tradeplan behavior) and
    ''' the trade plan moved to complete state.
    ''' For inactive trade plans the trade plan is moved to complete state.
    ''' Note that the user must still clear the completed trade plan to have it removed from the chevron area.
    ''' </remarks>
    Function CloseAllTradePlans(ByRef sError As String) As Boolean

    ''' <summary>
    ''' Closes all current active, pending or inactive trade plans in the named account
    ''' </summary>
    ''' <param name="sAccount">Account name</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' Underlying processing is the same as CloseAllTradePlans, but only plans for the named account will have
    ''' closing action taken.
    ''' </remarks>
    Function CloseAllTradePlansInAccount(ByVal sAccount As String, ByRef sError As String) As Boolean
    ''' <summary>
    ''' Close a specific trade plan
    ''' </summary>
    ''' <param name="sSymbol">Trade plan's security symbol</param>
    ''' <param name="sCountry">Trade plan's security country</param>
    ''' <param name="sExchange">Trade plan's security exchange</param>
    ''' <param name="nSymbolType">Trade plan's security symbol type</param>
    ''' <param name="sError">Returned Error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' For a pending trade plan the entry order is canceled and the trade plan moved to complete state
    ''' For an active trade plan the complete position is closed (based on typical tradeplan behavior) and
    ''' the trade plan moved to complete state.
    ''' For inactive trade plans the trade plan is moved to complete state
    ''' </remarks>
    Function CloseTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                           ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Creates a new, empty trade plan template for editing in TradeplanEdit windows
    ''' </summary>
    ''' <returns>Trade plan template structured with no steps and with all default setup values</returns>
    ''' <remarks>
    ''' Requests from within graph windows for a new template result in a call to this interface.
    ''' Default setup values are provided by the user via the Options dialog.
    ''' </remarks>
    Function EmptyTemplate() As ITradePlanTemplate

    ''' <summary>
    ''' Creates a new trade plan template and edits it
    ''' </summary>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator for requested creation and edit of new template</returns>
    ''' <remarks>
    ''' Creates an empty template and then calls EditTemplate to request the user to alter and save the template
    ''' </remarks>
    Function CreateTemplate(ByRef sError As String) As Boolean

    ''' <summary>
    ''' Requests that TradePlanEdit windows be opened for a trade plan template (by name) for editing
    ''' </summary>
    ''' <param name="sTemplateName">Template name</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator for requested update of template</returns>
    ''' <remarks>
    ''' Validates that the named template exists before requesting the EditTemplate function (called from within
    ''' this function) that opens the edit windows with the template.
    ''' </remarks>
    Function EditTemplate(ByVal sTemplateName As String, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Requests that TradePlanEdit windows be opened for a trade plan template for editing
    ''' </summary>
    ''' <param name="oTemplate">Template to be edited</param>
    ''' <returns>Boolean indicator for requested update of template</returns>
    ''' <remarks>
    ''' Requests that the TradePlanEdit windows be opened with the incoming template.  The return template
    ''' is updated to reflect "Save As" changes to the template name. A return of False indicates that no changes 
    ''' were made to the template by the user.
    ''' </remarks>
    Function EditTemplate(ByRef oTemplate As ITradePlanTemplate) As Boolean

    ''' <summary>
    ''' Requests that TradePlanEdit windows be opened for a trade plan template for editing
    ''' </summary>
    ''' <param name="oTemplate">Template to be edited</param>
    ''' <param name="nEntryType">Identifies the entry to the TradepanEdit</param>
    ''' <param name="sStrategyName">Identifies a tradeplan resulting from a strategy opportunity (blank otherwise)</param>
    ''' <param name="delAddParam">Delegate to reference the AddStrategyFinderParameters method</param>
    ''' <returns>Boolean indicator for requested update of template</returns>
    ''' <remarks>
    ''' Requests that the TradePlanEdit windows be opened with the incoming template.  The return template
    ''' is updated to reflect "Save As" changes to the template name. A return of False indicates that no changes 
    ''' were made to the template by the user..  The additional parameters were added to accommodate TradeplanEdit
    ''' windows responsible for configuring a tradeplan as a result of a strategy opportunity.  Otherwise, these
    ''' parameters are ignored.
    ''' </remarks>
    Function EditTemplate(ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, _
                          ByVal sStrategyName As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean

    ''' <summary>
    ''' Provides explicit save of template information.
    ''' </summary>
    ''' <param name="oTemplate">Template to be saved</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator for requested save</returns>
    ''' <remarks>
    ''' Direct call by user to save the named template.
    ''' </remarks>
    Function SaveTemplate(ByVal oTemplate As ITradePlanTemplate, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Provides the list of currently loaded trade plan templates
    ''' </summary>
    ''' <param name="colTemplates">Collection of template names (returned)</param>
    ''' <remarks>
    ''' Template names are returned to the user for selection and subsequent operations (i.e. Edit, Delete)
    ''' </remarks>
    Sub TemplateNames(ByRef colTemplates As System.Collections.Specialized.StringCollection)

    ''' <summary>
    ''' Provides update method for order prices used in a trade plan step
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nStep">Step index of the plan step to update</param>
    ''' <param name="nCondition">Condition index of the condition to update</param>
    ''' <param name="dLevel">New order price</param>
    ''' <param name="bStopPrice">Indicator appropriate to trade plan steps ordered with stop-limit (true if stop, false if limit)</param>
    ''' <remarks>
    ''' If the current trade plan step has not been ordered and its order requires pricing, the order price change provided by
    ''' this interface will be reflected immediately in the trade plan's displayed order and dollar risk value (if the pricing
    ''' option is set to be from the trade plan's step entry price.  If the current trade plan step has been ordered or no order
    ''' pricing is expected, the dLevel update is ignored.
    ''' </remarks>
    Sub AdjustOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal dLevel As Double, _
                    ByVal bStopPrice As Boolean)

    ''' <summary>
    ''' Provides the mechanism for replacing an open stop or stop-limit order in a trade plan
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nStep">Step index of the plan step to update</param>
    ''' <param name="nCondition">Condition index of the condition to update</param>
    ''' <param name="dLevel">New order price</param>
    ''' <param name="bStopPrice">Indicator appropriate to trade plan steps ordered with stop-limit (true if stop, false if limit)</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' If the trade plan order is a stop or stop-limit and is open, this method will either adjust the current stop (modify its price
    ''' via replacement or cancellation/re-entry) or convert the existing open stop to a broker live or simulated stop.  These two choices
    ''' are made available to the user in the chart's graphic menu.  We expect that the broker replacement case will be most often used.
    ''' A True return value indicates successful replacement or conversion.  A False value is returned if the request cannot be processed
    ''' and the Error return will provide information on the failure.
    ''' </remarks>
    Function ReplaceOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal dLevel As Double, _
                          ByVal bStopPrice As Boolean, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Sets the stop threshold and stop level for a stop signal
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nStep">Step index of the plan step to update</param>
    ''' <param name="nCondition">Condition index of the condition to update</param>
    ''' <param name="bThreshold">Indicator to update threshold value (true to set or false to reset)</param>
    ''' <param name="fThreshold">New threshold value (if bThreshold=True)</param>
    ''' <param name="fStopLevel">New stop level</param>
    ''' <remarks>
    ''' Updates the stop signal information for the specific trade plan step and stop condition index.
    ''' The threshold is optional.  If it is to be updated bThreshold should be set True and the new value supplied in fThreshold.
    ''' If the threshold is to be changed from an existing value to Unused, bThreshold should be set to True and fThreshold should be 
    ''' set to a negative value.  If the threshold remains unchange, bThreshold should be set to True.
    ''' An updated stop level is also required, as supplied in fStopLevel.  For tick stops, Automatically calculated stops and stops 
    ''' using the Current price option no level is necessary (0 should be used in this case).
    ''' These values are updated in the trade plan immediately and the trade plan level and threshold settings in the graph menu are
    ''' updated with the supplied values.  We expect that this method will be used when the plotting of stop values occurs outside the
    ''' graph in external window or chart (for example within a snapshot report).
    ''' For normal interactive trade plan maintenance, the AdjustStop and ReplaceStop methods are preferred.
    ''' </remarks>
    Sub AdjustStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal bThreshold As Boolean, _
                   ByRef fThreshold As Single, ByRef fStopLevel As Single)

    ''' <summary>
    ''' Sets the stop threshold and stop level for a stop signal and optionally replaces an existing stop order
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nStep">Step index of the plan step to update</param>
    ''' <param name="nCondition">Condition index of the condition to update</param>
    ''' <param name="bThreshold">Indicator to update threshold value (true to set or false to reset)</param>
    ''' <param name="fThreshold">New threshold value (if bThreshold=True)</param>
    ''' <param name="fStopLevel">New stop level</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Updates the stop signal information for the specific trade plan step and stop condition index and also processes
    ''' a broker or simulated stop order (if one exists) to use the updated stop level value.
    ''' The threshold is optional.  If it is to be updated bThreshold should be set True and the new value supplied in fThreshold.
    ''' If the threshold is to be changed from an existing value to Unused, bThreshold should be set to True and fThreshold should be 
    ''' set to a negative value.  If the threshold remains unchange, bThreshold should be set to True.
    ''' An updated stop level is also required, as supplied in fStopLevel.  For tick stops, Automatically calculated stops and stops 
    ''' using the Current price option no level is necessary (0 should be used in this case).
    ''' These values are updated in the trade plan immediately and the trade plan level and threshold settings in the graph menu are
    ''' updated with the supplied values.  If an order currently exists, it is processed as follows:
    ''' For a simulated stop order, its current price (if exists)is adjusted to the stop level.
    ''' For a broker live stop order, the current order is replace with a new stop order placed at the stop level.
    ''' The broker stop result is reported to Fulcrum through normal order transaction processing, and if Fulcrum
    ''' reports a failure in replacing the order, the function will return False with the Fulcrum reported error returned 
    ''' in sError. 
    ''' </remarks>
    Function ReplaceStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal bThreshold As Boolean, _
                         ByRef fThreshold As Single, ByRef fStopLevel As Single, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Shows the stop analysis for a given stop, when a trade plan is active or slated for activation
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nStep">Step index of the plan step to update (ignored until trade plans support multiple stops per condition</param>
    ''' <param name="nStopIndex">Stop signal index (currently ignored)</param>
    ''' <remarks>
    ''' If the trade plan is active and a complete stop value is set in the trade plan, the stopped out bar will be plotted
    ''' in white and a vertical bar added to the chart at the bar where the stop will go into effect.
    ''' If the trade plan is not yet active, the complete stop will be plotted to illustrate where the stop will be if the trade plan
    ''' is activated.
    ''' </remarks>
    Sub ShowStopDetails(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer)

    ''' <summary>
    ''' Convert a live broker or simulated order to a stop order
    ''' </summary>
    ''' <param name="oDP">Symbol's data provider</param>
    ''' <param name="nStep">Step index of the plan step to update (ignored until trade plans support multiple stops per condition</param>
    ''' <param name="nCondition">Stop signal index (currently ignored)</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' Provides processing for conversion of an live broker or simulated stop order to a stop signal. If successful, the return value
    ''' is True.  Otherwise, the return value is False and the function will place an error value into sError to indicate the failure condition.
    ''' </remarks>
    Function ConvertStopToOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, _
                                ByRef sError As String) As Boolean

    ''' <summary>
    ''' Provides the named trade plan template
    ''' </summary>
    ''' <param name="sTemplateName">Template name</param>
    ''' <returns>Trade plan template</returns>
    ''' <remarks>
    ''' If the named trade plan template exists, it is returned.  Otherwise, the method returns Nothing.
    ''' </remarks>
    Function TradePlanTemplate(ByVal sTemplateName As String) As ITradePlanTemplate

    ''' <summary>
    ''' Provides template information from a binary file
    ''' </summary>
    ''' <param name="oBin">BinaryReader for template file</param>
    ''' <returns>Reconstructed template</returns>
    ''' <remarks>
    ''' The supplied binary reader object is read to provide the contents of the trade plan template
    ''' </remarks>
    Function TemplateFromBinary(ByVal oBin As IO.BinaryReader) As ITradePlanTemplate

    ''' <summary>
    ''' Provides trade plan information from a binary file
    ''' </summary>
    ''' <param name="oBin">BinaryReader for trade plan file</param>
    ''' <returns>Reconstructed trade plan</returns>
    ''' <remarks>
    ''' The supplied binary reader object is read to provide the contents of the trade plan template
    ''' </remarks>
    Function TradePlanFromBinary(ByVal oBin As IO.BinaryReader) As ITradePlan

    ''' <summary>
    ''' Provides trade plan information for prior versions back from database
    ''' </summary>
    ''' <param name="oBin">BinaryReader from database</param>
    ''' <param name="sVersionFrom">Version</param>
    ''' <returns>Reconstructed trade plan</returns>
    ''' <remarks>
    ''' If version and TradePlanFromBinary differ, call this method to convert the old binary
    ''' to the current version.
    ''' </remarks>
    Function TradePlanFromPriorBinary(ByVal oBin As IO.BinaryReader, ByVal sVersionFrom As String) As ITradePlan

    ''' <summary>
    ''' Creates a copy of a given trade plan
    ''' </summary>
    ''' <param name="oTradePlan">Original trade plan</param>
    ''' <returns>Clone of trade plan</returns>
    ''' <remarks>
    ''' Trade plan properties are copied to the returned clone.  The connection of the trade plan to OTWorld and Fulcrum is not duplicated. 
    ''' </remarks>
    Function CloneTradePlan(ByVal oTradePlan As ITradePlan) As ITradePlan

    ''' <summary>
    ''' Creates a copy of a given template
    ''' </summary>
    ''' <param name="oTemplate">Original template</param>
    ''' <returns>Clone of template</returns>
    ''' <remarks>
    ''' Template properties are copied to the returned clone.
    ''' </remarks>
    Function CloneTemplate(ByVal oTemplate As ITradePlanTemplate) As ITradePlanTemplate

    ''' <summary>
    ''' Removes all trade plans under the given account
    ''' </summary>
    ''' <param name="sAccountName">Account name</param>
    ''' <remarks>
    ''' All trade plans in the given account are removed from the dictionary of active and complete trade plans.
    ''' </remarks>
    Sub RemovePlansByAccount(ByVal sAccountName As String)

    ''' <summary>
    ''' Provides template editing interface
    ''' </summary>
    ''' <param name="bModal">Indicator if dialog operates as a modal dialog (True) or not (False)</param>
    ''' <param name="sError">Error information (populated only if error encountered on load)</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks>
    ''' Instantiates and maintains a single instance of teh template manager dialog
    ''' </remarks>
    Function ManageTemplates(ByVal bModal As Boolean, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Provides refresh of templates, parameters and signals if modified during run-time processing
    ''' </summary>
    ''' <remarks>
    ''' This method should by called by whomever calls the EditParameterFile and EditSignals functions within
    ''' the ITradePlanManager interface.
    ''' </remarks>
    Sub UpdateSDKCollections()

    ''' <summary>
    ''' Updates the supplied CSystemPlotBase object with the trade plan annotation
    ''' </summary>
    ''' <param name="oDP">CNSDPBase object of the non-continuous symbol to receive the update</param>
    ''' <param name="oPlot">CSystemPlotBase object to receive the update</param>
    ''' <param name="sChartID">Calling chart window ID</param>
    ''' <remarks>This method should be called on colleciton of the plot objects for repainting after a chart update</remarks>
    Sub DrawIntoBuffers(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal sChartID As String)

    ''' <summary>
    ''' Draws the trade plan objects to a given chart
    ''' Ensures only one instance of the trade plan annotation is added to the system plot.
    ''' </summary>
    ''' <param name="sChartID">Chart's unique ID value</param>
    ''' <remarks>Marks the trade plan annotation pics as to not-draw so that duplicate versions in the different periodicity system
    ''' plot objects are not drawn to the chart. (Called from OTChart control.)</remarks>
    Sub DrawBuffers(ByVal sChartID As String)

    ''' <summary>
    ''' Removes the trade plan drawings to a given chart
    ''' </summary>
    ''' <param name="sChartID">Chart's unique ID value</param>
    ''' <remarks>One of the pics of the trade plan annotation is assigned the BaseDP for each periodicity system plot.
    ''' When the system plot clears, all of the defined pics are deleted, including the trade plan annotation pic.
    ''' This is OTChart should delete the buffers on shut down or other actions to prevent it from being called
    ''' and the annotation is attempted to be deleted.</remarks>
    Sub DestroyPlot(ByVal sChartID As String)

    ''' <summary>
    ''' Provides for updating all trade plans in active state
    ''' </summary>
    ''' <param name="nPeriodicity">Periodicity of new bar</param>
    ''' <param name="nCompression">Compression of new bar (valid for period/minute)</param>
    ''' <remarks>
    ''' Must be called when new bar closes to ensure trailing stops are adjusted using the most current bar.
    ''' </remarks>
    Sub ProcessTradePlans(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    ''' <summary>
    ''' Updates items in the manager's SDK collections within active trade plans and closes the EditableTemplate dialog.
    ''' </summary>
    ''' <remarks>
    ''' Must be called when EditParameterFiles, EditSignals or EditSystems have changed the item library files.
    ''' </remarks>
    Sub SynchTradePlans()

    ''' <summary>
    ''' Provides method for destroying temporary VBA Signal Compile folder.
    ''' </summary>
    ''' <remarks>
    ''' When launched the trade plan manager creates a temporary folder for the compilation of the VBA
    ''' signals used by the trade plans.  At exist, the folder and its contents are deleted.
    ''' Since this object is destroyed in the Reset method with OTCraft, this routine is called with 
    ''' Reset to delete the folder.
    ''' </remarks>
    Sub ClearVBAFolder()

    ''' <summary>
    ''' Provides an interface for a host application to test the content of a trade plan before order submission
    ''' </summary>
    ''' <param name="oTradePlan">Trade plan to be examined</param>
    ''' <param name="oOrderSupport">IOrderSupport object for the selected account</param>
    ''' <param name="bRequireBrokerStop">Requirement for a broker-validated stop</param>
    ''' <param name="bValidateQuantity">Requirement for a non-zero quantity</param>
    ''' <param name="nError">Returned error</param>
    ''' <param name="sError">Returned error</param>
    ''' <returns>Boolean indicator</returns>
    ''' <remarks></remarks>
    Function ValidateTradePlan(ByVal oTradePlan As ITradePlan, ByVal oOrderSupport As IOrderSupport, _
                               ByVal bRequireBrokerStop As Boolean, ByVal bValidateQuantity As Boolean, _
                               ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Translates tradeplan information from prior database version
    ''' </summary>
    ''' <param name="oTradePlan">Tradeplan to be updated</param>
    ''' <remarks>
    ''' New data structures may be defined and derived from the ITradePlan interface.  When
    ''' collections of tradeplans are read from the database, they are instantiated with generic
    ''' tradeplan information, and this method is called to instantiate and set the polymorphic
    ''' tradeplan expectations.
    ''' </remarks>
    Sub TranslatePlan(ByRef oTradePlan As ITradePlan)

    ''' <summary>
    ''' Provides the width of the chevron area based on the current number of trade plan chevrons
    ''' </summary>
    ''' <param name="sChartID">ID of chart posting chevrons</param>
    ''' <param name="oPicture">Chevron picture</param>
    ''' <param name="oDP">Symbol for drawing chevrons</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The original fixed chevron area drawing area allowed for 2 chevrons (entry and stop).  Some strategies
    ''' required more than this and the area must be expanded to accomdate drawing of all current chevrons.
    ''' This article provides the width of the area to draw on for the current chart and current chevrons.
    ''' </remarks>
    Function ChevronAreaWidth(ByVal sChartID As String, ByVal oPicture As IOTPicture, ByVal oDP As CNSDPBase) As Integer

    ''' <summary>
    ''' Provides for set of brokerage rule database
    ''' </summary>
    WriteOnly Property BrokerageDB() As Object

    ''' <summary>
    ''' Provides access to default template loaded at startup
    ''' </summary>
    ''' <value></value>
    ''' <returns>Default template name</returns>
    ''' <remarks>
    ''' This read-only property receives its value from the ExpertsTrader.ini file.
    ''' </remarks>
    ReadOnly Property DefaultTemplate() As String

    ''' <summary>
    ''' Direct access to trade plan chart
    ''' </summary>
    ''' <param name="sChartID">Window ID for graph with graphObject reference</param>
    ''' <value>CGraphBase object for TradePlan chart</value>
    ''' <remarks>
    ''' Needed to provide a trade plan chart's reference to the current ADC for order submission
    ''' </remarks>
    Default ReadOnly Property GraphObject(ByVal sChartID As String) As CGraphBase

    ''' <summary>
    ''' Provides read-only access to the OTWorld Fulcrum Manager object
    ''' </summary>
    ReadOnly Property FulcrumManager() As IFulcrumManager

    ' Members the implementers in the tree hold (aligned with them).
    ReadOnly Property Plot(ByVal sChartID As String) As CGraphBase
End Interface
