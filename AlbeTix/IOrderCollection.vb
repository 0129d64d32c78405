' Declares a store of IOrder objects keyed by an order-number String, with filtered views by
' account and by account plus four-part symbol key. Orders, OrdersByAccount and OrdersEx return
' arrays. OrdersExVB6 takes the same five filter arguments as OrdersEx but hands orders back
' through a ByRef array with an Integer return.
Option Strict On
Option Explicit On 

Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

<Guid("DBBF1981-AF69-4CC2-8C8B-D0FB623DD496")> _
Public Interface IOrderCollection

#Region "Methods"
    Sub ClearOrders()

    Sub RemoveOrder(ByVal sOrderNumber As String)

    Function ContainsOrder(ByVal sOrderNumber As String) As Boolean

    Function ContainsOrderEx(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean

    ''' <summary>
    ''' The key is passed separately from the order rather than read from it.
    ''' </summary>
    Sub AddOrder(ByVal sOrderNumber As String, ByVal oOrder As AlbeTix.IOrder)

    Function OrdersByAccount(ByVal sAccountName As String) As AlbeTix.IOrder()

    ''' <summary>
    ''' Fills four ByRef arrays, one per symbol key part, and returns an Integer.
    ''' </summary>
    Function GetSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As AlbeTix.enuSymbolType) As Integer
#End Region

#Region "Properties"
    ''' <summary>
    ''' As the default property, Order can be read or set as c(orderNumber) without naming it.
    ''' </summary>
    Default Property Order(ByVal sOrderNumber As String) As AlbeTix.IOrder

    ReadOnly Property Orders() As AlbeTix.IOrder()

    ''' <summary>
    ''' A read-only property that takes parameters, read as c.OrdersEx(account, symbol, country,
    ''' exchange, type).
    ''' </summary>
    ReadOnly Property OrdersEx(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As AlbeTix.IOrder()

    Function OrdersExVB6(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByRef aoOrders() As AlbeTix.IOrder) As Integer

    ReadOnly Property NumOrders() As Integer

    ReadOnly Property NumOrdersByAccount(ByVal sAccountName As String) As Integer
#End Region

    ' Members the implementers in the tree hold (aligned with them).
    Property Item(ByVal sOrderNumber As String) As IOrder
End Interface
