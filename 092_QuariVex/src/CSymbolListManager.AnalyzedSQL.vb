' Keeps saved criteria rules in step across every list in every folder, builds SQL filter
' expressions from the lists that take part in analysis, and manages the LIST_ columns of the
' Symbols table and the profile list table. The rule-editing methods walk Folders, then each
' folder's Lists, then each list's CriteriaRules, change every rule whose name matches, and then
' call UpdateOmniScript once for each list they touched. The update methods also call AnalyzeList.
' Each Get…AnalyzedSQL method wraps the SQLText of each qualifying list in parentheses and joins
' the pieces with OR. CleanupListFields works out which columns to add and which to drop, and
' AddRemoveFields applies those changes. OpenProfileDatabase must set mrsProfileLists before
' CleanupProfileLists uses it, and CloseProfileDatabase releases it.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports dao
Imports ZenveLor.modOTError
Imports ZenveLor.modOTLicense
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modDBUtils
Imports VelnoMex.modAppUtils
Imports ZenveLor.modVTView
Imports VelnoMex

Partial Public Class CSymbolListManager
	
	'Rename the criteria rule (new code)
	Public Sub RenameSavedCriteriaRule(ByVal sOldName As String, ByVal sNewName As String)
		
		Dim sLastError As String = String.Empty
		Dim bSymbolExists As Boolean
		Try 'On Error GoTo ErrHandler
			
			Dim oFolder As CSymbolListFolder
			Dim oList As CSymbolList
			Dim oCriteriaRule As CCriteriaRule
			
			For	Each oFolder In Folders
				For	Each oList In oFolder.Lists
					' The flag is reset for each list, so UpdateOmniScript runs only for lists
					' that hold at least one rule with the old name. Every matching rule in the
					' list is renamed, not only the first.
					bSymbolExists = False
					For	Each oCriteriaRule In oList.CriteriaRules
						If oCriteriaRule.Name = sOldName Then
							oCriteriaRule.Name = sNewName
							bSymbolExists = True
						End If
					Next oCriteriaRule
					If bSymbolExists Then
						
						' The script is written once per list, after all of that list's rules have
						' been renamed. A rename does not call AnalyzeList, while the two update
						' methods below do.
						Call UpdateOmniScript(oList, False)
					End If
				Next oList
			Next oFolder
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			
			' FilterNativeException runs in the When clause before the stack unwinds, which lets
			' it put native exception details into sLastError for this log entry. Exceptions for
			' which it returns False are not caught here and pass on to the caller.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
			
		End Try
	End Sub
	
	'Update the cVTCriteria object and the omniscript file
	'Find in the omniscript the matching sOldName criteria name and replace the
	'rule definition with the new one.(new code)
	Public Sub UpdateSavedCriteriaRule(ByVal sOldName As String, ByVal oNewCriteriaRuleDefinition As CCriteriaRule)
		
		Dim sLastError As String = String.Empty
		Dim bSymbolExists As Boolean
		Dim sIndustryGroup As String
		Try 'On Error GoTo ErrHandler
			
			Dim oFolder As CSymbolListFolder
			Dim oList As CSymbolList
			Dim oCriteriaRule As CCriteriaRule
			
			For	Each oFolder In Folders
				For	Each oList In oFolder.Lists
					bSymbolExists = False
					For	Each oCriteriaRule In oList.CriteriaRules
						If oCriteriaRule.Name = sOldName Then
							' The existing rule object stays in the collection and takes the new
							' definition's values, so CriteriaRules itself is not changed while
							' the For Each walks it.
							oNewCriteriaRuleDefinition.CopyTo(oCriteriaRule, True)
							bSymbolExists = True
						End If
					Next oCriteriaRule
					If bSymbolExists Then
						
						Call UpdateOmniScript(oList, False)
						' The list is analyzed again only after its script has been written,
						' because its rule definition has changed.
						Call AnalyzeList(oList, True, True, sIndustryGroup)
					End If
				Next oList
			Next oFolder
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
			
		End Try
	End Sub
	
	
	'Update the formula for the saved criteria rule
	'Find in the omniscript the matching sOldName criteria name and replace the
	'Formula with the new one.(new code)
	Public Sub UpdateSavedCriteriaRuleFormula(ByVal sOldName As String, ByVal sNewFormula As String)
		
		Dim sLastError As String = String.Empty
		Dim bSymbolExists As Boolean
		Dim sIndustryGroup As String
		Try 'On Error GoTo ErrHandler
			
			Dim oFolder As CSymbolListFolder
			Dim oList As CSymbolList
			Dim oCriteriaRule As CCriteriaRule
			
			For	Each oFolder In Folders
				For	Each oList In oFolder.Lists
					bSymbolExists = False
					For	Each oCriteriaRule In oList.CriteriaRules
						If oCriteriaRule.Name = sOldName Then
							' Only RuleText is replaced. The rule keeps its name and its other
							' properties.
							oCriteriaRule.RuleText = sNewFormula
							bSymbolExists = True
						End If
					Next oCriteriaRule
					If bSymbolExists Then
						
						Call UpdateOmniScript(oList, False)
						Call AnalyzeList(oList, True, True, sIndustryGroup)
					End If
				Next oList
			Next oFolder
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
			
		End Try
	End Sub
	
	
	'Update the description for the rule.(new code)
	Public Sub UpdateSavedCriteriaRuleDescription(ByVal sRuleName As String, ByVal sDescription As String)
		
		Dim sLastError As String = String.Empty
		Dim bDescriptionUpdated As Boolean
		Try 'On Error GoTo ErrHandler
			
			Dim oFolder As CSymbolListFolder
			Dim oList As CSymbolList
			Dim oCriteriaRule As CCriteriaRule
			
			For	Each oFolder In Folders
				For	Each oList In oFolder.Lists
					For	Each oCriteriaRule In oList.CriteriaRules
						If oCriteriaRule.Name = sRuleName Then
							oCriteriaRule.Description = sDescription
							' This flag is never reset inside the loops. Once a match is found, it
							' stays True for the rest of the walk, so every list visited after
							' that is also passed to UpdateOmniScript.
							bDescriptionUpdated = True
						End If
					Next oCriteriaRule
					If bDescriptionUpdated Then UpdateOmniScript(oList, False)
				Next oList
			Next oFolder
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
			
		End Try
	End Sub
	
	
	Private Sub ConvertStartListsToObjects(ByVal colFolders As CSymbolListFolderCollection)
		' Passing False rebuilds the start lists of every list, not only the custom ones.
		Call ConvertStartListsToObjects(colFolders, False)
	End Sub
	
	Private Sub ConvertStartListsToObjects(ByVal colFolders As CSymbolListFolderCollection, ByVal bCustomListsOnly As Boolean)
		Dim oFolder As CSymbolListFolder
		Dim oList As CSymbolList
		Dim oListFound As CSymbolList
		Dim oStartListInfo As CStartListInfo
		
		'If no collection of folders is passed, convert starting lists with
		'just the MyLists folder.  Otherwise, convert starting lists with the
		'folders collection that was passed
		
		If colFolders Is Nothing Then colFolders = Folders
		
		For	Each oFolder In colFolders
			With oFolder
				For	Each oList In .Lists
					
					' With bCustomListsOnly set, a list is rebuilt only if it is neither a custom
					' group nor OmniVest and its ListID converts to a negative number. For
					' example, "-3" qualifies and "2" does not. CInt throws on a non-numeric
					' ListID, and nothing in this method catches that.
					If (Not bCustomListsOnly) OrElse ((oList.IsCustomGroup = False) AndAlso (oList.IsOmniVest = False) AndAlso (CInt(oList.ListID) < 0)) Then
						' Clearing first means a repeated call rebuilds StartLists from
						' StartListsInfo instead of adding duplicate entries.
						oList.StartLists.Clear()
						
						For	Each oStartListInfo In oList.StartListsInfo
							
							' The lookup searches only the same colFolders, so a start list
							' outside the passed collection counts as missing. Missing lists are
							' logged and skipped, which leaves StartLists shorter than
							' StartListsInfo.
							oListFound = FindListByID(colFolders, oStartListInfo.Id)
							
							If oListFound Is Nothing Then
								'The start list for this list is missing
								LogMsg("ConvertStartListsToObjects", " {0}/{1}/{2}: No list for this ListID.", oStartListInfo.Id, oStartListInfo.Name, oStartListInfo.Profile)
							Else
								oList.StartLists.AddList(oListFound)
							End If
						Next oStartListInfo
					End If
				Next oList
			End With
		Next oFolder
	End Sub
	
	
	Private Function CreateMySymbolsListFromProfile(ByVal sStartListID As String, ByVal sStartListName As String, ByVal sProfile As String) As CSymbolList
		Dim nNumSymbols As Integer
		Dim oStartList As CSymbolList
		Dim atSymbols() As TypeSymbol
		
		oStartList = New CSymbolList(sStartListName)

		' The check runs after the list object is created, so a missing
		' AppPath\Profiles\<profile>.otp file causes that object to be dropped and Nothing to be
		' returned. Callers must handle Nothing.
		If File.Exists(AppPath() & "\Profiles\" & sProfile & ".otp") = False Then
			'If the file doesn't exist, don't add this bogus symbol list to our folder.
			Return Nothing
		End If

		oStartList.ListID = sStartListID
		
		oStartList.SetDefaultProperties(ZenveLor.IOmniScansList.enuListType.enuSystemList)
		
		oStartList.IsAlwaysAnalyzed = True
		oStartList.IsDeletable = False
		oStartList.IsEditable = False
		oStartList.Profile = sProfile
		' The pattern matches a StaticLists value that holds the ID between pipe characters, with
		' * as the LIKE wildcard. For example, ListID "12" gives [StaticLists] LIKE '*|12|*', and
		' the pipes stop it from also matching "112".
		oStartList.SQLText = "[StaticLists] LIKE '*|" & oStartList.ListID & "|*'"
		atSymbols = Nothing
		' Only the symbol count from this call is kept, as the list's Count. The atSymbols array
		' is not stored on the list.
		Call GetStaticListSymbols(oStartList, False, atSymbols, nNumSymbols)
		oStartList.Count = nNumSymbols
		CreateMySymbolsListFromProfile = oStartList
		
	End Function
	
	
	''' <summary>
	''' Walks GetLists(True, "") and skips list "1", lists with blank SQLText, and lists that are
	''' always analyzed, custom groups, static or OmniVest. Industry group lists are not added as
	''' their own SQLText. Instead, their FolderLookupIDs are sorted by size into three IN clauses.
	''' For IDs 5, 42, 7 and 310 the tail of the result is "( MGSECT IN (5,7) ) OR ( MG_IG2 IN (42)
	''' ) OR ( MG_IG3 IN (310) )". If an exception is caught, the result is Nothing.
	''' </summary>
	Public Function GetScanListsAnalyzedSQL() As String
		
		Dim sLastError As String = String.Empty
		Try
			
			Dim oLists As CSymbolListCollection
			Dim oList As CSymbolList
			Dim sSQL As String
			Dim sScanSQL As String
			Dim sIndustryGroupScanSQL As String
			Dim sIndustryGroupScanSQL2 As String
			Dim sIndustryGroupScanSQL3 As String
			
			sScanSQL = String.Empty
			sIndustryGroupScanSQL = String.Empty
			sIndustryGroupScanSQL2 = String.Empty
			sIndustryGroupScanSQL3 = String.Empty
			
			oLists = GetLists(True, "")
			For	Each oList In oLists
				If oList.ListID <> "1" AndAlso oList.SQLText.Trim <> "" Then
					If oList.IsAlwaysAnalyzed = False AndAlso oList.IsCustomGroup = False AndAlso oList.IsStatic = False AndAlso oList.IsOmniVest = False Then 'Don't include custom list additions that are added for the list of actives.
						
						If oList.IsIndustryGroup Then
							Select Case True
								' The cases are checked in order, so each ID lands in the first
								' band it fits: below 10, then 10–99, then 100–999. An ID of 1000
								' or more matches no case and is left out of the SQL.
								Case CInt(oList.FolderLookupID) < 10
									' IIf puts a comma only before the second and later IDs, so
									' the IN list has no leading comma.
									sIndustryGroupScanSQL = sIndustryGroupScanSQL & CStr(IIf(sIndustryGroupScanSQL.Length = 0, "", ",")) & oList.FolderLookupID
								Case CInt(oList.FolderLookupID) < 100
									sIndustryGroupScanSQL2 = sIndustryGroupScanSQL2 & CStr(IIf(sIndustryGroupScanSQL2.Length = 0, "", ",")) & oList.FolderLookupID
								Case CInt(oList.FolderLookupID) < 1000
									sIndustryGroupScanSQL3 = sIndustryGroupScanSQL3 & CStr(IIf(sIndustryGroupScanSQL3.Length = 0, "", ",")) & oList.FolderLookupID
							End Select
						Else
							' Each term ends with " OR ", which is trimmed once after the loop.
							sScanSQL = sScanSQL & "( " & oList.SQLText & " ) OR "
						End If
					End If
				End If
			Next 
			
			If sIndustryGroupScanSQL.Length > 0 Then
				sScanSQL = sScanSQL & "( MGSECT IN (" & sIndustryGroupScanSQL & ") ) OR "
			End If
			If sIndustryGroupScanSQL2.Length > 0 Then
				sScanSQL = sScanSQL & "( MG_IG2 IN (" & sIndustryGroupScanSQL2 & ") ) OR "
			End If
			If sIndustryGroupScanSQL3.Length > 0 Then
				sScanSQL = sScanSQL & "( MG_IG3 IN (" & sIndustryGroupScanSQL3 & ") ) OR "
			End If
			
			If sScanSQL.Length > 0 Then
				' Every term, including the industry group clauses, ends with the four characters
				' " OR ". Removing the last four turns "( A ) OR ( B ) OR " into "( A ) OR ( B )".
				' An empty string is skipped, so Remove never gets a negative index.
				sScanSQL = sScanSQL.Remove(sScanSQL.Length - 4, 4)
			End If
			GetScanListsAnalyzedSQL = sScanSQL
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
		End Try
	End Function
	
	
	''' <summary>
	''' Takes its candidates from the profile table rows whose IsAnalyzed is non-zero, instead of
	''' from GetLists. Each ListId is looked up in Folders, and rows with no matching list are
	''' skipped. The filters are the same as in the other overload, but industry group lists are not
	''' split into IN clauses; their own SQLText is used.
	''' </summary>
	<CLSCompliant(False)> Public Function GetScanListsAnalyzedSQL(ByVal dbProfile As Database) As String
		
		Dim sLastError As String = String.Empty
		Dim rsProfile As Recordset
		Dim oList As CSymbolList
		Dim sSQL As String
		Dim sScanSQL As String
		
		Try 'On Error GoTo ErrHandler
			
			sSQL = String.Format("SELECT * FROM {0} WHERE [IsAnalyzed] <> 0", msProfileListTable)
			
			rsProfile = dbProfile.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
			
			' BOF and EOF are both True only when the recordset is empty. In that case the method
			' returns an empty string without entering the loop.
			If (rsProfile.BOF And rsProfile.EOF) Then
				Call rsProfile.Close()
				GetScanListsAnalyzedSQL = ""
				Exit Function
			End If
			
			sScanSQL = ""
			Do Until rsProfile.EOF
				
				oList = FindListByID(Folders, CStr(rsProfile.Fields("ListId").Value))
				
				If Not oList Is Nothing Then
					If oList.ListID <> "1" AndAlso oList.SQLText.Trim <> "" Then
						If oList.IsAlwaysAnalyzed = False AndAlso oList.IsCustomGroup = False AndAlso oList.IsStatic = False AndAlso oList.IsOmniVest = False Then 'Don't include custom list additions that are added for the list of actives.
							sScanSQL = sScanSQL & "( " & oList.SQLText & " ) OR "
						End If
					End If
				End If
				
				rsProfile.MoveNext()
			Loop 
			
			Call rsProfile.Close()
			
			If sScanSQL.Length > 0 Then
				sScanSQL = sScanSQL.Remove(sScanSQL.Length - 4, 4)
			End If
			GetScanListsAnalyzedSQL = sScanSQL
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
		End Try
	End Function
	
	
	Public Function GetCustomGroupsAnalyzedSQL() As String
		
		Dim sLastError As String = String.Empty
		Try
			
			Dim oGroupsFolder As CSymbolListFolder
			Dim oGroupList As CSymbolList
			Dim sCustomGroupsScanSQL As String
			
			sCustomGroupsScanSQL = ""
			' Users without group trading authorization always get an empty string, so custom
			' groups add nothing to the analysis.
			If goSecurity.AuthorizedGroupTrader = False Then
				GetCustomGroupsAnalyzedSQL = ""
				Exit Function
			End If
			
			oGroupsFolder = GetMyGroupsFolder(Folders)
			
			'Build list for custom groups that are turned on.
			
			For	Each oGroupList In oGroupsFolder.Lists
				If Not oGroupList Is Nothing Then
					If oGroupList.IsCustomGroup Then
						If oGroupList.IsAnalyzed Then
							If oGroupList.SQLText.Trim <> "" Then
								' The separator goes in before each term after the first, so,
								' unlike GetScanListsAnalyzedSQL, this result needs no trimming.
								If sCustomGroupsScanSQL.Length > 0 Then
									sCustomGroupsScanSQL = sCustomGroupsScanSQL & " OR "
								End If
								sCustomGroupsScanSQL = sCustomGroupsScanSQL & "( " & oGroupList.SQLText & " )"
							End If
						End If
					End If
				End If
			Next 
			
			GetCustomGroupsAnalyzedSQL = sCustomGroupsScanSQL
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
		End Try
	End Function
	
	
	Public Function GetPositionsListsAnalyzedSQL() As String
		Dim sLastError As String = String.Empty
		Try 'On Error GoTo ErrHandler

			Dim oMySymbolsFolder As CSymbolListFolder
			Dim oList As CSymbolList
			Dim sSQL As String

			sSQL = ""

			' Only the list with ID "2" is used. If no such list exists, the result is an empty
			' string.
			oList = FindListByID(Folders, "2")

			If Not oList Is Nothing Then
				sSQL = sSQL & "( " & oList.SQLText & " )"
			End If

			GetPositionsListsAnalyzedSQL = sSQL

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
		End Try
	End Function
	
	
	Public Function GetStaticListsAnalyzedSQL() As String
		
		Dim sLastError As String = String.Empty
		Try
			
			Dim oMySymbolsFolder As CSymbolListFolder
			Dim oList As CSymbolList
			Dim sSQL As String
			
			oMySymbolsFolder = GetMySymbolsFolder(Folders)
			
			sSQL = ""
			
			'Build list for static symbols that are turned on.
			For	Each oList In oMySymbolsFolder.Lists
				
				If Not oList Is Nothing Then
					' Only static or OmniVest lists in the MySymbols folder that are turned on and
					' have non-blank SQLText are included. These are the same kinds of list that
					' both GetScanListsAnalyzedSQL overloads leave out.
					If oList.IsStatic OrElse oList.IsOmniVest Then
						If oList.IsAnalyzed Then
							If oList.SQLText.Trim <> "" Then
								If sSQL.Length > 0 Then
									sSQL = sSQL & " OR "
								End If
								sSQL = sSQL & "( " & oList.SQLText & " )"
							End If
						End If
					End If
				End If
			Next oList 
			
			GetStaticListsAnalyzedSQL = sSQL
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLastError, False)
		End Try
	End Function
	
	'Remove extra list fields from the Symbols table
	Private Function CleanupListFields(ByRef colAddFields As System.Collections.Specialized.StringCollection, ByRef colDelFields As System.Collections.Specialized.StringCollection) As Boolean
		
		Dim dtListFields As System.Data.DataTable
		Dim nFieldsCanAdd As Integer
		Dim nAddFields As Integer
		Dim oFieldName As String
		Dim oColumnRestrictions() As Object
		Dim vMaxListID As Object
		Dim nFieldListID As Integer
		Dim nMaxListID As Integer
		Dim sListID As String
		Dim oRow As System.Data.DataRow
		Dim sName As String
		Dim sSQL As String
		Dim nAddIndex As Integer
		Dim nDeleteIndex As Integer
		
		' In the OleDb Columns schema restrictions, index 2 is the table name, so only the Symbols
		' table's columns are returned.
		ReDim oColumnRestrictions(3)
		oColumnRestrictions(2) = "Symbols"
		
		nMaxListID = 0
		colDelFields = New System.Collections.Specialized.StringCollection
		colAddFields = New System.Collections.Specialized.StringCollection
		
		'Get the list of fields related to the current database type
		
		dtListFields = DBSystemLists.Connection.GetOleDbSchemaTable(Global.OleDb.OleDbSchemaGuid.Columns, oColumnRestrictions)
		
		For	Each oRow In dtListFields.Rows
			
			'LIST_
			sName = CStr(oRow.Item("COLUMN_NAME"))

			' The prefix checks ignore case. LIST_U is tested before LIST_ because every LIST_U
			' name also starts with LIST_. For example, LIST_U7 gives nFieldListID 7 and list ID
			' "-7", while LIST_15 gives list ID "15" and nFieldListID 0, so it cannot raise
			' nMaxListID. Integer.Parse throws if a LIST_U suffix is not a number.
			If String.Compare(sName, 0, "LIST_U", 0, 6, True) = 0 Then
				sListID = sName.Substring(6)
				nFieldListID = Integer.Parse(sListID)
				sListID = "-" & sListID
			ElseIf String.Compare(sName, 0, "LIST_", 0, 5, True) = 0 Then
				sListID = sName.Substring(5)
				nFieldListID = 0
			Else
				sListID = ""
			End If
			
			'Check if list exist
			If (sListID.Length <> 0) Then
				sSQL = "SELECT [ListId] FROM [Lists] WHERE [ListId] = " & modDBUtils.SQLFixup(sListID)
				vMaxListID = DBSystemLists.ExecuteScalar(sSQL)
				
				' A column whose list ID is no longer in the Lists table is queued for dropping.
				' Only columns of lists that still exist can raise nMaxListID.
				If vMaxListID Is Nothing OrElse IsDBNull(vMaxListID) Then
					colDelFields.Add(sName)
				Else
					If (nFieldListID > 0) Then
						If (nFieldListID > nMaxListID) Then nMaxListID = nFieldListID
					End If
				End If
			End If
		Next oRow
		
		' The free slots are the field limit minus the columns that will remain once the queued
		' drops are done.
		nFieldsCanAdd = MAX_ACCESS_FIELDS - (dtListFields.Rows.Count - colDelFields.Count)
		
		'Leave some room for fields to be used without having to pay for more fields ....
		 
		If nFieldsCanAdd > 0 Then
			' The loop bounds are inclusive and capped at 10, so at most 11 fields are added, and
			' the gap of 5 keeps some slots in reserve. For example, with nMaxListID 7 and 20 free
			' slots, Min(15, 10) gives LIST_U8 to LIST_U18. With 1 to 4 free slots the upper bound
			' is negative and nothing is added.
			For nAddIndex = 0 To System.Math.Min(nFieldsCanAdd - 5, 10)
				oFieldName = "LIST_U" & (nMaxListID + nAddIndex + 1).ToString
				' A column that was queued for dropping but falls inside the new range is kept
				' instead. It is taken off the drop list, and no second copy is added.
				If colDelFields.Contains(oFieldName) Then
					colDelFields.Remove(oFieldName)
				Else
					colAddFields.Add(oFieldName)
				End If
			Next
		End If

		dtListFields.Dispose()

		' The result is True when there is anything to change. Otherwise the function ends without
		' assigning a value and returns False.
		If (colAddFields.Count > 0 OrElse colDelFields.Count > 0) Then
			Return True
		End If

	End Function

	Private Sub AddRemoveFields(ByVal colAddFields As System.Collections.Specialized.StringCollection, ByVal colDelFields As System.Collections.Specialized.StringCollection)

		Dim nCount As Integer
		Dim oOleDbEx As OleDb.OleDbException
		Dim bErrorOccurred As Boolean
		Dim oFieldName As String
		Dim sSQL As String

		' The error state is recorded first, so that ResetError below clears only errors raised
		' during this call and leaves any earlier error in place.
		bErrorOccurred = ErrorOccurred()

		Try
			' The stock database is released before any schema change, and the outer Finally
			' always acquires it again, even when a drop or an add fails.
			Call ReleaseDatabase(GlobalCountry(), ZenveLor.enuSymbolType.enuSymbolTypeStock, False)
			Try
				For Each oFieldName In colDelFields
					sSQL = "ALTER TABLE [Symbols] DROP " & modDBUtils.SQLFixup(oFieldName)
					DBSystemLists.ExecuteNonQuery(sSQL)
				Next

				' Database objects are released around the compaction, and the inner Finally
				' reopens them even if compaction throws. This ensures that AddListDBField runs
				' against open objects.
				Call ReleaseDatabaseObjects()
				Try
					goDBCD.CompactDatabase(GlobalCountry(), ZenveLor.enuSymbolType.enuSymbolTypeStock)
				Finally
					Call OpenDatabaseObjects()
				End Try
				For Each oFieldName In colAddFields
					Call AddListDBField(oFieldName, True)
				Next

			Finally
				AcquireDatabase(GlobalCountry(), ZenveLor.enuSymbolType.enuSymbolTypeStock, False)
			End Try

		Catch ex As OleDb.OleDbException
			oOleDbEx = ex

			' An OleDb error is wrapped with its error code and rethrown unless its first native
			' error is TABLE_LOCKED_ERROR. A locked table is absorbed here, and any drops or adds
			' not yet done are left undone.
			If oOleDbEx.Errors.Count = 0 OrElse oOleDbEx.Errors(0).NativeError <> TABLE_LOCKED_ERROR Then
				Throw New Exception("AddRemoveFields failed. OleDb Error Code=" & oOleDbEx.ErrorCode, oOleDbEx)
			End If
			If oOleDbEx.Errors.Count > 0 AndAlso oOleDbEx.Errors(0).NativeError = TOO_MANY_FIELDS_ERROR Then
				Call LogError(oOleDbEx, Err.Number, Err.Description & vbCrLf & "You may have reached the maximum number of custom lists you can create." & vbCrLf & "Pease delete some custom lists, in order to get rid of the error.", True)
			End If
			' The error state is cleared only if no error was pending when the method started.
			If Not bErrorOccurred Then
				Call ResetError()
			End If

		End Try
	End Sub

	Private Sub LoadProfileStaticLists()

		' Nothing happens unless AddProfileListsTable returns True. The MySymbols folder is then
		' cleared and loaded again, and the control is told to reload only if loading succeeded
		' and the control exists.
		If AddProfileListsTable() Then
			Call ClearMySymbolsFolder()
			If Not LoadMySymbolsLists(GetMySymbolsFolder(Folders)) Then Exit Sub
			If Not gctlOmniScans Is Nothing Then Call gctlOmniScans.ReloadMySymbols()
		End If

	End Sub

	'Remove extra profile lists from the ProfileLists table
	Private Function CleanupProfileLists() As Boolean

		' The function returns False when there is no user database or the profile table is empty.
		' Otherwise it relies on OpenProfileDatabase having opened mrsProfileLists.
		If msUserDatabase.Length = 0 Then Exit Function
		If mrsProfileLists.BOF And mrsProfileLists.EOF Then Exit Function

		'Get ready to access the table
		mrsProfileLists.MoveFirst()

		Do Until mrsProfileLists.EOF

			'Check if needs to be deleted
			If Not CBool(mrsProfileLists.Fields("IsAnalyzed").Value) OrElse FindListByID(Folders, CStr(mrsProfileLists.Fields("ListId").Value)) Is Nothing Then
				'If not, delete it
				Call mrsProfileLists.Delete()
				CleanupProfileLists = True
			End If
			mrsProfileLists.MoveNext()
		Loop

	End Function

	Private Sub OpenProfileDatabase()
		Dim tdListDef As dao.TableDef

		' A new table gets a ListId text field, IsAnalyzed and IsEnabled Boolean fields, and a
		' ListIdIndex index on ListId. An existing table only gets whichever of IsEnabled and
		' ListIdIndex it lacks, so its current rows are kept.
		If Not DAOTableExists(goGlobals.gdbProfile, msProfileListTable) Then
			tdListDef = New dao.TableDefClass
			tdListDef.Name = msProfileListTable
			Call DAOCreateField(tdListDef, "ListId", DataTypeEnum.dbText, MAX_ACCESS_FIELDS, False, Nothing)
			Call DAOCreateField(tdListDef, "IsAnalyzed", DataTypeEnum.dbBoolean, 0, True, True)
			Call DAOCreateField(tdListDef, "IsEnabled", DataTypeEnum.dbBoolean, 0, True, True)
			goGlobals.gdbProfile.TableDefs.Append(tdListDef)
			Call DAOCreateIndex(goGlobals.gdbProfile, "ListIdIndex", msProfileListTable, "ListId", True, False, True, False)
		Else
			tdListDef = goGlobals.gdbProfile.TableDefs(msProfileListTable)
			If Not DAOFieldExists(tdListDef, "IsEnabled") Then Call DAOCreateField(tdListDef, "IsEnabled", DataTypeEnum.dbBoolean, 0, True, True)
			If Not DAOIndexExists(tdListDef, "ListIdIndex") Then Call DAOCreateIndex(goGlobals.gdbProfile, "ListIdIndex", msProfileListTable, "ListId", True, False, True, False)
		End If

		' The table-type recordset has ListIdIndex set as its current index and is stored in
		' mrsProfileLists, which CleanupProfileLists and CloseProfileDatabase use.
		mrsProfileLists = goGlobals.gdbProfile.OpenRecordset(msProfileListTable, RecordsetTypeEnum.dbOpenTable)
		mrsProfileLists.Index = "ListIdIndex"

	End Sub

	Private Sub CloseProfileDatabase()
		' Closing is skipped when no recordset is open, and the field is cleared afterwards, so a
		' second call does nothing.
		If Not (mrsProfileLists Is Nothing) Then
			Call mrsProfileLists.Close()
			mrsProfileLists = Nothing
		End If
	End Sub

End Class
