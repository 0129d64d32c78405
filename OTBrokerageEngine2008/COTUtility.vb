' Bridges a host signal-watch object and the rest of the brokerage engine through one object that
' satisfies the IOTUtility contract, whose Implements clauses here also cover IDisposable and the
' broker, order, position, order-notification, alert and fulcrum notify interfaces. Each incoming
' event is passed unchanged to the matching sink supplied to the constructor, and nearly every
' utility call is forwarded to moSignalWatch, sometimes with small adaptations. The only state of
' its own is the customer number and two SortedList caches keyed by symbol + "-" + country:
' INSSymbol objects filled by GetSymbolInfo, and the last position value written by
' SetFLPositionValue. The constructor must receive working references, because no member checks
' them for Nothing, and after Dispose clears the fields any call that uses them raises
' NullReferenceException.
Imports System.io
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports C1.Win.C1TrueDBGrid

''' <summary>
''' Each notify interface's Name property below returns the same fixed string, so this one object
''' identifies itself identically to every event source it is attached to.
''' </summary>
Public Class COTUtility
    Implements AlbeTix.IOTUtility


    ''' <summary>
    ''' Target of every utility call in the IOTUtility region; also supplies the mode, profile
    ''' names, time-zone manager and symbol objects used by the few members that add logic of their
    ''' own.
    ''' </summary>
    Private moSignalWatch As AlbeTix.IOTSignalWatch
    Private moOTAlertNotify As AlbeTix.IAlertNotify
    Private moOTFulcrumNotify As AlbeTix.IFulcrumNotify
    ''' <summary>
    ''' Sinks for the event regions below; each event method forwards to exactly one of these with
    ''' the same arguments and adds nothing.
    ''' </summary>
    Private moOTOrderNotify As AlbeTix.IOrderEventsNotify
    Private moOTPositionNotify As AlbeTix.IPositionEventsNotify
    Private moOTOrderNotificationNotify As AlbeTix.IOrderNotificationEventsNotify
    Private moOTBrokerNotify As AlbeTix.IBrokerEventsNotify

    ''' <summary>
    ''' Symbol cache for GetSymbolInfo, keyed "symbol-country", e.g. "ABC-US"; entries are only ever
    ''' added, and only when the signal watch returned a non-Nothing symbol.
    ''' </summary>
    Private mcolSymbolObjects As SortedList
    ''' <summary>
    ''' Last enuPositionValue (stored as Integer) written to each symbol's "Pos" field, keyed
    ''' "symbol-country"; lets SetFLPositionValue skip repeat writes and is emptied by
    ''' ResetOpenPositions.
    ''' </summary>
    Private mcolPositionFLValues As SortedList
    ''' <summary>
    ''' Customer number fixed at construction and exposed unchanged by CustNum.
    ''' </summary>
    Private mnCustNum As Integer

    ''' <summary>
    ''' Friend, so only code in this assembly can create the object; the 32 passed to each
    ''' SortedList is an initial capacity, not a limit, and the lists grow as keys are added.
    ''' </summary>
    Friend Sub New(ByVal oSignalWatch As AlbeTix.IOTSignalWatch, ByVal oOTAlertNotify As AlbeTix.IAlertNotify, _
                      ByVal oOTFulcrumNotify As AlbeTix.IFulcrumNotify, _
                      ByVal oOTOrderNotify As AlbeTix.IOrderEventsNotify, _
                      ByVal oOTPositionNotify As AlbeTix.IPositionEventsNotify, _
                      ByVal oOTOrderNotificationNotify As AlbeTix.IOrderNotificationEventsNotify, _
                      ByVal oOTBrokerNotify As AlbeTix.IBrokerEventsNotify, _
                      ByVal nCustNum As Integer)
        moSignalWatch = oSignalWatch
        moOTAlertNotify = oOTAlertNotify
        moOTFulcrumNotify = oOTFulcrumNotify
        moOTOrderNotify = oOTOrderNotify
        moOTPositionNotify = oOTPositionNotify
        moOTOrderNotificationNotify = oOTOrderNotificationNotify
        moOTBrokerNotify = oOTBrokerNotify
        mnCustNum = nCustNum
        ' Both caches start empty here, so the first GetSymbolInfo or SetFLPositionValue for any
        ' key always goes to the signal watch.
        mcolSymbolObjects = New SortedList(32)
        mcolPositionFLValues = New SortedList(32)

    End Sub

    ''' <summary>
    ''' Private, yet it implements IDisposable.Dispose, so it is reachable only through an interface
    ''' reference; GC.SuppressFinalize tells the runtime no finalizer needs to run for this instance
    ''' afterwards.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        Me.moSignalWatch = Nothing
        Me.moOTAlertNotify = Nothing
        Me.moOTOrderNotify = Nothing
        Me.moOTOrderNotificationNotify = Nothing
        Me.mcolSymbolObjects = Nothing
        Me.mcolPositionFLValues = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#Region "  IOTBrokerEventsNotify  "
    ''' <summary>
    ''' Broker connection and logon events, for both the trading and the quotes connections, pass
    ''' straight to moOTBrokerNotify.
    ''' </summary>
    Private Sub OnConnect(ByVal sBroker As String) Implements AlbeTix.IBrokerEventsNotify.OnConnect
        moOTBrokerNotify.OnConnect(sBroker)
    End Sub

    Private Sub OnDisconnect(ByVal sBroker As String) Implements AlbeTix.IBrokerEventsNotify.OnDisconnect
        moOTBrokerNotify.OnDisconnect(sBroker)
    End Sub

    Private Sub OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements AlbeTix.IBrokerEventsNotify.OnLogon
        moOTBrokerNotify.OnLogon(sBroker, bSucceeded)
    End Sub

    Private Sub QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements AlbeTix.IBrokerEventsNotify.QuotesOnLogon
        moOTBrokerNotify.QuotesOnLogon(sBroker, bSucceeded)
    End Sub

    Private Sub QuotesOnConnect(ByVal sBroker As String) Implements AlbeTix.IBrokerEventsNotify.QuotesOnConnect
        moOTBrokerNotify.QuotesOnConnect(sBroker)
    End Sub

    Private Sub QuotesOnDisconnect(ByVal sBroker As String) Implements AlbeTix.IBrokerEventsNotify.QuotesOnDisconnect
        moOTBrokerNotify.QuotesOnDisconnect(sBroker)
    End Sub

    ''' <summary>
    ''' VB binds interface members by the Implements clause, not by name, which is why the several
    ''' Name properties carry distinct names (Name, NameX, NameX1 and so on) yet all fulfil a member
    ''' called Name.
    ''' </summary>
    Private ReadOnly Property NameX() As String Implements AlbeTix.IBrokerEventsNotify.Name
        Get
            Return "COTUtility"
        End Get
    End Property

