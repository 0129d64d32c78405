' Keeps order-history entries in an ArrayList and exposes them through the IOrderHistoryList
' interface, whose members are all implemented privately so callers reach them only through that
' interface. Index-based reads and removals go through ValidIndex, so an out-of-range index is
' ignored or yields Nothing. Lookups scan the whole list, either by order number ignoring case or
' by account name with case respected.
Option Strict Off
Option Explicit On

Public Class COrderHistoryList
	Inherits System.Collections.ArrayList
	Implements AlbeTix.IOrderHistoryList

	Private Sub OrderHistList_ClearOrders() Implements AlbeTix.IOrderHistoryList.ClearOrders
		Me.Clear()
	End Sub

	Private Function OrderHistList_AddOrder(ByVal oHistOrder As AlbeTix.IOrder) As Integer Implements AlbeTix.IOrderHistoryList.AddOrder
		Return Me.Add(oHistOrder)
	End Function

	Private Sub OrderHistList_RemoveOrderAt(ByVal nIndex As Integer) Implements AlbeTix.IOrderHistoryList.RemoveOrderAt
		If ValidIndex(nIndex) Then
			Me.RemoveAt(nIndex)
		End If
	End Sub

	Private Sub OrderHistList_RemoveOrder(ByVal oHistOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderHistoryList.RemoveOrder
		Me.Remove(oHistOrder)
	End Sub

	''' <summary>
	''' IndexOf already gives -1 for a missing item, so the empty-list check only skips the search;
	''' otherwise the result is the first position holding an equal order.
	''' </summary>
	Private Function OrderHistList_IndexOfOrder(ByVal oOrderHist As AlbeTix.IOrder) As Integer Implements AlbeTix.IOrderHistoryList.IndexOfOrder
		If Me.Count > 0 Then
			Return Me.IndexOf(oOrderHist)
		End If
		Return -1
	End Function

	Private Function OrderHistList_GetOrderByNumber(ByVal sOrderNumber As String) As AlbeTix.IOrder Implements AlbeTix.IOrderHistoryList.GetOrderByNumber
		' A Nothing or empty order number skips the search, and since the function then ends
		' without a Return it yields Nothing; otherwise the first order whose number matches
		' ignoring case wins, e.g. "ab12" finds "AB12".
		If (Not (sOrderNumber Is Nothing)) AndAlso (sOrderNumber.Length > 0) Then
			For Each oOrder As AlbeTix.IOrder In Me
				If StrComp(oOrder.OrderNumber, sOrderNumber, CompareMethod.Text) = 0 Then
					Return oOrder
				End If
			Next

			Return Nothing
		End If
	End Function

	Private Function OrderHistList_OrdersByAccount(ByVal sAccountName As String) As AlbeTix.IOrder() Implements AlbeTix.IOrderHistoryList.OrdersByAccount
		' Starts as a zero-length array (upper bound -1) and grows by one slot per match, so an
		' account with no orders gives an empty array rather than Nothing; unlike
		' GetOrderByNumber, case is not ignored here.
		Dim aAcctOrders(-1) As AlbeTix.IOrder
		Dim i As Integer

		For Each oOrder As AlbeTix.IOrder In Me
			If oOrder.AccountName.CompareTo(sAccountName) = 0 Then
				ReDim Preserve aAcctOrders(i)
				aAcctOrders(i) = oOrder
				i = i + 1
			End If
		Next

		Return aAcctOrders
	End Function

	Private ReadOnly Property OrderHistList_NumOrders() As Integer Implements AlbeTix.IOrderHistoryList.NumOrders
		Get
			OrderHistList_NumOrders = Me.Count
		End Get
	End Property

	Private Property OrderHistList_Item(ByVal nIndex As Integer) As AlbeTix.IOrder Implements AlbeTix.IOrderHistoryList.Item, AlbeTix.IOrderHistoryList.Order
		Get
			' An out-of-range index falls through the Get without a Return, giving Nothing instead
			' of the exception ArrayList would raise.
			If ValidIndex(nIndex) Then
				Return CType(Me.Item(nIndex), AlbeTix.IOrder)
			End If
		End Get
		Set(ByVal Value As AlbeTix.IOrder)
			Me.Item(nIndex) = Value
		End Set
	End Property

	Private ReadOnly Property OrderHistList_Orders() As AlbeTix.IOrder() Implements AlbeTix.IOrderHistoryList.Orders
		Get
			' ToArray with the IOrder type builds a new strongly typed array, so callers can
			' change that array without altering the list.
			Return CType(Me.ToArray(GetType(AlbeTix.IOrder)), AlbeTix.IOrder())
		End Get
	End Property

	Private Function ValidIndex(ByVal nIndex As Integer) As Boolean
		' True only for 0 through Count - 1; e.g. with 3 orders, indexes 0, 1 and 2 pass while 3
		' and -1 fail.
		ValidIndex = Me.Count > nIndex And nIndex >= 0
	End Function

End Class
