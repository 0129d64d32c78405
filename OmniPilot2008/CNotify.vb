Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTOmniPilotLanguage2008

''' <summary>
''' Takes the script's subscriptions (OmniPilot.OnTime/OnEvery/OnSignal/OnOrder.../OnPosition...)
''' and the main program's notifications (analyze votes, alerts, orders, broker, positions), and
''' queues a call of each subscribed script routine into its script queue.
''' </summary>
Friend Class CNotify
    Implements INSAnalyzeNotify, IAlertNotify, IOrderEventsNotify, IBrokerEventsNotify, IPositionEventsNotify

    ''' <summary>
    ''' One OnTime or OnEvery subscription. A tsEvery of zero marks a one-time call, removed once it
    ''' fires. A positive tsEvery makes it repeat, with dNext moved forward after each firing.
    ''' </summary>
    Private Class CTimedCall
        Friend dNext As Date
        Friend tsEvery As TimeSpan
        Friend delCallback As [Delegate]
    End Class

    ''' <summary>
    ''' This class only adds calls to this queue and clears it; running them is left to the queue.
    ''' </summary>
    Private ReadOnly moQueue As CScriptQueue
    ''' <summary>
    ''' Guards every list and dictionary below; each reach of them, from subscriptions, the timer or
    ''' notifications, takes this lock.
    ''' </summary>
    Private ReadOnly moLock As New Object
    Private ReadOnly mcolTimed As New List(Of CTimedCall)
    Private ReadOnly mcolSignal As New List(Of OmniPilot.DelegateOnSignal)
    Private ReadOnly mcolAlert As New List(Of OmniPilot.DelegateOnAlert)
    ''' <summary>
    ''' Order, broker and position callbacks are kept per event kind. ListOf creates a kind's list
    ''' on its first subscription, and Listeners returns Nothing for a kind nobody subscribed to.
    ''' </summary>
    Private ReadOnly mcolOrder As New Dictionary(Of OmniPilot._enumOrderEventType, List(Of OmniPilot.DelegateOnOrder))
    Private ReadOnly mcolBroker As New Dictionary(Of OmniPilot._enumBrokerEventType, List(Of OmniPilot.DelegateOnBroker))
    Private ReadOnly mcolPosition As New Dictionary(Of OmniPilot._enumPositionEventType, List(Of OmniPilot.DelegateOnPosition))
    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the thread that owns the message loop. With a 500 ms
    ''' interval, a timed call is queued up to about half a second after its dNext.
    ''' </summary>
    Private WithEvents moTimer As System.Windows.Forms.Timer

    Friend Sub New(ByVal oQueue As CScriptQueue)
        moQueue = oQueue
        moTimer = New System.Windows.Forms.Timer
        moTimer.Interval = 500
        moTimer.Enabled = True
    End Sub

