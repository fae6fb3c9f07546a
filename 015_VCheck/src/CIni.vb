' Keeps named settings, grouped into sections of items, in an in-memory map that can be backed by
' a table in a DAO database file, and also reads and writes plain text .ini files through shared
' helpers. Initialize opens or creates the database and table, loads every row into mcolData, and
' keeps a dynaset recordset open. LoadData overloads then read only from memory, while SaveData
' overloads all pass through SaveTypedData, which updates memory and, in database mode, the
' matching row. mbDatabase selects database or memory-only behaviour, and mbExternalDatabase marks
' a caller-owned database that Cleanup must not close. Form, control, color and font helpers build
' on the typed load and save calls, and the comparison, cloning and section-copy routines work on
' the same map.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions

<System.Serializable(), ComClass("C7B399BD-51FB-4D65-A832-2F15928763C3", "2FE024C4-BDF5-41B3-9A5F-BEF5B407ACEB")> _
Partial Public Class CIni
	Implements IComparable
	Implements ISerializable
	Implements INSINI
	Implements INSDisplaySettings
	Implements IDisposable

	''' <summary>
	''' Written into the Default/Version row of every table that CreateINITable creates.
	''' </summary>
	Public Const INI_VERSION As String = "2005 R1"
	''' <summary>
	''' Section and item names of the version row seeded by CreateINITable.
	''' </summary>
	Private Const DEFAULT_SECTION As String = "Default"
	Private Const DEFAULT_ITEM_VERSION As String = "Version"

	''' <summary>
	''' kernel32's INI functions, through their stand-in (stubs/kernel32): text passes through the
	''' ANSI code page, and the answer is written into the pre-filled buffer string.
	''' </summary>
	Private Shared Function GPPS(ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
		Return Kernel32.PrivateProfile.GetPrivateProfileStringA(sSection, sItem, sDefault, lpReturnedString, nSize, lpFileName)
	End Function
	''' <summary>
	''' Writes one key in a text .ini file through the ANSI API. The result is nonzero on success
	''' and 0 on failure, which SaveStringToIni turns into an error.
	''' </summary>
	Private Shared Function WPPS(ByVal sSection As String, ByVal sItem As String, ByVal sNewValue As String, ByVal lpFileName As String) As Integer
		Return Kernel32.PrivateProfile.WritePrivateProfileStringA(sSection, sItem, sNewValue, lpFileName)
	End Function
	''' <summary>
	''' Replaces the whole section with lpString, a run of key=value entries that each end in a null
	''' character, with one extra null at the end. A result of 0 means failure.
	''' </summary>
	Private Shared Function WritePrivateProfileSection(ByVal lpAppName As String, ByVal lpString As String, ByVal lpFileName As String) As Long
		Return Kernel32.PrivateProfile.WritePrivateProfileSectionA(lpAppName, lpString, lpFileName)
	End Function

	''' <summary>
	''' Deserialization constructor that restores only the section map. Field initializers still
	''' run, so the object starts with no database, with mbDatabase False and with goDBEngine as its
	''' engine. Saves stay in memory until Initialize is called.
	''' </summary>
	Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
		mcolData = CType(oData.GetValue("mcolData", GetType(SortedList(Of String, SortedList))), SortedList(Of String, SortedList))
	End Sub

	''' <summary>
	''' Serializes only mcolData. The path, table, password and open DAO objects are not written, so
	''' a round trip yields a memory-only copy.
	''' </summary>
	<SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)>
	Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
		oData.AddValue("mcolData", mcolData, GetType(SortedList))
	End Sub

	''' <summary>
	''' Releases the recordset, the database and the in-memory data through Cleanup. A failure is
	''' logged here only when FilterNativeException returns True; otherwise it propagates to the
	''' caller.
	''' </summary>
	Public Sub Dispose() Implements INSINI.Dispose, IDisposable.Dispose
		Dim sNativeInfo As String = String.Empty
		Try
			Cleanup()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Shared teardown for Dispose, DropTable and Reload. The recordset is closed before the
	''' database it belongs to. A database supplied by the caller is only cleared from the field and
	''' is never closed. After this, mcolData is Nothing, so lookups fail until Initialize rebuilds
	''' it, and SaveTypedData does nothing. msDatabasePath, msTable and the flags keep their values,
	''' and Reload relies on that to reopen the same table.
	''' </summary>
	Private Sub Cleanup()
		If (mrsData IsNot Nothing) Then
			mrsData.Close()
			mrsData = Nothing
		End If

		If (moDB IsNot Nothing) Then
			If (Not mbExternalDatabase) Then
				moDB.Close()
			End If
			moDB = Nothing
		End If
		If (mcolData IsNot Nothing) Then
			mcolData.Clear()
			mcolData = Nothing
		End If
		moDBEngine = Nothing
	End Sub
	' Load a string from a .ini
	Public Shared Function LoadStringFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
		' *************************************************
		' Purpose: Load a string from a .ini template file
		' Inputs: Filename of file, and template file
		' Outputs: Returns string on success, else ""
		' *************************************************
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lRetVal As Integer
			Dim sBuffer As String
			Dim lLen As Integer
			Dim lTemp As Integer


			' Grows the buffer by 50 characters on each pass until the value fits. The API copies
			' at most nSize-1 characters and returns that count when it had to cut, so a return of
			' lLen-1 means retry. Example: a 60-character value returns 49 with lLen 50, then 60
			' with lLen 100, which ends the loop. A value of exactly 49 characters also returns 49
			' and costs one extra pass.
			Do
				lLen = lLen + 50
				' The buffer is pre-filled with null characters so that CString can find where the
				' copied text ends.
				sBuffer = New String(ChrW(0), lLen)
				lRetVal = GPPS(sSection, sItem, sDefault, sBuffer, lLen, sPath)
			Loop While (lRetVal >= lLen - 1)
			' Cuts at the first null and trims spaces. When an exception is caught and logged,
			' control falls out of the function and it returns Nothing.
			LoadStringFromIni = Trim(CString((sBuffer)))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function
	''' <summary>
	''' Reads the item as text and compares it with "True", ignoring case. The Boolean default is
	''' turned into "True" or "False", so a missing item yields that default. Any other text, such
	''' as "1" or "yes", gives False.
	''' </summary>
	Public Shared Function LoadStringBooleanFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bDefault As Boolean) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim sData As String = LoadStringFromIni(sPath, sSection, sItem, CStr(IIf(bDefault, "True", "False")))
			LoadStringBooleanFromIni = (StrComp(sData, "True", vbTextCompare) = 0)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	' Load a section from a .ini
	Public Shared Function LoadSectionFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sDefault As String) As SortedList
		' Returns every key of the section with its value, in a list whose keys compare ignoring
		' case. The key names come from one call, and each value is then read with its own
		' LoadStringFromIni call using the same default. Two keys in the file that differ only in
		' case collide in this list, and Add throws.
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lRetVal As Integer
			Dim sBuffer As String
			Dim lLen As Integer
			Dim lTemp As Integer
			Dim oRet As New SortedList(New CaseInsensitiveComparer)

