' Declares order-notification callbacks, one Sub per event, each taking an IOrder rather than an
' IOrderNotification, plus a Name property. IOTUtility inherits this interface.
Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

<Guid("ED4028DB-EAF4-4179-AA02-48F6DC62401A")> _
Public Interface IOrderNotificationEventsNotify
    Sub OrderNotificationSubmitted(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderNotificationAcknowledged(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderNotificationRemoved(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderNotificationHistoryAdded(ByVal oOrder As AlbeTix.IOrder)
    ''' <summary>
    ''' Uses Deleted where IOrderEventsNotify uses Removed for history.
    ''' </summary>
    Sub OrderNotificationHistoryDeleted(ByVal oOrder As AlbeTix.IOrder)
    ReadOnly Property Name() As String

End Interface