#Region "Subscriptions (OmniPilot._InitializeOTSubscribe)"
    ''' <summary>
    ''' Subscribing a callback twice keeps one entry, because delegates compare equal when they name
    ''' the same method on the same target. Unsubscribing one that is absent does nothing.
    ''' </summary>
    Private Shared Sub Toggle(Of T As Class)(ByVal colList As List(Of T), ByVal bSubscribe As Boolean, ByVal oItem As T)
        If bSubscribe Then
            If Not colList.Contains(oItem) Then colList.Add(oItem)
        Else
            colList.Remove(oItem)
        End If
    End Sub

    ''' <summary>
    ''' Creates the list for a kind on demand, so subscribing to a new kind never fails. It is
    ''' called only while the caller holds moLock.
    ''' </summary>
    Private Shared Function ListOf(Of K, T)(ByVal colLists As Dictionary(Of K, List(Of T)), ByVal nKey As K) As List(Of T)
        If Not colLists.ContainsKey(nKey) Then colLists.Add(nKey, New List(Of T))
        Return colLists(nKey)
    End Function

    ''' <summary>Once at dTime (today; tomorrow when it has passed).</summary>
    Friend Sub SubscribeOnTime(ByVal bSubscribe As Boolean, ByVal dTime As Date, ByVal delCallback As OmniPilot.DelegateOnTime)
        SyncLock moLock
            ' First drops an earlier one-time call of the same callback at the same time of day.
            ' Subscribing again therefore replaces it rather than adding a second, and
            ' unsubscribing needs the time it was subscribed with.
            mcolTimed.RemoveAll(Function(o) o.tsEvery = TimeSpan.Zero AndAlso o.delCallback.Equals(delCallback) AndAlso o.dNext.TimeOfDay = dTime.TimeOfDay)
            If bSubscribe Then
                ' Only the time of day of dTime counts. At 10:00, a dTime of 09:30 gives tomorrow
                ' 09:30, and a dTime of 11:15 gives today 11:15.
                Dim dNext As Date = Today.Add(dTime.TimeOfDay)
                If dNext < Now Then dNext = dNext.AddDays(1)
                mcolTimed.Add(New CTimedCall With {.dNext = dNext, .tsEvery = TimeSpan.Zero, .delCallback = delCallback})
            End If
        End SyncLock
    End Sub

    ''' <summary>Every tsEvery from now on.</summary>
    Friend Sub SubscribeOnEvery(ByVal bSubscribe As Boolean, ByVal tsEvery As TimeSpan, ByVal delCallback As OmniPilot.DelegateOnEvery)
        SyncLock moLock
            ' A repeating call is matched by callback and interval together. One callback can
            ' therefore run at several intervals, and unsubscribing must name the interval that
            ' was used.
            mcolTimed.RemoveAll(Function(o) o.tsEvery = tsEvery AndAlso o.delCallback.Equals(delCallback))
            ' A zero or negative interval subscribes nothing, though it still removes a matching
            ' entry first. The first call is due one interval from now, not at once.
            If bSubscribe AndAlso tsEvery > TimeSpan.Zero Then
                mcolTimed.Add(New CTimedCall With {.dNext = Now.Add(tsEvery), .tsEvery = tsEvery, .delCallback = delCallback})
            End If
        End SyncLock
    End Sub

    Friend Sub SubscribeOnSignal(ByVal bSubscribe As Boolean, ByVal delCallback As OmniPilot.DelegateOnSignal)
        SyncLock moLock
            Toggle(mcolSignal, bSubscribe, delCallback)
        End SyncLock
    End Sub

    Friend Sub SubscribeOnOrder(ByVal bSubscribe As Boolean, ByVal delCallback As OmniPilot.DelegateOnOrder, ByVal nType As OmniPilot._enumOrderEventType)
        SyncLock moLock
            Toggle(ListOf(mcolOrder, nType), bSubscribe, delCallback)
        End SyncLock
    End Sub

    Friend Sub SubscribeOnAlert(ByVal bSubscribe As Boolean, ByVal delCallback As OmniPilot.DelegateOnAlert)
        SyncLock moLock
            Toggle(mcolAlert, bSubscribe, delCallback)
        End SyncLock
    End Sub

    Friend Sub SubscribeOnBroker(ByVal bSubscribe As Boolean, ByVal delCallback As OmniPilot.DelegateOnBroker, ByVal nType As OmniPilot._enumBrokerEventType)
        SyncLock moLock
            Toggle(ListOf(mcolBroker, nType), bSubscribe, delCallback)
        End SyncLock
    End Sub

    Friend Sub SubscribeOnPosition(ByVal bSubscribe As Boolean, ByVal delCallback As OmniPilot.DelegateOnPosition, ByVal nType As OmniPilot._enumPositionEventType)
        SyncLock moLock
            Toggle(ListOf(mcolPosition, nType), bSubscribe, delCallback)
        End SyncLock
    End Sub

    ''' <summary>Drops every subscription and the calls still waiting.</summary>
    Friend Sub UnsubscribeEvents()
        SyncLock moLock
            mcolTimed.Clear()
        End SyncLock
        UnsubscribeSignalEvents()
        ' The queue is cleared last, after no subscription is left to feed it, so calls already
        ' waiting are dropped as well.
        moQueue.Clear()
    End Sub

    ''' <summary>Drops the subscriptions to the main program's events (the timers stay).</summary>
    Friend Sub UnsubscribeSignalEvents()
        SyncLock moLock
            mcolSignal.Clear()
            mcolAlert.Clear()
            ' Clearing the dictionaries removes their kinds too; ListOf builds them again on the
            ' next subscription.
            mcolOrder.Clear()
            mcolBroker.Clear()
            mcolPosition.Clear()
        End SyncLock
    End Sub
