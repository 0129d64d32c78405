''' <summary>
''' Keeps broker clients keyed by broker name. The Default Client property indexes by name, and
''' Clients returns them all as an array.
''' </summary>
<System.Runtime.InteropServices.Guid("BBFA9DC9-E485-46CB-A363-BE6E322F5B44")> _
Public Interface IBrokerClientCollection
    Sub ClearClients()
    Sub RemoveClient(ByVal sBrokerName As String)
    Function ContainsClient(ByVal sBrokerName As String) As Boolean
    Sub AddClient(ByVal sBrokerName As String, ByVal oBrokerClient As IBrokerClient)
    Default Property Client(ByVal sBrokerName As String) As IBrokerClient
    ReadOnly Property Clients() As IBrokerClient()
    ReadOnly Property NumClients() As Integer

End Interface