#End Region


#Region "  IOTOrderEventsNotify  "
    Private ReadOnly Property Name() As String Implements AlbeTix.IOrderEventsNotify.Name
        Get
            Return "COTUtility"
        End Get
    End Property

    ''' <summary>
    ''' Order lifecycle and order-history events pass to moOTOrderNotify with the same IOrder
    ''' reference; no filtering, ordering or copying happens here.
    ''' </summary>
    Private Sub OrderAcknowledged(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderAcknowledged
        moOTOrderNotify.OrderAcknowledged(oOrder)
    End Sub

    Private Sub OrderExecuted(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderExecuted
        moOTOrderNotify.OrderExecuted(oOrder)
    End Sub

    Private Sub OrderReplacePlaced(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderReplacePlaced
        moOTOrderNotify.OrderReplacePlaced(oOrder)
    End Sub

    Private Sub OrderReplaceRejected(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderReplaceRejected
        moOTOrderNotify.OrderReplaceRejected(oOrder)
    End Sub

    Private Sub OrderRemoved(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderRemoved
        moOTOrderNotify.OrderRemoved(oOrder)
    End Sub

    Private Sub OrderSubmitted(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderSubmitted
        moOTOrderNotify.OrderSubmitted(oOrder)
    End Sub

    Private Sub OrderSubmissionError(ByVal oOrder As AlbeTix.IOrder, ByVal sError As String) Implements AlbeTix.IOrderEventsNotify.OrderSubmissionError
        moOTOrderNotify.OrderSubmissionError(oOrder, sError)
    End Sub

    Private Sub OrderHistoryAdded(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderHistoryAdded
        moOTOrderNotify.OrderHistoryAdded(oOrder)
    End Sub

    Private Sub OrderHistoryRemoved(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderEventsNotify.OrderHistoryRemoved
        moOTOrderNotify.OrderHistoryRemoved(oOrder)
    End Sub


#End Region


#Region "  IOTPositionEventsNotify  "


    ''' <summary>
    ''' Position and position-history events pass to moOTPositionNotify; updating the "Pos" display
    ''' value is done separately through SetFLPositionValue, not from these callbacks.
    ''' </summary>
    Private Sub PositionAdded(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionAdded
        moOTPositionNotify.PositionAdded(oPosition)
    End Sub

    Private Sub PositionRemoved(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionRemoved
        moOTPositionNotify.PositionRemoved(oPosition)
    End Sub

    Private Sub PositionUpdated(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionUpdated
        moOTPositionNotify.PositionUpdated(oPosition)
    End Sub

    Private Sub PositionHistoryAdded(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionHistoryAdded
        moOTPositionNotify.PositionHistoryAdded(oPosition)
    End Sub

    Private Sub PositionHistoryRemoved(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionHistoryRemoved
        moOTPositionNotify.PositionHistoryRemoved(oPosition)
    End Sub

    Private Sub PositionHistoryUpdated(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IPositionEventsNotify.PositionHistoryUpdated
        moOTPositionNotify.PositionHistoryUpdated(oPosition)
    End Sub


    Private ReadOnly Property NameX1() As String Implements AlbeTix.IPositionEventsNotify.Name
        Get
            Return "COTUtility"
        End Get
    End Property


#End Region

#Region "  IOTOrderNotificationEventsNotify  "
    Private ReadOnly Property NameX2() As String Implements AlbeTix.IOrderNotificationEventsNotify.Name
        Get
            Return "COTUtility"
        End Get
    End Property

    ''' <summary>
    ''' Order-notification events go to their own sink, moOTOrderNotificationNotify, kept apart from
    ''' the ordinary order events above.
    ''' </summary>
    Private Sub OrderNotificationSubmitted(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderNotificationEventsNotify.OrderNotificationSubmitted
        moOTOrderNotificationNotify.OrderNotificationSubmitted(oOrder)
    End Sub

    Private Sub OrderNotificationAcknowledged(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderNotificationEventsNotify.OrderNotificationAcknowledged
        moOTOrderNotificationNotify.OrderNotificationAcknowledged(oOrder)
    End Sub

    Private Sub OrderNotificationRemoved(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderNotificationEventsNotify.OrderNotificationRemoved
        moOTOrderNotificationNotify.OrderNotificationRemoved(oOrder)
    End Sub

    Private Sub OrderNotificationHistoryAdded(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderNotificationEventsNotify.OrderNotificationHistoryAdded
        moOTOrderNotificationNotify.OrderNotificationHistoryAdded(oOrder)
    End Sub

    Private Sub OrderNotificationHistoryDeleted(ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderNotificationEventsNotify.OrderNotificationHistoryDeleted
        moOTOrderNotificationNotify.OrderNotificationHistoryDeleted(oOrder)
    End Sub

#End Region


#Region "  IAlertNotify "
    ''' <summary>
    ''' A fired alert is relayed to moOTAlertNotify as is.
    ''' </summary>
    Private Sub AlertFired(ByVal oAlert As AlbeTix.IAlert) Implements AlbeTix.IAlertNotify.AlertFired
        moOTAlertNotify.AlertFired(oAlert)
    End Sub

    Private ReadOnly Property NameX3() As String Implements AlbeTix.IAlertNotify.Name
        Get
            Return "COTUtility"
        End Get
    End Property
#End Region

#Region "  IFulcrumNotify "
    ''' <summary>
    ''' A fired fulcrum is relayed to moOTFulcrumNotify as is.
    ''' </summary>
    Private Sub FulcrumFired(ByVal oFulcrum As AlbeTix.IFulcrum) Implements AlbeTix.IFulcrumNotify.FulcrumFired
        moOTFulcrumNotify.FulcrumFired(oFulcrum)
    End Sub

    Private ReadOnly Property NameX4() As String Implements AlbeTix.IFulcrumNotify.Name
        Get
            Return "COTUtility"
        End Get
    End Property
#End Region

#Region "  IOTUtility  "
    ''' <summary>
    ''' Returns whatever the signal watch's CreatePlottable produces for the ProgID; the result is
    ''' not checked, so a Nothing from the signal watch reaches the caller unchanged.
    ''' </summary>
    Private Function CreateStop(ByVal sProgID As String) As AlbeTix.CStopBase Implements AlbeTix.IOTUtility.CreateStop
        Dim oStop As AlbeTix.CStopBase

        oStop = moSignalWatch.CreatePlottable(sProgID)

        Return oStop
    End Function

    ''' <summary>
    ''' Builds a fresh list of ID to object-name pairs from two parallel arrays. Only
    ''' StrategiesAndScreens is handled: for any other type lCount stays 0, the loop does not run
    ''' and an empty list is returned. Example: GetAllStops returns 2 with IDs {"7","3"} and names
    ''' {"A","B"}; the result holds "3"-&gt;"B" and "7"-&gt;"A", sorted by key. A repeated ID would
    ''' make SortedList.Add throw ArgumentException.
    ''' </summary>
    Private Function GetSDKCollection(ByVal nType As AlbeTix.IOTUtility.enuSDKCollectionType) As SortedList Implements AlbeTix.IOTUtility.GetSDKCollection
        Dim anIDs() As String = Nothing
        Dim asObjects() As String = Nothing
        Dim lCount As Integer = 0
        Dim i As Integer
        Dim colObjects As New SortedList

        Select Case nType
            Case AlbeTix.IOTUtility.enuSDKCollectionType.StrategiesAndScreens

                ' The arrays start as Nothing and are indexed afterwards, so this call is relied
                ' on to fill both through ByRef with at least lCount elements each.
                lCount = moSignalWatch.GetAllStops(anIDs, asObjects)

        End Select

        For i = 0 To lCount - 1
            colObjects.Add(anIDs(i), asObjects(i))
        Next i

        Return colObjects
    End Function

    Private Function IndicatorLib() As AlbeTix.CIndicatorLibBase Implements AlbeTix.IOTUtility.IndicatorLib
        Return moSignalWatch.IndicatorLib()
    End Function

    ''' <summary>
    ''' Chart refresh, data-reference and analyze-notification calls below are plain pass-throughs;
    ''' a data reference taken with GetDataReference is released with FreeDataReference using the
    ''' same notify object.
    ''' </summary>
    Private Sub RefreshChart(ByVal sSymbol As String, ByVal sCountry As String, _
                                ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) Implements AlbeTix.IOTUtility.RefreshChart
        moSignalWatch.RefreshChart(sSymbol, sCountry, sExchange, nSymbolType)
    End Sub

    Private Sub RefreshCharts() Implements AlbeTix.IOTUtility.RefreshCharts
        moSignalWatch.RefreshCharts()
    End Sub

    Private Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, _
                            ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
                            ByVal oDataNotify As AlbeTix.IOTDataNotify) As AlbeTix.IOTRTData Implements AlbeTix.IOTUtility.GetDataReference
        Return moSignalWatch.GetDataReference(sSymbol, sCountry, sExchange, nSymbolType, oDataNotify)
    End Function

    Private Sub FreeDataReference(ByVal oData As AlbeTix.IOTRTData, ByVal oDataNotify As AlbeTix.IOTDataNotify) Implements AlbeTix.IOTUtility.FreeDataReference
        moSignalWatch.FreeDataReference(oData, oDataNotify)
    End Sub

    ''' <summary>
    ''' sHandle is ByRef and receives the subscription handle from the signal watch; the caller
    ''' keeps it to pass later to UnSubscribeAnalyzeNotification.
    ''' </summary>
    Private Sub SubscribeAnalyzeNotification(ByVal oNotify As AlbeTix.INSAnalyzeNotify, ByRef sHandle As String) Implements AlbeTix.IOTUtility.SubscribeAnalyzeNotification
        moSignalWatch.SubscribeAnalyzeNotification(oNotify, sHandle)
    End Sub

    Private Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String) Implements AlbeTix.IOTUtility.UnSubscribeAnalyzeNotification
        moSignalWatch.UnSubscribeAnalyzeNotification(sHandle)
    End Sub

    ''' <summary>
    ''' Returns True when a symbol was found, with oSymbol set through ByRef. A cache hit returns
    ''' the stored object without asking the signal watch; a miss asks GetSymbol and caches only a
    ''' non-Nothing result, so a symbol that was not found is looked up again on the next call.
    ''' </summary>
    Private Function GetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByRef oSymbol As AlbeTix.INSSymbol) As Boolean Implements AlbeTix.IOTUtility.GetSymbolInfo
        Dim sKey As String

        sKey = sSymbol + "-" + sCountry
        If mcolSymbolObjects.Contains(sKey) Then
            oSymbol = mcolSymbolObjects.Item(sKey)
        Else
            oSymbol = moSignalWatch.GetSymbol(sSymbol, sCountry)
            If Not oSymbol Is Nothing Then
                mcolSymbolObjects.Add(sKey, oSymbol)
            End If

        End If

        Return Not oSymbol Is Nothing
    End Function

    ''' <summary>
    ''' The graph calls below identify a graph by symbol, country, exchange, symbol type,
    ''' periodicity and compression, and return the signal watch's result unchanged.
    ''' </summary>
    Private Function AddGraph(ByVal sSymbol As String, ByVal sCountry As String, _
                                ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByVal oGraph As AlbeTix.IOTGraph) As Boolean Implements AlbeTix.IOTUtility.AddGraph
        Return moSignalWatch.AddGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oGraph)
    End Function

    Private Function ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, _
                                ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByVal oGraph As AlbeTix.IOTGraph) As Boolean Implements AlbeTix.IOTUtility.ChangeGraph
        Return moSignalWatch.ChangeGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oGraph)

    End Function

    Private Function DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, _
                                 ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByVal oGraph As AlbeTix.IOTGraph) As Boolean Implements AlbeTix.IOTUtility.DeleteGraph

        Return moSignalWatch.DeleteGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oGraph)

    End Function

    Private Function GetGraph(ByVal sSymbol As String, ByVal sCountry As String, _
                                ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, _
                                ByVal nGraphType As AlbeTix.enuGraphType, ByVal nTag As Integer) As AlbeTix.IOTGraph Implements AlbeTix.IOTUtility.GetGraph
        Return moSignalWatch.GetGraph(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, nGraphType, nTag)
    End Function

    ''' <summary>
    ''' Market-date lookup for a trade period is delegated in full to the signal watch.
    ''' </summary>
    Private Function GetMarketDate(ByVal oTP As AlbeTix.INSTradePeriodPC) As Date Implements AlbeTix.IOTUtility.GetMarketDate
        Return moSignalWatch.GetMarketDate(oTP)
    End Function

    ''' <summary>
    ''' Reads the signal watch's current periodicity and compression into the two ByRef arguments as
    ''' two separate property reads.
    ''' </summary>
    Private Sub GetCurrentPC(ByRef nPeriodicity As AlbeTix.enuPeriodicity, ByRef nCompression As Short) Implements AlbeTix.IOTUtility.GetCurrentPC
        nPeriodicity = moSignalWatch.Periodicity
        nCompression = moSignalWatch.Compression
    End Sub

    ''' <summary>
    ''' Trendline alert and fulcrum calls pass all identifying arguments through unchanged.
    ''' </summary>
    Private Sub EnableTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, _
                                     ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                     ByVal nAlertID As Integer, ByVal bEnable As Boolean, _
                                     ByVal nAlertLine As Short) Implements AlbeTix.IOTUtility.EnableTrendlineAlert


        moSignalWatch.EnableTrendlineAlert(sSymbol, sCountry, sExchange, nSymbolType, nAlertID, bEnable, nAlertLine)
    End Sub

    Private Sub RemoveTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, _
                                     ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                     ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean) Implements AlbeTix.IOTUtility.RemoveTrendlineAlert
        moSignalWatch.RemoveTrendlineAlert(sSymbol, sCountry, sExchange, nSymbolType, nAlertID, bRemoveChart)
    End Sub

    Private Sub RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, _
                                     ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                     ByVal nFulcrumID As Integer) Implements AlbeTix.IOTUtility.RemoveFulcrum
        moSignalWatch.RemoveFulcrum(sSymbol, sCountry, sExchange, nSymbolType, nFulcrumID)
    End Sub


    ''' <summary>
    ''' The caller's arrays are replaced only when the count is positive; on 0 they keep whatever
    ''' they held before, so callers should trust the returned count rather than the array contents.
    ''' The Integer count widens to the Long return type.
    ''' </summary>
    Private Function LoadedPCs(ByRef anPeriodicities() As AlbeTix.enuPeriodicity, ByRef anCompressions() As Short) As Long Implements AlbeTix.IOTUtility.LoadedPCs
        Dim anTheCompressions() As Short = Nothing
        Dim anThePeriodicities() As AlbeTix.enuPeriodicity = Nothing
        Dim lCount As Integer

        lCount = moSignalWatch.LoadedPCs(anThePeriodicities, anTheCompressions)
        If lCount > 0 Then
            anPeriodicities = anThePeriodicities
            anCompressions = anTheCompressions
        End If

        Return lCount

    End Function

    Private Sub SetBroker(ByVal sBroker As String) Implements AlbeTix.IOTUtility.SetBroker
        moSignalWatch.SetBroker(sBroker)
    End Sub

    ''' <summary>
    ''' True for Simulation or SimpleReplay. VB's Or on Booleans evaluates both sides, so Mode is
    ''' read twice.
    ''' </summary>
    Private Function SimMode() As Boolean Implements AlbeTix.IOTUtility.SimMode
        Return moSignalWatch.Mode = AlbeTix.enuMode.Simulation Or moSignalWatch.Mode = AlbeTix.enuMode.SimpleReplay
    End Function

    ''' <summary>
    ''' Asks the signal watch to redraw the row for this symbol; SetFLPositionValue calls this after
    ''' writing a new "Pos" value.
    ''' </summary>
    Private Sub RefreshRowFL(ByVal sSymbol As String) Implements AlbeTix.IOTUtility.RefreshRowFL
        moSignalWatch.RefreshRowFL(sSymbol)
    End Sub

    ''' <summary>
    ''' Applies the periodicity and compression to the signal watch first, then replaces the chart
    ''' by symbol alone; the country, exchange and symbol-type arguments are not passed on.
    ''' </summary>
    Private Sub ReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTUtility.ReplaceChart
        moSignalWatch.PeriodicityCompression(nPeriodicity, nCompression)
        moSignalWatch.ReplaceChart(sSymbol)
    End Sub

    Private Sub PeriodicityCompression(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) Implements AlbeTix.IOTUtility.PeriodicityCompression
        moSignalWatch.PeriodicityCompression(nPeriodicity, nCompression)
    End Sub

    Private Sub NotificationsAlert(ByVal bEnable As Boolean) Implements AlbeTix.IOTUtility.NotificationsAlert
        moSignalWatch.NotificationsAlert(bEnable)
    End Sub

    ''' <summary>
    ''' Broker-list, check and window-detail calls below are direct delegations; the window details
    ''' come back through the ByRef IWindowInfo argument.
    ''' </summary>
    Private Sub PerformNirvanaSubCheck() Implements AlbeTix.IOTUtility.PerformNirvanaSubCheck
        moSignalWatch.PerformNirvanaSubCheck()
    End Sub

    Private Sub RefreshBrokerList() Implements AlbeTix.IOTUtility.RefreshBrokerList
        moSignalWatch.RefreshBrokerList()
    End Sub

    Private Sub MainWindowDetails(ByRef oWindow As AlbeTix.IWindowInfo) Implements AlbeTix.IOTUtility.MainWindowDetails
        moSignalWatch.MainWindowDetails(oWindow)
    End Sub

    Private Sub MainChartDetails(ByRef oWindow As AlbeTix.IWindowInfo) Implements AlbeTix.IOTUtility.MainChartDetails
        moSignalWatch.MainChartDetails(oWindow)
    End Sub

    ''' <summary>
    ''' Emptying the position-value cache first means the next SetFLPositionValue for any symbol
    ''' writes its value again, even if that value equals the one written before the reset.
    ''' </summary>
    Private Function ResetOpenPositions() As Boolean Implements AlbeTix.IOTUtility.ResetOpenPositions
        If mcolPositionFLValues Is Nothing = False Then
            mcolPositionFLValues.Clear()
        End If

        Return moSignalWatch.ResetOpenPositions()
    End Function

    ''' <summary>
    ''' Maps a position to one enuPositionValue, writes it into the symbol's "Pos" field and
    ''' refreshes that symbol's row, but only when the value differs from the last one cached for
    ''' that symbol-country key.
    ''' </summary>
    Private Sub SetFLPositionValue(ByVal oPosition As AlbeTix.IPosition) Implements AlbeTix.IOTUtility.SetFLPositionValue
        Dim nPosValue As Integer = 0
        Dim fQty As Single
        Dim oSymbol As AlbeTix.INSSymbol
        Dim sKey As String
        Dim nCurrentPosValue As Integer

        ' In NewLab mode nothing is classified, written or cached.
        If Mode() = AlbeTix.enuMode.NewLab Then
            Exit Sub
        End If

        ' A zero aggregate quantity falls back to the closeable quantity. Example: aggregate 0 and
        ' closeable -100 gives fQty -100, which classifies as Short when no pending order without
        ' an entry price applies.
        fQty = oPosition.AggregateQuantity
        If fQty = 0 Then
            fQty = oPosition.CloseableQuantity
        End If

        ' Cases are tested in order and the first true one wins, so a pending sell with EntryPrice
        ' <= 0 yields RecommendedSell even when fQty is positive. VB's And evaluates both
        ' operands, so both properties are read each time.
        Select Case True
            Case oPosition.PendingSellQuantity > 0 And oPosition.EntryPrice <= 0
                nPosValue = AlbeTix.IOTUtility.enuPositionValue.RecommendedSell
            Case oPosition.PendingBuyQuantity > 0 And oPosition.EntryPrice <= 0
                nPosValue = AlbeTix.IOTUtility.enuPositionValue.RecommendedBuy
            Case fQty > 0
                nPosValue = AlbeTix.IOTUtility.enuPositionValue.Long
            Case fQty < 0
                nPosValue = AlbeTix.IOTUtility.enuPositionValue.Short
            Case Else
                nPosValue = AlbeTix.IOTUtility.enuPositionValue.Flat
        End Select

        sKey = oPosition.Symbol + "-" + oPosition.Country
        ' An unchanged value ends the call here, before any symbol lookup or row refresh.
        If mcolPositionFLValues.Contains(sKey) Then
            nCurrentPosValue = mcolPositionFLValues.Item(sKey)
            If nCurrentPosValue = nPosValue Then
                Exit Sub
            End If

        End If

        ' The symbol comes straight from GetSymbol, not from mcolSymbolObjects, so disposing it
        ' below leaves the GetSymbolInfo cache untouched; if no symbol is found, nothing is cached
        ' and a later call tries again.
        oSymbol = moSignalWatch.GetSymbol(oPosition.Symbol, oPosition.Country)
        If oSymbol Is Nothing Then
            Exit Sub
        End If

        If Not oSymbol Is Nothing Then
            oSymbol.SetLong("Pos", nPosValue)
            If mcolPositionFLValues.Contains(sKey) Then
                ' The cache is updated only after SetLong has run, so it records values that were
                ' actually written.
                mcolPositionFLValues.Item(sKey) = nPosValue
            Else
                mcolPositionFLValues.Add(sKey, nPosValue)
            End If

            ' Refreshes by oSymbol.Symbol, the name as the symbol object reports it, rather than
            ' by oPosition.Symbol.
            RefreshRowFL(oSymbol.Symbol)

            oSymbol.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Fetches the time-zone manager from the signal watch on every call and converts between the
    ''' two zones, applying DST only when bUseDST is True.
    ''' </summary>
    Private Function ConvertDate(ByVal dDate As Date, ByVal nTZFrom As AlbeTix.enuNSTimeZone, ByVal nTZTo As AlbeTix.enuNSTimeZone, ByVal bUseDST As Boolean) As Date Implements AlbeTix.IOTUtility.ConvertDate
        Dim oTimeZoneMgr As AlbeTix.INSTimeZoneMgr

        oTimeZoneMgr = moSignalWatch.TimeZoneMgr()

        Return oTimeZoneMgr.ConvertDate(dDate, nTZFrom, nTZTo, bUseDST)

    End Function

    ''' <summary>
    ''' Tells the signal watch whether the broker reconnected or disconnected, then refreshes all
    ''' charts in either case.
    ''' </summary>
    Private Sub RelayBrokerConnection(ByVal bConnection As Boolean) Implements AlbeTix.IOTUtility.RelayBrokerConnection
        If bConnection = True Then
            moSignalWatch.BrokerReconnected()
        Else
            moSignalWatch.BrokerDisconnected()
        End If

        moSignalWatch.RefreshCharts()

    End Sub

    Private Function DoBrokerageAgreementCheck() As Boolean Implements AlbeTix.IOTUtility.DoBrokerageAgreementCheck
        Return moSignalWatch.DoBrokerageAgreementCheck()
    End Function

    ''' <summary>
    ''' Converts to UTC through the time-zone manager, always with the DST flag set to True.
    ''' </summary>
    Private Function DateToUniversalTime(ByVal dDate As Date, ByVal nTZFrom As AlbeTix.enuNSTimeZone) As Date Implements AlbeTix.IOTUtility.DateToUniversalTime
        Dim oTimeZoneMgr As AlbeTix.INSTimeZoneMgr

        oTimeZoneMgr = moSignalWatch.TimeZoneMgr()

        Return oTimeZoneMgr.ConvertDateToUTC(dDate, nTZFrom, True)
    End Function

    ''' <summary>
    ''' Every ByRef output (signal date, entry date, advisor, closest stop and its level) is filled
    ''' by the signal watch; the Boolean result is returned unchanged.
    ''' </summary>
    Private Function CurrentOrderDetails(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                         ByVal nSymbolType As AlbeTix.enuSymbolType, _
                                         ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short, _
                                         ByRef dSignalDate As Date, ByRef dEntryDate As Date, _
                                         ByRef nAdvisor As Integer, ByRef sClosestStop As String, _
                               ByRef fClosestStopLevel As Single) As Boolean Implements AlbeTix.IOTUtility.CurrentOrderDetails

        Return moSignalWatch.CurrentOrderDetails(sSymbol, sCountry, sExchange, _
                                                 nSymbolType, nPeriodicity, nCompression, _
                                                 dSignalDate, dEntryDate, _
                                                 nAdvisor, sClosestStop, fClosestStopLevel)


    End Function

    ''' <summary>
    ''' Read live from the signal watch on each access, so SetFLPositionValue sees the current mode
    ''' rather than one saved earlier.
    ''' </summary>
    Private ReadOnly Property Mode() As AlbeTix.enuMode Implements AlbeTix.IOTUtility.Mode
        Get
            Return moSignalWatch.Mode
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the signal watch supplies no main-chart window info, since nHandle keeps its
    ''' default value.
    ''' </summary>
    Private ReadOnly Property ActiveChartHandle() As Integer Implements AlbeTix.IOTUtility.ActiveChartHandle
        Get
            Dim nHandle As Integer
            Dim oWindowInfo As AlbeTix.IWindowInfo = Nothing

            moSignalWatch.MainChartDetails(oWindowInfo)

            If Not oWindowInfo Is Nothing Then
                nHandle = oWindowInfo.Handle
            End If

            Return nHandle

        End Get
    End Property

    ''' <summary>
    ''' The exception filter runs FilterNativeException before the stack unwinds. If it returns
    ''' False, the exception goes on to the caller; if True, the error is logged and the getter ends
    ''' without a Return, so the property yields False.
    ''' </summary>
    Public ReadOnly Property ProUser() As Boolean Implements AlbeTix.IOTUtility.ProUser
        Get
            Dim sError As String = String.Empty

            Try
                Return modMain.goSecurity.AuthorizedPRO
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError) = True
                LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + _
                        "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Same filter-and-log pattern as ProUser; on a logged exception the getter would end without a
    ''' Return and yield 0.
    ''' </summary>
    Public ReadOnly Property CustNum() As Integer Implements AlbeTix.IOTUtility.CustNum
        Get
            Dim sError As String = String.Empty

            Try
                Return mnCustNum
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError) = True
                LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbCrLf + vbCrLf + _
                        "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Only Simulation mode returns NewLabProfileName; every other mode returns ProfileName,
    ''' including SimpleReplay, which SimMode treats as simulated.
    ''' </summary>
    Private ReadOnly Property ProfileName() As String Implements AlbeTix.IOTUtility.ProfileName
        Get
            If moSignalWatch.Mode <> AlbeTix.enuMode.Simulation Then
                Return moSignalWatch.ProfileName
            End If
            Return moSignalWatch.NewLabProfileName

        End Get
    End Property

#End Region
End Class
