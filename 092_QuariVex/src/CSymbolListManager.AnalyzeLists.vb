' Handles three jobs for the symbol list manager: tagging and reading static list membership in
' the profile database, recalculating scan lists, and creating folders and lists. Static
' membership is kept in the pipe-delimited `[FocusList].[StaticLists]` column, which
' `CopySymbolsToStaticList` appends to and `GetStaticListSymbols` matches with `LIKE`.
' `AnalyzeAllLists` drives `AnalyzeList` for each selected list. `AnalyzeList` compiles, evaluates
' and stamps each list, then rebuilds the SQL of list "1" through `UpdateAllAnalyzedList`.
' `AddSymbolList` picks an ID by list type and persists the list through `AddNewSymbolListToDB`.
' When the `modOTError` filter accepts an exception, it is logged and the method falls through to
' its default result (False or Nothing).
Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex
Imports VTNDSServices110
Imports dao
Imports VTVendorUtils110

Partial Public Class CSymbolListManager

	''' <summary>
	''' Tags every `FocusList` row matched by the source list's SQL with the destination list ID. It
	''' returns False without changes when there is no profile database or no `FocusList` table. For
	''' a custom group, the untagged symbols are fetched and added to the group before the UPDATE
	''' runs, because afterwards the NOT LIKE guard would exclude them.
	''' </summary>
	Public Function CopySymbolsToStaticList(ByVal oSourceList As CSymbolList, ByVal oDestList As CSymbolList) As Boolean
		Dim sSQL As String
		Dim sLocalErrString As String = String.Empty
		
        Try
            Dim oCustomGroup As CCustomGroup = Nothing
            Dim atSymbols() As TypeSymbol
            Dim nNumSymbols As Integer
			    	
            ' Only custom-group destinations get an in-memory group; for other lists
            ' `oCustomGroup` stays Nothing and only the database is updated.
            If oDestList.IsCustomGroup = True Then oCustomGroup = goGroupsManager.Groups.Item(oDestList.ListID)

            If goGlobals.gdbProfile Is Nothing Then Return False
            If DAOTableExists(goGlobals.gdbProfile, "FocusList") = False Then Return False

            If oCustomGroup IsNot Nothing Then
                ' Jet `LIKE` uses `*` as its wildcard. The pipes around the ID keep list 1 from
                ' matching a row tagged only with `|12|`.
                sSQL = "(" & oSourceList.SQLText & ") AND NOT ([FocusList].[StaticLists] LIKE '*|" & oDestList.ListID & "|*')"
                GetSymbolsDAO(goGlobals.gdbProfile, 1, sSQL, atSymbols, nNumSymbols)
                For Each oSym As TypeSymbol In atSymbols
                    oCustomGroup.AddSymbol(New CNSSymbol(oSym.sSymbol, oSym.sCountry, oSym.sExchange, enuSymbolType.enuSymbolTypeStock))
                Next
            End If

            ' Appends `|ID|` to the existing tags, so `|3|` plus destination 12 becomes `|3||12|`.
            ' The doubled pipe still matches both `*|3|*` and `*|12|*`. The NOT LIKE guard in the
            ' WHERE clause keeps a symbol from being tagged twice.
            sSQL = "UPDATE [FocusList] INNER JOIN [Symbols] ON [FocusList].[Symbol] = [Symbols].[Symbol] " & _
            "SET [FocusList].[StaticLists] = [FocusList].[StaticLists] & '|" & oDestList.ListID & "|' " & _
            "WHERE (" & oSourceList.SQLText & ") AND NOT ([FocusList].[StaticLists] LIKE '*|" & oDestList.ListID & "|*')"
            goGlobals.gdbProfile.Execute(sSQL)

            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)

        End Try
    End Function
	
	''' <summary>
	''' Fills `atSymbols` with the `FocusList` rows belonging to a static list and returns True only
	''' when at least one symbol was found. A list owned by another profile is read from that
	''' profile's `.otp` file under `AppPath\Profiles`, and its SQL is reloaded from that file. A
	''' list in the current profile must be findable both by name and by ID.
	''' </summary>
	Friend Function GetStaticListSymbols(ByVal oList As CSymbolList, ByVal bTopMembersOnly As Boolean, ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer) As Boolean
    Dim sSQLRoot As String
		Dim sSQL As String
		Dim oRS As Recordset
        Dim sProfilePath As String
		Dim bClose As Boolean
        Dim oDB As Database
		
		' Outputs are reset first so every early `Return False` leaves callers with a zero-length
		' array and a count of 0.
		nNumSymbols = 0
		ReDim atSymbols(-1)
		
        ' The profile name comparison ignores case. An empty `Profile` means the current profile.
        If oList.Profile <> String.Empty AndAlso String.Compare(goProfile.Name, oList.Profile, True) <> 0 Then
            sProfilePath = AppPath & "\Profiles\" & oList.Profile & ".otp"
            If System.IO.File.Exists(sProfilePath) = False Then Return False
            oDB = goDBEngine.OpenDatabase(sProfilePath)
            ' List "0" has no stored definition; its members are simply the rows tagged `|0|`.
            If oList.ListID = "0" Then
                sSQLRoot = "[StaticLists] Like '*|0|*'"
            Else
                sSQL = String.Format("SELECT * FROM {0} WHERE [ListId]={1}", msSQLSymbolListTable, oList.ListID)
                oRS = oDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenSnapshot, RecordsetOptionEnum.dbReadOnly)
                ' The `Finally` closes the list-table recordset even when the `EOF` check returns
                ' early.
                Try
                    If oRS.EOF Then Return False
                    Dim oNewList As New CSymbolList(oRS.Fields.Item("ListName").Value)
                    SetListData(oNewList, oRS)
                    sSQLRoot = oNewList.SQLText
                Finally
                    oRS.Close()
                End Try
            End If
            ' Marks the database as opened here so it is closed at the end. The shared
            ' `gdbProfile` handle taken in the other branch is left open.
            bClose = True

        Else

            If FindListByName(oList.ListName) Is Nothing Then Return False
            If FindListByID(Folders, oList.ListID) Is Nothing Then Return False

            oDB = goGlobals.gdbProfile
            sSQLRoot = oList.SQLText

        End If

        If oDB Is Nothing Then Return False
        If sSQLRoot = String.Empty Then Return False

        sSQL = "SELECT [Symbol],[Country],[ExchangeName],[Type] FROM [FocusList] WHERE " & sSQLRoot

        oRS = oDB.OpenRecordset(sSQL)
        Try
            If Not oRS.EOF Then
                While Not oRS.EOF
                    ' Grows in steps of 101 slots. On the first row `Length` is 0, and `ReDim
                    ' Preserve` to upper bound 100 gives 101 elements.
                    If nNumSymbols >= atSymbols.Length Then ReDim Preserve atSymbols(nNumSymbols + 100)
                    atSymbols(nNumSymbols).sSymbol = CStr(oRS.Fields("Symbol").Value)
                    atSymbols(nNumSymbols).sCountry = CStr(oRS.Fields("Country").Value)
                    atSymbols(nNumSymbols).sExchange = CStr(oRS.Fields("ExchangeName").Value)
                    atSymbols(nNumSymbols).nType = CType(oRS.Fields("Type").Value, enuSymbolType)
                    nNumSymbols += 1
                    oRS.MoveNext()
                End While
            End If
        Finally
            oRS.Close()
        End Try

        ' Trims the spare slots. With no rows, `nNumSymbols - 1` is -1 and the array becomes
        ' empty.
        If atSymbols.Length <> nNumSymbols Then ReDim Preserve atSymbols(nNumSymbols - 1)

        If bClose Then
            oDB.Close()
        End If

        Return nNumSymbols > 0
    End Function
	
    ''' <summary>
    ''' Reads active rows (`Status='A'`) from the `Symbols` table that match `sFilter`. For the
    ''' stock type it also loads sector, group and subgroup codes, each prefixed with "MG". Outputs
    ''' are reset at the start, so a logged failure leaves the rows read so far in the array.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub GetSymbolsDAO(ByVal oDBDAO As DAO.Database, ByVal nType As enuSymbolType, ByVal sFilter As String, ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer)
		
		'  Purpose : Scan user DB for symbols
		'     Note : atSymbols can be dynamically redimmed.
		
		Const lBlockSize As Integer = 2048
    	Dim sSQL As String
		Dim oTempRecordSet As Recordset
		Dim sLocalErrString As String = String.Empty

        Try
    		
    		nNumSymbols = 0
    		ReDim atSymbols(- 1)
    		
    		' retrieve contents of Symbols database, build giant array
    		
    		If nType = enuSymbolType.enuSymbolTypeStock Then
    			
    			sSQL = "SELECT Symbol, Country, Type, Exchange, MGSECT, MG_IG2, MG_IG3"
    			
    		Else
    			
    			sSQL = "SELECT Symbol, Country, Type, Exchange"
    			
    		End If
    		
    		' `sFilter` is wrapped in parentheses so an OR inside it cannot bypass the
    		' `Status='A'` condition.
    		sSQL = sSQL & " FROM [Symbols] WHERE (" & sFilter & ") AND (Status='A')"
    		
    		oTempRecordSet = oDBDAO.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)
    		
    		' Pre-sizes the array from `RecordCount`. The in-loop growth covers any rows beyond
    		' that count, and the trim after the loop removes unused slots.
    		ReDim atSymbols(oTempRecordSet.RecordCount - 1)
    		
    		Do While Not oTempRecordSet.EOF
    			
    			If nNumSymbols >= atSymbols.Length Then ReDim Preserve atSymbols(nNumSymbols + lBlockSize)
    			
    			atSymbols(nNumSymbols).sSymbol = CStr(oTempRecordSet.Fields("Symbol").Value)
    			atSymbols(nNumSymbols).sCountry = CStr(oTempRecordSet.Fields("Country").Value)
    			atSymbols(nNumSymbols).nType = CType(oTempRecordSet.Fields("Type").Value, enuSymbolType)
    			' `Exchange` and the MG columns pass through `ScreenForNull` with an empty-string
    			' fallback before `CStr`, unlike `Symbol`, `Country` and `Type`.
    			atSymbols(nNumSymbols).sExchange = CStr(modDBUtils.ScreenForNull(oTempRecordSet.Fields("Exchange").Value, ""))
    			
    			atSymbols(nNumSymbols).sName = ""
    			
    			If nType = enuSymbolType.enuSymbolTypeStock Then
    				
    				' The prefix is added only to non-empty codes, so a missing sector stays empty
    				' instead of becoming "MG". For example, `MGSECT` "12" is stored as "MG12".
    				atSymbols(nNumSymbols).sSector = CStr(modDBUtils.ScreenForNull(oTempRecordSet.Fields("MGSECT").Value, ""))
    				If atSymbols(nNumSymbols).sSector.Length > 0 Then
    					atSymbols(nNumSymbols).sSector = "MG" & atSymbols(nNumSymbols).sSector
    				End If
    				
    				atSymbols(nNumSymbols).sGroup = CStr(modDBUtils.ScreenForNull(oTempRecordSet.Fields("MG_IG2").Value, ""))
    				
    				If atSymbols(nNumSymbols).sGroup.Length > 0 Then
    					atSymbols(nNumSymbols).sGroup = "MG" & atSymbols(nNumSymbols).sGroup
    				End If
    				
    				atSymbols(nNumSymbols).sSubGroup = CStr(modDBUtils.ScreenForNull(oTempRecordSet.Fields("MG_IG3").Value, ""))
    				
    				If atSymbols(nNumSymbols).sSubGroup.Length > 0 Then
    					atSymbols(nNumSymbols).sSubGroup = "MG" & atSymbols(nNumSymbols).sSubGroup
    				End If
    				
    			End If
    			
    			nNumSymbols = nNumSymbols + 1
    			
    			oTempRecordSet.MoveNext()
    			
    		Loop 
    		
    		oTempRecordSet.Close()
    		
    		' Trims to the exact number of rows read; an empty result leaves a zero-length array.
    		If atSymbols.Length <> nNumSymbols Then ReDim Preserve atSymbols(nNumSymbols - 1)
    		
    	Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
    		modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)

        End Try

    End Sub
	
	''' <summary>
	''' Recalculates every list in every folder, optionally limited to lists marked as analyzed
	''' and/or to custom lists, then rebuilds list "1". With a progress form, a first pass counts
	''' the selected lists so the remaining percentage can be split evenly. If none are selected, it
	''' returns False before analyzing anything. Without a form, it always proceeds and returns
	''' True.
	''' </summary>
	Friend Function AnalyzeAllLists(ByVal bMarkedAnalyzeOnly As Boolean, ByVal bCustomOnly As Boolean, ByVal progressForm As frmBatchDownload) As Boolean
		Dim lListCount As Integer
		Dim fProgressOverall, fProgressPerList As Single
		
		If progressForm IsNot Nothing Then
			
			For Each oFolder As CSymbolListFolder In moSymbolListFolders
				
				For Each oList As CSymbolList In oFolder.Lists
					If bMarkedAnalyzeOnly = False OrElse oList.IsAnalyzed = True Then
						If bCustomOnly = False OrElse oList.ListType = enuListType.enuCustomList Then
							lListCount = lListCount + 1
						End If
					End If
				Next 
				
			Next 
			
			If lListCount = 0 Then Return False
			
			fProgressOverall = progressForm.ProgressOverall
			' Splits what is left of the bar. For example, progress at 40 with 6 selected lists
			' gives 10 per list, finishing at 100.
			fProgressPerList = CSng((100 - progressForm.ProgressOverall) / lListCount)
			
		End If

        For Each oFolder As CSymbolListFolder In moSymbolListFolders
            For Each oList As CSymbolList In oFolder.Lists

                ' This condition is the negated form of the counting test above, so the same lists
                ' are counted and analyzed.
                If Not ((bMarkedAnalyzeOnly = True AndAlso oList.IsAnalyzed = False) OrElse _
                        (bCustomOnly = True AndAlso oList.ListType <> enuListType.enuCustomList)) Then

                    SetStatusMessage(progressForm, TL("Calculating %1 list...", oList.ListName))

                    ' Each list is forced and compiled; compile errors and the return value are
                    ' discarded here.
                    AnalyzeList(oList, True, True, "")

                    If progressForm IsNot Nothing Then
                        fProgressOverall = fProgressOverall + fProgressPerList
                        ' The running total stays a `Single` so rounding does not accumulate. With
                        ' 3 lists starting at 0, the bar shows 33, 67, then 100.
                        SetProgressOverall(progressForm, CInt(fProgressOverall))
                    End If

                End If

            Next oList
        Next oFolder
		UpdateAllAnalyzedList()
		
		Return True
		
	End Function
	

	''' <summary>
	''' Convenience overload that passes rule index -1 and throwaway False values for the two ByRef
	''' failure flags, so their results are not seen by the caller.
	''' </summary>
	Public Function AnalyzeList(ByVal oSymbolList As CSymbolList, ByVal bForce As Boolean, ByVal bCompile As Boolean, ByRef sErrors As String) As Boolean
		Dim sLocalErrString As String = String.Empty

        Try
            Return AnalyzeList(oSymbolList, bForce, bCompile, sErrors, -1, False, False)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)
        End Try
    End Function
	''' <summary>
	''' Unless forced, a list is skipped (returning True) when its `LastCalculated` is not older
	''' than the database's last-updated date for stocks. The return value is the compile result, or
	''' True when compiling is skipped. Evaluation and stamping still run even if compiling failed.
	''' </summary>
	Public Function AnalyzeList(ByVal oSymbolList As CSymbolList, ByVal bForce As Boolean, ByVal bCompile As Boolean, ByRef sErrors As String, ByVal nCurrentRuleIndex As Integer, ByRef bCurrentRuleFailed As Boolean, ByRef bSortRuleFailed As Boolean) As Boolean
	    Dim dDBLastUpdated As Date
		Dim sLocalErrString As String = String.Empty
	
        Try
            Dim bCalced As Boolean
			
			dDBLastUpdated = goDBCD.LastUpdatedDate(GlobalCountry, enuSymbolType.enuSymbolTypeStock)
			
			If bForce = False Then
				' `CompareDates` at 0 or above means the list was already calculated against this
				' database date.
				If CompareDates(oSymbolList.LastCalculated, dDBLastUpdated) >= 0 Then
					Return True
				End If
			End If
			
			If bCompile Then
                bCalced = oSymbolList.Compile(sErrors, nCurrentRuleIndex, bCurrentRuleFailed, bSortRuleFailed)
			Else
                bCalced = True
			End If
			
			' List "1" is not evaluated here; its SQL is rebuilt from the other analyzed lists by
			' `UpdateAllAnalyzedList`.
			If oSymbolList.ListID <> "1" Then
                oSymbolList.Evaluate()
                ' The stamp is the database date rather than the current time, which is what the
                ' freshness check above compares against.
                SetListLastCalculated(oSymbolList, dDBLastUpdated)
                UpdateOmniScript(oSymbolList, True)
                ' Only analyzed lists feed list "1", so only they trigger a rebuild of its SQL.
                If oSymbolList.IsAnalyzed = True Then
                    UpdateAllAnalyzedList()
                End If
            End If
			
			Return bCalced
			
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)

        End Try
    End Function
	
	''' <summary>
	''' Replaces the SQL of list "1" with the combined SQL returned by `GetScanListsAnalyzedSQL`.
	''' </summary>
	Public Sub UpdateAllAnalyzedList()
		Dim oList As CSymbolList
		Dim sSQL As String
		Dim sLocalErrString As String = String.Empty

        Try
            oList = FindListByID(Folders, "1")
            sSQL = GetScanListsAnalyzedSQL()
            oList.SQLText = sSQL
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)
        End Try
    End Sub
	
	''' <summary>
	''' Resets the in-memory `IsAnalyzed` flags from the profile's list recordset. Every list except
	''' list "1" and always-analyzed lists is cleared first, then each row flagged `IsAnalyzed`
	''' turns its list back on. Rows whose `ListId` has no loaded list are ignored.
	''' </summary>
	Public Sub SetListsAnalyzedFlag()
        Dim colLists As CSymbolListCollection
		Dim oList As CSymbolList
		Dim sLocalErrString As String = String.Empty

        Try
            colLists = GetLists(True, "")
            For Each oList In colLists
                If oList.ListID <> "1" AndAlso oList.IsAlwaysAnalyzed = False Then
                    oList.IsAnalyzed = False
                End If
            Next oList

            ' `BOF` and `EOF` both being true means an empty recordset, where `MoveFirst` would
            ' fail. The clearing pass above has already run by then.
            If mrsProfileLists.BOF And mrsProfileLists.EOF Then
                Exit Sub
            Else
                mrsProfileLists.MoveFirst()
            End If

            Do While Not mrsProfileLists.EOF
                If CBool(mrsProfileLists.Fields("IsAnalyzed").Value) = True Then
                    oList = FindListByID(Folders, CStr(mrsProfileLists.Fields("ListId").Value))
                    If Not oList Is Nothing Then
                        oList.IsAnalyzed = True
                    End If
                End If
                mrsProfileLists.MoveNext()
            Loop

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)
        End Try
    End Sub
	
	''' <summary>
	''' Writes the calculation stamp to memory and to the `Lists` table. An unchanged date returns
	''' early, avoiding a database write. The in-memory value is set before the UPDATE, so a failed
	''' write still leaves the object updated.
	''' </summary>
	Public Sub SetListLastCalculated(ByVal oList As CSymbolList, ByVal dLastCalculated As Date)
		
		Dim sSQL As String
		Dim sLocalErrString As String = String.Empty

        Try
            If oList.LastCalculated = dLastCalculated Then
                Exit Sub
            Else
                oList.LastCalculated = dLastCalculated
            End If

            ' The date is formatted by `DateFormatToUS` so the text does not depend on the
            ' machine's regional settings.
            sSQL = String.Format("UPDATE [Lists] SET [LastCalculated]='{0}' WHERE [ListId]={1}", DateFormatToUS(dLastCalculated), oList.ListID)
            DAOSystemLists.Execute(sSQL)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)

        End Try
    End Sub
	
    ''' <summary>
    ''' Creates a user folder with a generated unique name and a new ID from `GetNewID(False,
    ''' enuCustomList)`, marked editable, deletable and viewable.
    ''' </summary>
    Public Function AddFolder(ByVal colFolders As CSymbolListFolderCollection) As CSymbolListFolder
		
        Dim sLocalErrString As String = String.Empty

        Try
            Return AddFolder(colFolders, FindNewFolderName(colFolders, ""), Convert.ToString(GetNewID(False, enuListType.enuCustomList)), True, True, True)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)

        End Try

    End Function

    ''' <summary>
    ''' A Nothing collection defaults to `Folders`. The folder is inserted into the database first
    ''' and added to the collection only if that succeeds, so a failed insert returns Nothing and
    ''' leaves the collection untouched.
    ''' </summary>
    Private Function AddFolder(ByVal colFolders As CSymbolListFolderCollection, ByVal sFolderName As String, ByVal sFolderID As String, ByVal bIsEditable As Boolean, ByVal bIsDeletable As Boolean, ByVal bIsViewable As Boolean) As CSymbolListFolder

        Dim oFolder As CSymbolListFolder

        If colFolders Is Nothing Then
            colFolders = Folders
        End If

        oFolder = New CSymbolListFolder(sFolderName)

        oFolder.FolderID = sFolderID
        oFolder.IsEditable = bIsEditable
        oFolder.IsDeletable = bIsDeletable
        oFolder.IsViewable = bIsViewable

        If AddFolderToDB(oFolder) = True Then
            ' The object returned by the collection's `AddFolder` is what gets returned, not
            ' necessarily the instance built above.
            oFolder = colFolders.AddFolder(oFolder)
            Return oFolder
        Else
            Return Nothing
        End If

    End Function
	
	Public Function AddFolderToDB(ByVal oFolder As CSymbolListFolder) As Boolean
		Dim sSQL As String
		Dim sLocalErrString As String = String.Empty

    	Try
    		' Placeholder {2} is reused, so the escaped folder name is stored as both `FolderName`
    		' and `Description`.
    		sSQL = String.Format("INSERT INTO {0} ([FolderID],[FolderName],[IsEditable],[IsViewable],[IsDeletable],[Description]) VALUES ({1},'{2}',{3},{4},{5},'{2}')", msSQLSymbolFolderTable, oFolder.FolderID, SQLFixup(oFolder.FolderName), oFolder.IsEditable, oFolder.IsViewable, oFolder.IsDeletable)
    		
    		If UpdateDBWithListInfo(sSQL, enuListType.enuSystemList) = True Then
            Return True
        Else
            Return False
    		End If
    		
    	Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
    		modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)
    	End Try
    	
    End Function
	
	Public Function AddNewSymbolListToDB(ByVal oSymbolList As CSymbolList) As Boolean
		Dim sSQL As String = ""
		Dim sLocalErrString As String = String.Empty

        Try
            ' A list that `IsDBFieldAvailable` rejects is refused with a warning before any
            ' insert. The message tells the user to delete existing scans and try again.
            If IsDBFieldAvailable(oSymbolList) = False Then
                MessageBox.Show(TL("You've reached the maximum number of custom scans you can create." & vbCrLf & "Please delete one or more of the existing scans and try again"), "Custom Scans Limit Reached", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' Placeholder {1} fills both `ListID` and `ParentListID`, and {3} fills both
            ' `ListName` and `Description`. `FolderLookupID` and `TotalCount` start at 0.
            ' `LastEdited` is written as a Jet `#...#` date literal.
            sSQL = String.Format("INSERT INTO [{0}] ([ListID],[FolderID],[FolderLookupID],[ParentListID],[ListName],[Description],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased],[BasedOn],[TotalCount],[Periodicity],[Compression],[LastEdited],[SQLText]) VALUES ({1},{2},0,{1},'{3}','{3}',{4},{5},{6},{7},{8},{9},'{10}',0,{11},{12},#{13}#,'{14}')", _
            msSQLSymbolListTable, _
            oSymbolList.ListID, _
            oSymbolList.FolderID, _
            SQLFixup(oSymbolList.ListName), _
            CInt(oSymbolList.IsEditable), _
            CInt(oSymbolList.IsViewable), _
            CInt(oSymbolList.IsDeletable), _
            CInt(oSymbolList.IsAnalyzed), _
            CInt(oSymbolList.IsAlwaysAnalyzed), _
            oSymbolList.IsQueryBased, _
            SQLFixup(oSymbolList.BasedOn), _
            CInt(oSymbolList.Periodicity), _
            oSymbolList.Compression, _
            DateFormatToUS(Now), _
            SQLFixup(oSymbolList.SQLTextBasic))

            If Not UpdateDBWithListInfo(sSQL, oSymbolList.ListType) Then Return False

            ' OmniScan and pair-trader lists additionally get `AddListDBField` once the row is
            ' inserted.
            If oSymbolList.IsOmniScan OrElse _
            oSymbolList.IsPairTrader Then
                AddListDBField(oSymbolList, True)
            End If

            Return True

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)

        End Try

    End Function
	
	''' <summary>
	''' Creates a list with a unique default name in the given folder and returns Nothing when the
	''' folder is Nothing. OmniVest lists use the supplied ID. Static symbol lists take the next
	''' value of the decreasing counter `mnLastMySymbolsId`, so each one is one lower than the last.
	''' All other types get an ID from `GetNewID`.
	''' </summary>
	Public Function AddSymbolList(ByVal oFolder As CSymbolListFolder, ByVal nListType As enuListType, ByVal sListId As String) As CSymbolList
		Dim oList As CSymbolList
        Dim sName As String
		Dim sLocalErrString As String = String.Empty

        Try
            sName = GetDefaultListName(nListType)
            If oFolder Is Nothing Then
                Return Nothing
            End If

            oList = New CSymbolList(FindNewListName(sName, False), oFolder.FolderID)
			
			If nListType = enuListType.enuOmniVest Then
				oList.ListId = sListId
			ElseIf nListType = enuListType.enuStaticSymbolList Then
				mnLastMySymbolsId = mnLastMySymbolsId - 1
				oList.ListID = mnLastMySymbolsId.ToString()
			Else
                oList.ListID = Convert.ToString(GetNewID(True, nListType))
            End If
			
			oList.SetDefaultProperties(nListType)
			
			' `Not` binds tighter than `And`, and `AndAlso` short-circuits, so
			' `AddNewSymbolListToDB` runs only for types other than OmniVest and static symbol
			' lists. If that insert fails, the list is not added to the folder.
			If Not nListType = enuListType.enuOmniVest And Not nListType = enuListType.enuStaticSymbolList AndAlso Not AddNewSymbolListToDB(oList) Then Return Nothing
			
            oFolder.Lists.AddList(oList)

            Return oList

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sLocalErrString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sLocalErrString, False)

        End Try

    End Function
	
End Class
