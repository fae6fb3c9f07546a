' Holds accounts keyed by name, one of which can be marked as the default. The name is what add,
' remove, lookup and SetDefaultAccount all go by, and Accounts gives the entries as a generic
' list.
Option Explicit On
<System.Runtime.InteropServices.Guid("8E225F37-20AE-4CD9-8A7C-98B11DBD914B")> Public Interface IAccountCollection

	Sub ClearAccounts()

	Sub RemoveAccount(ByVal sAccountName As String)

	Function ContainsAccount(ByVal sAccountName As String) As Boolean

	Sub AddAccount(ByVal sAccountName As String, ByVal oAccount As IAccount)

	''' <summary>
	''' The array is passed ByRef so the implementation can allocate or resize it for the caller.
	''' </summary>
	Function GetAccountNames(ByRef asAccountNames() As String) As Integer

	Function SetDefaultAccount(ByVal sAccountName As String) As Boolean

	Default Property Account(ByVal sAccountName As String) As IAccount

	ReadOnly Property DefaultAccount() As IAccount

    ReadOnly Property Accounts() As System.Collections.Generic.List(Of IAccount)

	ReadOnly Property NumAccounts() As Integer

End Interface
