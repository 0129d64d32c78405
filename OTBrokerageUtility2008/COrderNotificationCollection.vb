Option Strict On
Option Explicit On

Imports AlbeTix.enuPeriodicity
Imports AlbeTix.enuSymbolType

''' <summary>
''' Notifications are stored under a string built by Key, so there is at most one notice per
''' key.
''' </summary>
Public Class COrderNotificationCollection
	Inherits System.Collections.DictionaryBase
	Implements AlbeTix.IOrderNotificationCollection

	' This is settable by the framework so the element on the right side can be dynamic depending upon your needs. If
	' you normally care about order of items added to the map, then you'll want to create a date-based key and if you
	' don't care about the end elements order, then you'll want to settle for just the other elements in the map. Note
	' that it is not necessary to set it once. It can be set many times throughout the life of the object.
	Private mbUseDateInKey As Boolean

	''' <summary>
	''' The insert, set and remove hooks do nothing, and OnGet returns the stored value
	''' unchanged. No validation happens on any change.
	''' </summary>
	Protected Overrides Sub OnInsert(ByVal oKey As Object, ByVal oValue As Object)
	End Sub

	Protected Overrides Sub OnSet(ByVal oKey As Object, ByVal oOldValue As Object, ByVal oNewValue As Object)
	End Sub

	Protected Overrides Sub OnRemove(ByVal oKey As Object, ByVal oValue As Object)
	End Sub

	Protected Overrides Function OnGet(ByVal oKey As Object, ByVal oCurrentValue As Object) As Object
		OnGet = oCurrentValue
	End Function

	Private Sub ClearNotifications() Implements AlbeTix.IOrderNotificationCollection.ClearNotifications
		'As we're a DictionaryBase derived class, we get this by default
		Me.Clear()
	End Sub

	''' <summary>
	''' Removing a key that is not present does nothing.
	''' </summary>
	Private Sub RemoveNotification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal dDate As Date) Implements AlbeTix.IOrderNotificationCollection.RemoveNotification
		Dim sKey As String

		'Get the key for the notice
		sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)

		'See if we have this notice in the notice dictionary
		If Me.Dictionary.Contains(sKey) Then
			'We have the notice in the dictionary
			Me.Dictionary.Remove(sKey)
		End If
	End Sub

	Private Function ContainsNotification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal dDate As Date) As Boolean Implements AlbeTix.IOrderNotificationCollection.ContainsNotification
		Dim sKey As String

		sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)

		'See if we have this notice in the notice dictionary
		Return Me.Dictionary.Contains(sKey)
	End Function

	''' <summary>
	''' The key is taken from the notice's fields at the moment it is added. Changing those
	''' fields afterwards does not move the entry.
	''' </summary>
	Private Sub AddNotification(ByVal oNotification As AlbeTix.IOrderNotification) Implements AlbeTix.IOrderNotificationCollection.AddNotification
		Dim sKey As String

		'Get the key for the notice
		sKey = Key(oNotification.AccountName, oNotification.Symbol, oNotification.Country, oNotification.Exchange, oNotification.SymbolType, oNotification.Date)

		'See if we have this notice in the notice dictionary.  We have to check
		' for this BEFORE we call Add which will throw an exception if the key
		' is already present
		If Me.Dictionary.Contains(sKey) Then
			'We have the notice in the dictionary
			Me.Dictionary.Remove(sKey)
		End If

		'Add the notice
		Me.Dictionary.Add(sKey, oNotification)
	End Sub

	''' <summary>
	''' Account names match without regard to case. When nothing matches the result is Nothing,
	''' not an empty array.
	''' </summary>
	Private Function NotificationsByAccount(ByVal sAccountName As String) As AlbeTix.IOrderNotification() Implements AlbeTix.IOrderNotificationCollection.NotificationsByAccount
		Dim notices As AlbeTix.IOrderNotification() = Nothing

		Dim i As Integer

		For Each notice As AlbeTix.IOrderNotification In Me.Dictionary.Values
			If StrComp(notice.AccountName, sAccountName, CompareMethod.Text) = 0 Then
				ReDim Preserve notices(i)
				notices(i) = notice
				i = i + 1
			End If
		Next

		Return notices
	End Function

	''' <summary>
	''' The getter returns Nothing for a missing key.
	''' </summary>
	Private Property OrderNotifications_Item(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal dDate As Date) As AlbeTix.IOrderNotification Implements AlbeTix.IOrderNotificationCollection.Item, AlbeTix.IOrderNotificationCollection.Notification
		Get
			Dim sKey As String = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)

			If Me.Dictionary.Contains(sKey) Then
				Return CType(Me.Dictionary.Item(sKey), AlbeTix.IOrderNotification)
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal Value As AlbeTix.IOrderNotification)
			Dim sKey As String = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)

			' The setter only replaces an existing entry. It never adds a new one.
			If Me.Dictionary.Contains(sKey) Then
				Me.Dictionary.Item(sKey) = Value
			End If
		End Set
	End Property

	Private ReadOnly Property OrderNotifications_Notifications() As AlbeTix.IOrderNotification() Implements AlbeTix.IOrderNotificationCollection.Notifications
		Get
			' Ok, frankly, this is brain-dead however I clearly haven't created as good
			' an OO structure as you could in NET...  I need to look into how the NET
			' collections work and see if I can improve upon them in NET.
			' To ensure the integrity of the returned array of pointers, we need
			' to lock this dictionary object until we are sure they are safely
			' copied into the array of pointers. So that others can't screw up at least
			' the items we are going to return, we will lock the dictionary until we
			' are sure the items are safely in the array to which we are going to
			' pass a copy of the pointers.

			' Seems prudent to lock until we are sure the pointers we get are valid.
			SyncLock Me.Dictionary
				' With an empty dictionary this becomes ReDim(-1), a zero-length array.
				' SyncLock only holds off other code that locks the same Dictionary object.
				ReDim OrderNotifications_Notifications(Me.Dictionary.Count - 1)
				Me.Dictionary.Values.CopyTo(CType(OrderNotifications_Notifications, Array), 0)
			End SyncLock
		End Get
	End Property

	Private ReadOnly Property OrderNotifications_NumNotifications() As Integer Implements AlbeTix.IOrderNotificationCollection.NumNotifications
		Get
			OrderNotifications_NumNotifications = Me.Dictionary.Count
		End Get
	End Property

	Private Function Key(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal dDate As Date) As String
		'
		'With date, this creates a chronological based collection. Without date, the elements
		' are not guaranteed to remain in any particular order. So, it is based upon how you
		' need your collection's elements to be retrieved.

		Dim sKey As String

		' Keys already stored keep the form they were built with. After mbUseDateInKey
		' changes, lookups find only the entries added under the same setting. Without the
		' date, notices that differ only by date share one key, so adding one replaces the
		' other.
		If mbUseDateInKey Then
			' The date is added with dDate.ToString, which uses the current culture's format.
			' The same date can therefore give different keys under different culture
			' settings.
			sKey = sAccountName & "-" _
			 & sSymbol & "-" _
			 & sCountry & "-" _
			 & sExchange & "-" _
			 & CStr(nSymbolType) & "-" _
			 & dDate.ToString
		Else
			' CStr of the enum gives its numeric value. For example, account "ACC", symbol
			' "IBM", country "US", exchange "NYSE" and a type of value 1 give
			' "ACC-IBM-US-NYSE-1".
			sKey = sAccountName & "-" _
			 & sSymbol & "-" _
			 & sCountry & "-" _
			 & sExchange & "-" _
			 & CStr(nSymbolType)
		End If

		Return (sKey)
	End Function
End Class
