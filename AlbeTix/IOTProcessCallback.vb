''' <summary>
''' Unlike the interfaces under Notification, this one has no Guid attribute, so it has no fixed COM
''' identity.
''' </summary>
Public Interface IOTProcessCallback
   ''' <summary>
   ''' tSettings and stats are ByRef so results can be written back. Passing an expression instead
   ''' of a variable hands over a temporary copy, and the results are lost.
   ''' </summary>
   Sub CalculateGroupStatisticsPC(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nSymbolClass As enuSymbolClass, ByVal sCorrSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sStrategy As String, ByVal bUpdateFL As Boolean, ByRef tSettings As TypeGroupTraderSettings, ByRef stats As TSTATS)
   'Queries OT to determine if the symbol is a group symbol and if so, returns the Group type (Basket, Average, Spread etc.)
   '  In the case of Baskets, the sCorrSymbol returns the Corr symbol.
   Function IsGroupSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef nSymbolClass As enuSymbolClass, ByRef sCorrSymbol As String) As Boolean
   ''' <summary>
   ''' tDPSymbol and tSymbol are both ByRef outputs. The last parameter shares its name with the
   ''' tSymbol type.
   ''' </summary>
   Function ResolveSymbolEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByRef tSymbol As tSymbol) As Boolean
   Sub ProcessCommands(ByVal bProcessCommands As Boolean, ByVal bProcessSymbols As Boolean)
   Sub QueueAnalysis(ByVal oAnalyze As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
   ''' <summary>
   ''' vtData is untyped; nCmd decides what it must hold.
   ''' </summary>
   Sub CmdRequest(ByVal nCmd As enuCommandId, ByVal vtData As Object, ByVal nRequire As enuProcessRequire)
   '<CATEGORY> CmdRequest (mgr commands)
   Sub CmdRequestAddSymbolToAnalyze(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nCommand As enuSymbolCommand, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal nTrainingPass As enuNeuralNetworkPass)
   Sub CmdRequestAddSymbolToAnalyzeEx(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nCommand As enuSymbolCommand, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal nTrainingPass As enuNeuralNetworkPass)
   ''' <summary>
   ''' bDeleteData and bDownloadData are the same pair of flags that IOTRTData.ReLoadData takes.
   ''' </summary>
   Sub CmdRequestAddDataItem(ByVal nCommand As enuCommandId, ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nNumRecs As Integer, ByVal nPriority As enuSymbolTestPriority, ByVal nRequires As enuProcessRequire, ByVal bDeleteData As Boolean, ByVal bDownloadData As Boolean)
   'Loads the NeedToRunSignal field for the given symbol
   Function NeedToRunSignalOnSymbol(ByVal oSymbol As INSSymbol, ByVal nSubSet As enumRunType, ByVal dtSettings As Date) As Boolean
   Function LoadOTData(ByVal oSymbol As INSSymbol, ByVal dMarketDate As Date, ByVal nDataType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
   'handles FocusList commands
   'Notifies the focus list that data has changed
   Sub frmFocusListDataChanged()
   'Notifies the focus list that dates need to be re-establish based on the incoming signals
   Sub frmFocusListDateOfSignals(ByVal dDate As Date)
   Sub frmFocusListFreeObjectReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchangeName As String, ByVal nSymbolType As enuSymbolType)
   Sub frmFocusListRefreshRow(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType)
   Sub frmFocusListApplyChartOptions()
   Function frmFocusListSymbolExists(ByVal sSymbol As String, ByVal bAdd As Boolean, ByVal sListID As String) As Boolean
   Sub frmFocusListUpdateSymbolFilter(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType)
   Sub frmFocusListCheckKeyDown(ByVal nKeyCode As Integer, ByVal nShift As Integer)
   '<BACKWARDCOMPATIBLE> This commands are in the process of being phased out.
   'The following method is used to start realtime services
   Sub StartupRealtime(ByVal nStartupType As enuRTStartup)
   Sub ManageTemplates()
   Sub ViewDataPeriod()
   Sub EditTradeplans()
   'Used to import data from a prior installation's path.
   'Set <bOnStartup> to true if you need to disable all items in ViewList. Set to false to enable all items in view list
   Sub ImportPriorSettings(ByVal bOnStartup As Boolean)
   Sub ShowRepairForm()
   Sub CloseAllCharts()
   Sub ShowRegistration()
   'Returns the edition (i.e "Professional")
   'Set to true if you need just the main product's edition, set to false if you need the main product and all associated plugins
   Function Edition(ByVal bMainProductOnly As Boolean) As String
   Sub SetupChartControls()
   'refreshes the chart's date (chart's interface)
   Sub UpdateChartDate()
   Property ChartDays() As Integer
   Property ChartDate() As Date
   Function FormatSubscriptionsInfo() As String
   'Submit logs for further diagnosis
   Sub SubmitLogs()
   Sub ShowDeleteProfile()
   Property FLVisible() As Boolean 'Used to set visibility of focus list form
   Sub FLRefresh()
   Sub FLSetFocus()
   Function ValidProfileToImport(ByVal sPath As String, ByVal bAlertUI As Boolean) As Boolean
   Function ImportSymbols(ByVal sPath As String, ByVal nImportList As enuScanList, ByVal sListID As String) As Boolean

   Sub ImportSymbolListByPath(ByVal sPath As String, ByVal bOT As Boolean)
   Sub ChartBookReload(ByVal bAllCharts As Boolean, ByVal sSpecificSymbol As String)
   'Launches the add new symbol Edit symbol form. If not added, the function will return False
   Function AddNewSymbol(ByVal nSymbolType As enuSymbolType, ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String) As Boolean
   'Launches Pattern edit form
   Sub EditPatterns()
   'Returns the number of symbol commands
   Function ProcessSymbolCmdCount() As Integer
   Function DetermineAnalysisPriority(ByVal oAnalyze As IAnalyze) As enuSymbolTestPriority
   ''' <summary>
   ''' nSubSet is a Short here, while NeedToRunSignalOnSymbol types the same name as enumRunType.
   ''' </summary>
   Sub RunTestsAndSignals(ByVal bDoTests As Boolean, ByVal bDoSignals As Boolean, ByVal dDateMarket As Date, ByVal dDateSignals As Date, ByVal nSubSet As Short, ByVal bLabMode As Boolean, ByVal nTrainingPass As enuNeuralNetworkPass, ByVal bGroupComponents As Boolean, ByVal bRunPortfolioSimulation As Boolean, ByVal bCacheData As Boolean)
   Sub UpdateAllStrategyTables()
   Sub PreventShadows(ByVal bReRender As Boolean)
   Function GetLoadSave(ByVal sDataSource As String, ByVal sDataPath As String) As INSLoadSave
   ''' <summary>
   ''' Every argument is a ByRef output, including sPassword. nTimeout is a Short, like the nTimeOut
   ''' that IOTRealTimeV2.Initialize takes.
   ''' </summary>
   Sub GetLoginInfo(ByRef sService As String, ByRef sUserName As String, ByRef sPassword As String, ByRef sProgID As String, ByRef sDatafeedName As String, ByRef sHostName As String, ByRef nTimeout As Short) 'Gets the last used Login info.
   Sub ClearDataQueue()
   Sub UpdateProfile(ByVal sProfilePath As String)
   Function GetLoadSaveDataSources() As String()
   Sub SetActiveChart(ByVal oChart As INSChart)
   Sub ChangeSymbolPriority(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nTestPriority As enuSymbolTestPriority)
   Sub ChartControlMaximize(ByVal oChartMaximized As INSChart)
   Sub ChartControlRestore(ByVal oChart As INSChart)
   Sub ChartControlMinimize(ByVal oChart As INSChart)
   Sub ChartControlClose(ByVal oChart As INSChart)
   Sub ToggleGroup(ByVal oChart As INSChart)
End Interface
