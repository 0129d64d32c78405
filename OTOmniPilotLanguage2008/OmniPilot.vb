' Lets a script register and unregister its own callbacks for timers, signals, orders, alerts,
' broker connections and positions, by forwarding each request to one of seven host-supplied
' subscription delegates held in shared fields. The host must call _InitializeOTSubscribe first to
' store those delegates. Until then, or after _TerminateOTSubscribe clears them, every On… and
' Remove… method returns without doing anything. Each public On… method checks its callback, logs
' a critical message through _LogActionOP if the callback is Nothing, and otherwise calls the
' stored delegate with bSubscribe True. Its Remove… twin makes the same call with False, and the
' order, broker and position methods also pass an event-type value. Exceptions are caught only
' when modOTError.FilterNativeException accepts them; those are logged with the native error text
' appended to the stack trace, and all others propagate to the caller.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize

Imports Editor

Public Class OmniPilot

	''' <summary>
	''' Holds the same text as the third argument of every CProperty attribute in this class.
	''' </summary>
	<CLSCompliant(False)> Public Const _CATEGORY As String = "OmniPilot"
	Private Const _NAMESPACE As String = "OmniPilot"

	''' <summary>
	''' Tells the host which order event a callback is for. The methods in this class only ever pass
	''' _OrderSubmitted and _OrderExecuted.
	''' </summary>
	<CLSCompliant(False)> Public Enum _enumOrderEventType
		_OrderSubmitted
		_OrderAcknowledged
		_OrderExecuted
		_OrderRemoved
		_OrderHistoryAdded
		_ReplacePlaced
		_ReplaceRejected
	End Enum

	''' <summary>
	''' Tells the host which position event a callback is for. OnPositionOpened and its remover pass
	''' _PositionAdded, and OnPositionClosed and its remover pass _PositionRemoved; no method here
	''' passes the other members.
	''' </summary>
	<CLSCompliant(False)> Public Enum _enumPositionEventType
		_PositionAdded
		_PositionUpdated
		_PositionRemoved
		_PositionHistoryAdded
		_PositionHistoryUpdated
		_PositionHistoryRemoved
	End Enum

	''' <summary>
	''' Tells the host which broker event a callback is for. Only _BrokerConnected and
	''' _BrokerDisconnected are passed by methods in this class.
	''' </summary>
	<CLSCompliant(False)> Public Enum _enumBrokerEventType
		_BrokerConnected
		_BrokerDisconnected
		_BrokerLogonSuccess
		_BrokerLogonFailure
	End Enum

	''' <summary>
	''' Signature the host implements for time subscriptions: bSubscribe is True to add delCallBack
	''' for dTime and False to remove it.
	''' </summary>
	<CLSCompliant(False)> Public Delegate Sub _DelegateSubscribeOnTime(ByVal bSubscribe As Boolean, ByVal dTime As Date, ByVal delCallBack As DelegateOnTime)
	''' <summary>
	''' Set by _InitializeOTSubscribe. While it is Nothing, OnTime and RemoveOnTime (both overloads)
	''' return silently.
	''' </summary>
	Private Shared mdelSubscribeOnTime As _DelegateSubscribeOnTime

	''' <summary>
	''' Host signature for interval subscriptions; the TimeSpan passed in is always positive,
	''' because OnEvery and RemoveOnEvery reject zero and negative intervals before calling.
	''' </summary>
	<CLSCompliant(False)> Public Delegate Sub _DelegateSubscribeOnEvery(ByVal bSubscribe As Boolean, ByVal dTimeSpan As TimeSpan, ByVal delCallBack As DelegateOnEvery)
	Private Shared mdelSubscribeOnEvery As _DelegateSubscribeOnEvery

	''' <summary>
	''' Host signature for signal subscriptions, with no event type because there is only one kind
	''' of signal callback.
	''' </summary>
	<CLSCompliant(False)> Public Delegate Sub _DelegateSubscribeOnSignal(ByVal bSubscribe As Boolean, ByVal delCallBack As DelegateOnSignal)
	Private Shared mdelSubscribeOnNewSignal As _DelegateSubscribeOnSignal

	''' <summary>
	''' Host signature shared by every order subscription; nType tells the host which order event
	''' the callback belongs to.
	''' </summary>
	<CLSCompliant(False)> Public Delegate Sub _DelegateSubscribeOnOrder(ByVal bSubscribe As Boolean, ByVal delCallback As DelegateOnOrder, ByVal nType As _enumOrderEventType)
	Private Shared mdelSubscribeOnOrder As _DelegateSubscribeOnOrder

	''' <summary>
	''' Host signature for alert subscriptions; like the signal one, it takes no event type.
	''' </summary>
	<CLSCompliant(False)> Public Delegate Sub _DelegateSubscribeOnAlert(ByVal bSubscribe As Boolean, ByVal delCallback As DelegateOnAlert)
	Private Shared mdelSubscribeOnAlert As _DelegateSubscribeOnAlert

	''' <summary>
	''' Host signature shared by the broker connect and disconnect subscriptions, told apart by
	''' nType.
	''' </summary>
	<CLSCompliant(False)> Public Delegate Sub _DelegateSubscribeOnBroker(ByVal bSubscribe As Boolean, ByVal delCallback As DelegateOnBroker, ByVal nType As _enumBrokerEventType)
	Private Shared mdelSubscribeOnBroker As _DelegateSubscribeOnBroker

	''' <summary>
	''' Host signature shared by the position opened and closed subscriptions, told apart by nType.
	''' </summary>
	<CLSCompliant(False)> Public Delegate Sub _DelegateSubscribeOnPosition(ByVal bSubscribe As Boolean, ByVal delCallback As DelegateOnPosition, ByVal nType As _enumPositionEventType)
	Private Shared mdelSubscribeOnPosition As _DelegateSubscribeOnPosition

	''' <summary>
	''' Stores all seven host delegates at once, replacing any stored earlier. A Nothing argument is
	''' accepted and turns the matching On… and Remove… methods into silent no-ops.
	''' </summary>
	<CLSCompliant(False)> Public Shared Sub _InitializeOTSubscribe( _
	ByVal delSubscribeOnTime As _DelegateSubscribeOnTime, _
	ByVal delSubscribeOnEvery As _DelegateSubscribeOnEvery, _
	ByVal delSubscribeOnNewSignal As _DelegateSubscribeOnSignal, _
	ByVal delSubscribeOnOrder As _DelegateSubscribeOnOrder, _
	ByVal delSubscribeOnAlert As _DelegateSubscribeOnAlert, _
	ByVal delSubscribeOnBroker As _DelegateSubscribeOnBroker, _
	ByVal delSubscribeOnPosition As _DelegateSubscribeOnPosition)

		' Filled in by the exception filter and appended to the logged stack trace if an exception
		' is caught.
		Dim strNativeErrorInfo As String = String.Empty

		Try

			mdelSubscribeOnTime = delSubscribeOnTime
			mdelSubscribeOnEvery = delSubscribeOnEvery
			mdelSubscribeOnNewSignal = delSubscribeOnNewSignal

			mdelSubscribeOnOrder = delSubscribeOnOrder
			mdelSubscribeOnAlert = delSubscribeOnAlert
			mdelSubscribeOnBroker = delSubscribeOnBroker
			mdelSubscribeOnPosition = delSubscribeOnPosition

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			' The last argument is False in every handler in this class. The native details follow
			' a blank line under a fixed heading so they stand out in the log.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Clears only the stored delegates; callbacks already handed to the host are not removed by
	''' this method. After it runs, each public method returns at its first check until
	''' _InitializeOTSubscribe is called again.
	''' </summary>
	<CLSCompliant(False)> Public Shared Sub _TerminateOTSubscribe()

		Dim strNativeErrorInfo As String = String.Empty

		Try

			mdelSubscribeOnTime = Nothing
			mdelSubscribeOnEvery = Nothing
			mdelSubscribeOnNewSignal = Nothing

			mdelSubscribeOnOrder = Nothing
			mdelSubscribeOnAlert = Nothing
			mdelSubscribeOnBroker = Nothing
			mdelSubscribeOnPosition = Nothing

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Callback type for interval subscriptions; it takes no arguments, so the callback is not told
	''' which interval fired.
	''' </summary>
	Public Delegate Sub DelegateOnEvery()
	''' <summary>
	''' Turns hours, minutes and seconds into one interval and subscribes delCallback to it. For
	''' example, (0, 1, 30) gives 90 seconds, and (1, -30, 0) gives a positive 30 minutes and is
	''' accepted. (0, 0, 0) is rejected.
	''' </summary>
	<COTLanguageFunctions(), _
	CProperty("OnEvery", "", "OmniPilot", "Hour, Minute, Second, AddressOf MyOnEvery")> _
	Public Shared Sub OnEvery(ByVal nHour As Int32, ByVal nMinute As Int32, ByVal nSecond As Int32, ByVal delCallback As DelegateOnEvery)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			' Built before the host-delegate check, so an out-of-range combination makes the
			' TimeSpan constructor throw even when nothing is initialized. That exception is
			' logged only if the filter accepts it.
			Dim dTimeSpan As TimeSpan = New TimeSpan(nHour, nMinute, nSecond)

			' A missing host delegate is not logged, unlike a bad interval or callback below.
			If mdelSubscribeOnEvery Is Nothing Then Return

			' New TimeSpan is zero, so this rejects both zero and negative totals.
			If dTimeSpan <= New TimeSpan Then
				_LogActionOP(TL("OT.OnEvery: Negative or zero intervals are not allowed!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnEvery: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' True marks this call as a subscription.
			mdelSubscribeOnEvery(True, dTimeSpan, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Runs the same checks as OnEvery, so the hour, minute and second values must combine to the
	''' same positive interval. The call then goes to the host delegate with bSubscribe False.
	''' </summary>
	<COTLanguageFunctions(), CProperty("RemoveOnEvery", "", "OmniPilot", "Hour, Minute, Second, AddressOf MyOnEvery")> _
	Public Shared Sub RemoveOnEvery(ByVal nHour As Int32, ByVal nMinute As Int32, ByVal nSecond As Int32, ByVal delCallback As DelegateOnEvery)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			' As in OnEvery, an out-of-range combination throws here, before any other check.
			Dim dTimeSpan As TimeSpan = New System.TimeSpan(nHour, nMinute, nSecond)

			If mdelSubscribeOnEvery Is Nothing Then Return

			If dTimeSpan <= New TimeSpan Then
				_LogActionOP(TL("OT.RemoveOnEvery: Negative or zero intervals are not allowed!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnEvery: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False asks the host delegate to remove the callback for this interval.
			mdelSubscribeOnEvery(False, dTimeSpan, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Callback type for time subscriptions; it takes no arguments.
	''' </summary>
	Public Delegate Sub DelegateOnTime()
	''' <summary>
	''' String overload: the callback is checked before the text is parsed. A call with both a
	''' Nothing callback and bad text therefore logs only the callback message.
	''' </summary>
	<COTLanguageFunctions(), CProperty("OnTime", "", "OmniPilot", "time, AddressOf MyOnTime")> _
	Public Shared Sub OnTime(ByVal sTime As String, ByVal delCallback As DelegateOnTime)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnTime Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnTime: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			Dim dTime As Date

			Try

				' DateTime.Parse uses the current culture. Text holding only a time, such as
				' "14:30", yields today's date at that time. A Nothing string throws
				' ArgumentNullException, which the inner Catch does not handle.
				dTime = DateTime.Parse(sTime)

			Catch oe As FormatException

				' Only a parse FormatException lands here; it is logged as critical and nothing is
				' subscribed.
				_LogActionOP(TL("OT.OnTime: String '%1' not recognized as a valid time!", sTime), _CMisc.enuLogImportance.enuCritical)
				Exit Sub

			End Try

			' The parsed date and time go to the host delegate unchanged.
			mdelSubscribeOnTime(True, dTime, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Mirrors the string OnTime: same callback check, same culture-dependent parse, then a call to
	''' the host delegate with bSubscribe False.
	''' </summary>
	<CProperty("RemoveOnTime", "", "OmniPilot", "time, AddressOf MyOnTime"), _
	COTLanguageFunctions()> Public Shared Sub RemoveOnTime(ByVal sTime As String, ByVal delCallback As DelegateOnTime)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnTime Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnTime: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			Dim dTime As DateTime

			Try

				' A time-only string again gets the current date, so the value built here depends
				' on the day this line runs.
				dTime = DateTime.Parse(sTime)

			Catch oe As FormatException

				_LogActionOP(TL("OT.RemoveOnTime: String '%1' not recognized as a valid time!", sTime), _CMisc.enuLogImportance.enuCritical)
				Exit Sub

			End Try

			mdelSubscribeOnTime(False, dTime, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' DateTime overload: no parsing step, so the value goes to the host delegate exactly as given.
	''' A String argument selects the overload above instead.
	''' </summary>
	<COTLanguageFunctions(), CProperty("OnTime", "", "OmniPilot", "time, AddressOf MyOnTime")> Public Shared Sub OnTime(ByVal dTime As DateTime, ByVal delCallback As DelegateOnTime)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnTime Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnTime: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' Any DateTime is forwarded, including one already in the past; this method does not
			' check the value.
			mdelSubscribeOnTime(True, dTime, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' DateTime overload of RemoveOnTime: it checks only the host delegate and the callback before
	''' unsubscribing.
	''' </summary>
	<COTLanguageFunctions(), CProperty("RemoveOnTime", "", "OmniPilot", "time, AddressOf MyOnTime")> Public Shared Sub RemoveOnTime(ByVal dTime As DateTime, ByVal delCallback As DelegateOnTime)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnTime Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnTime: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False asks the host delegate to remove the callback for this exact DateTime.
			mdelSubscribeOnTime(False, dTime, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Callback type for new signals; the host supplies the symbol and the signal objects.
	''' </summary>
	Public Delegate Sub DelegateOnSignal(ByVal oSymbol As SymbolObject, ByVal oSignal As SignalObject)
	''' <summary>
	''' Subscribes the callback for every new signal; there is no event-type argument.
	''' </summary>
	<COTLanguageFunctions(), CProperty("OnSignal", "", "OmniPilot", "AddressOf MyOnSignal")> _
	Public Shared Sub OnSignal(ByVal delCallback As DelegateOnSignal)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnNewSignal Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnSignal: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' True registers the callback for new signals.
			mdelSubscribeOnNewSignal(True, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Unsubscribes a signal callback after the same host-delegate and callback checks as OnSignal.
	''' </summary>
	<COTLanguageFunctions(), CProperty("RemoveOnSignal", "", "OmniPilot", "AddressOf MyOnSignal")> Public Shared Sub RemoveOnSignal(ByVal delCallback As DelegateOnSignal)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnNewSignal Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnSignal: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False asks the host delegate to remove the signal callback.
			mdelSubscribeOnNewSignal(False, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Callback type shared by the order subscriptions in this class; each receives the symbol and
	''' the order.
	''' </summary>
	Public Delegate Sub DelegateOnOrder(ByVal oSymbol As SymbolObject, ByVal oOrder As OrderObject)
	''' <summary>
	''' Subscribes to executed orders only; the event type is fixed by this method, not chosen by
	''' the caller.
	''' </summary>
	<COTLanguageFunctions(), CProperty("OnOrderExecuted", "", "OmniPilot", "AddressOf MyOnOrderExecuted")> _
	Public Shared Sub OnOrderExecuted(ByVal delCallback As DelegateOnOrder)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnOrder Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnOrderExecuted: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' Passes _OrderExecuted so the host delegate can tell this apart from a
			' submitted-order subscription made with the same callback type.
			mdelSubscribeOnOrder(True, delCallback, _enumOrderEventType._OrderExecuted)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Removes the callback only for _OrderExecuted; the same callback registered through
	''' OnOrderSubmitted is sent with a different event type.
	''' </summary>
	<COTLanguageFunctions(), CProperty("RemoveOnOrderExecuted", "", "OmniPilot", "AddressOf MyOnOrderExecuted")> Public Shared Sub RemoveOnOrderExecuted(ByVal delCallback As DelegateOnOrder)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnOrder Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnOrderExecuted: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False together with _OrderExecuted selects the subscription to remove.
			mdelSubscribeOnOrder(False, delCallback, _enumOrderEventType._OrderExecuted)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Same flow as OnOrderExecuted, except the event type passed is _OrderSubmitted.
	''' </summary>
	<COTLanguageFunctions(), CProperty("OnOrderSubmitted", "", "OmniPilot", "AddressOf MyOnOrderSubmitted")> _
	Public Shared Sub OnOrderSubmitted(ByVal delCallback As DelegateOnOrder)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnOrder Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnOrderSubmitted: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' True together with _OrderSubmitted selects the submitted-order event.
			mdelSubscribeOnOrder(True, delCallback, _enumOrderEventType._OrderSubmitted)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Removes a submitted-order callback; the event type must match the one OnOrderSubmitted
	''' passed.
	''' </summary>
	<COTLanguageFunctions(), CProperty("RemoveOnOrderSubmitted", "", "OmniPilot", "AddressOf MyOnOrderSubmitted")> Public Shared Sub RemoveOnOrderSubmitted(ByVal delCallback As DelegateOnOrder)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnOrder Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnOrderSubmitted: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False together with _OrderSubmitted selects the subscription to remove.
			mdelSubscribeOnOrder(False, delCallback, _enumOrderEventType._OrderSubmitted)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Callback type for alerts; the host supplies the symbol and the alert objects.
	''' </summary>
	Public Delegate Sub DelegateOnAlert(ByVal oSymbol As SymbolObject, ByVal oAlert As AlertObject)
	''' <summary>
	''' Subscribes an alert callback. There is only one alert kind, so no event type is passed.
	''' </summary>
	<CProperty("OnAlert", "", "OmniPilot", "AddressOf MyOnAlert"), COTLanguageFunctions()> Public Shared Sub OnAlert(ByVal delCallback As DelegateOnAlert)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnAlert Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnAlert: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' True registers the alert callback.
			mdelSubscribeOnAlert(True, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Unsubscribes an alert callback after the same checks as OnAlert.
	''' </summary>
	<CProperty("RemoveOnAlert", "", "OmniPilot", "AddressOf MyOnAlert"), COTLanguageFunctions()> Public Shared Sub RemoveOnAlert(ByVal delCallback As DelegateOnAlert)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnAlert Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnAlert: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False asks the host delegate to remove the alert callback.
			mdelSubscribeOnAlert(False, delCallback)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Callback type for broker events; it receives only a broker string, not a symbol.
	''' </summary>
	Public Delegate Sub DelegateOnBroker(ByVal sBroker As String)
	''' <summary>
	''' Subscribes to broker connections by passing _BrokerConnected to the shared broker delegate.
	''' </summary>
	<CProperty("OnBrokerConnected", "", "OmniPilot", "AddressOf MyOnBrokerConnected"), COTLanguageFunctions()> Public Shared Sub OnBrokerConnected(ByVal delCallback As DelegateOnBroker)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnBroker Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnBrokerConnected: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' True together with _BrokerConnected selects the connection event.
			mdelSubscribeOnBroker(True, delCallback, _enumBrokerEventType._BrokerConnected)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Removes a connection callback; a callback also registered for disconnection goes out with a
	''' different event type.
	''' </summary>
	<CProperty("RemoveOnBrokerConnected", "", "OmniPilot", "AddressOf MyOnBrokerConnected"), COTLanguageFunctions()> Public Shared Sub RemoveOnBrokerConnected(ByVal delCallback As DelegateOnBroker)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnBroker Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnBrokerConnected: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False together with _BrokerConnected selects the subscription to remove.
			mdelSubscribeOnBroker(False, delCallback, _enumBrokerEventType._BrokerConnected)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Same flow as OnBrokerConnected, except the event type passed is _BrokerDisconnected.
	''' </summary>
	<CProperty("OnBrokerDisconnected", "", "OmniPilot", "AddressOf MyOnBrokerDisconnected"), COTLanguageFunctions()> Public Shared Sub OnBrokerDisconnected(ByVal delCallback As DelegateOnBroker)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnBroker Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnBrokerDisconnected: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' True together with _BrokerDisconnected selects the disconnection event.
			mdelSubscribeOnBroker(True, delCallback, _enumBrokerEventType._BrokerDisconnected)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Removes a disconnection callback; the event type must match the one OnBrokerDisconnected
	''' passed.
	''' </summary>
	<COTLanguageFunctions(), CProperty("RemoveOnBrokerDisconnected", "", "OmniPilot", "AddressOf MyOnBrokerDisconnected")> Public Shared Sub RemoveOnBrokerDisconnected(ByVal delCallback As DelegateOnBroker)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnBroker Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnBrokerDisconnected: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False together with _BrokerDisconnected selects the subscription to remove.
			mdelSubscribeOnBroker(False, delCallback, _enumBrokerEventType._BrokerDisconnected)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Callback type shared by the position opened and closed subscriptions; each receives the
	''' symbol and the position.
	''' </summary>
	Public Delegate Sub DelegateOnPosition(ByVal oSymbol As SymbolObject, ByVal oPosition As PositionObject)
	''' <summary>
	''' "Opened" is sent to the host delegate as _PositionAdded.
	''' </summary>
	<COTLanguageFunctions(), CProperty("OnPositionOpened", "", "OmniPilot", "AddressOf MyOnPositionOpened")> _
	Public Shared Sub OnPositionOpened(ByVal delCallback As DelegateOnPosition)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnPosition Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnPositionOpened: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' True together with _PositionAdded selects the opened-position event.
			mdelSubscribeOnPosition(True, delCallback, _enumPositionEventType._PositionAdded)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Removes an opened-position callback using the same _PositionAdded event type that
	''' OnPositionOpened sends.
	''' </summary>
	<COTLanguageFunctions(), CProperty("RemoveOnPositionOpened", "", "OmniPilot", "AddressOf MyOnPositionOpened")> _
	Public Shared Sub RemoveOnPositionOpened(ByVal delCallback As DelegateOnPosition)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnPosition Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnPositionOpened: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False together with _PositionAdded selects the subscription to remove.
			mdelSubscribeOnPosition(False, delCallback, _enumPositionEventType._PositionAdded)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' "Closed" is sent to the host delegate as _PositionRemoved.
	''' </summary>
	<CProperty("OnPositionClosed", "", "OmniPilot", "AddressOf MyOnPositionClosed"), COTLanguageFunctions()> _
	Public Shared Sub OnPositionClosed(ByVal delCallback As DelegateOnPosition)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnPosition Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.OnPositionClosed: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' True together with _PositionRemoved selects the closed-position event.
			mdelSubscribeOnPosition(True, delCallback, _enumPositionEventType._PositionRemoved)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

	''' <summary>
	''' Removes a closed-position callback using the same _PositionRemoved event type that
	''' OnPositionClosed sends.
	''' </summary>
	<COTLanguageFunctions(), CProperty("RemoveOnPositionClosed", "", "OmniPilot", "AddressOf MyOnPositionClosed")> _
	Public Shared Sub RemoveOnPositionClosed(ByVal delCallback As DelegateOnPosition)

		Dim strNativeErrorInfo As String = String.Empty

		Try

			If mdelSubscribeOnPosition Is Nothing Then Return

			If delCallback Is Nothing Then
				_LogActionOP(TL("OT.RemoveOnPositionClosed: Callback (nothing) is not valid!"), _CMisc.enuLogImportance.enuCritical)
				Exit Sub
			End If

			' False together with _PositionRemoved selects the subscription to remove.
			mdelSubscribeOnPosition(False, delCallback, _enumPositionEventType._PositionRemoved)

		Catch ex As Exception When _
		modOTError.FilterNativeException(IntPtr.Zero, strNativeErrorInfo)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeErrorInfo, False)

		Finally

			' nothing...

		End Try

	End Sub

End Class