#End Region

    ''' <summary>
    ''' Copies the callbacks under the lock and queues them outside it, so a subscription made or
    ''' dropped meanwhile cannot disturb the loop. Every callback gets the same aoArguments array,
    ''' so the symbol and event objects are built once per notification and shared. A Nothing list,
    ''' which Listeners returns for an unsubscribed kind, queues nothing.
    ''' </summary>
    Private Sub QueueAll(Of T As Class)(ByVal colList As List(Of T), ByVal ParamArray aoArguments() As Object)
        Dim aoCallbacks() As T
        SyncLock moLock
            If colList Is Nothing Then Exit Sub
            aoCallbacks = colList.ToArray()
        End SyncLock
        For Each delCallback As T In aoCallbacks
            ' Goes through Object to reach Delegate from the generic T; every list passed in holds
            ' OmniPilot delegate types.
            moQueue.Add(CType(CObj(delCallback), [Delegate]), aoArguments)
        Next
    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy; QueueAll copies it under the lock before looping over it.
    ''' </summary>
    Private Function Listeners(Of K, T)(ByVal colLists As Dictionary(Of K, List(Of T)), ByVal nKey As K) As List(Of T)
        SyncLock moLock
            If colLists.ContainsKey(nKey) Then Return colLists(nKey)
        End SyncLock
        Return Nothing
    End Function

    Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moTimer.Tick
        Dim colDue As New List(Of [Delegate])
        SyncLock moLock
            ' Walks a copy, because one-time entries are removed inside the loop, which would fail
            ' on the live list.
            For Each oTimed As CTimedCall In mcolTimed.ToArray()
                If oTimed.dNext <= Now Then
                    colDue.Add(oTimed.delCallback)
                    If oTimed.tsEvery > TimeSpan.Zero Then
                        ' The next time counts from now, not from dNext. Late ticks push the
                        ' schedule back, and periods missed while the thread was busy fire once,
                        ' not once each. With a tsEvery of 1 s and a tick at 10:00:01.4, the next
                        ' call is due at 10:00:02.4.
                        oTimed.dNext = Now.Add(oTimed.tsEvery)
                    Else
                        mcolTimed.Remove(oTimed)
                    End If
                End If
            Next
        End SyncLock
        ' Due callbacks are queued after the lock is released, with no arguments.
        For Each delCallback As [Delegate] In colDue
            moQueue.Add(delCallback)
        Next
    End Sub

    ''' <summary>
    ''' Builds the symbol argument each script routine receives from the four parts every
    ''' notification carries.
    ''' </summary>
    Private Shared Function SymbolOf(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As SymbolObject
        Return New SymbolObject(sSymbol, sCountry, sExchange, nSymbolType)
    End Function

    Private Sub QueueOrder(ByVal nType As OmniPilot._enumOrderEventType, ByVal oOrder As IOrder)
        ' Each order subscriber of this kind receives the symbol and an OrderObject wrapping
        ' oOrder; both are built even when nobody listens.
        QueueAll(Listeners(mcolOrder, nType), SymbolOf(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType), New OrderObject(oOrder))
    End Sub

    Private Sub QueuePosition(ByVal nType As OmniPilot._enumPositionEventType, ByVal oPosition As IPosition)
        QueueAll(Listeners(mcolPosition, nType), SymbolOf(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType), New PositionObject(oPosition))
    End Sub

    Private Sub QueueBroker(ByVal nType As OmniPilot._enumBrokerEventType, ByVal sBroker As String)
        ' Broker routines receive only the broker's name.
        QueueAll(Listeners(mcolBroker, nType), sBroker)
    End Sub

#Region "Notifications of the main program"
    ''' <summary>
    ''' One name answers for all five notification interfaces.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements INSAnalyzeNotify.Name, IAlertNotify.Name, IOrderEventsNotify.Name, IBrokerEventsNotify.Name, IPositionEventsNotify.Name
        Get
            Return "OmniPilot2008.CNotify"
        End Get
    End Property

    Public Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalUnMasked As Integer, ByVal nPreviousSignalUnMasked As Integer) Implements INSAnalyzeNotify.NotifyVote
        ' SignalObject takes the previous signal and advice before the current ones, the reverse
        ' of this method's order. Swapping them would give scripts the old vote as the new one.
        QueueAll(mcolSignal, SymbolOf(sSymbol, sCountry, sExchange, nSymbolType), New SignalObject(sStrategy, sProfile, nPeriodicity, nCompression, nPreviousSignal, nPreviousAdv, nCurrentSignal, nCurrentAdv))
    End Sub

    Public Sub AlertFired(ByVal oAlert As IAlert) Implements IAlertNotify.AlertFired
        ' Alerts have no kinds, so every alert subscriber receives each alert, as the symbol plus
        ' an AlertObject wrapping oAlert.
        QueueAll(mcolAlert, SymbolOf(oAlert.Symbol, oAlert.Country, oAlert.Exchange, oAlert.SymbolType), New AlertObject(oAlert))
    End Sub

    Public Sub OrderSubmitted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderSubmitted
        QueueOrder(OmniPilot._enumOrderEventType._OrderSubmitted, oOrder)
    End Sub

    Public Sub OrderAcknowledged(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderAcknowledged
        QueueOrder(OmniPilot._enumOrderEventType._OrderAcknowledged, oOrder)
    End Sub

    Public Sub OrderExecuted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderExecuted
        QueueOrder(OmniPilot._enumOrderEventType._OrderExecuted, oOrder)
    End Sub

    Public Sub OrderReplacePlaced(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplacePlaced
        QueueOrder(OmniPilot._enumOrderEventType._ReplacePlaced, oOrder)
    End Sub

    Public Sub OrderReplaceRejected(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplaceRejected
        QueueOrder(OmniPilot._enumOrderEventType._ReplaceRejected, oOrder)
    End Sub

    Public Sub OrderRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderRemoved
        QueueOrder(OmniPilot._enumOrderEventType._OrderRemoved, oOrder)
    End Sub

    Public Sub OrderSubmissionError(ByVal oOrder As IOrder, ByVal sError As String) Implements IOrderEventsNotify.OrderSubmissionError
        ' A failed submission is logged as critical instead of being queued, so no OnOrder routine
        ' hears of it.
        CUtil.LogActionOP(TL("Order for %1 not submitted: %2", oOrder.Symbol, sError), _CMisc.enuLogImportance.enuCritical)
    End Sub

    Public Sub OrderHistoryAdded(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryAdded
        QueueOrder(OmniPilot._enumOrderEventType._OrderHistoryAdded, oOrder)
    End Sub

    Public Sub OrderHistoryRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryRemoved
    End Sub

    Public Sub OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.OnLogon
        ' One logon notification feeds two kinds, chosen by bSucceeded: a routine subscribed to
        ' _BrokerLogonFailure hears only of failed logons.
        QueueBroker(If(bSucceeded, OmniPilot._enumBrokerEventType._BrokerLogonSuccess, OmniPilot._enumBrokerEventType._BrokerLogonFailure), sBroker)
    End Sub

    Public Sub OnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.OnConnect
        QueueBroker(OmniPilot._enumBrokerEventType._BrokerConnected, sBroker)
    End Sub

    Public Sub OnDisconnect(ByVal sBroker As String) Implements IBrokerEventsNotify.OnDisconnect
        QueueBroker(OmniPilot._enumBrokerEventType._BrokerDisconnected, sBroker)
    End Sub

    Public Sub QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.QuotesOnLogon
    End Sub

    Public Sub QuotesOnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnConnect
    End Sub

    Public Sub QuotesOnDisconnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnDisconnect
    End Sub

    Public Sub PositionAdded(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionAdded
        ' Each position notification maps to its own kind; routines receive the symbol and a
        ' PositionObject wrapping oPosition.
        QueuePosition(OmniPilot._enumPositionEventType._PositionAdded, oPosition)
    End Sub

    Public Sub PositionRemoved(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionRemoved
        QueuePosition(OmniPilot._enumPositionEventType._PositionRemoved, oPosition)
    End Sub

    Public Sub PositionUpdated(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionUpdated
        QueuePosition(OmniPilot._enumPositionEventType._PositionUpdated, oPosition)
    End Sub

    Public Sub PositionHistoryAdded(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryAdded
        QueuePosition(OmniPilot._enumPositionEventType._PositionHistoryAdded, oPosition)
    End Sub

    Public Sub PositionHistoryRemoved(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryRemoved
        QueuePosition(OmniPilot._enumPositionEventType._PositionHistoryRemoved, oPosition)
    End Sub

    Public Sub PositionHistoryUpdated(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryUpdated
        QueuePosition(OmniPilot._enumPositionEventType._PositionHistoryUpdated, oPosition)
    End Sub
#End Region

End Class
