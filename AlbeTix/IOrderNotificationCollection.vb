' Declares a store of IOrderNotification objects keyed by six values: account, symbol, country,
' exchange, symbol type and date, each matching an IOrderNotification property. AddNotification
' takes only the object, unlike IOrderCollection.AddOrder, while RemoveNotification,
' ContainsNotification and the default Notification property take the six key parts explicitly.
Option Strict On
Option Explicit On 

Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

<Guid("455911C1-AB54-4C6F-9EB1-02DE179913A6")> _
Public Interface IOrderNotificationCollection
    Sub ClearNotifications()
    
    ''' <summary>
    ''' Because dDate is part of the key, the same account and symbol on two dates are addressed as
    ''' separate entries.
    ''' </summary>
    Sub RemoveNotification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal dDate As Date)

    Function ContainsNotification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal dDate As Date) As Boolean

    Sub AddNotification(ByVal oNotification As AlbeTix.IOrderNotification)

    Function NotificationsByAccount(ByVal sAccountName As String) As AlbeTix.IOrderNotification()

    ''' <summary>
    ''' As the default property, Notification can be read or set as c(account, symbol, country,
    ''' exchange, type, date).
    ''' </summary>
    Default Property Notification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByVal dDate As Date) As AlbeTix.IOrderNotification

    ReadOnly Property Notifications() As AlbeTix.IOrderNotification()

    ReadOnly Property NumNotifications() As Integer
    ' Members the implementers in the tree hold (aligned with them).
    Property Item(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date) As IOrderNotification
End Interface
