''' <summary>
''' Holds broker clients keyed by broker name. It supports add, remove, lookup and a Default
''' indexer, and gives the clients as an array along with their count.
''' </summary>
<System.Runtime.InteropServices.Guid("83B718D8-D77E-4506-8291-1B3E7B46FF89")> Public Interface IBrokerClientCollection

  Sub ClearClients()

  Sub RemoveClient(ByVal sBrokerName As String)

  Function ContainsClient(ByVal sBrokerName As String) As Boolean

  Sub AddClient(ByVal sBrokerName As String, ByVal oBrokerClient As IBrokerClient)

  Default Property Client(ByVal sBrokerName As String) As IBrokerClient

  ReadOnly Property Clients() As IBrokerClient()
  ReadOnly Property NumClients() As Integer
End Interface
