Imports System.Runtime.InteropServices

''' <summary>
''' The Guid fixes the COM identity. The nested enuCheckState carries its own Guid for the same
''' reason.
''' </summary>
<Guid("D6AC7FDD-0D60-4719-A903-9DC21EB80E8B")> Public Interface IOTSignalWatch
   ''' <summary>
   ''' The values 0, 1 and 2 match Windows Forms CheckState Unchecked, Checked and Indeterminate, so
   ''' a checkbox state converts by its number.
   ''' </summary>
   <Guid("CE92B296-868B-4EA0-B37A-8276F67A4FBE")> Enum enuCheckState
      enuUnchecked = 0
      enuChecked = 1
      enuGreyed = 2
   End Enum

   'Sets the periodicity and compression for this Win32 process
   Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

   'open optional profile. If none is specified, last profile is used.
   'false will be returned if the profile name is invalid (does not exist or other)
   Function OpenProfile(ByVal sProfileName As String, ByVal bBypassQueue As Boolean) As Boolean

   'Close current profile. No interactivity from UI occurs after this call.
   'Charts are removed and chart controls are disabled.
   Sub CloseProfile()

   'Determines if a symbol is part of focus list. False is returned if symbol is not part of focus list.
   Function SymbolExists(ByVal sSymbol As String) As Boolean

   'Adds a symbol to focus list. Child form is refreshed with the new symbol. Once a symbol is added, it can be accessed using all the functions in interface IOTWinForm.
   Function AddSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean

   'Adjust date to the next/previous trading date based on Market Calendar
   Function MakeTradeDate(ByVal dDate As Date) As Date
   Function PrevTradeDate(ByVal dDate As Date) As Date
   Function NextTradeDate(ByVal dDate As Date) As Date

   'Retrieves a field from the last available set of RT data for the above symbol
   Function GetRTField(ByVal sSymbol As String, ByVal nFieldID As enuField) As String

   'Sets font information, type of chart to create, color scheme and dimension of chart.
   'If a property is not set (or has an invalid value it is left out), default values are used for these settings (they are the same as the current Options screen internal values).
   Sub SetupChart(ByVal sFont As String, ByVal fFontSize As Single, ByVal nChartType As enuChartType, ByVal nColorScheme As enuChartColorScheme, ByVal lWidth As Integer, ByVal lHeight As Integer)

   'Subroutine adds signals to the chart. The chart for the symbol is created when a signal is added to the chart.
   'Each chart parameters (properties) are set prior to calling this subroutine and are used only when the chart is created.
   Sub AddSignalToChart(ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dSigDate As Date, ByVal nSignal As enuSignals)

   'Function determines if a signal has been added to the chart for this symbol.
   'A chart is deleted if a signal is not added to it. True is returned if symbol is charted. In addition, the flag will return true if the symbol is currently being charted as work in process.
   'If the flag is TRUE, the symbol is going to be removed, re-created or signals will be added to it until the function returns FALSE
   Function IsCharted(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean

   'Replaces current chart with the new one. Current chart is deleted and replaced with the new one.
   Sub ReplaceChart(ByVal Symbol As String)

   'Retrieves details for the latest active order on the last bar of chart.
   'If there is one current order, details are populated and returned in the specified information. False is returned if no order exists for the given symbol with a matching periodicity.
   'Otherwise it finds the current active order on the latest bar and returns true and the associated details.
   Function CurrentOrderDetails(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single) As Boolean

   'Close all chart windows managed by SignalWatch and flush all chart objects.
   Sub CloseCharts()
   'Enable/Disable profile filters for FocusList
   Sub EnableFLFilter(ByVal nNumProfiles As Integer, ByRef asProfiles() As String)
   ''' <summary>
   ''' nNumProfiles travels beside asProfiles and should agree with the filled entries, here as in
   ''' EnableFLFilter and RunAutoMode.
   ''' </summary>
   Sub DisableFLFilter(ByVal nNumProfiles As Integer, ByRef asProfiles() As String)
   Sub SetDataService(ByVal sServiceID As String, ByVal sUserName As String, ByVal sPassword As String, ByVal bEndOfDay As Boolean, ByVal bIntraday As Boolean, ByVal bRealtime As Boolean, ByVal nTab As Short)
   ''' <summary>
   ''' Takes enuCheckState rather than Boolean, so a third, greyed state can be passed.
   ''' </summary>
   Sub SetDataSettings(ByVal nOnDemand As enuCheckState, ByVal nAllowIntraday As enuCheckState)
   'Runs an auto-sequence of profiles
   Sub RunAutoMode(ByVal nNumProfiles As Integer, ByRef asProfiles() As String, ByVal nCollectData As enuCheckState, ByVal nUpdatePortfolio As enuCheckState, ByVal nAnalyze As enuCheckState, ByVal nOptionAsNeeded As enuCheckState)
   'Provides information about Focus List window
   Sub MainWindowDetails(ByRef oWindow As IWindowInfo)
   'Provides information about OT main window
   Sub MainChartDetails(ByRef oWindow As IWindowInfo)
   '//Signal watch functions when OT is not running
   Sub CloseOT()
   'Returns the periodicity for the current SignalWatch process
   ReadOnly Property Periodicity() As enuPeriodicity
   'Returns the compression for the current SignalWatch Process
   ReadOnly Property Compression() As Short
   'Sets or returns Focus List mode (right now it can only be enuSignals). Mostly default compatibility with the old method
   Property Mode() As enuMode
   Property FLVisible() As Boolean 'Used to set visibility of focus list form
   'Date of the chart. By default it is set to the last date.
   Property ChartDate() As Date
   'Number of bars to display on the chart.
   Property ChartBars() As Short
   Property SIDHeight() As Single
   'Retrieves a field from the last available set of RT data for the above symbol.
   'If the value is a date, string, or double, it returns the corresponding type. If it is an integer or a long, it returns a long. If it is a single, it returns a single. If not a valid value, NULL is returned.
   Default ReadOnly Property GetField(ByVal sSymbol As String, ByVal sField As String) As Object
   'Returns focus list profile name.
   ReadOnly Property ProfileName() As String
   ReadOnly Property GameProfileName() As String
   ReadOnly Property NewLabProfileName() As String
   'Returns date of the active profile.
   ReadOnly Property ProfileDate() As Date
   ''' <summary>
   ''' A parameterized read-only property, keyed by symbol and timeframe.
   ''' </summary>
   ReadOnly Property LastDPDate(ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
   'Gets / Sets ini file data
   Property IniFile(ByVal sFile As String, ByVal sSection As String, ByVal sItem As String) As String
   'Path for the current process
   ReadOnly Property AppPath() As String
   'Major . Minor version numbers
   ReadOnly Property Version() As Short
   'Initialized if all internal structures are created
   ReadOnly Property Initialized() As Boolean
   'Number of commands in command queue
   ReadOnly Property CommandCount() As Integer
   ''' <summary>
   ''' Each Subscribe call returns its handle through the ByRef sHandle. Keep it to pass to the
   ''' matching UnSubscribe call.
   ''' </summary>
   Sub SubscribeAnalyzeNotification(ByVal oNotifee As INSAnalyzeNotify, ByRef sHandle As String)
   Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String)
   Sub SubscribeOrderNotification(ByVal oNotifee As IOrderEventsNotify, ByRef sHandle As String)
   Sub UnSubscribeOrderNotification(ByVal sHandle As String)
   Sub SubscribeAlertNotification(ByVal oNotifee As IAlertNotify, ByRef sHandle As String)
   Sub UnSubscribeAlertNotification(ByVal sName As String)
   Sub SubscribeFulcrumNotification(ByVal oNotifee As IFulcrumNotify, ByRef sHandle As String)
   Sub UnSubscribeFulcrumNotification(ByVal sName As String)
   Sub SubscribePositionNotification(ByVal oNotifee As IPositionEventsNotify, ByRef sHandle As String)
   Sub UnSubscribePositionNotification(ByVal sHandle As String)
   'Broker
   Sub SubscribeBrokerNotification(ByVal oNotifee As IBrokerEventsNotify, ByRef sHandle As String)
   Sub UnSubscribeBrokerNotification(ByVal sHandle As String)
   ''' <summary>
   ''' Pair each GetDataReference with a FreeDataReference that passes the same oNotify. IOTRTData
   ''' exposes a ReferenceCount.
   ''' </summary>
   Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oNotify As IOTDataNotify) As IOTRTData
   ''' <summary>
   ''' The Ex form also registers oNotifyTicks. Free it with FreeDataReferenceEx so the tick sink is
   ''' passed back too.
   ''' </summary>
   Function GetDataReferenceEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks) As IOTRTData
   Sub FreeDataReference(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify)
   Sub FreeDataReferenceEx(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks)

   Function CreatePlottable(ByVal sProgID As String) As INSPlottable
   'Returns a handle to the OT Indicator lib
   Function IndicatorLib() As INSIndicatorLib
   ' methods that are made PUBLIC ON IOTWinForm
   '<Signal>: Returns all the available signals
   Function GetAllStops(ByRef SasNames() As String, ByRef asProgIDs() As String) As Integer
   'Cancels a process
   Sub CancelProcess()
   'Returns true if a process is cancellable
   Function ProcessIsCancellable() As Boolean
   Sub RefreshChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
   Sub RefreshCharts()
   'Returns the symbol for the current chart
   Function Symbol() As String
   Function SymbolName() As String
   Function GetSymbol(ByVal sSymbol As String, ByVal sCountry As String) As INSSymbol
   Function GetMarketDate(ByVal oTP As INSTradePeriodPC) As Date
   Sub EnableTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lAlertID As Integer, ByVal bEnable As Boolean, ByVal nAlertLine As Short) '//If not enabled, it will be disabled
   Sub RemoveTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lAlertID As Integer, ByVal bRemoveChart As Boolean)  ' If removeChart = false, we are only removing the alert. ELSE chart
   Sub RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lFulcrumID As Integer)
   'Returns a list of periodicity's loaded (in memory) and whether they have been Analyzed
   Function LoadedPCs(ByRef anPeriodicities() As enuPeriodicity, ByRef anCompressions() As Short) As Integer
   Sub SetBroker(ByVal sBroker As String)
   'Refreshes the values of the Focus List
   Sub RefreshRowFL(ByVal sSymbol As String)
   Sub NotificationsAlert(ByVal bEnable As Boolean)
   'Property used to set the active Strategy and recalc.
   Property Strategy() As String
   Property FLSort() As String
   Property FLList() As String
   Function FLListExists(ByVal sList As String, ByVal bEnabledOnly As Boolean) As Boolean
   'A function to retrieve the query from a focus list.
   Function GetFLQuery(ByVal sList As String) As String
   'Returns a list of focus list names
   Sub GetFLLists(ByVal bEnabledOnly As Boolean, ByRef lNumLists As Integer, ByRef asLists() As String)
   'Returns the symbols corresponding to the list name.
   Sub GetListSymbols(ByVal sList As String, ByRef atSymbols() As tSymbol, ByRef nNumSymbols As Integer)
   ''' <summary>
   ''' anCompression is Integer here, while compression is Short elsewhere in this interface. A
   ''' value above 32767 would overflow when narrowed back to Short.
   ''' </summary>
   Function GetProfileTimeframes(ByVal sProfile As String, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Integer, ByRef abAnalysis() As Boolean) As Integer
   Function GetProfileEnabledStrategies(ByVal sProfile As String) As String()
   Function GetProfileLists(ByVal sProfile As String) As String()
   'Returns true if a symbol is in the focus list.
   Function InList(ByVal sListName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
   'Returns the symbol info  for the given symbol.
   Function GetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tSymbolInfo As TypeSymbolInfo) As Boolean
   Function AddGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean
   Function ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean
   Function DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean

   ''' <summary>
   ''' AddGraph, ChangeGraph and DeleteGraph take the graph object itself, whereas GetGraph finds
   ''' one by nGraphType and nTag.
   ''' </summary>
   Function GetGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nGraphType As enuGraphType, ByVal nTag As Integer) As IOTGraph

   Sub RemoveAllSymbols()
   Function ImportMySymbols(ByVal sProfile As String) As Boolean
   'Imports ALL the symbols from a list into the current focus list.
   Function ImportList(ByVal sProfile As String, ByVal sListName As String) As Boolean
   'New API function to send support assistance email.
   Function SendEmail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean) As Boolean

   Function GetParameterList() As CSFData
   Sub SetParameters(ByVal oData As CSFData)
   Sub SaveStrategy(ByVal sStrategy As String)
   Function GetPerformanceDetailReport(ByVal sStrategy As String) As CSFData
   'Checks NIRVANA subscription status to disable trading functionality.
   Sub PerformNirvanaSubCheck()
   'Refresh broker list from new webservice
   Sub RefreshBrokerList()
   ''' <summary>
   ''' DeleteListSymbolsTable takes the same sTableName to remove a table created here.
   ''' </summary>
   Sub CreateListSymbolsTable(ByVal sTableName As String, ByVal sListName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
   'Adds a page to SignalWatch
   Function CreatePage(ByVal sPageName As String) As Boolean
   Sub DeletePage(ByVal sPageName As String)
   'Adds a chart to a page in SignalWatch
   Function AddChart(ByVal sPageName As String, ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nChartWidth As Short, ByVal nChartHeight As Short, ByVal nNumBars As Integer) As Boolean
   Sub SaveChart(ByVal sPageName As String, ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sPath As String)
   'Maintains global handles to forms
   Function MainHandle() As Integer

   Sub DeleteListSymbolsTable(ByVal sTableName As String)
   Function GetSimulationOrdersFromPortfolio(ByVal sAccountName As String, ByRef aoOrders() As CEquityOrder) As Integer
   Function GetAnalyzeSettings(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings) As Boolean
   Function ResetOpenPositions() As Boolean
   Function RefreshList(ByVal sListID As String) As Boolean
   'Set Field Long (Used to erase clt:patterns)
   Function SetFieldLong(ByVal sSymbol As String, ByVal sCountry As String, ByVal sField As String, ByVal nValue As Integer) As Boolean
   'Returns time zone conversion info
   Function TimeZoneMgr() As INSTimeZoneMgr
   Sub BrokerDisconnected()
   Sub BrokerReconnected()
   'Performs Brokerage agreement check before any trading
   Function DoBrokerageAgreementCheck() As Boolean
   Sub SetMarketDateMode(ByVal bFixed As Boolean)
   Sub SetMarketDate(ByVal dMarketDate As Date)
End Interface
