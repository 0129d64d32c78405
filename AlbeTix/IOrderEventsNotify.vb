' Declares the callbacks through which order events reach a listener, one Sub per event, each
' given the affected IOrder. Only OrderSubmissionError adds a second argument, the error text.
' IOTUtility inherits this interface.
Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

<Guid("B879D231-D0A8-4175-84E2-8240E76E0640")> _
Public Interface IOrderEventsNotify

    Sub OrderSubmitted(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderAcknowledged(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderExecuted(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderReplacePlaced(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderReplaceRejected(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderRemoved(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderSubmissionError(ByVal oOrder As AlbeTix.IOrder, ByVal sError As String)
    Sub OrderHistoryAdded(ByVal oOrder As AlbeTix.IOrder)
    Sub OrderHistoryRemoved(ByVal oOrder As AlbeTix.IOrder)
    ReadOnly Property Name() As String
End Interface
