' Declares a broad service contract covering chart refresh and replacement, graph add, change,
' delete and lookup, real-time data references, analysis subscriptions, trendline alerts, date
' conversion, broker settings and account facts. Most members address a symbol by symbol, country,
' exchange and symbol type, and graph members add periodicity and compression. It inherits six
' notify interfaces plus IDisposable. Any implementer therefore also receives broker, order,
' position, order-notification, alert and fulcrum callbacks and must supply Dispose.
Option Strict On
Option Explicit On 

Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

''' <summary>
''' Fixed COM interface ID. IOrderEventsNotify and IOrderNotificationEventsNotify, both inherited
''' below, each declare a read-only Name, so one implementing property can list both in its
''' Implements clause.
''' </summary>
<Guid("1AF3A695-DE4D-42D0-8BAE-B6677EE0EDF8")> _
Public Interface IOTUtility
    Inherits AlbeTix.IBrokerEventsNotify, AlbeTix.IOrderEventsNotify, AlbeTix.IPositionEventsNotify, AlbeTix.IOrderNotificationEventsNotify, AlbeTix.IAlertNotify, AlbeTix.IFulcrumNotify, IDisposable

#Region "Enums"
    ''' <summary>
    ''' What a symbol's position stands at, as the portfolio view marks it.
    ''' </summary>
    Enum enuPositionValue
        ''' <summary>
        ''' Flat is 0, so a field of this enum type that was never assigned reads as Flat.
        ''' </summary>
        Flat = 0
        ''' <summary>
        ''' Long and Short are VB keywords, which is why these two names need brackets.
        ''' </summary>
        [Long] = 1
        [Short] = 2
        RecommendedBuy = 3
        RecommendedSell = 4
    End Enum
    <Guid("3F8CE459-0E56-4606-AA74-E807BF68FC35")> _
    Enum enuSDKCollectionType
        ''' <summary>
        ''' enuIndicators is 1, so enuStops is implicitly 2 and enuSystems 3. No name has value 0,
        ''' which is what an unassigned variable of this type holds.
        ''' </summary>
        enuIndicators = 1
        enuStops
        enuSystems
    ' Further names that callers use (added for the callers; see albetix notes).
    SDKCollectionStops = enuStops
    ''' <summary>
    ''' Every alias here, like SDKCollectionStops, evaluates to 2. Comparisons cannot tell them from
    ''' enuStops, and converting 2 back to text may yield any one of these names.
    ''' </summary>
    StopBases = enuStops
    StopProfiles = enuStops
    StopSDK = enuStops
    Stops = enuStops
    ''' <summary>
    ''' This is the only alias with a value of its own, 8, which leaves 4 to 7 without names.
    ''' </summary>
    StrategiesAndScreens = 8
    cStops = enuStops
    eStops = enuStops
    sdkStops = enuStops
    End Enum
#End Region

#Region "Methods"
    ''' <summary>
    ''' The result is a SortedList, whose entries come back ordered by key.
    ''' </summary>
    Function GetSDKCollection(ByVal nType As AlbeTix.IOTUtility.enuSDKCollectionType) As SortedList

    Sub RefreshChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType)

    Sub RefreshCharts()

    Function CreateStop(ByVal sProgID As String) As AlbeTix.CStopBase

    Function IndicatorLib() As AlbeTix.CIndicatorLibBase

    Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal oDataNotify As AlbeTix.IOTDataNotify) As AlbeTix.IOTRTData

    ''' <summary>
    ''' Takes the same IOTDataNotify that GetDataReference received, alongside the IOTRTData it
    ''' returned.
    ''' </summary>
    Sub FreeDataReference(ByVal oData As AlbeTix.IOTRTData, ByVal oDataNotify As AlbeTix.IOTDataNotify)

    ''' <summary>
    ''' sHandle is ByRef and comes back as a String, which is the only argument
    ''' UnSubscribeAnalyzeNotification takes.
    ''' </summary>
    Sub SubscribeAnalyzeNotification(ByVal oNotify As AlbeTix.INSAnalyzeNotify, ByRef sHandle As String)

    Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String)

    ''' <summary>
    ''' Unlike most members, the lookup key is only symbol and country, and the INSSymbol comes back
    ''' through ByRef next to a Boolean.
    ''' </summary>
    Function GetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByRef oSymbol As AlbeTix.INSSymbol) As Boolean

    ''' <summary>
    ''' AddGraph, ChangeGraph and DeleteGraph share one signature: the six-part key of symbol,
    ''' country, exchange, symbol type, periodicity and compression, plus an IOTGraph, answered by a
    ''' Boolean.
    ''' </summary>
    Function AddGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As AlbeTix.IOTGraph) As Boolean

    Function ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As AlbeTix.IOTGraph) As Boolean

    Function DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As AlbeTix.IOTGraph) As Boolean

    ''' <summary>
    ''' Uses the same six-part key but an enuGraphType and an Integer tag instead of a graph object,
    ''' and returns the IOTGraph.
    ''' </summary>
    Function GetGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByVal nGraphType As AlbeTix.enuGraphType, ByVal nTag As Integer) As AlbeTix.IOTGraph

    Function GetMarketDate(ByVal oTP As AlbeTix.INSTradePeriodPC) As Date

    ''' <summary>
    ''' Both arguments are ByRef outputs, so a caller passes variables to be filled.
    ''' </summary>
    Sub GetCurrentPC(ByRef nPeriodicity As AlbeTix.enuPeriodicity, ByRef nCompression As Short)

    Sub EnableTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nAlertID As Integer, ByVal bEnable As Boolean, ByVal nAlertLine As Short)

    Sub RemoveTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean)

    Sub RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nFulcrumID As Integer)

    ''' <summary>
    ''' Returns a Long, which is 64-bit in VB.NET, and fills two ByRef arrays of periodicities and
    ''' compressions.
    ''' </summary>
    Function LoadedPCs(ByRef anPeriodicities() As AlbeTix.enuPeriodicity, ByRef anCompressions() As Short) As Long

    Sub SetBroker(ByVal sBroker As String)

    Function SimMode() As Boolean

    Sub RefreshRowFL(ByVal sSymbol As String)

    Sub ReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)

    Sub PeriodicityCompression(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short)

    Sub MainWindowDetails(ByRef oWindow As AlbeTix.IWindowInfo)

    Sub MainChartDetails(ByRef oWindow As AlbeTix.IWindowInfo)

    Sub NotificationsAlert(ByVal bEnable As Boolean)

    Sub PerformNirvanaSubCheck()

    Sub RefreshBrokerList()

    Function ResetOpenPositions() As Boolean

    Sub SetFLPositionValue(ByVal oPosition As AlbeTix.IPosition)

    ''' <summary>
    ''' Converts between two enuNSTimeZone values with a daylight-saving flag. DateToUniversalTime
    ''' below takes only the source zone.
    ''' </summary>
    Function ConvertDate(ByVal dDate As Date, ByVal nTZFrom As AlbeTix.enuNSTimeZone, ByVal nTZTo As AlbeTix.enuNSTimeZone, ByVal bUseDST As Boolean) As Date

    Sub RelayBrokerConnection(ByVal bConnection As Boolean)

    Function DoBrokerageAgreementCheck() As Boolean

    Function DateToUniversalTime(ByVal dDate As Date, ByVal nTZFrom As AlbeTix.enuNSTimeZone) As Date

    ''' <summary>
    ''' Returns a Boolean and fills five values through ByRef: signal date, entry date, advisor,
    ''' closest stop name and its level.
    ''' </summary>
    Function CurrentOrderDetails(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single) As Boolean
#End Region

#Region "Properties"
    ''' <summary>
    ''' Every property in this region is read-only.
    ''' </summary>
    ReadOnly Property Mode() As AlbeTix.enuMode

    ReadOnly Property ActiveChartHandle() As Integer

    ReadOnly Property ProUser() As Boolean

    ReadOnly Property CustNum() As Integer

    ReadOnly Property ProfileName() As String
#End Region

End Interface
