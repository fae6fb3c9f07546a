Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports SWLiveBase
Imports dao


''' <summary>
''' Stores the accounts of one brokerage (msBroker) in the Accounts table, one row per account
''' holding Brokerage, AccountName and the serialized AccountData. Each public method returns
''' quietly when the database is not set and logs errors instead of throwing them, so callers get no
''' failure signal.
''' </summary>
Public Class CAccountDatabase
	Implements IDisposable

	Private Const ACCOUNTS_TABLE As String = "Accounts"

	'define the datbase query names
	Private Const QUERYDEF_DELETE As String = "_DELETE"
	''' <summary>
	''' These suffixes are appended to ACCOUNTS_TABLE to name the stored querydefs, giving
	''' "Accounts_DELETE" and "Accounts_DELETE_ALL".
	''' </summary>
	Private Const QUERYDEF_DELETE_ALL As String = "_DELETE_ALL"

	''' <summary>When running in Game Mode, (Or simulation in the examiner) this is the account name used</summary>
	Private Const GAME_MODE_ACCOUNT_NAME As String = "GAME_MODE"
	''' <summary>When running in Lab Mode this is the account name used.</summary>
	Private Const LAB_MODE_ACCOUNT_NAME As String = "SimulationMode"

	'links to the database where the accounts are stored
	Private msBroker As String
	Private moBrokerageDB As dao.Database


	''' <summary>
	''' The tables of sBroker in oBrokerageDB; the stored delete queries are made again.
	''' </summary>
	Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As dao.Database)
		msBroker = sBroker
		moBrokerageDB = oBrokerageDB
		SetupQueryDefs()
	End Sub

	''' ============================================================================
	''' <summary>Destructor</summary>
	''' ============================================================================
	Public Sub Dispose() Implements IDisposable.Dispose

		Const sPROC As String = "CAccountDatabase::Dispose"
		Dim sNative As String = String.Empty

		Try

			' Once the reference is dropped, every later Load, Add, Update, Remove or RemoveAll
			' exits at its Nothing check.
			moBrokerageDB = Nothing
			GC.SuppressFinalize(Me)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

		End Try

	End Sub

	''' ============================================================================
	''' <summary>Serializes the accounts from the database into the given collection of accounts</summary>
	''' ============================================================================
	Public Sub Load(ByVal colAccounts As IAccountCollection)

		Const sPROC As String = "CAccountDatabase::Load[1 Param]"
		Dim sNative As String = String.Empty

		Try

			'if the database is not correctly initialized, then we jsut have to exit
			If (moBrokerageDB Is Nothing) Then Exit Sub
			' A Nothing collection exits before ClearAccounts, so nothing is changed. The clear
			' that follows matters because AddAccount ignores names already present, and stale
			' in-memory accounts would otherwise shadow the stored rows.
			If (colAccounts Is Nothing) Then Exit Sub

			'reset the collection
			colAccounts.ClearAccounts()

			'we select all available Accounts here(s)
			Dim oQuery As QueryDef
			' Filtering on Brokerage keeps out the accounts of other brokerages that share the
			' table; the name is bound as a parameter, not concatenated into the SQL.
			oQuery = moBrokerageDB.CreateQueryDef("", "Parameters [parBrokerage] Text; " & _
			 "Select [AccountName], [AccountData] From Accounts Where [Brokerage] = [parBrokerage]")
			oQuery.Parameters("parBrokerage").Value = msBroker

			Dim rs As dao.Recordset
			' Forward-only is enough because each row is read once and none is modified.
			rs = oQuery.OpenRecordset(dao.RecordsetTypeEnum.dbOpenForwardOnly)

			'iterate through the recordset
			Dim oAccount As IAccount
			Dim brReader As System.IO.BinaryReader
			While (rs.EOF = False)

				Dim sName As String
				sName = CStr(rs.Fields("AccountName").Value)
				brReader = CDBUtils.ReadBinaryData(rs.Fields("AccountData"))

				' A fresh CAccount is built for each row. If two rows share a name, only the first
				' is kept, because AddAccount ignores duplicates.
				oAccount = New CAccount

				'now let the Account deserialize itself
				oAccount.FromBinary(brReader)

				'finally we can add it to the collection
				colAccounts.AddAccount(sName, oAccount)
				brReader.Close()

				rs.MoveNext()
			End While
			rs.Close()
			oQuery.Close()

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

		End Try

	End Sub

	''' ============================================================================
	''' <summary>Adds one account to the database.</summary>
	''' ============================================================================
	Public Sub Add(ByVal oAccount As IAccount)

		Const sPROC As String = "CAccountDatabase::Add"
		Dim sNative As String = String.Empty

		Try

			'if the database is not correctly initialized, then we jsut have to exit
			If (moBrokerageDB Is Nothing) Then Exit Sub

			'dont add it if there is nothing to add
			If (oAccount Is Nothing) Then Exit Sub

			' An account already stored under this brokerage and name is edited in place instead
			' of being added a second time; its row is replaced only when Update succeeds, so a
			' failure before that keeps the stored account.
			Dim oQuery As QueryDef
			oQuery = moBrokerageDB.CreateQueryDef("", "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
			 "Select * From Accounts Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName]")
			oQuery.Parameters("parBrokerage").Value = msBroker
			oQuery.Parameters("parAccountName").Value = oAccount.AccountName

			'open the recordset to insert the new account
			Dim rs As Recordset
			' A dynaset is needed because AddNew and Update require an updatable recordset.
			rs = oQuery.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)

			'write the binary data to a binary writer
			Dim oStream As System.IO.MemoryStream
			oStream = New System.IO.MemoryStream
			Dim oWriter As New System.IO.BinaryWriter(oStream)

			'Write the account object to the binarywriter
			oAccount.ToBinary(oWriter)

			'create a new empty record, or edit the stored one
			If rs.EOF Then rs.AddNew() Else rs.Edit()

			' Brokerage must be set because Load and both delete queries filter on it; without it
			' the row would never be found again.
			rs.Fields("Brokerage").Value = msBroker

			'Now set the values for the brokerage & account name
			rs.Fields("AccountName").Value = oAccount.AccountName

			'Append the binary data to the correct field
			CDBUtils.AppendBinaryData(oStream, rs.Fields("AccountData"))

			'Store the new Account
			rs.Update()
			rs.Close()

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

		End Try

	End Sub

	''' ============================================================================
	''' <summary>Updates an existing account in the database.</summary>
	''' ============================================================================
	Public Sub Update(ByVal oAccount As IAccount)

		Const sPROC As String = "CAccountDatabase::Update"
		Dim sNative As String = String.Empty

		Try

			'if the database is not correctly initialized, then we jsut have to exit
			If (moBrokerageDB Is Nothing) Then Exit Sub

			'dont add it if there is nothing to add
			If (oAccount Is Nothing) Then Exit Sub

			Dim oQuery As QueryDef
			oQuery = moBrokerageDB.CreateQueryDef("", "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
			 "Select * From Accounts Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName]")
			oQuery.Parameters("parBrokerage").Value = msBroker
			oQuery.Parameters("parAccountName").Value = oAccount.AccountName

			'open the recordset to update the account
			Dim rs As Recordset
			' Update never inserts: an account with no stored row hits EOF and nothing is written,
			' so new accounts must go through Add.
			rs = oQuery.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)

			'if there is nothing there then exit
			If (rs.EOF = True) Then GoTo _CleanUp

			'write the binary data to a binary writer
			Dim oStream As System.IO.MemoryStream
			oStream = New System.IO.MemoryStream
			Dim oWriter As New System.IO.BinaryWriter(oStream)

			'Write the Account object to the binarywriter
			oAccount.ToBinary(oWriter)

			'edit the record
			rs.Edit()

			'Now set the values for the brokerage & Account name
			rs.Fields("AccountName").Value = oAccount.AccountName

			'Append the binary data to the correct field
			CDBUtils.AppendBinaryData(oStream, rs.Fields("AccountData"))

			'Store the modified Account
			rs.Update()

_CleanUp:
			rs.Close()

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

		End Try

	End Sub

	''' ============================================================================
	''' <summary>Removes a named account form the database</summary>
	''' ============================================================================
	Public Sub Remove(ByVal sAccountName As String)

		Const sPROC As String = "CAccountDatabase::Remove"
		Dim sNative As String = String.Empty

		Try

			'if the database is not correctly initialized, then we jsut have to exit
			If (moBrokerageDB Is Nothing) Then Exit Sub

			Dim oDef As QueryDef
			' This uses the stored Accounts_DELETE querydef made by SetupQueryDefs; a name with no
			' stored row deletes nothing.
			oDef = moBrokerageDB.QueryDefs(CAccountDatabase.ACCOUNTS_TABLE & QUERYDEF_DELETE)

			oDef.Parameters("parBrokerage").Value = msBroker
			oDef.Parameters("parAccountName").Value = sAccountName
			oDef.Execute()

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

		End Try

	End Sub

	''' ============================================================================
	''' <summary>Removes all the accounts defined for the current Brokerage from the
	''' Database.</summary>
	''' ============================================================================
	Public Sub RemoveAll()

		Const sPROC As String = "CAccountDatabase::RemoveAll"
		Dim sNative As String = String.Empty

		Try

			'if the database is not correctly initialized, then we jsut have to exit
			If (moBrokerageDB Is Nothing) Then Exit Sub

			Dim oDef As QueryDef
			' Only rows for msBroker are deleted; accounts of other brokerages in the same table
			' remain.
			oDef = moBrokerageDB.QueryDefs(CAccountDatabase.ACCOUNTS_TABLE & QUERYDEF_DELETE_ALL)

			oDef.Parameters("parBrokerage").Value = msBroker
			oDef.Execute()

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

		End Try

	End Sub

	''' ============================================================================
	''' <summary>Returns the name of the Account used when the course is running in GAME MODE</summary>
	''' ============================================================================
	Public Shared ReadOnly Property GameModeAccountName() As String
		Get
			Const sPROC As String = "CAccountDatabase::GameModeAccountName"
			Dim sNative As String = String.Empty

			Try

				' Load, Update and Remove look accounts up by name, so changing this value would
				' no longer match rows already stored under the old name.
				Return GAME_MODE_ACCOUNT_NAME

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

			End Try
		End Get
	End Property

	''' ============================================================================
	''' <summary>Returns the name of the Account used when the course is running in LAB MODE</summary>
	''' ============================================================================
	Public Shared ReadOnly Property LabModeAccountName() As String
		Get
			Const sPROC As String = "CAccountDatabase::LabModeAccountName"
			Dim sNative As String = String.Empty

			Try

				Return LAB_MODE_ACCOUNT_NAME

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

			End Try
		End Get
	End Property

	''' ============================================================================
	''' <summary>Sets up the required query definitions that are used to manipulate the
	''' Account tables efficiently.
	''' </summary>
	''' ============================================================================
	Private Sub SetupQueryDefs()

		'Note:
		' we are calling this routine while creating a NEW database.
		' therefore we need to recreate the querydefs also
		ClearQueryDefs()

		'define the query
		Dim sSQLDelete As String
		Dim sSQLDeleteAll As String

		' The querydefs are cleared first because DAO cannot create a querydef under a name that
		' already exists. Both statements declare their parameters so values are bound at
		' execution, not built into the SQL.
		sSQLDelete = "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
		 "Delete From [" & modDBUtils.SQLFixup(ACCOUNTS_TABLE) & "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName];"
		sSQLDeleteAll = "Parameters [parBrokerage] Text; " & _
		 "Delete From [" & modDBUtils.SQLFixup(ACCOUNTS_TABLE) & "] Where [Brokerage] = [parBrokerage];"

		'Create the querydefs
		moBrokerageDB.CreateQueryDef(ACCOUNTS_TABLE & QUERYDEF_DELETE, sSQLDelete)
		moBrokerageDB.CreateQueryDef(ACCOUNTS_TABLE & QUERYDEF_DELETE_ALL, sSQLDeleteAll)

	End Sub

	''' ============================================================================
	''' <summary>Gets rid of old querydefs.</summary>
	''' ============================================================================
	Private Sub ClearQueryDefs()

		'kill existing querydefs
		Dim nIndex As Integer
		' The index advances only when nothing was deleted, because a delete shifts later
		' querydefs down one position and advancing would skip the next one. Names are compared
		' without regard to case.
		Do While (nIndex < moBrokerageDB.QueryDefs.Count)

			If (StrComp(moBrokerageDB.QueryDefs(nIndex).Name, CAccountDatabase.ACCOUNTS_TABLE & QUERYDEF_DELETE, CompareMethod.Text) = 0 Or StrComp(moBrokerageDB.QueryDefs(nIndex).Name, CAccountDatabase.ACCOUNTS_TABLE & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0) Then
				moBrokerageDB.QueryDefs.Delete(moBrokerageDB.QueryDefs(nIndex).Name)
			Else
				nIndex = nIndex + 1
			End If
		Loop

	End Sub
End Class
