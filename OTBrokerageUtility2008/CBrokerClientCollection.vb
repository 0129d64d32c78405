' Keeps broker clients in a dictionary keyed by broker name and exposes them only through the
' IBrokerClientCollection interface members. The collection owns its clients: removing an entry or
' replacing it with a different object disposes the old client through the DictionaryBase hooks,
' and ClearClients disposes every client before emptying the dictionary.
Imports AlbeTix

Public Class CBrokerClientCollection
    Inherits System.Collections.DictionaryBase
    Implements IBrokerClientCollection

    ''' <summary>
    ''' A Nothing name is ignored; adding a name that is already present throws, because the
    ''' underlying Hashtable rejects duplicate keys.
    ''' </summary>
    Private Sub AddClient(ByVal sBrokerName As String, ByVal oBrokerClient As IBrokerClient) Implements IBrokerClientCollection.AddClient
        If sBrokerName Is Nothing Then Exit Sub

        With Dictionary
            .Add(sBrokerName, oBrokerClient)
        End With
    End Sub

    Private Sub ClearClients() Implements IBrokerClientCollection.ClearClients
        ' Clear goes through OnClear, not OnRemove, so stored clients are disposed here first.
        For Each oBrokerClient As IBrokerClient In Dictionary.Values
            If Not oBrokerClient Is Nothing Then oBrokerClient.Dispose()
        Next
        Me.Clear()
    End Sub

    Private Function ContainsClient(ByVal sBrokerName As String) As Boolean Implements IBrokerClientCollection.ContainsClient
        If sBrokerName Is Nothing Then Return False

        Return Dictionary.Contains(sBrokerName)
    End Function

    Protected Overrides Sub OnInsert(ByVal oKey As Object, ByVal oValue As Object)
        ' Do Nothing...
    End Sub

    Protected Overrides Sub OnSet(ByVal oKey As Object, ByVal oOldValue As Object, ByVal oNewValue As Object)
        ' Re-assigning the same instance must not dispose the client that stays stored.
        If oOldValue Is oNewValue Then Exit Sub
        Dim oBrokerClient As IBrokerClient = oOldValue

        ' remove unmanaged items
        oBrokerClient.Dispose()
        oBrokerClient = Nothing
    End Sub

    Protected Overrides Sub OnRemove(ByVal oKey As Object, ByVal oValue As Object)
        Dim oBrokerClient As IBrokerClient = oValue

        ' remove unmanaged items
        oBrokerClient.Dispose()
        oBrokerClient = Nothing
    End Sub

    ''' <summary>
    ''' Values are returned as stored.
    ''' </summary>
    Protected Overrides Function OnGet(ByVal oKey As Object, ByVal oCurrentValue As Object) As Object
        Return oCurrentValue
    End Function

    Private Sub RemoveClient(ByVal sBrokerName As String) Implements IBrokerClientCollection.RemoveClient
        If ContainsClient(sBrokerName) Then
            Dictionary.Remove(sBrokerName)
        End If
    End Sub

    ''' <summary>
    ''' The getter returns Nothing for unknown names, and the setter only replaces existing entries,
    ''' so assigning to an unknown name adds nothing.
    ''' </summary>
    Private Property Client(ByVal sBrokerName As String) As IBrokerClient Implements IBrokerClientCollection.Client
        Get
            If ContainsClient(sBrokerName) Then
                Return Dictionary.Item(sBrokerName)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As IBrokerClient)
            If ContainsClient(sBrokerName) Then
                Dictionary.Item(sBrokerName) = Value
            End If
        End Set
    End Property

    Private ReadOnly Property Clients() As IBrokerClient() Implements IBrokerClientCollection.Clients
        Get
            ' With no clients this is ReDim(-1), which gives an empty array; the element order
            ' follows the dictionary's internal order.
            ReDim Clients(Dictionary.Count - 1)
            Dictionary.Values.CopyTo(Clients, 0)
        End Get
    End Property

    Private ReadOnly Property NumClients() As Integer Implements IBrokerClientCollection.NumClients
        Get
            Return Count
        End Get
    End Property
End Class
