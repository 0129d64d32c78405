''' <summary>
''' Callback for a broker's connection events, each naming the broker. The events come in two
''' parallel sets, one with and one without the Quotes prefix, and the logon events report success
''' or failure.
''' </summary>
<System.Runtime.InteropServices.Guid("E9F69640-68BA-4ACA-999E-CCA1D34783FF")> _
Public Interface IBrokerEventsNotify
    ReadOnly Property Name() As String
    Sub OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean)
    Sub OnConnect(ByVal sBroker As String)
    Sub OnDisconnect(ByVal sBroker As String)
    Sub QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean)
    Sub QuotesOnConnect(ByVal sBroker As String)
    Sub QuotesOnDisconnect(ByVal sBroker As String)

End Interface