' With a Nothing key name, the API fills the buffer with all key names, each followed by a null,
' plus a closing null. When they do not fit, it returns nSize-2. So a return of lLen-2 or more
' makes the buffer grow by 50 and the call repeat.
Retry:
			lLen = lLen + 50
			sBuffer = New String(ChrW(0), lLen)
			lRetVal = GPPS(sSection, vbNullString, sDefault, sBuffer, lLen, sPath)
			If (lRetVal >= lLen - 2) Then
				GoTo Retry
			End If

			' Dropping the last character removes the final name's terminating null, so Split
			' yields no empty trailing name. Example: a buffer "A", null, "B", null, null with
			' a return of 4 becomes "A", null, "B", which splits into "A" and "B".
			' An empty or missing section returns 0 and gives an empty list.
			If lRetVal > 0 Then
			sBuffer = Microsoft.VisualBasic.Left(sBuffer, lRetVal - 1)
			Dim sArray() As String = Split(sBuffer, vbNullChar)
			For lTemp = 0 To sArray.GetLength(0) - 1
				' Each value is looked up by its own call, so a section with n keys costs n+1
				' reads of the file.
				oRet.Add(sArray(lTemp), LoadStringFromIni(sPath, sSection, sArray(lTemp), sDefault))
			Next
			End If

			' An empty section still returns an empty list, not Nothing. Only a caught exception
			' leaves the result Nothing.
			LoadSectionFromIni = oRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	''' <summary>
	''' Returns the text before the first null character, or the whole string when there is none.
	''' Example: "abc" followed by nulls gives InStr 4 and Left 3, so the result is "abc".
	''' </summary>
	Private Shared Function CString(ByVal sz As String) As String
		Dim lPos As Integer

		lPos = InStr(sz, vbNullChar)
		If (lPos) Then
			CString = Microsoft.VisualBasic.Left(sz, lPos - 1)
		Else
			CString = sz
		End If

	End Function
	' Save a string into an .ini template file
	Public Shared Sub SaveStringToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
		' *************************************************
		' Purpose: Save a string into an .ini template file
		' Inputs: Filename of file, and template file (and value to be saved)
		' Outputs: -
		' *************************************************
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lRetVal As Long

			' A zero return means the write failed. Error code 5 is reported with a read-only
			' hint, and any other code is placed in the message. Err.Raise inside the Try goes to
			' the filtered Catch, so whether the error is logged here or reaches the caller
			' depends on FilterNativeException.
			lRetVal = WPPS(sSection, sItem, sValue, sPath)
			If (lRetVal = 0) Then
				Dim lError As Integer = Err.LastDllError
				If (lError = 5) Then
					Err.Raise(-1, "CIni.SaveStringToIni", "Access denied!" & vbCrLf & vbCrLf & "Is the file " & sPath & " read-only?")
				Else
					Err.Raise(-1, "CIni.SaveStringToIni", "Failed to save to " & sPath & " with error code " & CStr(Err.LastDllError) & ".")
				End If
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub
	' Save a section into an .ini template file
	Public Shared Sub SaveSectionToIni(ByVal sSection As String, ByVal sData As String, ByVal sPath As String)
		' *************************************************
		' Purpose: Save a section into an .ini template file
		' Inputs: Filename of file, and template file (and value to be saved)
		' Outputs: -
		' *************************************************
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lRetVal As Long


			' Unlike the other helpers, this one takes the section first and the file path last.
			' Failures are raised the same way as in SaveStringToIni.
			lRetVal = WritePrivateProfileSection(sSection, sData, sPath)
			If (lRetVal = 0) Then
				Dim lError As Integer = Err.LastDllError
				If (lError = 5) Then
					Err.Raise(-1, "CIni.SaveSectionToIni", "Access denied!" & vbCrLf & vbCrLf & "Is the file " & sPath & " read-only?")
				Else
					Err.Raise(-1, "CIni.SaveSectionToIni", "Failed to save to " & sPath & " with error code " & CStr(Err.LastDllError) & ".")
				End If
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub

	''' <summary>
	''' Writes the flag as the text "True" or "False", the form that LoadStringBooleanFromIni reads
	''' back.
	''' </summary>
	Public Shared Sub SaveStringBooleanToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bNewValue As Boolean)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveStringToIni(sPath, sSection, sItem, CStr(IIf((bNewValue), "True", "False")))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Leaves database mode but keeps mcolData, so values stay readable and later saves change only
	''' memory. Does nothing for a caller-owned database. Clearing msDatabasePath also makes later
	''' Reload calls do nothing.
	''' </summary>
	Public Sub SwitchToMemory()
		Dim sNativeInfo As String = String.Empty
		Try
			If (mbExternalDatabase) Then
				Exit Sub
			End If

			If (mrsData IsNot Nothing) Then
				mrsData.Close()
				mrsData = Nothing
			End If

			If (moDB IsNot Nothing) Then
				moDB.Close()
				moDB = Nothing
			End If

			mbDatabase = False
			msDatabasePath = ""
			msTable = ""
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Moves the current in-memory settings into a fresh table. The old map is set aside, ConnectDB
	''' opens the file, DropTable removes any existing table and runs Cleanup, and Initialize
	''' recreates the table, which then holds only the version row. Each old value is then written
	''' back through SaveTypedData, with a type chosen from its runtime type. Ignored for a
	''' caller-owned database.
	''' </summary>
	Public Sub SwitchToDB(ByVal sPath As String, ByVal sTable As String)
		Dim sNativeInfo As String = String.Empty
		Try
			If (mbExternalDatabase) Then
				Exit Sub
			End If

			' The old map must be captured before ConnectDB and DropTable run, because Cleanup
			' clears whatever mcolData refers to. Only the fresh empty map assigned here is lost.
			Dim colOldData As SortedList(Of String, SortedList) = mcolData
			mcolData = New SortedList(Of String, SortedList)(StringComparer.CurrentCultureIgnoreCase)

			Dim oNewData As SortedList
			Dim lItemIter As Integer
			Dim lSectionIter As Integer
			Dim sItemName As String
			Dim sSectionName As String
			Dim eType As enuIniType
			Dim vValue As Object

			ConnectDB(sPath, sTable)
			' ConnectDB has already set mbDatabase, which DropTable requires; without it,
			' DropTable throws.
			DropTable()
			If (mbExternalDatabase) Then
				Initialize(sPath, sTable, vbNullString, moDB, goDBEngine)
			Else
				Initialize(sPath, sTable)
			End If

			For lSectionIter = 0 To colOldData.Count - 1
				oNewData = colOldData.Item(colOldData.Keys.Item(lSectionIter))
				sSectionName = colOldData.Keys.Item(lSectionIter)

				For lItemIter = 0 To oNewData.Count - 1
					sItemName = CStr(oNewData.GetKey(lItemIter))
					vValue = oNewData.GetByIndex(lItemIter)

					' Byte, Integer and Long all go to the Long column, and Decimal goes to the
					' Currency column. Any other type becomes enuIniNone and trips the assertion
					' in debug builds. SaveTypedData then writes it as text with Type 0, so
					' BuildDataList skips that row when the table is next loaded.
					Select Case True
						Case vValue.GetType.Equals(GetType(Single))
							eType = enuIniType.enuIniSingle
						Case vValue.GetType.Equals(GetType(Boolean))
							eType = enuIniType.enuIniBoolean
						Case vValue.GetType.Equals(GetType(Date))
							eType = enuIniType.enuIniDate
						Case vValue.GetType.Equals(GetType(Byte))
							eType = enuIniType.enuIniLong
						Case vValue.GetType.Equals(GetType(Integer))
							eType = enuIniType.enuIniLong
						Case vValue.GetType.Equals(GetType(Long))
							eType = enuIniType.enuIniLong
						Case vValue.GetType.Equals(GetType(String))
							eType = enuIniType.enuIniString
						Case vValue.GetType.Equals(GetType(Double))
							eType = enuIniType.enuIniDouble
						Case vValue.GetType.Equals(GetType(Decimal))
							eType = enuIniType.enuIniCurrency
						Case vValue.GetType.Equals(GetType(Byte()))
							eType = enuIniType.enuIniBlob
						Case Else
							eType = enuIniType.enuIniNone
							System.Diagnostics.Debug.Assert(False, "unhandled type: " & vValue.GetType.ToString)
					End Select

					' The fresh table has only the version row. So SaveTypedData adds a row for
					' every item except Default/Version, which was loaded into memory and
					' therefore edits the seeded row.
					SaveTypedData(sSectionName, sItemName, eType, vValue)
				Next

			Next

			colOldData.Clear()
			colOldData = Nothing
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub

	''' <summary>
	''' Opens the file with the stored password. When the failure's HelpLink ends in the four digits
	''' 3050, the open is retried after 50 ms; any other failure is rethrown at once. The counter
	''' reaches 6 on the sixth matching failure, so at most six attempts are made before that error
	''' is rethrown.
	''' </summary>
	Private Function DatabaseOpen(ByVal sDatabasePath As String, ByVal sPassword As String) As DAO.Database
		Dim oRet As DAO.Database
		Dim bNoRetry As Boolean = False
		Dim lTryCount As Integer

