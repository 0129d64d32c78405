' Keeps per-broker lists of listener objects for broker, account, order, order-notification and
' position events, and passes each reported event to every listener registered for that broker.
' Each of the five registries is a SortedList keyed by broker name, and each value is an inner
' SortedList that maps a generated handle string to a listener. An Advise method adds a listener
' and returns its handle through a ByRef argument. The matching Unadvise method takes the broker
' and handle back, UnadviseAll drops a broker from all five registries, and each Notify method
' turns an enum value into one interface call per listener. Dispose clears every registry, so it
' has to be the last call on an instance.
Option Strict Off
Option Explicit On

Public Class CNotificationManager
    Implements IDisposable

    '----------
    ' Variables
    '----------

    Private mcolBrokerNotify As New SortedList
    ''' <summary>
    ''' Like mcolBrokerNotify, each of these maps a broker name to an inner SortedList of
    ''' handle-to-listener entries. An inner list is created on the first Advise for that broker and
    ''' stays, even when empty, until UnadviseAll or Dispose.
    ''' </summary>
    Private mcolAccountNotify As New SortedList
    Private mcolOrderNotify As New SortedList
    Private mcolOrderNotificationNotify As New SortedList
    Private mcolPositionNotify As New SortedList

    '-------------------------------
    ' Account Notification Constants
    '-------------------------------

    Public Enum enuAccountEvent
        ''' <summary>
        ''' NotifyAccountEvent matches these by value, so a value outside these five reaches no
        ''' listener method.
        ''' </summary>
        enuAccountAdded = &H0&
        enuAccountRemoved = &H1&
        enuAccountUpdated = &H2&
        enuAccountDefaultChanged = &H3&
        enuAccountChanged = &H4&
    End Enum

    '----------------------------
    ' Broker Notification Events
    '----------------------------

    Public Enum enuBrokerEvent
        ''' <summary>
        ''' Only enuLogon and enuQuotesLogon pass NotifyBrokerEvent's bSucceeded flag on to the
        ''' listener; the other four events ignore it.
        ''' </summary>
        enuConnect = &H0&
        enuDisconnect = &H1
        enuLogon = &H2&
        enuQuotesConnect = &H3&
        enuQuotesDisconnect = &H4&
        enuQuotesLogon = &H5&
    End Enum

    '-------------------------
    ' Order Notification Event
    '-------------------------

    Public Enum enuOrderEvent
        enuOrderAcknowledged = &H0
        enuOrderSubmitted = &H1
        enuOrderExecuted = &H2
        enuOrderRemoved = &H3
        enuOrderHistoryAdded = &H4
        enuOrderHistoryDeleted = &H5
        enuOrderReplacePlaced = &H6
        enuOrderReplaceRejected = &H7
        ''' <summary>
        ''' OrderDeleted shares the value 5 with enuOrderHistoryDeleted. NotifyOrderEvent therefore
        ''' sends it to OrderHistoryRemoved, and no Select Case on this enum can tell the two names
        ''' apart.
        ''' </summary>
        OrderDeleted = enuOrderHistoryDeleted
    End Enum

    ''' <summary>
    ''' Numbered independently of enuOrderEvent, so the same name can carry a different value. For
    ''' example, enuOrderSubmitted is 4 here but 1 there, so converting between the two enums by
    ''' number gives the wrong event.
    ''' </summary>
    Public Enum enuOrderNotificationEvent
        enuOrderAcknowledged = &H0
        enuOrderRemoved = &H1
        enuOrderHistoryAdded = &H2
        enuOrderHistoryDeleted = &H3
        enuOrderSubmitted = &H4
    End Enum

    '---------------------------
    ' Position Notification Event
    '---------------------------

    Public Enum enuPositionEvent
        enuPositionAdded = &H0&
        enuPositionRemoved = &H1&
        enuPositionUpdated = &H2&
        enuPositionHistoryAdded = &H3&
        enuPositionHistoryUpdated = &H4&
        enuPositionHistoryRemoved = &H5&
    End Enum

    ''' <summary>
    ''' Drops the references to all five registries instead of unadvising each listener. After this,
    ''' every Advise, Unadvise and Notify method would dereference Nothing, so Dispose must be the
    ''' last call on an instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sETFunctionRecoverySerialization As String = String.Empty

        ' The Catch below uses an exception filter. FilterNativeException runs before the stack
        ' unwinds, and only when it returns True is the exception logged and swallowed; otherwise
        ' it propagates to the caller. Whatever sETFunctionRecoverySerialization holds at that
        ' point is appended to the logged stack text. Every method in this class ends with this
        ' same pattern.
        Try
            mcolBrokerNotify = Nothing
            mcolAccountNotify = Nothing
            mcolOrderNotify = Nothing
            mcolPositionNotify = Nothing
            mcolOrderNotificationNotify = Nothing

            ' Tells the runtime not to run a finalizer for this object once it has been disposed.
            GC.SuppressFinalize(Me)
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the broker's whole inner list from each registry, so all of that broker's listeners
    ''' stop receiving events at once, whatever handles they hold. A broker missing from some or all
    ''' registries is skipped without error. Handles issued earlier for the broker go stale, and
    ''' passing one to an Unadvise method afterwards changes nothing.
    ''' </summary>
    Public Sub UnadviseAll(ByVal sBroker As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            If mcolBrokerNotify.Contains(sBroker) Then mcolBrokerNotify.Remove(sBroker)
            If mcolAccountNotify.Contains(sBroker) Then mcolAccountNotify.Remove(sBroker)
            If mcolOrderNotify.Contains(sBroker) Then mcolOrderNotify.Remove(sBroker)
            If mcolPositionNotify.Contains(sBroker) Then mcolPositionNotify.Remove(sBroker)
            If mcolOrderNotificationNotify.Contains(sBroker) Then mcolOrderNotificationNotify.Remove(sBroker)
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Registers oNotify for sBroker's broker events and returns the handle UnadviseBrokerEvents
    ''' needs through sHandle. The handle is the listener's Name, an underscore and this method's
    ''' counter, so a listener named Chart registered on the third call gets Chart_3.
    ''' </summary>
    Public Sub AdviseBrokerEvents(ByVal sBroker As String, ByVal oNotify As AlbeTix.IBrokerEventsNotify, ByRef sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        ' A Static local in an instance method keeps one counter per instance that lasts between
        ' calls and is separate from the other Advise methods' counters. The counter only grows
        ' and holds no underscore, so the digits after the last underscore identify the call, and
        ' this method never issues the same handle twice on one instance, even across brokers.
        Static lCount As Long

        Try
            ' Creates the broker's inner list on its first registration; later calls for the same
            ' broker reuse it.
            If mcolBrokerNotify.Contains(sBroker) = False Then mcolBrokerNotify.Add(sBroker, New SortedList)

            With CType(mcolBrokerNotify.Item(sBroker), SortedList)
                ' Incremented before oNotify.Name is read, so a call that throws there still uses
                ' up a number and leaves sHandle as the caller passed it.
                lCount = lCount + 1

                sHandle = oNotify.Name & "_" & lCount

                ' Inner keys are handles, so listeners are later called in the sort order of their
                ' handles, not in the order they registered.
                .Add(sHandle, oNotify)
            End With
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes one listener by the handle AdviseBrokerEvents returned. An unknown broker or handle,
    ''' including one already removed, changes nothing, and the broker's inner list is kept even
    ''' when it becomes empty.
    ''' </summary>
    Public Sub UnadviseBrokerEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oBrokerEventsSink As SortedList

            ' A Nothing handle returns at once, as from a caller whose handle variable was never
            ' set by a successful Advise.
            If sHandle Is Nothing Then Exit Sub

            If mcolBrokerNotify.Contains(sBroker) Then
                ' Relies on Option Strict Off to narrow the Object returned by Item to SortedList
                ' at run time.
                oBrokerEventsSink = mcolBrokerNotify.Item(sBroker)

                If oBrokerEventsSink.Contains(sHandle) Then oBrokerEventsSink.Remove(sHandle)
            End If
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Follows AdviseBrokerEvents but keeps its own counter, so account handles are numbered
    ''' separately. The first account registration on an instance ends in _1 even if broker handles
    ''' have reached _5.
    ''' </summary>
    Public Sub AdviseAccountEvents(ByVal sBroker As String, ByVal oNotify As AlbeTix.IAccountEventsNotify, ByRef sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Static lCount As Long

        Try
            If mcolAccountNotify.Contains(sBroker) = False Then mcolAccountNotify.Add(sBroker, New SortedList)

            With CType(mcolAccountNotify.Item(sBroker), SortedList)
                lCount = lCount + 1

                sHandle = oNotify.Name & "_" & lCount

                .Add(sHandle, oNotify)
            End With
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Handles are unique only within one registry. A listener named Chart advised first for both
    ''' broker and account events gets Chart_1 in each, so a handle passed to the wrong Unadvise
    ''' method can remove a different registration.
    ''' </summary>
    Public Sub UnadviseAccountEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oAccountEventsSink As SortedList

            If sHandle Is Nothing Then Exit Sub

            If mcolAccountNotify.Contains(sBroker) Then
                oAccountEventsSink = mcolAccountNotify.Item(sBroker)

                If oAccountEventsSink.Contains(sHandle) Then oAccountEventsSink.Remove(sHandle)
            End If
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same scheme for order listeners, with a counter separate from the other Advise methods.
    ''' </summary>
    Public Sub AdviseOrderEvents(ByVal sBroker As String, ByVal oNotify As AlbeTix.IOrderEventsNotify, ByRef sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Static lCount As Long

        Try
            If mcolOrderNotify.Contains(sBroker) = False Then mcolOrderNotify.Add(sBroker, New SortedList)

            With CType(mcolOrderNotify.Item(sBroker), SortedList)
                lCount = lCount + 1

                sHandle = oNotify.Name & "_" & lCount

                .Add(sHandle, oNotify)
            End With
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Looks the handle up only in the order registry, so it must come from AdviseOrderEvents.
    ''' </summary>
    Public Sub UnadviseOrderEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oOrderEventsSink As SortedList

            If sHandle Is Nothing Then Exit Sub

            If mcolOrderNotify.Contains(sBroker) Then
                oOrderEventsSink = mcolOrderNotify.Item(sBroker)

                If oOrderEventsSink.Contains(sHandle) Then oOrderEventsSink.Remove(sHandle)
            End If

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same scheme for order-notification listeners. This registry is separate from the order
    ''' registry, so one listener may sit in both under equal handles.
    ''' </summary>
    Public Sub AdviseOrderNotificationEvents(ByVal sBroker As String, ByVal oNotify As AlbeTix.IOrderNotificationEventsNotify, ByRef sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Static lCount As Long

        Try
            If mcolOrderNotificationNotify.Contains(sBroker) = False Then mcolOrderNotificationNotify.Add(sBroker, New SortedList)

            With CType(mcolOrderNotificationNotify.Item(sBroker), SortedList)
                lCount = lCount + 1

                sHandle = oNotify.Name & "_" & lCount

                .Add(sHandle, oNotify)
            End With
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes only from the order-notification registry; a handle from AdviseOrderEvents left in
    ''' the order registry keeps receiving order events.
    ''' </summary>
    Public Sub UnadviseOrderNotificationEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oOrderEventsSink As SortedList

            If sHandle Is Nothing Then Exit Sub

            If mcolOrderNotificationNotify.Contains(sBroker) Then
                oOrderEventsSink = mcolOrderNotificationNotify.Item(sBroker)

                If oOrderEventsSink.Contains(sHandle) Then oOrderEventsSink.Remove(sHandle)
            End If

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same scheme for position listeners, with its own counter.
    ''' </summary>
    Public Sub AdvisePositionEvents(ByVal sBroker As String, ByVal oNotify As AlbeTix.IPositionEventsNotify, ByRef sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Static lCount As Long

        Try
            If mcolPositionNotify.Contains(sBroker) = False Then mcolPositionNotify.Add(sBroker, New SortedList)

            With CType(mcolPositionNotify.Item(sBroker), SortedList)
                lCount = lCount + 1

                sHandle = oNotify.Name & "_" & lCount

                .Add(sHandle, oNotify)
            End With
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Looks the handle up only in the position registry; a broker that never advised position
    ''' listeners returns without change.
    ''' </summary>
    Public Sub UnadvisePositionEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oPositionEventsSink As SortedList

            If sHandle Is Nothing Then Exit Sub

            If mcolPositionNotify.Contains(sBroker) Then
                oPositionEventsSink = mcolPositionNotify.Item(sBroker)

                If oPositionEventsSink.Contains(sHandle) Then oPositionEventsSink.Remove(sHandle)
            End If

        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the listener method matching nBrokerEvent on each listener registered for sBroker,
    ''' passing sAccountName. If the broker has no registry entry, or its inner list is empty,
    ''' nothing is called.
    ''' </summary>
    Public Sub NotifyBrokerEvent(ByVal sBroker As String, ByVal sAccountName As String, ByVal nBrokerEvent As enuBrokerEvent, ByVal bSucceeded As Boolean)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oBrokerEventsSink As SortedList
            Dim oIBrokerEventsNotify As AlbeTix.IBrokerEventsNotify

            If mcolBrokerNotify.Contains(sBroker) = False Then Exit Sub

            oBrokerEventsSink = mcolBrokerNotify.Item(sBroker)

            ' Values come out in handle sort order, so Chart_10 is called before Chart_2, and For
            ' Each casts each Object to the interface at run time. An exception from one listener
            ' leaves the loop, so listeners later in the order miss the event even when the filter
            ' swallows it. A listener must not advise or unadvise on this broker inside its
            ' callback, because changing a SortedList while its values are being enumerated makes
            ' the next step of the loop throw.
            For Each oIBrokerEventsNotify In oBrokerEventsSink.Values
                ' The event is tested inside the loop, so every listener gets the same call. A
                ' value matching no Case lets the loop run without calling anything.
                Select Case nBrokerEvent
                    Case enuBrokerEvent.enuConnect
                        oIBrokerEventsNotify.OnConnect(sAccountName)
                    Case enuBrokerEvent.enuDisconnect
                        oIBrokerEventsNotify.OnDisconnect(sAccountName)
                    Case enuBrokerEvent.enuLogon
                        ' The two logon cases are the only ones that pass bSucceeded.
                        oIBrokerEventsNotify.OnLogon(sAccountName, bSucceeded)
                    Case enuBrokerEvent.enuQuotesConnect
                        oIBrokerEventsNotify.QuotesOnConnect(sAccountName)
                    Case enuBrokerEvent.enuQuotesDisconnect
                        oIBrokerEventsNotify.QuotesOnDisconnect(sAccountName)
                    Case enuBrokerEvent.enuQuotesLogon
                        oIBrokerEventsNotify.QuotesOnLogon(sAccountName, bSucceeded)
                End Select
            Next
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes each account event to every account listener of sBroker the same way, handing
    ''' oAccount on unchanged.
    ''' </summary>
    Public Sub NotifyAccountEvent(ByVal sBroker As String, ByVal nAccountEvent As enuAccountEvent, ByVal oAccount As AlbeTix.IAccount)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oAccountEventsSink As SortedList
            Dim oIAccountEventsNotify As AlbeTix.IAccountEventsNotify

            If mcolAccountNotify.Contains(sBroker) = False Then Exit Sub

            oAccountEventsSink = mcolAccountNotify.Item(sBroker)

            For Each oIAccountEventsNotify In oAccountEventsSink.Values
                ' The Case order differs from the enum's declaration order; since matching is by
                ' value, this has no effect.
                Select Case nAccountEvent
                    Case enuAccountEvent.enuAccountAdded
                        oIAccountEventsNotify.AccountAdded(oAccount)
                    Case enuAccountEvent.enuAccountDefaultChanged
                        oIAccountEventsNotify.AccountDefaultChanged(oAccount)
                    Case enuAccountEvent.enuAccountRemoved
                        oIAccountEventsNotify.AccountRemoved(oAccount)
                    Case enuAccountEvent.enuAccountUpdated
                        oIAccountEventsNotify.AccountUpdated(oAccount)
                    Case enuAccountEvent.enuAccountChanged
                        oIAccountEventsNotify.AccountChanged(oAccount)
                End Select
            Next
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes each order event to every order listener of sBroker, handing oOrder on unchanged.
    ''' </summary>
    Public Sub NotifyOrderEvent(ByVal sBroker As String, ByVal nOrderEvent As enuOrderEvent, ByVal oOrder As AlbeTix.IOrder)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oOrderEventsSink As SortedList
            Dim oIOrderEventsNotify As AlbeTix.IOrderEventsNotify

            If mcolOrderNotify.Contains(sBroker) = False Then Exit Sub

            oOrderEventsSink = mcolOrderNotify.Item(sBroker)

            For Each oIOrderEventsNotify In oOrderEventsSink.Values
                Select Case nOrderEvent
                    Case enuOrderEvent.enuOrderAcknowledged
                        oIOrderEventsNotify.OrderAcknowledged(oOrder)
                    Case enuOrderEvent.enuOrderExecuted
                        oIOrderEventsNotify.OrderExecuted(oOrder)
                    Case enuOrderEvent.enuOrderHistoryAdded
                        oIOrderEventsNotify.OrderHistoryAdded(oOrder)
                    Case enuOrderEvent.enuOrderRemoved
                        oIOrderEventsNotify.OrderRemoved(oOrder)
                    ' Also reached by enuOrderEvent.OrderDeleted, which has the same value, so
                    ' both names call OrderHistoryRemoved.
                    Case enuOrderEvent.enuOrderHistoryDeleted
                        oIOrderEventsNotify.OrderHistoryRemoved(oOrder)
                    Case enuOrderEvent.enuOrderSubmitted
                        oIOrderEventsNotify.OrderSubmitted(oOrder)
                    Case enuOrderEvent.enuOrderReplacePlaced
                        oIOrderEventsNotify.OrderReplacePlaced(oOrder)
                    Case enuOrderEvent.enuOrderReplaceRejected
                        oIOrderEventsNotify.OrderReplaceRejected(oOrder)
                End Select
            Next
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Takes enuOrderNotificationEvent, so callers must pass values from that enum. A value carried
    ''' over by number from enuOrderEvent, such as enuOrderExecuted (2), would land on
    ''' enuOrderHistoryAdded here.
    ''' </summary>
    Public Sub NotifyOrderNotificationEvent(ByVal sBroker As String, ByVal nOrderEvent As enuOrderNotificationEvent, ByVal oOrder As AlbeTix.IOrder)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oOrderEventsSink As SortedList
            Dim oIOrderNotificationEventsNotify As AlbeTix.IOrderNotificationEventsNotify

            If mcolOrderNotificationNotify.Contains(sBroker) = False Then Exit Sub

            oOrderEventsSink = mcolOrderNotificationNotify.Item(sBroker)

            For Each oIOrderNotificationEventsNotify In oOrderEventsSink.Values
                Select Case nOrderEvent
                    Case enuOrderNotificationEvent.enuOrderAcknowledged
                        oIOrderNotificationEventsNotify.OrderNotificationAcknowledged(oOrder)
                    Case enuOrderNotificationEvent.enuOrderRemoved
                        oIOrderNotificationEventsNotify.OrderNotificationRemoved(oOrder)
                    Case enuOrderNotificationEvent.enuOrderHistoryAdded
                        oIOrderNotificationEventsNotify.OrderNotificationHistoryAdded(oOrder)
                    Case enuOrderNotificationEvent.enuOrderHistoryDeleted
                        oIOrderNotificationEventsNotify.OrderNotificationHistoryDeleted(oOrder)
                    Case enuOrderNotificationEvent.enuOrderSubmitted
                        oIOrderNotificationEventsNotify.OrderNotificationSubmitted(oOrder)
                End Select
            Next
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes each position event to every position listener of sBroker. Each of the six
    ''' enuPositionEvent values maps to one like-named method, and any other value calls nothing.
    ''' </summary>
    Public Sub NotifyPositionEvent(ByVal sBroker As String, ByVal nPositionEvent As enuPositionEvent, ByVal oPosition As AlbeTix.IPosition)
        Dim sETFunctionRecoverySerialization As String = String.Empty

        Try
            Dim oPositionEventsSink As SortedList
            Dim oIPositionEventsNotify As AlbeTix.IPositionEventsNotify

            If mcolPositionNotify.Contains(sBroker) = False Then Exit Sub

            oPositionEventsSink = mcolPositionNotify.Item(sBroker)

            For Each oIPositionEventsNotify In oPositionEventsSink.Values
                Select Case nPositionEvent
                    Case enuPositionEvent.enuPositionAdded
                        oIPositionEventsNotify.PositionAdded(oPosition)
                    Case enuPositionEvent.enuPositionHistoryAdded
                        oIPositionEventsNotify.PositionHistoryAdded(oPosition)
                    Case enuPositionEvent.enuPositionHistoryRemoved
                        oIPositionEventsNotify.PositionHistoryRemoved(oPosition)
                    Case enuPositionEvent.enuPositionHistoryUpdated
                        oIPositionEventsNotify.PositionHistoryUpdated(oPosition)
                    Case enuPositionEvent.enuPositionRemoved
                        oIPositionEventsNotify.PositionRemoved(oPosition)
                    Case enuPositionEvent.enuPositionUpdated
                        oIPositionEventsNotify.PositionUpdated(oPosition)
                End Select
            Next
        Catch e As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sETFunctionRecoverySerialization)
            'If we receive a native/unhandled exception at this point we want to log it and do our best to return normally
            AlbeTix.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sETFunctionRecoverySerialization, False)
        End Try
    End Sub

End Class
