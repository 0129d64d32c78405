' Top-level contract that owns the broker clients and the managers for trade plans, alerts,
' analysis, data, the game and the lab, each exposed through a read-only property. Initialize is
' where it receives the listeners, signal watch and data-provider objects those parts report to
' and read from. The charting members take a chart ID string on each call, so one manager can
' serve several charts, and the mouse handlers return a Boolean to the chart.
Imports OT.Interface
Imports Livecharts.Interface

<System.Runtime.InteropServices.Guid("6433378D-E64F-49DF-ACE4-B3431131336C")> _
Public Interface IBrokerManager
    Inherits IDisposable
    ''' <summary>
    ''' Takes all listeners together, one per event kind, along with the signal watch, the
    ''' data-provider manager and nCustNum.
    ''' </summary>
    Sub Initialize(ByVal oSignalWatch As IOTSignalWatch, _
    ByVal oDPManager As IOTDPMgr, ByVal oOTAlertNotify As IAlertNotify, _
    ByVal oOTFulcrumNotify As IFulcrumNotify, _
    ByVal oOTOrderNotify As IOrderEventsNotify, _
    ByVal oOTPositionNotify As IPositionEventsNotify, _
    ByVal oOTOrderNotificationNotify As IOrderNotificationEventsNotify, _
    ByVal oOTBrokerNotify As IBrokerEventsNotify, _
    ByVal nCustNum As Integer)
    ReadOnly Property BrokerageDB() As Object
    Function BrokerList(ByRef asBrokers() As String) As Integer
    Function GenerateReport(ByVal oDPMgr As IOTDPMgr, ByVal nReportType As enuReportTypes, _
    ByVal sAccountName As String, ByVal dBeginDate As Date, _
    ByVal dEndDate As Date, ByVal bShortTerm As Boolean, ByVal bPrint As Boolean) As Boolean
    ReadOnly Property PortfolioDateUpdated() As Date
    Function EditSettings() As Boolean
    Function SetDefaultBroker(ByVal sBroker As String, ByRef sError As String) As Boolean
    Sub ShowAccountInfo()
    Sub ShowPositionInfo()
    Sub ShowOrderInfo()
    Sub SynchOpenPositions()
    Sub Shutdown()
    Sub ReInitSecurity()
    Sub ImportPortfolio(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String)
    Sub UpdatePortfolio()
    Sub ShowNotifications()
    ''' <summary>
    ''' GlobalTradePlanManager and TradePlanManager are separate properties of the same type, so
    ''' callers must pick the one they mean.
    ''' </summary>
    ReadOnly Property GlobalTradePlanManager() As ITradePlanManager
    ReadOnly Property BrokerClients() As IBrokerClientCollection
    ReadOnly Property DefaultBroker() As IBrokerClient
    ReadOnly Property TradePlanManager() As ITradePlanManager
    ReadOnly Property AlertManager() As IAlertManager
    ReadOnly Property AnalyzeManager() As IAnalyzeManager
    ReadOnly Property DataManager() As IDataManager
    ReadOnly Property GameControl() As IGameControl
    ReadOnly Property LabControl() As ILabControl
    ReadOnly Property OTUtility() As IOTUtility

#Region " Charting "
    Function GetSimulationAccounts(ByRef asAccountNames() As String) As Integer
    Function GetSimulationOrdersFromPortfolio(ByVal sAccountName As String, ByRef aoOrders() As CEquityOrder) As Integer
    ''' <summary>
    ''' DrawIntoBuffers, DrawBuffers and DestroyPlot are tied to one chart only by the sChartID
    ''' string, so a caller must use the same ID for a chart across these calls.
    ''' </summary>
    Sub DrawIntoBuffers(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal sChartID As String)
    Sub DrawBuffers(ByVal sChartID As String)
    Sub DestroyPlot(ByVal sChartID As String)
    ''' <summary>
    ''' Each mouse handler receives the button, key masks, point, origin and the chart area's width
    ''' and height, along with the chart ID.
    ''' </summary>
    Function MouseMove(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, _
    ByVal fOri_X As Single, ByVal fOri_Y As Single, _
        ByVal fWidth As Single, ByVal fHeight As Single, _
        ByVal sChartID As String) As Boolean
    Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, _
    ByVal fOri_X As Single, ByVal fOri_Y As Single, _
        ByVal fWidth As Single, ByVal fHeight As Single, _
        ByVal sChartID As String) As Boolean
    Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, _
    ByVal fOri_X As Single, ByVal fOri_Y As Single, _
        ByVal fWidth As Single, ByVal fHeight As Single, _
        ByVal sChartID As String) As Boolean
    Function ChevronAreaWidth(ByVal sChartID As String, ByVal oPicture As IOTPicture, ByVal oDP As CNSDPBase) As Integer

#End Region
End Interface