retry:
		Try
			' A Nothing password concatenates as an empty string, giving just ";pwd=".
			oRet = moDBEngine.OpenDatabase(sDatabasePath, False, False, ";pwd=" & sPassword)

		Catch ex As Exception

			Log("CIni.OpenDatabase Exception: " & sDatabasePath)
			' The error number is read from the last four characters of HelpLink. A HelpLink of
			' four or fewer characters, or one with a non-numeric ending, counts as a different
			' error.
			If ((ex.HelpLink IsNot Nothing) AndAlso (ex.HelpLink.Length > 4) AndAlso IsNumeric(Microsoft.VisualBasic.Right(ex.HelpLink, 4)) AndAlso (CInt(Microsoft.VisualBasic.Right(ex.HelpLink, 4)) = 3050)) Then
				' bNoRetry only makes the counter start at zero on the first matching failure. It
				' is never reset between retries.
				If (Not bNoRetry) Then
					bNoRetry = True
					lTryCount = 0
				End If
				Log("CIni.OpenDatabase Exception: Error 3050, Retry... -  " & sDatabasePath)
				lTryCount = lTryCount + 1
				Threading.Thread.Sleep(50)
				If (lTryCount > 5) Then
					Log("CIni.OpenDatabase Exception: Error 3050 Retried 5 times. -  " & sDatabasePath)
					Throw ex
				Else
					GoTo retry
				End If
			Else
				Throw ex
			End If
		End Try
		Return oRet
	End Function

	''' <summary>
	''' Opens without a password.
	''' </summary>
	Public Overloads Sub Initialize(ByVal sPath As String, ByVal sTable As String)
		Dim sNativeInfo As String = String.Empty
		Try
			Initialize(sPath, sTable, Nothing)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' When Dir finds no such file, creates the database with a fixed language and code page in the
	''' connect string, then closes it again. Init then opens it normally with the password.
	''' goDBEngine is used for the creation, and Init chooses the engine again afterwards.
	''' </summary>
	Public Overloads Sub Initialize(ByVal sPath As String, ByVal sTable As String, ByVal sPassword As String)
		Dim sNativeInfo As String = String.Empty
		Try
			If (Len(Dir(sPath)) = 0) Then
				' No such .mdb, create it:
				If (moDB IsNot Nothing) Then
					moDB.Close()
					moDB = Nothing
				End If
				moDBEngine = goDBEngine
				moDB = moDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
				moDB.Close()
				moDB = Nothing
			End If
			Init(sPath, sTable, sPassword, Nothing, Nothing)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' With oDB supplied, the object attaches to that caller-owned database: sPath is ignored, the
	''' path comes from oDB.Name, and Cleanup will not close it. With oDB Nothing, it opens sPath
	''' itself. A Nothing engine falls back to goDBEngine. Unlike the three-argument overload, it
	''' does not create a missing file.
	''' </summary>
	<CLSCompliantAttribute(False)>
	Public Overloads Sub Initialize(ByVal sPath As String, ByVal sTable As String, ByVal sPassword As String, ByVal oDB As DAO.Database, ByVal oDBEngine As DAO.DBEngine)
		Dim sNativeInfo As String = String.Empty
		Try
			Init(sPath, sTable, sPassword, oDB, oDBEngine)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' Common open path for all Initialize overloads. The database currently held in moDB is closed
	''' first, and then the new one is opened or attached. GetTableRecordSet and BuildDataList then
	''' run in that order, because the data list is read from the recordset. mbDatabase is set
	''' before GetTableRecordSet because CreateINITable refuses to run in memory-only mode.
	''' </summary>
	Private Sub Init(ByVal sPath As String, ByVal sTable As String, ByVal sPassword As String, ByVal oDB As DAO.Database, ByVal oDBEngine As DAO.DBEngine)
		If (oDBEngine Is Nothing) Then
			moDBEngine = goDBEngine
		Else
			moDBEngine = oDBEngine
		End If
		If (moDB IsNot Nothing) Then
			moDB.Close()
			moDB = Nothing
		End If

		msPassword = sPassword
		If (oDB Is Nothing) Then
			msDatabasePath = sPath
			moDB = DatabaseOpen(msDatabasePath, msPassword)
			mbExternalDatabase = False
		Else
			msDatabasePath = oDB.Name
			moDB = oDB
			mbExternalDatabase = True
		End If

		msTable = sTable
		mbDatabase = True
		GetTableRecordSet()
		BuildDataList()
	End Sub

	''' <summary>
	''' Rebuilds mcolData from the recordset, reading from its current position to EOF, so it relies
	''' on GetTableRecordSet having just opened it. Each distinct Section gets one item list, and
	''' each row gets one entry. The value comes from the column that the row's Type names. Rows
	''' whose value is DBNull, or whose Type is 0 or unknown, add no item, although a section with
	''' only such rows still gets an empty item list. Item names must be unique within a section
	''' ignoring case, or Add throws.
	''' </summary>
	Private Sub BuildDataList()

		Dim bUpdatedData As Boolean
		Dim sSection As String
		Dim oSection As SortedList
		Dim sItem As String
		Dim eType As enuIniType
		Dim oDataValue As Object

		If (mcolData IsNot Nothing) Then
			mcolData.Clear()
			mcolData = Nothing
		End If

		' Sections compare in the current culture ignoring case, and each item list uses
		' CaseInsensitiveComparer, so "Main" and "main" name the same section.
		mcolData = New SortedList(Of String, SortedList)(StringComparer.CurrentCultureIgnoreCase)
		While Not mrsData.EOF
			' The stored integer is converted to enuIniType. A value of 0 (enuIniNone) marks rows
			' that hold no value.
			eType = CInt(mrsData.Fields("Type").Value)
			If (eType <> enuIniType.enuIniNone) Then
				sSection = CStr(mrsData.Fields("Section").Value)
				If (Not mcolData.ContainsKey(sSection)) Then
					oSection = New SortedList(New CaseInsensitiveComparer)
					mcolData.Add(sSection, oSection)
				Else
					oSection = mcolData.Item(sSection)
				End If

				sItem = CStr(mrsData.Fields("Item").Value)

				Select Case eType
					Case enuIniType.enuIniBoolean
						oDataValue = CObj(mrsData.Fields("DataBoolean").Value)
					Case enuIniType.enuIniDate
						oDataValue = CObj(mrsData.Fields("DataDate").Value)
					Case enuIniType.enuIniLong
						oDataValue = CObj(mrsData.Fields("DataLong").Value)
					Case enuIniType.enuIniString
						oDataValue = CObj(mrsData.Fields("DataString").Value)
					Case enuIniType.enuIniSingle
						oDataValue = CObj(mrsData.Fields("DataSingle").Value)
					Case enuIniType.enuIniDouble
						oDataValue = CObj(mrsData.Fields("DataDouble").Value)
					Case enuIniType.enuIniCurrency
						oDataValue = CObj(mrsData.Fields("DataCurrency").Value)
					Case enuIniType.enuIniBlob
						oDataValue = CObj(mrsData.Fields("DataBlob").Value)
					Case Else
						oDataValue = Nothing
				End Select


				' Both Nothing and DBNull are skipped. Such an item then reads as its default in
				' LoadData, and IsExistData reports False for it.
				If (oDataValue IsNot Nothing) Then
					If (Not IsDBNull(oDataValue)) Then
						oSection.Add(sItem, oDataValue)
					End If
				End If

			End If

			mrsData.MoveNext()
		End While

	End Sub
	''' <summary>
	''' Creates the table when it is missing, then opens a dynaset over all its rows, sorted by
	''' section and then item. The dynaset stays open so that SaveTypedData can find and edit rows
	''' through it.
	''' </summary>
	Private Sub GetTableRecordSet()
		Dim sQuery As String

		If (Not TableExists(msTable)) Then
			CreateINITable(msTable)
		End If

		sQuery = "SELECT * FROM [" & msTable & "] ORDER BY Section ASC, Item ASC"
		mrsData = moDB.OpenRecordset(sQuery, DAO.RecordsetTypeEnum.dbOpenDynaset)
	End Sub
	''' <summary>
	''' Used only by SwitchToDB. For a database this object owns, it creates the file when missing,
	''' closes whatever database is held (including one just created), and opens sPath with the
	''' stored password when one is set. It also records the path and table. In every case
	''' mbDatabase becomes True, which the DropTable call that follows requires.
	''' </summary>
	Private Sub ConnectDB(ByVal sPath As String, ByVal sTable As String)
		If (Not mbExternalDatabase) Then
			If (Len(Dir(sPath)) = 0) Then
				' No such .mdb, create it:
				moDB = moDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
			End If
			If (moDB IsNot Nothing) Then
				moDB.Close()
				moDB = Nothing
			End If
			If ((msPassword IsNot Nothing) AndAlso (msPassword.Length > 0)) Then
				moDB = moDBEngine.OpenDatabase(sPath, False, False, ";pwd=" & msPassword)
			Else
				moDB = moDBEngine.OpenDatabase(sPath, False, False, Nothing)
			End If

			msDatabasePath = sPath
			msTable = sTable
		End If
		mbDatabase = True
	End Sub
	''' <summary>
	''' Builds the settings table with Section and Item as its primary key, so each pair has at most
	''' one row, plus one value column per type, chosen by Type. It then inserts the Default/Version
	''' row as a string. Throws when not in database mode.
	''' </summary>
	Private Sub CreateINITable(ByVal sTableName As String)
		If (Not mbDatabase) Then
			Throw New System.Exception("CreateINIDatable called in memory-only mode")
		End If

		Dim sQuery As String
		sQuery = "CREATE TABLE [" & sTableName & "] ([Section] TEXT(255) NOT NULL, [Item] TEXT(255) NOT NULL, [Type] INT NOT NULL, [Description] TEXT(255), [DataBoolean] BIT, [DataDate] DATETIME, [DataLong] LONG, [DataString] MEMO, [DataSingle] SINGLE, [DataDouble] DOUBLE, [DataCurrency] CURRENCY, [DataBlob] LONGBINARY, Primary Key([Section], [Item]))"
		moDB.Execute(sQuery)

		' The enuIniString value is written as its number, 4, into the Type column.
		sQuery = "INSERT INTO [" & sTableName & "] " & _
		  "([Section], [Item], [Type], [Description], [DataString]) " & _
		  "Values('" & DEFAULT_SECTION & "', '" & DEFAULT_ITEM_VERSION & "', " & CStr(enuIniType.enuIniString) & ", " & _
		  "'Version for this INI table.', '" & INI_VERSION & "')"
		moDB.Execute(sQuery)
	End Sub
	''' <summary>
	''' Rebuilds the object from its table. Dispose keeps the path and table name, so Initialize can
	''' reopen them. Returns without any change when msDatabasePath is empty, as it is before
	''' Initialize and after SwitchToMemory.
	''' </summary>
	Public Sub Reload()
		Dim sNativeInfo As String = String.Empty
		Try
			If (msDatabasePath Is Nothing) OrElse (msDatabasePath.Length = 0) Then
				Exit Sub
			End If

			Me.Dispose()
			If (Not mbExternalDatabase) Then
				Initialize(msDatabasePath, msTable)
			Else
				Initialize(msDatabasePath, msTable, vbNullString, moDB, goDBEngine)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Deletes the table and then runs Cleanup, either through Dispose or directly. Afterwards
	''' mcolData and the recordset are gone, and so is the connection if this object owns it, so
	''' Initialize must be called before further use. Throws in memory-only mode.
	''' </summary>
	Public Sub DropTable()
		Dim sNativeInfo As String = String.Empty
		Try
			If (Not mbDatabase) Then
				Throw New System.Exception("DropTable called in memory-only mode")
			End If

			' The recordset over this table is closed before DROP TABLE runs, so nothing still
			' refers to the table being removed.
			If (mrsData IsNot Nothing) Then
				mrsData.Close()
				mrsData = Nothing
			End If

			If (TableExists(msTable)) Then
				Dim sQuery As String = "DROP TABLE [" & msTable & "]"
				moDB.Execute(sQuery)
			End If

			If (Not mbExternalDatabase) Then
				Me.Dispose()
			Else
				Cleanup()
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' Compares table names ignoring case and returns False when none matches. Needs an open moDB.
	''' </summary>
	Public Function TableExists(ByVal sTableName As String) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lTableIter As Integer
			For lTableIter = 0 To moDB.TableDefs.Count - 1

				If (StrComp(UCase(moDB.TableDefs.Item(lTableIter).Name), UCase(sTableName), vbTextCompare) = 0) Then
					Return True
				End If
			Next
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function


	''' <summary>
	''' Opens a second settings object on another file's "INI" table, reads three strings from it
	''' with the defaults "US", "NASDAQ" and an empty string, and then disposes it. Country and
	''' exchange are always written here, and the third item only when it is non-empty. This object
	''' is then reinitialized from msDatabasePath with goDBEngine and no caller database, which
	''' rebuilds mcolData and reopens the recordset.
	''' </summary>
	Public Sub CopyCountryAndExchange(ByVal sDBPath As String, ByVal sSection As String, ByVal sItemCountry As String, ByVal sItemExchange As String, ByVal sItemCountrySymbolsDB As String)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oSourceDB As New CIni(sDBPath, "INI")
			Dim sCountry As String = oSourceDB.LoadData(sSection, sItemCountry, "US")
			Dim sExchange As String = oSourceDB.LoadData(sSection, sItemExchange, "NASDAQ")
			Dim sCountrySymbolsDB As String = oSourceDB.LoadData(sSection, sItemCountrySymbolsDB, "")
			oSourceDB.Dispose()
			oSourceDB = Nothing
			SaveData(sSection, sItemCountry, sCountry)
			SaveData(sSection, sItemExchange, sExchange)
			If (sCountrySymbolsDB.Length > 0) Then
				SaveData(sSection, sItemCountrySymbolsDB, sCountrySymbolsDB)
			End If
			Initialize(msDatabasePath, msTable, vbNullString, Nothing, goDBEngine)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' Every LoadData overload follows the same path. It adds one to the shared mnLoadCount, looks
	''' up the section and item in memory only (ignoring case), and converts the stored value with
	''' the matching VB conversion; a missing section or item returns the default. A stored value
	''' that does not convert, such as the text "abc" read as Boolean, throws. When the filter
	''' catches that, the function returns the type's zero value, not the default.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal bDefault As Boolean) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CBool(vRetVal)
				End If
			End If

			Return bDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Stored Date values come back unchanged. Text is parsed by CDate using the current culture.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal dDefault As Date) As Date
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CDate(vRetVal)
				End If
			End If

			Return dDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CStr(vRetVal)
				End If
			End If

			Return sDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' CByte throws for values outside 0 to 255, for example a stored 300.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Byte) As Byte
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CByte(vRetVal)
				End If
			End If

			Return nDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	''' <summary>
	''' CShort throws for values outside the Short range. INSDisplaySettings.LineWidth reads through
	''' this overload.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Short) As Short
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CShort(vRetVal)
				End If
			End If

			Return nDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' The position, size, color and window-state helpers below all read through this overload.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer) As Integer
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CInt(vRetVal)
				End If
			End If

			Return nDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	''' <summary>
	''' Values in the Long column are written with CInt, so a Long saved through SaveData must fit
	''' the Integer range. Reading converts whatever is stored with CLng.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal lDefault As Long) As Long
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CLng(vRetVal)
				End If
			End If

			' NOT FOUND
			Return lDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal fDefault As Single) As Single
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)

				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CSng(vRetVal)
				End If
			End If

			Return fDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal dDefault As Double) As Double
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CDbl(vRetVal)
				End If
			End If

			Return dDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	''' <summary>
	''' Decimal values are saved in the Currency column.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal fDefault As Decimal) As Decimal
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CDec(vRetVal)
				End If
			End If

			Return fDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Returns the stored array itself, not a new array. CType throws when the stored value is not
	''' a Byte array.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal abDefault() As Byte) As Byte()
		Dim sNativeInfo As String = String.Empty
		Try
			mnLoadCount = mnLoadCount + 1
			Dim vRetVal As Object

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					Return CType(vRetVal, Byte())
				End If
			End If

			Return abDefault
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Builds a new StdFont from the items sItem_FontName, sItem_FontHeight, sItem_FontBold and
	''' sItem_FontItalic, which the font SaveData overload writes. Each falls back to the matching
	''' property of oDefaultFont, so oDefaultFont must not be Nothing.
	''' </summary>
	<CLSCompliantAttribute(False)>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal oDefaultFont As stdole.Font) As stdole.Font
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oRet As New stdole.StdFont()

			oRet.Size = LoadData(sSection, sItem & "_FontHeight", oDefaultFont.Size)
			oRet.Name = LoadData(sSection, CStr(sItem & "_FontName"), oDefaultFont.Name)
			oRet.Size = LoadData(sSection, CStr(sItem & "_FontHeight"), 8D)
			oRet.Bold = LoadData(sSection, CStr(sItem & "_FontBold"), oDefaultFont.Bold)
			oRet.Italic = LoadData(sSection, CStr(sItem & "_FontItalic"), oDefaultFont.Italic)

			LoadData = oRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Colors are stored as the Integer from ToArgb and turned back with FromArgb, and the default
	''' goes through the same path. Example: Color.White is stored as -1. FromArgb returns an
	''' unnamed color, so IsKnownColor is False on the result.
	''' </summary>
	Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal oColor As System.Drawing.Color) As System.Drawing.Color
		Dim sNativeInfo As String = String.Empty
		Try
			LoadData = System.Drawing.Color.FromArgb(LoadData(sSection, sItem, oColor.ToArgb()))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Reads 16 colors from the items CustomColor_0 to CustomColor_15, each defaulting to white. A
	''' section saved with fewer entries still yields 16 colors.
	''' </summary>
	Public Function LoadCustomColors(ByVal sSection As String) As Drawing.Color()
		Dim sNativeInfo As String = String.Empty
		Try
			Dim aoRet(15) As Drawing.Color
			Dim lTemp As Integer

			For lTemp = 0 To aoRet.Length - 1
				aoRet(lTemp) = LoadData(sSection, "CustomColor_" & CStr(lTemp), Drawing.Color.White)
			Next

			LoadCustomColors = aoRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	''' <summary>
	''' Writes one CustomColor_n item per array entry, in the form LoadCustomColors reads. Entries
	''' beyond index 15 are saved but not read back by it.
	''' </summary>
	Public Sub SaveCustomColors(ByVal sSection As String, ByVal aoColor() As Drawing.Color)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lTemp As Integer

			For lTemp = 0 To aoColor.Length - 1
				SaveData(sSection, "CustomColor_" & CStr(lTemp), aoColor(lTemp))
			Next
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Each typed SaveData overload passes its value to SaveTypedData with the matching enuIniType,
	''' which fixes the table column the value goes to.
	''' </summary>
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal bData As Boolean)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniBoolean, bData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal dData As Date)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniDate, dData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' A Nothing string is saved as an empty string, because SaveTypedData ignores Nothing values
	''' entirely.
	''' </summary>
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal sData As String)
		Dim sNativeInfo As String = String.Empty
		Try
			If (sData Is Nothing) Then
				sData = ""
			End If
			SaveTypedData(sSection, sItem, enuIniType.enuIniString, sData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' Byte and Integer share the Long column. Reading with a different LoadData overload converts
	''' the value.
	''' </summary>
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal nData As Byte)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniLong, nData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal nData As Integer)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniLong, nData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal lData As Long)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniLong, lData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal fData As Single)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniSingle, fData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal dData As Double)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniDouble, dData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal fData As Decimal)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniCurrency, fData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' A Nothing array is not saved at all, since SaveTypedData returns early for Nothing.
	''' </summary>
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal abData() As Byte)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveTypedData(sSection, sItem, enuIniType.enuIniBlob, abData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Splits the font into four items named from sItem plus a suffix, the layout that the font
	''' LoadData overload reads back.
	''' </summary>
	<CLSCompliantAttribute(False)>
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal oFont As stdole.Font)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveData(sSection, sItem & "_FontName", oFont.Name)
			SaveData(sSection, sItem & "_FontHeight", oFont.Size)
			SaveData(sSection, sItem & "_FontBold", oFont.Bold)
			SaveData(sSection, sItem & "_FontItalic", oFont.Italic)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Stores the color as its ARGB Integer, so it goes into the Long column.
	''' </summary>
	Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal oColor As System.Drawing.Color)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveData(sSection, sItem, oColor.ToArgb())
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Uses the form's Name as the section.
	''' </summary>
	Public Sub SaveFormPosition(ByVal oFrm As Form)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveFormPosition(oFrm, oFrm.Name)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' The window state is stored first. The form is then switched to Normal for a moment, so that
	''' Width, Height, Left and Top record its normal bounds rather than the maximized or minimized
	''' ones. The earlier state is restored afterwards.
	''' </summary>
	Public Sub SaveFormPosition(ByVal oFrm As Form, ByVal sSectionName As String)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveData(sSectionName, "WindowState", CInt(oFrm.WindowState))

			Dim ePrevState As FormWindowState = oFrm.WindowState
			If (oFrm.WindowState <> FormWindowState.Normal) Then
				oFrm.WindowState = FormWindowState.Normal
			End If

			SaveData(sSectionName, "Width", oFrm.Width)
			SaveData(sSectionName, "Height", oFrm.Height)
			SaveData(sSectionName, "Left", oFrm.Left)
			SaveData(sSectionName, "Top", oFrm.Top)

			If (oFrm.WindowState <> ePrevState) Then
				oFrm.WindowState = ePrevState
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub

	''' <summary>
	''' Uses the form's Name as the section.
	''' </summary>
	Public Sub RestoreFormPosition(ByVal oFrm As Form, ByVal oLocationDefault As Point, ByVal oSizeDefault As Size)
		Dim sNativeInfo As String = String.Empty
		Try
			RestoreFormPosition(oFrm, oFrm.Name, oLocationDefault, oSizeDefault)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' Reads position, size and state, falling back to the given point, the given size and the
	''' form's current state. The position is then pulled onto the screen that Screen.GetBounds
	''' returns for it. The size is applied only to sizable borders. A stored Minimized state is
	''' ignored, so the form never reopens minimized.
	''' </summary>
	Public Sub RestoreFormPosition(ByVal oFrm As Form, ByVal sSectionName As String, ByVal oLocationDefault As Point, ByVal oSizeDefault As Size)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lLeft As Integer
			Dim lTop As Integer
			Dim lWidth As Integer
			Dim lHeight As Integer
			Dim eState As FormWindowState
			Dim oPoint As Point
			Dim oBounds As Rectangle
			Dim oSize As New Size()
			Dim oLocation As New Point()

			oLocation.X = LoadData(sSectionName, "Left", oLocationDefault.X)
			oLocation.Y = LoadData(sSectionName, "Top", oLocationDefault.Y)
			oSize.Width = LoadData(sSectionName, "Width", oSizeDefault.Width)
			oSize.Height = LoadData(sSectionName, "Height", oSizeDefault.Height)
			eState = CType(LoadData(sSectionName, "WindowState", CInt(oFrm.WindowState)), FormWindowState)

			oBounds = Screen.GetBounds(oLocation)

			' Each axis is clamped on its own. Example: on a single screen with bounds X from 0 to
			' 1920, a stored Left of -3000 or 5000 becomes 0, while a Top inside the bounds is
			' kept.
			If (oLocation.X < oBounds.X Or oLocation.X > oBounds.Right) Then
				oLocation.X = oBounds.X
			End If
			' Top is compared against Top and Bottom but reset to Y, which is the same value for a
			' Rectangle.
			If (oLocation.Y < oBounds.Top Or oLocation.Y > oBounds.Bottom) Then
				oLocation.Y = oBounds.Y
			End If

			oFrm.Location = oLocation
			'only set the size if the form's starting position in the designer was Sizable
			' or SizableToolWindow...
			If (oFrm.FormBorderStyle = FormBorderStyle.Sizable Or oFrm.FormBorderStyle = FormBorderStyle.SizableToolWindow) Then
				oFrm.Size = oSize
			End If
			If (eState <> FormWindowState.Minimized) Then
				oFrm.WindowState = eState
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Same as the four-argument overload, but restores only position and window state; the form
	''' keeps its size.
	''' </summary>
	Public Sub RestoreFormPosition(ByVal oFrm As Form, ByVal sSectionName As String, ByVal oLocationDefault As Point)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim eState As FormWindowState
			Dim oLocation As New Point()

			oLocation.X = LoadData(sSectionName, "Left", oLocationDefault.X)
			oLocation.Y = LoadData(sSectionName, "Top", oLocationDefault.Y)
			eState = CType(LoadData(sSectionName, "WindowState", CInt(oFrm.WindowState)), FormWindowState)

			Dim oBounds As Rectangle = Screen.GetBounds(oLocation)

			If (oLocation.X < oBounds.X Or oLocation.X > oBounds.Right) Then
				oLocation.X = oBounds.X
			End If
			If (oLocation.Y < oBounds.Top Or oLocation.Y > oBounds.Bottom) Then
				oLocation.Y = oBounds.Y
			End If

			oFrm.Location = oLocation
			If (eState <> FormWindowState.Minimized) Then
				oFrm.WindowState = eState
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' Prepares a 16-entry palette, applies any saved overrides from the ColorDialog section, and
	''' hands the array back to the dialog. Entries 0 and 1 follow the system Control and Info
	''' colors, converted to Win32 form; the rest are fixed values. When the dialog's array has
	''' fewer than 16 entries, the saved values are applied over what it already holds.
	''' </summary>
	Public Sub LoadColorDialogCustomColors(ByVal oDialog As ColorDialog)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim alColors() As Integer = oDialog.CustomColors
			Dim lTemp As Integer

			If (alColors.Length >= 16) Then
				alColors(0) = ColorTranslator.ToWin32(Drawing.Color.FromKnownColor(KnownColor.Control))
				alColors(1) = ColorTranslator.ToWin32(Drawing.Color.FromKnownColor(KnownColor.Info))
				alColors(2) = &HC1C9AF
				alColors(3) = &HA2A976
				alColors(4) = &HABE7C5
				alColors(5) = &H5CCF8D
				alColors(6) = &HDD00
				alColors(7) = &HBF00
				alColors(8) = &H8AB0FF
				alColors(9) = &H4080FF
				alColors(10) = &H8484C1
				alColors(11) = &H64284
				alColors(12) = &HC9A0F5
				alColors(13) = &H9E56EF
				alColors(14) = &HFFD29B
				alColors(15) = &HF88B00
			End If
			' These values are Win32 color integers, unlike the ARGB integers used by the Color
			' overloads, so these items are not interchangeable with those written by
			' SaveCustomColors.
			For lTemp = 0 To alColors.Length - 1
				alColors(lTemp) = LoadData("ColorDialog", "CustomColor_" & CStr(lTemp), alColors(lTemp))
			Next
			' The array is assigned back so that the dialog receives the loaded colors.
			oDialog.CustomColors = alColors
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Writes each of the dialog's current custom colors under ColorDialog, in the form
	''' LoadColorDialogCustomColors reads.
	''' </summary>
	Public Sub SaveColorDialogCustomColors(ByVal oDialog As ColorDialog)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim alColors() As Integer = oDialog.CustomColors
			Dim lTemp As Integer

			For lTemp = 0 To alColors.Length - 1
				SaveData("ColorDialog", "CustomColor_" & CStr(lTemp), alColors(lTemp))
			Next
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' The control's Name is the section, so two controls with the same Name share one stored size.
	''' </summary>
	Public Sub SaveControlSize(ByVal oControl As Control)
		Dim sNativeInfo As String = String.Empty
		Try
			SaveData(oControl.Name, "Width", oControl.Width)
			SaveData(oControl.Name, "Height", oControl.Height)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Width and Height fall back to oSizeDefault when nothing was saved under the control's Name.
	''' </summary>
	Public Sub RestoreControlSize(ByVal oControl As Control, ByVal oSizeDefault As Size)
		Dim sNativeInfo As String = String.Empty
		Try
			oControl.Width = LoadData(oControl.Name, "Width", oSizeDefault.Width)
			oControl.Height = LoadData(oControl.Name, "Height", oSizeDefault.Height)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	' load data from the in-memory image of the ini file
	Public Function LoadTypedData(ByVal sSection As String, ByVal sItem As String, ByVal vDefault As Object) As Object
		' Returns the stored object without converting it, or vDefault unchanged when the section
		' or item is missing. Callers therefore get whatever type was saved or loaded from the
		' table. The load counter is increased after the lookup.
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oRet As Object
			Dim oSection As SortedList

			If (mcolData.ContainsKey(sSection)) Then

				oSection = mcolData(sSection)
				If (oSection.Contains(sItem)) Then
					oRet = oSection(sItem)
				Else
					oRet = vDefault
				End If

			Else
				oRet = vDefault
			End If

			mnLoadCount = mnLoadCount + 1

			LoadTypedData = oRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	''' <summary>
	''' On success, oList receives the section's own item list, not a copy, so changes made through
	''' it alter the in-memory settings but not the table. When the section is missing, the function
	''' returns False and leaves oList as it was passed.
	''' </summary>
	Public Function GetItemListInSection(ByVal sSection As String, ByRef oList As SortedList) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim bRet As Boolean = False

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				oList = oSection
				bRet = True
			End If

			Return bRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	''' <summary>
	''' Collects into oList every section whose name, with leading spaces removed, begins with
	''' sSearch ignoring case. A section not yet in oList is added as its live item list. For a
	''' section already there, only its missing items are merged in, and existing entries are kept.
	''' oList must already exist.
	''' </summary>
	Public Function GetItemListSectionStartWith(ByVal sSearch As String, ByRef oList As SortedList) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oSection As SortedList
			Dim oPreviousList As SortedList
			Dim lSectionIter As Integer
			Dim lIndex As Integer
			Dim oKeys As IList(Of String)
			Dim sName As String

			Dim sSecurityName As String
			Dim sData As String
			Dim vValue As Object

			Dim bRet As Boolean = False

			oKeys = mcolData.Keys
			For lSectionIter = 0 To oKeys.Count - 1
				sSecurityName = CStr(oKeys(lSectionIter))
				sData = sSecurityName.TrimStart.ToUpper
				bRet = sData.StartsWith(sSearch.ToUpper)
				If (bRet) Then
					oSection = mcolData.Item(sSecurityName)
					If (Not oList.Contains(sSecurityName)) Then
						oList.Add(sSecurityName, oSection)
					Else
						oPreviousList = CType(oList.Item(sSecurityName), SortedList)
						For lIndex = 0 To oSection.Count - 1
							sName = CStr(oSection.GetKey(lIndex))
							If (Not oPreviousList.Contains(sName)) Then
								vValue = oSection.GetByIndex(lIndex)
								oPreviousList.Add(sName, vValue)
							End If
						Next
					End If
				End If
			Next

			Return bRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	''' <summary>
	''' True only when both the section and the item exist and the value is not DBNull.
	''' </summary>
	Public Function IsExistData(ByVal sSection As String, ByVal sItem As String) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim bRet As Boolean = False

			If (mcolData.ContainsKey(sSection)) Then
				Dim vRetVal As Object
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.ContainsKey(sItem)) Then
					vRetVal = oSection.Item(sItem)
					If (Not IsDBNull(vRetVal)) Then
						bRet = True
					End If
				End If
			End If

			Return bRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' A section can exist with no items, for example when all its rows had empty values, so True
	''' does not promise any data.
	''' </summary>
	Public Function IsExistSection(ByVal sSection As String) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim bRet As Boolean = False

			If (mcolData.ContainsKey(sSection)) Then
				bRet = True
			End If

			Return bRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' The single write path. Nothing values, and calls on a torn-down object, are ignored. The
	''' in-memory entry is replaced first, and in memory-only mode that is all. Otherwise the row is
	''' found in the open recordset with FindFirst and edited, or added when none exists. Section,
	''' Item, Type and the one column chosen by nType are written, and the row is saved. Other value
	''' columns of a reused row keep their old contents.
	''' </summary>
	Private Sub SaveTypedData(ByVal sSection As String, ByVal sItem As String, ByVal nType As enuIniType, ByVal vData As Object)
		' NOTE: vData could be a single value or an array, depending on the underlying
		' type of the column

		Dim bNewEntry As Boolean
		Dim oSection As SortedList

		If (vData Is Nothing) Then
			Exit Sub
		End If

		' mcolData is Nothing after Cleanup, so saves made after Dispose or DropTable do nothing.
		If (mcolData Is Nothing) Then
			Exit Sub
		End If

		If (mcolData.ContainsKey(sSection)) Then
			oSection = mcolData.Item(sSection)
			' Remove followed by Add replaces the value and lets its type change.
			If (oSection.Contains(sItem)) Then
				oSection.Remove(sItem)
			Else
				bNewEntry = True
			End If
		Else
			oSection = New SortedList(New CaseInsensitiveComparer)
			mcolData.Add(sSection, oSection)
			bNewEntry = True
		End If

		oSection.Add(sItem, vData)

		If (Not mbDatabase) Then
			Exit Sub
		End If

		' An item that is new to memory can still have a row, for instance one that BuildDataList
		' skipped because its value was DBNull or its Type was 0. FindFirst reuses that row, so
		' the primary key on Section and Item is not violated.
		If bNewEntry Then
			' Section and item pass through SQLFixup before they are placed in quotes in the
			' search criteria.
			mrsData.FindFirst("Section='" & SQLFixup(sSection) & "' AND Item='" & SQLFixup(sItem) & "'")

			If Not mrsData.NoMatch Then
				mrsData.Edit()
			Else
				' We deleted an entry, but, for backwards compatibility, we didn't delete
				' all entries in DataUpdate that pointed to this Company/Item/Symbol.
				' "Revive" an old entry via this code path.
				mrsData.AddNew()
				mrsData.Fields("Description").Value = ""
			End If
		Else
			' Edit assumes that FindFirst found the row, since the item was already in memory.
			mrsData.FindFirst("Section='" & SQLFixup(sSection) & "' AND Item='" & SQLFixup(sItem) & "'")
			mrsData.Edit()
		End If

		mrsData.Fields("Section").Value = sSection
		mrsData.Fields("Item").Value = sItem
		mrsData.Fields("Type").Value = nType
		Select Case nType
			Case enuIniType.enuIniBoolean
				mrsData.Fields("DataBoolean").Value = CBool(vData)
			Case enuIniType.enuIniDate
				mrsData.Fields("DataDate").Value = CDate(vData)
			Case enuIniType.enuIniLong
				' CInt throws for a Long outside the Integer range, and memory has already been
				' updated by then.
				mrsData.Fields("DataLong").Value = CInt(vData)
			Case enuIniType.enuIniString
				mrsData.Fields("DataString").Value = CStr(vData)
			Case enuIniType.enuIniSingle
				mrsData.Fields("DataSingle").Value = CSng(vData)
			Case enuIniType.enuIniDouble
				mrsData.Fields("DataDouble").Value = CDbl(vData)
			Case enuIniType.enuIniCurrency
				mrsData.Fields("DataCurrency").Value = CDec(vData)
			Case enuIniType.enuIniBlob
				mrsData.Fields("DataBlob").Value = vData
			' Values of an unrecognised type are written as text with Type 0, so BuildDataList
			' skips the row on the next load.
			Case Else
#If DEBUG Then
				' Stop breaks into the debugger, and only in debug builds.
				Stop ' must be a new data type
#End If
				' apparently getting strings set to null are not too unusual
				' save them as older style empty strings.
				mrsData.Fields("DataString").Value = CStr(vData)
		End Select

		' Update commits the edited or added row. The save counter is shared by all instances.
		mrsData.Update(, False)

		mnSaveCount = mnSaveCount + 1
	End Sub


	''' <summary>
	''' Empty until Initialize runs, and cleared again by SwitchToMemory. For a caller-owned
	''' database it holds oDB.Name.
	''' </summary>
	Public ReadOnly Property DatabasePath() As String
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				DatabasePath = msDatabasePath
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' The table name given to Initialize; SwitchToMemory empties it.
	''' </summary>
	Public ReadOnly Property Table() As String
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				Table = msTable
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' Init overwrites the engine on every Initialize, so a value set here lasts only until the
	''' next one.
	''' </summary>
	<CLSCompliantAttribute(False)>
	Public Property DBEngine() As DAO.DBEngine
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				DBEngine = moDBEngine
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal Value As DAO.DBEngine)
			moDBEngine = Value
		End Set
	End Property
	''' <summary>
	''' Deletes the section's rows and requeries the recordset, so later FindFirst calls see the
	''' current rows, then drops the section from memory.
	''' </summary>
	Public Sub DeleteSection(ByVal sSection As String) Implements INSINI.DeleteSection
		Dim sNativeInfo As String = String.Empty
		Try
			Dim sSQL As String

			If mbDatabase Then
				sSQL = "DELETE * FROM [" & msTable & "] WHERE Section='" & SQLFixup(sSection) & "'"
				moDB.Execute(sSQL)
				mrsData.Requery()
			End If

			If (mcolData.ContainsKey(sSection)) Then
				mcolData.Remove(sSection)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub
	''' <summary>
	''' Deletes every item whose name starts with param_, from the table and from memory. The SQL
	''' uses the Jet wildcard * in LIKE, while the memory pass trims and lowercases each name before
	''' testing it.
	''' </summary>
	Public Sub DeleteParamInOneSection(ByVal sSection As String)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim sSQL As String
			Dim lItemIter As Integer
			Dim alToDelete As New ArrayList()
			Dim oSection As SortedList

			If mbDatabase Then
				sSQL = "DELETE * FROM [" & msTable & "] WHERE Section='" & SQLFixup(sSection) & "' AND Item LIKE 'param_*'"
				moDB.Execute(sSQL)
				mrsData.Requery()
			End If

			If (mcolData.ContainsKey(sSection)) Then
				oSection = mcolData.Item(sSection)
				For lItemIter = 0 To oSection.Count - 1
					If CStr(oSection.GetKey(lItemIter)).Trim.ToLower.StartsWith("param_") Then
						alToDelete.Add(lItemIter)
					End If
				Next
				' Removal runs from the highest stored index downwards, so earlier removals do not
				' shift the later ones. Example: with matches at 1 and 3, removing 1 first would
				' move the old entry 3 to index 2.
				For lItemIter = alToDelete.Count - 1 To 0 Step -1
					oSection.RemoveAt(CType(alToDelete.Item(lItemIter), Integer))
				Next
				mcolData(sSection) = oSection
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub
	''' <summary>
	''' Counts param_ items in the in-memory section, trimming names and ignoring case. Returns -1
	''' when the section does not exist, and 0 when it exists without such items.
	''' </summary>
	Public Function GetNumberOfParametersFromDB(ByVal sSection As String) As Integer
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lItemIter As Integer
			Dim oSection As SortedList
			Dim lRet As Integer

			If (mcolData.ContainsKey(sSection)) Then
				oSection = mcolData.Item(sSection)
				For lItemIter = 0 To oSection.Count - 1
					If CStr(oSection.GetKey(lItemIter)).Trim.ToLower.StartsWith("param_") Then
						lRet = lRet + 1
					End If
				Next
			Else
				lRet = -1
			End If
			Return lRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Deletes the row and requeries, then removes the item from memory. A missing section or item
	''' is not an error.
	''' </summary>
	Public Sub DeleteItem(ByVal sSection As String, ByVal sItem As String) Implements INSINI.DeleteItem
		Dim sNativeInfo As String = String.Empty
		Try
			Dim sSQL As String

			If mbDatabase Then
				sSQL = "DELETE * FROM [" & msTable & "] WHERE Section='" & SQLFixup(sSection) & "' AND Item='" & SQLFixup(sItem) & "'"
				moDB.Execute(sSQL)
				mrsData.Requery()
			End If

			If (mcolData.ContainsKey(sSection)) Then
				Dim oSection As SortedList = mcolData.Item(sSection)
				If (oSection.Contains(sItem)) Then
					oSection.Remove(sItem)
				End If
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub

	''' <summary>
	''' Replaces the destination section with a copy of the source, both in the table and in memory.
	''' The destination is cleared first. Rows are copied with one INSERT ... SELECT that renames
	''' the section, and the memory copy gets a new item list holding the same value objects.
	''' Passing the same name for both clears the section, because its rows and entry are deleted
	''' before the copy reads them.
	''' </summary>
	Public Sub CopySection(ByVal sSectionSource As String, ByVal sSectionDestination As String)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim sSQL As String

			If mbDatabase Then
				sSQL = "DELETE * FROM [" & msTable & "] WHERE Section='" & SQLFixup(sSectionDestination) & "'"
				moDB.Execute(sSQL)
			End If
			If (mcolData.ContainsKey(sSectionDestination)) Then
				mcolData.Remove(sSectionDestination)
			End If

			If (mbDatabase) Then
				sSQL = "INSERT INTO [" & msTable & "] (Section, Item, Type, Description, DataBoolean, DataDate, DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob) " & _
				  "SELECT '" & SQLFixup(sSectionDestination) & "', Item, Type, Description, DataBoolean, DataDate, DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob " & _
				  "FROM [" & msTable & "] WHERE Section='" & SQLFixup(sSectionSource) & "'"
				moDB.Execute(sSQL)
				mrsData.Requery()
			End If

			' When the source section is not in memory, the destination stays empty.
			If Not mcolData.ContainsKey(sSectionSource) Then
				Exit Sub
			End If

			Dim oSection As SortedList = mcolData.Item(sSectionSource)

			Dim oMemorySectionCopy As New SortedList(New CaseInsensitiveComparer)
			Dim lItemIter As Integer
			Dim sItem As String
			For lItemIter = 0 To oSection.Count - 1
				sItem = CStr(oSection.GetKey(lItemIter))
				oMemorySectionCopy.Add(sItem, oSection.Item(sItem))
			Next
			mcolData.Add(sSectionDestination, oMemorySectionCopy)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Sub

	''' <summary>
	''' Copies a section from another file's INI table into this table. Destination rows are deleted
	''' with LIKE, so wildcards in the name widen the delete. The source object inserts directly
	''' into this file, bypassing the recordset and mcolData, so this object is then disposed and
	''' reinitialized from its path to reload them. Works only in database mode.
	''' </summary>
	Public Sub CopySection(ByVal sSourcePath As String, ByVal sSectionSource As String, ByVal sSectionDestination As String)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim sSQL As String
			Dim oSourceDB As New CIni(sSourcePath, "INI")

			If Not mbDatabase Then
				Throw New System.NotSupportedException("CopySection is not supported for non-database Ini objects")
			Else
				sSQL = "DELETE * FROM [" & msTable & "] WHERE Section LIKE '" & SQLFixup(sSectionDestination) & "'"
				moDB.Execute(sSQL)
				oSourceDB.CopyDBSectionTo(msDatabasePath, msTable, sSectionSource, sSectionDestination)
				oSourceDB.Dispose()
				oSourceDB = Nothing

				'ReBuildDB
				Me.Dispose()
				Initialize(msDatabasePath, msTable, vbNullString, Nothing, goDBEngine)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Runs on the source object and inserts rows into sDestinationTable in another file through
	''' Jet's IN clause. A source name containing * is a LIKE pattern: rows keep their own section
	''' names, and sSectionDestination is ignored. Otherwise, rows from the one named section are
	''' renamed to sSectionDestination. Example: "Chart*" copies Chart1 and Chart2 unchanged.
	''' </summary>
	Public Sub CopyDBSectionTo(ByVal sDestinationPath As String, ByVal sDestinationTable As String, ByVal sSectionSource As String, ByVal sSectionDestination As String)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim sSQL As String

			If Not mbDatabase Then
				Throw New System.NotSupportedException("CopySection is not supported for non-database Ini objects")
			End If
			If (sSectionSource.Contains("*")) Then
				sSQL = "INSERT INTO [" & sDestinationTable & "] (Section, Item, Type, Description, DataBoolean, DataDate, DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob) " & _
				  "IN '" & SQLFixup(sDestinationPath) & "' SELECT Section, Item, Type, Description, DataBoolean, DataDate, DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob " & _
				  "FROM [" & msTable & "] WHERE [Section] LIKE '" & SQLFixup(sSectionSource) & "'"
			Else
				sSQL = "INSERT INTO [" & sDestinationTable & "] (Section, Item, Type, Description, DataBoolean, DataDate, DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob) " & _
				  "IN '" & SQLFixup(sDestinationPath) & "' SELECT '" & SQLFixup(sSectionDestination) & "', Item, Type, Description, DataBoolean, DataDate, DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob " & _
				  "FROM [" & msTable & "] WHERE [Section] = '" & SQLFixup(sSectionSource) & "'"
			End If


			moDB.Execute(sSQL)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	''' <summary>
	''' Copies the in-memory settings into a new object. Each section gets its own item list, while
	''' the values themselves are the same objects. No database connection details are copied.
	''' </summary>
	Public Function Clone() As CIni
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oRet As New CIni()
			Dim lSectionIter As Integer
			Dim lIndex As Integer
			Dim oSection As SortedList
			Dim oNewSection As SortedList

			' The new object's map is emptied before the copy, so anything the constructor put
			' there is replaced.
			oRet.mcolData.Clear()
			For lSectionIter = 0 To mcolData.Count - 1
				oSection = mcolData.Item(mcolData.Keys(lSectionIter))
				oNewSection = New SortedList(New CaseInsensitiveComparer)
				For lIndex = 0 To oSection.Count - 1
					oNewSection.Add(oSection.GetKey(lIndex), oSection.GetByIndex(lIndex))
				Next
				oRet.mcolData.Add(mcolData.Keys(lSectionIter), oNewSection)
			Next

			Clone = oRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' A missing section compares as an empty one, so two missing sections are equal.
	''' </summary>
	Public Function CompareSections(ByVal sSection1 As String, ByVal sSection2 As String) As Integer
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oSection1 As SortedList
			Dim oSection2 As SortedList
			If (mcolData.ContainsKey(sSection1)) Then
				oSection1 = mcolData.Item(sSection1)
			Else
				oSection1 = New SortedList(New CaseInsensitiveComparer)
			End If
			If (mcolData.ContainsKey(sSection2)) Then
				oSection2 = mcolData.Item(sSection2)
			Else
				oSection2 = New SortedList(New CaseInsensitiveComparer)
			End If

			Return CompareSections(oSection1, oSection2)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Orders sections by item count first. It then walks both sorted lists side by side, comparing
	''' item names, then the runtime type names of the values, and finally the values. Stored values
	''' are never Nothing, because neither SaveTypedData nor BuildDataList stores one. Returns the
	''' first nonzero result, or 0.
	''' </summary>
	Private Function CompareSections(ByVal oSection1 As SortedList, ByVal oSection2 As SortedList) As Integer
		Dim lComp As Integer = oSection1.Count.CompareTo(oSection2.Count)
		Dim lIndex As Integer
		' An If on an Integer treats any nonzero result as True.
		If (lComp) Then
			Return lComp
		End If

		For lIndex = 0 To oSection1.Count - 1
			lComp = CStr(oSection1.GetKey(lIndex)).CompareTo(CStr(oSection2.GetKey(lIndex)))
			If (lComp) Then
				Return lComp
			End If

			Dim vData1 As Object = CType(oSection1.GetByIndex(lIndex), Object)
			Dim vData2 As Object = CType(oSection2.GetByIndex(lIndex), Object)

			' types must match!
			lComp = vData1.GetType.ToString.CompareTo(vData2.GetType.ToString)
			If (lComp) Then
				Return lComp
			End If

			If (vData1.GetType Is GetType(Date)) Then
				lComp = CType(vData1, Date).CompareTo(CType(vData2, Date))
			ElseIf (vData1.GetType Is GetType(Boolean)) Then
				lComp = CType(vData1, Boolean).CompareTo(CType(vData2, Boolean))
			ElseIf (vData1.GetType Is GetType(Byte)) Then
				lComp = CType(vData1, Byte).CompareTo(CType(vData2, Byte))
			ElseIf (vData1.GetType Is GetType(Integer)) Then
				lComp = CType(vData1, Integer).CompareTo(CType(vData2, Integer))
			ElseIf (vData1.GetType Is GetType(Decimal)) Then
				lComp = CType(vData1, Decimal).CompareTo(CType(vData2, Decimal))
			ElseIf (vData1.GetType Is GetType(Long)) Then
				lComp = CType(vData1, Long).CompareTo(CType(vData2, Long))
			ElseIf (vData1.GetType Is GetType(String)) Then
				lComp = CType(vData1, String).CompareTo(CType(vData2, String))
			ElseIf (vData1.GetType Is GetType(Single)) Then
				lComp = CType(vData1, Single).CompareTo(CType(vData2, Single))
			ElseIf (vData1.GetType Is GetType(Double)) Then
				' doubles are approximations.
				' if we want the original values to be considered equivalent, 
				' we must deem doubles with different values but very close to each other as equivalent
				Dim dTemp1 As Double = CType(vData1, Double)
				Dim dTemp2 As Double = CType(vData2, Double)
				lComp = dTemp1.CompareTo(dTemp2)
				' Doubles count as equal when they differ by less than one part in a million of
				' the first value. Example: 100 and 100.00005 differ by 5E-7 relative, so they are
				' equal, while 100 and 100.001 are not. The tolerance is skipped when either value
				' is 0, so zero equals only zero.
				If (lComp <> 0) AndAlso (dTemp1 <> 0) AndAlso (dTemp2 <> 0) AndAlso (Math.Abs((dTemp1 - dTemp2) / dTemp1) < 0.000001) Then
					lComp = 0
				End If
			ElseIf (vData1.GetType Is GetType(Byte())) Then
				Dim abData1() As Byte = CType(vData1, Byte())
				Dim abData2() As Byte = CType(vData2, Byte())
				' A Nothing array sorts before any array. Otherwise the shorter array sorts first,
				' and for equal lengths the first differing byte decides.
				If (abData1 Is Nothing) Or (abData2 Is Nothing) Then
					If (abData1 Is Nothing) And (abData2 Is Nothing) Then
						lComp = 0
					ElseIf (abData1 Is Nothing) Then
						lComp = -1
					Else
						lComp = 1
					End If
				Else
					lComp = abData1.Length.CompareTo(abData2.Length)
					If lComp = 0 Then
						Dim lTemp As Integer
						For lTemp = 0 To abData1.Length - 1
							lComp = abData1(lTemp).CompareTo(abData2(lTemp))
							If (lComp <> 0) Then
								Exit For
							End If
						Next
					End If
				End If
			Else
				' Any other value type makes the first section compare greater, even against
				' itself.
				Return 1
			End If
			If (lComp) Then
				Return lComp
			End If
		Next

		Return 0
	End Function
	''' <summary>
	''' Compares whole settings maps. Section counts come first, then section names in sorted order
	''' using String.CompareTo, which is case-sensitive, then each pair of sections through
	''' CompareSections.
	''' </summary>
	Private Function CompareData(ByVal oData1 As SortedList(Of String, SortedList), ByVal oData2 As SortedList(Of String, SortedList)) As Integer
		Dim lComp As Integer = oData1.Count.CompareTo(oData2.Count)
		Dim lSectionIter As Integer
		Dim sSectionName1 As String
		Dim sSectionName2 As String
		Dim oSection1 As SortedList
		Dim oSection2 As SortedList
		If (lComp) Then
			Return lComp
		End If
		For lSectionIter = 0 To oData1.Count - 1
			sSectionName1 = oData1.Keys.Item(lSectionIter)
			sSectionName2 = oData2.Keys.Item(lSectionIter)

			lComp = sSectionName1.CompareTo(sSectionName2)
			If (lComp <> 0) Then
				Return lComp
			End If

			oSection1 = oData1.Item(oData1.Keys.Item(lSectionIter))
			oSection2 = oData2.Item(oData2.Keys.Item(lSectionIter))
			lComp = CompareSections(oSection1, oSection2)
			If (lComp <> 0) Then
				Return lComp
			End If
		Next

		Return 0
	End Function

	''' <summary>
	''' Orders two objects by their in-memory settings only; path and table are not compared.
	''' Nothing sorts before any object. A non-CIni argument raises ArgumentException inside the
	''' Try, so it reaches the caller only when the filter lets it through.
	''' </summary>
	Public Function CompareTo(ByVal oObj As Object) As Integer Implements IComparable.CompareTo
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oOtherIni As CIni

			If oObj Is Nothing Then
				Return 1
			End If

			If (Not (TypeOf oObj Is CIni)) Then
				Throw New ArgumentException("Invalid object type (!=CIni).", oObj.ToString)
			End If

			oOtherIni = CType(oObj, CIni)
			Return CompareData(Me.mcolData, oOtherIni.mcolData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Display colors are read as plain Integer values.
	''' </summary>
	Private Function INSDisplaySettings_LineColor(ByVal sSection As String, ByVal sItem As String, ByVal lDefaultColor As Integer) As Integer Implements INSDisplaySettings.LineColor
		Return LoadData(sSection, sItem, lDefaultColor)
	End Function

	''' <summary>
	''' Line styles are stored as their Integer value.
	''' </summary>
	Private Function INSDisplaySettings_LineStyle(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineStyle As enuLineStyle) As enuLineStyle Implements INSDisplaySettings.LineStyle
		Return CType(LoadData(sSection, sItem, CInt(nDefaultLineStyle)), enuLineStyle)
	End Function

	Private Function INSDisplaySettings_LineWidth(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineWidth As Short) As Short Implements INSDisplaySettings.LineWidth
		Return LoadData(sSection, sItem, nDefaultLineWidth)
	End Function

	''' <summary>
	''' The INSINI members forward to the typed LoadData and SaveData overloads, so they follow the
	''' same lookup and storage rules.
	''' </summary>
	Private Function INSINI_LoadBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bDefaultData As Boolean) As Boolean Implements INSINI.LoadBoolean
		INSINI_LoadBoolean = LoadData(sSection, sItem, bDefaultData)
	End Function

	Private Function INSINI_LoadDate(ByVal sSection As String, ByVal sItem As String, ByVal dDefaultData As Date) As Date Implements INSINI.LoadDate
		INSINI_LoadDate = LoadData(sSection, sItem, dDefaultData)
	End Function

	Private Function INSINI_LoadLong(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultData As Integer) As Integer Implements INSINI.LoadLong
		INSINI_LoadLong = LoadData(sSection, sItem, nDefaultData)
	End Function

	Private Function INSINI_LoadSingle(ByVal sSection As String, ByVal sItem As String, ByVal fDefaultData As Single) As Single Implements INSINI.LoadSingle
		INSINI_LoadSingle = LoadData(sSection, sItem, fDefaultData)
	End Function

	Private Function INSINI_LoadString(ByVal sSection As String, ByVal sItem As String, ByVal sDefaultData As String) As String Implements INSINI.LoadString
		INSINI_LoadString = LoadData(sSection, sItem, sDefaultData)
	End Function

	''' <summary>
	''' The default object must be a Byte array or Nothing; CType throws otherwise.
	''' </summary>
	Private Function INSINI_LoadBlob(ByVal sSection As String, ByVal sItem As String, ByVal oDefaultBlob As Object) As Object Implements INSINI.LoadBlob
		INSINI_LoadBlob = LoadData(sSection, sItem, CType(oDefaultBlob, Byte()))
	End Function


	Private Sub INSINI_SaveBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bData As Boolean) Implements INSINI.SaveBoolean
		SaveData(sSection, sItem, bData)
	End Sub

	Private Sub INSINI_SaveDate(ByVal sSection As String, ByVal sItem As String, ByVal dData As Date) Implements INSINI.SaveDate
		SaveData(sSection, sItem, dData)
	End Sub

	Private Sub INSINI_SaveLong(ByVal sSection As String, ByVal sItem As String, ByVal nData As Integer) Implements INSINI.SaveLong
		SaveData(sSection, sItem, nData)
	End Sub

	Private Sub INSINI_SaveSingle(ByVal sSection As String, ByVal sItem As String, ByVal fData As Single) Implements INSINI.SaveSingle
		SaveData(sSection, sItem, fData)
	End Sub

	Private Sub INSINI_SaveString(ByVal sSection As String, ByVal sItem As String, ByVal sData As String) Implements INSINI.SaveString
		SaveData(sSection, sItem, sData)
	End Sub

	Private Sub INSINI_SaveBlob(ByVal sSection As String, ByVal sItem As String, ByVal oBlob As Object) Implements INSINI.SaveBlob
		' A Nothing blob is ignored by SaveTypedData.
		SaveData(sSection, sItem, CType(oBlob, Byte()))
	End Sub

	''' <summary>
	''' A Nothing database tears the object down. Otherwise the object attaches to the caller's
	''' database with the fixed table name Ini, which marks the database external so Cleanup will
	''' not close it.
	''' </summary>
	Private Sub INSINI_Initialize(ByVal oDB As DAO.Database, ByVal sPath As String) Implements INSINI.Initialize
		If (oDB Is Nothing) Then
			Dispose()
		Else
			Initialize(sPath, "Ini", vbNullString, oDB, goDBEngine)
		End If
	End Sub

	''' <summary>
	''' The shared text-file helpers, exposed through the interface.
	''' </summary>
	Private Function INSINI_LoadStringFromIniVB6(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String Implements INSINI.LoadStringFromIniVB6
		INSINI_LoadStringFromIniVB6 = CIni.LoadStringFromIni(sPath, sSection, sItem, sDefault)
	End Function

	Private Sub INSINI_SaveStringToIniVB6(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String) Implements INSINI.SaveStringToIniVB6
		CIni.SaveStringToIni(sPath, sSection, sItem, sValue)
	End Sub

	Private Function INSINI_LoadStringBooleanFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bDefault As Boolean) As Boolean Implements INSINI.LoadStringBooleanFromIni
		INSINI_LoadStringBooleanFromIni = CIni.LoadStringBooleanFromIni(sPath, sSection, sItem, bDefault)
	End Function

	Private Sub INSINI_SaveStringBooleanToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bNewValue As Boolean) Implements INSINI.SaveStringBooleanToIni
		CIni.SaveStringBooleanToIni(sPath, sSection, sItem, bNewValue)
	End Sub

	''' <summary>
	''' Copies rows of sTable from the file sSourceName into the same-named table of dbDest, through
	''' a temporary link named LinkedTable. Destination rows are deleted first: all of them, or only
	''' those whose Section matches the LIKE pattern sSection. Returns False when the INSERT adds no
	''' rows or an exception is caught.
	''' </summary>
	<CLSCompliantAttribute(False)>
	Public Function CopyTableDataFromExternalDB(ByVal dbDest As DAO.Database, ByVal sTable As String, ByVal sSourceName As String, ByVal sSection As String) As Boolean Implements INSINI.CopyTableDataFromExternalDB
		Dim sNativeInfo As String = String.Empty
		Dim bRetVal As Boolean

		Try
			bRetVal = True


			' Refreshing brings the TableDefs collection up to date before DAOTableExists checks
			' it.
			dbDest.TableDefs.Refresh()

			' A LinkedTable left over from an earlier call that failed before its DROP is removed
			' before a new link is made under that name.
			If DAOTableExists(dbDest, "LinkedTable") Then
				dbDest.TableDefs.Delete("LinkedTable")
			End If

			Dim nDestTableDef As DAO.TableDef = dbDest.CreateTableDef("LinkedTable")
			nDestTableDef.Connect = ";DATABASE=" & sSourceName
			nDestTableDef.SourceTableName = sTable
			dbDest.TableDefs.Append(nDestTableDef)

			Dim sSQL As String
			' The same optional filter is applied to both the delete and the insert, so only the
			' rows being replaced are removed.
			sSQL = "DELETE * FROM " & sTable

			If (sSection <> String.Empty) Then
				sSQL = sSQL & " WHERE Section LIKE '" & SQLFixup(sSection) & "'"
			End If

			dbDest.Execute(sSQL)

			sSQL = "INSERT INTO " & sTable & " SELECT * FROM LinkedTable"

			If (sSection <> String.Empty) Then
				sSQL = sSQL & " WHERE Section LIKE '" & SQLFixup(sSection) & "'"
			End If

			dbDest.Execute(sSQL)

			' RecordsAffected refers to the last Execute, the INSERT, so 0 means nothing was
			' copied.
			If dbDest.RecordsAffected = 0 Then
				bRetVal = False
			End If

			' Dropping the linked table removes only the link in dbDest.
			dbDest.Execute("DROP TABLE LinkedTable")

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			bRetVal = False
		End Try

		Return bRetVal
	End Function

	''' <summary>
	''' Maps each section name to its item list. Sections compare ignoring case in the current
	''' culture, and item lists use CaseInsensitiveComparer. Nothing after Cleanup until Initialize
	''' rebuilds it.
	''' </summary>
	Private mcolData As SortedList(Of String, SortedList)
	''' <summary>
	''' True when moDB was supplied by the caller. In that case Cleanup never closes it, and
	''' SwitchToMemory and SwitchToDB do nothing.
	''' </summary>
	Private mbExternalDatabase As Boolean = False
	''' <summary>
	''' True when saves also go to the table through mrsData; False means memory-only.
	''' </summary>
	Private mbDatabase As Boolean = False
	Private msDatabasePath As String = ""
	Private msTable As String = ""
	Private msPassword As String = ""
	''' <summary>
	''' Starts as the shared goDBEngine; Init and the DBEngine property replace it.
	''' </summary>
	Private moDBEngine As DAO.DBEngine = goDBEngine
	Private moDB As DAO.Database = Nothing
	''' <summary>
	''' A dynaset over the whole table, kept open in database mode so that SaveTypedData can find
	''' and edit rows.
	''' </summary>
	Private mrsData As DAO.Recordset = Nothing

	''' <summary>
	''' Shared by all instances. Each typed LoadData lookup and each LoadTypedData call adds one to
	''' mnLoadCount, and each database write in SaveTypedData adds one to mnSaveCount.
	''' </summary>
	Public Shared mnLoadCount As Long
	Public Shared mnSaveCount As Long

	''' <summary>
	''' These numbers are what the Type column stores, so existing tables depend on them.
	''' BuildDataList and SaveTypedData map each one to its data column.
	''' </summary>
	Private Enum enuIniType As Integer
		enuIniNone = 0
		enuIniBoolean = 1
		enuIniDate = 2
		enuIniLong = 3
		enuIniString = 4
		enuIniSingle = 5
		enuIniDouble = 6
		enuIniCurrency = 7
		enuIniBlob = 8
	End Enum
End Class
