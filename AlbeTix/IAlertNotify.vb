''' <summary>
''' Callback a listener implements to be handed each alert that fires.
''' </summary>
<System.Runtime.InteropServices.Guid("5D590F82-1E56-4CDB-B860-1ECFEB1C1CBC")> _
    Public Interface IAlertNotify
    ReadOnly Property Name() As String
    Sub AlertFired(ByVal oAlert As IAlert)
End Interface
