' Keeps IAccount objects in a dictionary keyed by account name, guarded by one
' ReaderWriterLockSlim. Lookups take the read lock, changes take the write lock, and each lock is
' released in a Finally block, so an exception cannot leave it held. The default account is not
' stored here but as a flag on each account: SetDefaultAccount clears every flag and then sets
' one, and the DefaultAccount getter scans for a set flag. Names and accounts are handed out as
' fresh arrays or lists, never as the dictionary itself.
Imports ZenveLor


Public Class CAccountCollection
	Implements IAccountCollection

	'holds the collection of accounts
	Private mcolAccounts As Dictionary(Of String, IAccount)
	''' <summary>
	''' Created with the default no-recursion policy, so a method holding the lock must not call
	''' another member of this class on the same thread, or the second Enter call throws.
	''' </summary>
	Private moAccountsLock As System.Threading.ReaderWriterLockSlim

	Public Sub New()
		mcolAccounts = New Dictionary(Of String, IAccount)
		moAccountsLock = New System.Threading.ReaderWriterLockSlim()
	End Sub


	''' ============================================================================
	''' <summary>Adds an Account to the collection identified by the given name</summary>
	''' ============================================================================
	Private Sub IAccountCollection_AddAccount(ByVal sAccountName As String, ByVal oAccount As IAccount) Implements IAccountCollection.AddAccount

		moAccountsLock.EnterWriteLock()
		Try
			' A duplicate name is ignored and the account already stored is kept, so adding the
			' same name twice does not throw.
			If (Not mcolAccounts.ContainsKey(sAccountName)) Then
				mcolAccounts.Add(sAccountName, oAccount)
			End If
		Finally
			moAccountsLock.ExitWriteLock()
		End Try

	End Sub

	''' ============================================================================
	''' <summary>Once all the accounts have been serialized into the collection this
	''' method is called to clean them up.</summary>
	''' ============================================================================
	Private Sub IAccountCollection_ClearAccounts() Implements IAccountCollection.ClearAccounts

		moAccountsLock.EnterWriteLock()
		Try
			mcolAccounts.Clear()
		Finally
			moAccountsLock.ExitWriteLock()
		End Try

	End Sub

	''' ============================================================================
	''' <summary>Returns true if the collection contains the given Account</summary>
	''' ============================================================================
	Private Function IAccountCollection_ContainsAccount(ByVal sAccountName As String) As Boolean Implements IAccountCollection.ContainsAccount

		moAccountsLock.EnterReadLock()
		Try
			Return mcolAccounts.ContainsKey(sAccountName)
		Finally
			moAccountsLock.ExitReadLock()
		End Try

	End Function

	''' ============================================================================
	''' <summary>Removes the Account identified by the given name from the collection</summary>
	''' ============================================================================
	Private Sub IAccountCollection_RemoveAccount(ByVal sAccountName As String) Implements IAccountCollection.RemoveAccount

		moAccountsLock.EnterWriteLock()
		Try
			' Removing a name that is not present does nothing.
			If (mcolAccounts.ContainsKey(sAccountName)) Then
				mcolAccounts.Remove(sAccountName)
			End If
		Finally
			moAccountsLock.ExitWriteLock()
		End Try

	End Sub

	''' ============================================================================
	''' <summary>Copies the account names into the given array and returns the number
	''' of accounts in the collection.</summary>
	''' ============================================================================
	Private Function IAccountCollection_GetAccountNames(ByRef asAccountNames() As String) As Integer Implements IAccountCollection.GetAccountNames

		Dim lNumAcoounts As Integer

		moAccountsLock.EnterReadLock()
		Try
			' When the collection is empty, the caller's array is left as it was (possibly
			' Nothing) and 0 is returned, so callers should trust the returned count rather than
			' the array.
			If (mcolAccounts.Count > 0) Then
				' With 3 accounts this gives indices 0 to 2, which exactly fits the key copy that
				' follows.
				ReDim asAccountNames(mcolAccounts.Count - 1)
				mcolAccounts.Keys.CopyTo(asAccountNames, 0)
			End If

			' The count is read under the same lock as the copy, so it always matches the array
			' length.
			lNumAcoounts = mcolAccounts.Count
		Finally
			moAccountsLock.ExitReadLock()
		End Try

		Return lNumAcoounts

	End Function

	''' ============================================================================
	''' <summary>Sets the given account as the default account</summary>
	''' ============================================================================
	Private Function IAccountCollection_SetDefaultAccount(ByVal sAccountName As String) As Boolean Implements IAccountCollection.SetDefaultAccount

		Dim oAcoount As IAccount

		moAccountsLock.EnterWriteLock()
		Try
			' An unknown name leaves every flag unchanged and falls through to return False, the
			' Boolean default.
			If (mcolAccounts.ContainsKey(sAccountName)) Then
				' Clearing every flag before setting one keeps a single default: with A as
				' default, calling this for B clears A and then flags B.
				For Each oAcoount In mcolAccounts.Values
					oAcoount.DefaultAccount = False
				Next oAcoount

				oAcoount = mcolAccounts.Item(sAccountName)
				oAcoount.DefaultAccount = True
				Return True
			End If
		Finally
			moAccountsLock.ExitWriteLock()
		End Try

	End Function

	Private Property IAccountCollection_Item(ByVal sAccountName As String) As IAccount Implements IAccountCollection.Account
		Get
			moAccountsLock.EnterReadLock()
			Try
				If mcolAccounts.ContainsKey(sAccountName) Then
					Return mcolAccounts(sAccountName)
				End If

				Return Nothing
			Finally
				moAccountsLock.ExitReadLock()
			End Try
		End Get
		Set(ByVal value As IAccount)
			moAccountsLock.EnterWriteLock()
			Try
				' The setter only replaces an existing entry, so an unknown name is ignored and an
				' account can't be added this way.
				If mcolAccounts.ContainsKey(sAccountName) Then
					mcolAccounts(sAccountName) = value
				End If
			Finally
				moAccountsLock.ExitWriteLock()
			End Try
		End Set
	End Property

	''' ============================================================================
	''' <summary>Returns the accounts in the collection as a list.</summary>
	''' ============================================================================
	Private ReadOnly Property IAccountCollection_Accounts() As System.Collections.Generic.List(Of IAccount) Implements IAccountCollection.Accounts
		Get
			Dim lstOfAccounts As New List(Of IAccount)

			moAccountsLock.EnterReadLock()
			Try
				If (mcolAccounts.Count > 0) Then
					' The list is a separate copy, so a caller adding to or removing from it does
					' not change the collection.
					lstOfAccounts.AddRange(mcolAccounts.Values)
				End If
			Finally
				moAccountsLock.ExitReadLock()
			End Try

			Return lstOfAccounts
		End Get
	End Property

	''' ============================================================================
	''' <summary>Returns the default Account from the collection</summary>
	''' ============================================================================
	Private ReadOnly Property IAccountCollection_DefaultAccount() As IAccount Implements IAccountCollection.DefaultAccount

		Get
			Dim oAccount As IAccount

			moAccountsLock.EnterReadLock()
			Try
				' Returns the first flagged account in dictionary enumeration order, or Nothing
				' when no account is flagged.
				For Each oAccount In mcolAccounts.Values
					If (oAccount.DefaultAccount = True) Then
						Return oAccount
					End If
				Next oAccount
			Finally
				moAccountsLock.ExitReadLock()
			End Try

			Return Nothing
		End Get

	End Property

	''' ============================================================================
	''' <summary>Returns the number of accounts in the collection</summary>
	''' ============================================================================
	Private ReadOnly Property IAccountCollection_NumAccounts() As Integer Implements IAccountCollection.NumAccounts

		Get
			moAccountsLock.EnterReadLock()
			Try
				Return mcolAccounts.Count
			Finally
				moAccountsLock.ExitReadLock()
			End Try
		End Get

	End Property

End Class
