' Declares an index-addressed list of IOrder entries. AddOrder and IndexOfOrder yield an Integer,
' and RemoveOrderAt and the default Order property take one. GetOrderByNumber looks an order up by
' its order-number String instead.
Option Strict On
Option Explicit On 

Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

<Guid("C15D6D4F-0C95-4B52-9976-D5E7D63A7227")> _
Public Interface IOrderHistoryList

#Region "Methods"
    Sub ClearOrders()

    Function AddOrder(ByVal oOrderHist As AlbeTix.IOrder) As Integer

    Sub RemoveOrder(ByVal oOrderHist As AlbeTix.IOrder)

    Sub RemoveOrderAt(ByVal nIndex As Integer)

    Function IndexOfOrder(ByVal oOrderHist As AlbeTix.IOrder) As Integer

    Function GetOrderByNumber(ByVal sOrderNumber As String) As AlbeTix.IOrder

    Function OrdersByAccount(ByVal sAccountNumber As String) As AlbeTix.IOrder()
#End Region

#Region "Properties"
    ''' <summary>
    ''' The default property is keyed by an Integer here, where IOrderCollection uses the
    ''' order-number String.
    ''' </summary>
    Default Property Order(ByVal nIndex As Integer) As AlbeTix.IOrder

    ReadOnly Property Orders() As AlbeTix.IOrder()

    ReadOnly Property NumOrders() As Integer
#End Region

    ' Members the implementers in the tree hold (aligned with them).
    Property Item(ByVal nIndex As Integer) As IOrder
End Interface
