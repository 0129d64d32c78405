' Declares the commands that toolbar actions pass to whatever object implements this interface,
' grouped by toolbar: brokerage, chartbook tabs, chart date and periods, drawing, patterns,
' periodicity, strategies, views and windows. modMain holds one implementation in the public
' goToolbarExecute, so calls go through that global once it has been assigned. Most members take
' no arguments. The rest carry the chosen value, such as a symbol, strategy name, tab index or
' enum.
Option Explicit On 

Imports System.Runtime.InteropServices

Imports AlbeTix

''' <summary>
''' The fixed Guid gives the interface a stable COM identity. Changing it, or reordering the
''' members, breaks clients bound to the old layout.
''' </summary>
<Guid("07113293-732D-42DD-A322-45FBD307E936")> _
Public Interface INSToolbarExecute

    Sub AdvanceDate()

    'BROKERAGE TOOLBAR
    Sub BrokerageEnterLong()
    Sub BrokerageEnterShort()
    Sub BrokerageClosePosition()
    Sub BrokerageViewNotifications()
    Sub BrokerageViewPortfolio()
    Sub BrokerageViewAlerts()
    Sub BrokerageSelectBroker(ByVal sBroker As String)

    'CHARTBOOK TOOLBAR
    Sub ChartBookNewTab(ByVal sCaption As String)
    Sub ChartbookCurrentTab(ByVal nTab As Integer)
    Sub ChartBookInsertTab()
    Sub ChartBookLabelTab()
    Sub ChartBookPrint()
    Sub ChartBookRemoveTab()
    Sub ChartBookReset()

    'CHART DATE
    Sub ChartDateSetTBO(ByVal nTBO As Integer, ByVal bLastBar As Boolean)
    ''' <summary>
    ''' Carries the chosen date together with the current, minimum and maximum TBO values, so the
    ''' receiver gets the whole range in one call.
    ''' </summary>
    Sub ChartDateSetDate(ByVal dDate As Date, ByVal nCurrentTBO As Integer, ByVal nMinTBO As Integer, ByVal nMaxTBO As Integer)

    'CHART MONTHS
    Sub ChartMonths(ByVal nMonths As Integer)

    'CHART PERIODS
    Sub ChartPeriodsSetPeriods(ByVal nPeriods As Integer)

    'DRAWING OBJECTS
    Sub DrawCommand(ByVal nCommand As enuDrawCommand)

    'FAST CHARTING
    Sub FastCharting(ByVal bChartFast As Boolean)

    'FUNCTIONAL DISPLAY
    Sub FOLIOfnDisplay()

    'PATTERNS
    Sub PatternsEdit()
    Sub PatternsSetPower(ByVal nPower As enuPatternPower)

    'PERIODICITY
    Sub PeriodicitySetPeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    'QUICKCHART
    Sub QuickChartChartSymbol(ByVal sSymbol As String)

    'REMOTE
    Sub RemoteChangeMode(ByVal nMode As enuMode)

    'STRATEGIES
    Sub StrategiesEditStrategy(ByVal sStrategy As String)
    Sub StrategiesSwitchStrategy(ByVal sStrategy As String)
    ''' <summary>
    ''' Takes the same enuMode as RemoteChangeMode but is a separate member, so an implementer
    ''' handles each entry point on its own.
    ''' </summary>
    Sub SwitchMode(ByVal nMode As enuMode)

    'VIEWS
    Sub ViewChartOptions()
    Sub ViewFocuslist()
    Sub ViewToDo()
    Sub ViewFulcrumList()

    'WINDOWS
    Sub WindowsTile(ByVal nTile As Integer)
    Sub WindowsTileAuto(ByVal bLock As Boolean)

End Interface
