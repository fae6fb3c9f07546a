' Keeps broker clients keyed by broker name on top of DictionaryBase, and disposes a client when
' it leaves the collection: on removal, on replacement through Client, and on Clear. The interface
' members are private, so callers reach them only through IBrokerClientCollection. A Nothing name
' is ignored when adding and removing, and on lookup it gives False or Nothing.
Option Explicit On
Option Strict On
Imports System.Collections.Generic

Public Class CBrokerClientCollection
    Inherits DictionaryBase
	Implements ZenveLor.IBrokerClientCollection

#Region "Abstract Method Implementations"
	''' <summary>
	''' Nothing is validated on insert, so a Nothing client can be stored; OnClear skips such
	''' entries.
	''' </summary>
	Protected Overrides Sub OnInsert(ByVal oKey As Object, ByVal oValue As Object)

	End Sub

	''' <summary>
	''' Runs when Client's setter overwrites an entry; the old client is disposed before the new one
	''' is stored.
	''' </summary>
	Protected Overrides Sub OnSet(ByVal oKey As Object, ByVal oOldValue As Object, ByVal oNewValue As Object)
		Dim oldBroker As ZenveLor.IBrokerClient

		oldBroker = CType(oOldValue, ZenveLor.IBrokerClient)

		oldBroker.Dispose()
		oldBroker = Nothing
	End Sub

	Protected Overrides Sub OnRemove(ByVal oKey As Object, ByVal oValue As Object)
		Dim oldBroker As ZenveLor.IBrokerClient

		oldBroker = CType(oValue, ZenveLor.IBrokerClient)

		oldBroker.Dispose()
		oldBroker = Nothing
	End Sub

	''' <summary>
	''' Disposes every client before Clear empties the collection.
	''' </summary>
	Protected Overrides Sub OnClear()
		' Clients returns a fresh array, so disposing does not enumerate the live table, and the
		' entries are still present while this runs.
		For Each oBroker As ZenveLor.IBrokerClient In Clients
			If oBroker IsNot Nothing Then oBroker.Dispose()
		Next
	End Sub

	Protected Overrides Function OnGet(ByVal oKey As Object, ByVal oCurrentValue As Object) As Object
		Return oCurrentValue
	End Function
#End Region

#Region "IBrokerClientCollection Method Implementations"
	Private Sub AddClient(ByVal sBrokerName As String, ByVal oBrokerClient As ZenveLor.IBrokerClient) Implements ZenveLor.IBrokerClientCollection.AddClient
		If sBrokerName Is Nothing Then Return

		' Keys go into a hashtable with case-sensitive string matching. A duplicate name makes Add
		' throw ArgumentException and keeps the existing client.
		Dictionary.Add(sBrokerName, oBrokerClient)
	End Sub

	Private Sub ClearClients() Implements ZenveLor.IBrokerClientCollection.ClearClients
        ' DictionaryBase.Clear goes through OnClear, not OnRemove; OnClear disposes the clients.
        Clear()
	End Sub

	Private Function ContainsClient(ByVal sBrokerName As String) As Boolean Implements ZenveLor.IBrokerClientCollection.ContainsClient
		If sBrokerName Is Nothing Then Return False

		Return Dictionary.Contains(sBrokerName)
	End Function

	Private Sub RemoveClient(ByVal sBrokerName As String) Implements ZenveLor.IBrokerClientCollection.RemoveClient
		' Removal goes through OnRemove, which disposes the client; an unknown name does nothing.
		If ContainsClient(sBrokerName) Then _
		   Dictionary.Remove(sBrokerName)
	End Sub

	Private Property Client(ByVal sBrokerName As String) As ZenveLor.IBrokerClient Implements ZenveLor.IBrokerClientCollection.Client
		Get
			If ContainsClient(sBrokerName) Then
				Return CType(Dictionary.Item(sBrokerName), ZenveLor.IBrokerClient)
			End If

			Return Nothing
		End Get
		Set(ByVal Value As ZenveLor.IBrokerClient)
			' The setter only replaces an existing name and never adds a new one.
			If ContainsClient(sBrokerName) Then
				Dictionary.Item(sBrokerName) = Value
			End If
		End Set
	End Property

	Private ReadOnly Property Clients() As ZenveLor.IBrokerClient() Implements ZenveLor.IBrokerClientCollection.Clients
		Get
			' With no clients the upper bound is -1, which gives a zero-length array.
			Dim orgClients(Dictionary.Count - 1) As ZenveLor.IBrokerClient

			Dictionary.Values.CopyTo(orgClients, 0)

			Return orgClients
		End Get
	End Property

	Private ReadOnly Property NumClients() As Integer Implements ZenveLor.IBrokerClientCollection.NumClients
		Get
			Return Count
		End Get
	End Property
#End Region
End Class
