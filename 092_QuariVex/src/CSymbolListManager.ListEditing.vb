' Edits the lists held by CSymbolListManager: copying a list into a saved file-based copy,
' renaming folders and lists, setting analyzed flags, exporting and importing, collecting lists
' across folders, and editing each list's start lists and ordered criteria rules. Most methods
' change the in-memory object first and then persist it. Persistence goes through SQL run by
' UpdateDBWithListInfo, the profile table, CCustomGroupManager files, or UpdateOmniScript. Each
' public member wraps its work in a Try whose Catch is filtered by FilterNativeException and logs
' through LogError, so a caught failure leaves the method's default result, False or Nothing.
' SaveAnalyzedLists relies on GetLists, and the ID overloads of AddStartList and DeleteStartList
' forward to the object overloads.
Option Strict Off
Option Explicit On


Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports dao
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports VelnoMex
Imports VelnoMex.modDBUtils


Imports VelnoMex.modAppUtils


Partial Public Class CSymbolListManager


#Region "Member Declarations"
#End Region

#Region "Method Declarations"

    ''' <summary>
    ''' Copies a list's current symbols into a group file named after the list and registers that
    ''' copy as a list. Returns True only after the copy has been saved and registered. sNewListId
    ''' receives the copy's name.
    ''' </summary>
    Public Function DuplicateMySymbolsList(ByVal oList As CSymbolList, ByRef bAlreadyExists As Boolean, ByRef sNewListId As String) As Boolean

        Dim bResult As Boolean
        Dim sName As String
        ' GetSymbolsMinMaxGroup fills this with nSymbolCount entries, and only indices below
        ' nSymbolCount are read.
        Dim vSymbols() As tSymbol

        Dim nSymbolCount As Integer
        Dim nMaxGroup As Integer
        Dim nMinGroup As Integer
        Dim oGC As CCustomGroupManager
        Dim oTargetList As CSymbolList
        Dim oNewSymbol As CNSSymbol
        Dim sGroupName As String

        Dim i As Integer
        Dim sExceptionInfo As String = String.Empty
        Try

            ' The copy's name is "My " plus the list name passed through
            ' CFileDatabase.SymbolToFile. That one name is used for the file under AppPath\My
            ' Symbols\, for the list registered afterwards and for the value returned in
            ' sNewListId.
            sName = "My " & CFileDatabase.SymbolToFile(oList.ListName)

            oTargetList = goSymbolListManager.FindListByName(sName)
            ' Tells the caller whether a list of that name was found, and it stays True even when
            ' the user declines the overwrite.
            bAlreadyExists = oTargetList IsNot Nothing

            ' If a saved copy exists, ask user to overwrite it.
            If bAlreadyExists Then
                bResult = False

                ' Only Yes carries on. No and Cancel both jump to the exit label with bResult
                ' False, which leaves the existing copy untouched.
                If MsgBox(modLocalize.TL("%1 list already exists. Would you like to overwrite it?", sName), MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel + MsgBoxStyle.DefaultButton1, modLocalize.TL("List Already Exists")) = MsgBoxResult.Yes Then
                    bAlreadyExists = True
                Else
                    bResult = False
                    GoTo DuplicateMySymbolsList_Exit
                End If
            End If

            oGC = New CCustomGroupManager
            ' The group manager is bound to the copy's file path, so the removals and saves below
            ' act on that file.
            oGC.Initialize(AppPath & "\My Symbols\" & sName)

            ' Remove Old Groups and Symbols
            oGC.RemoveAllGroups(False)
            ' Existing groups are cleared and saved before filling. An overwritten copy therefore
            ' holds only the symbols added below, with nothing merged from its old content.
            oGC.Save()

            If Not goProfileIni Is Nothing Then
                ' MinGroup and MaxGroup are read from the source list's "_Settings" section and
                ' default to 0. When goProfileIni is Nothing, both keep the Integer default of 0.
                nMinGroup = goProfileIni.LoadData(oList.ListName & "_Settings", "MinGroup", 0)
                nMaxGroup = goProfileIni.LoadData(oList.ListName & "_Settings", "MaxGroup", 0)

            End If
            '// Size the array to the total number of symbols for this list.
            oList.GetSymbolsMinMaxGroup(vSymbols, nSymbolCount, nMinGroup, nMaxGroup)

            ' Each symbol is filed under the group named after its sub-group, and symbols whose
            ' sub-group has no name share "Misc Group". Groups are created on first use, so two
            ' symbols with the same sub-group end up in one group.
            For i = 0 To nSymbolCount - 1
                sGroupName = goFundamentalScans.GetSubGroupName(vSymbols(i).sSubGroup)
                If sGroupName.Length = 0 Then
                    sGroupName = "Misc Group"
                End If
                If Not oGC.GroupExists(sGroupName) Then
                    oGC.AddGroup(sGroupName, sGroupName)
                End If
                ' Only symbol, country, exchange and type are carried into the new CNSSymbol. The
                ' sub-group survives only as the name of the group holding it.
                oNewSymbol = New CNSSymbol(vSymbols(i).sSymbol, vSymbols(i).sCountry, vSymbols(i).sExchange, vSymbols(i).nSymbolType)

                ' Duplicate symbol
                oGC.Groups.Item(sGroupName).AddSymbol(oNewSymbol)
            Next

            ' The file is saved first, and only then is the copy registered with
            ' goSymbolListManager. If an exception happens earlier, nothing is registered and
            ' bResult stays False.
            oGC.Save()
            goSymbolListManager.AddMySymbolsList(sName)

            ' Set new list id
            sNewListId = sName
            bResult = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            ' Logs the stack trace followed by the native details held in sExceptionInfo, then
            ' falls through to the exit label.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

' This label is reached by the GoTo for a declined overwrite, by normal completion, and after a
' caught exception. In the last case bResult is still False because it is set True only after
' registration.
DuplicateMySymbolsList_Exit:
        DuplicateMySymbolsList = bResult

    End Function


    ''' <summary>
    ''' Records a list's analyzed flag in the profile first, then on the object, then rebuilds the
    ''' combined analyzed list through UpdateAllAnalyzedList, so all three agree. When
    ''' msUserDatabase is empty it returns False and changes nothing.
    ''' </summary>
    Public Function UpdateAnalyzed(ByVal oSymbolList As CSymbolList, ByVal bIsAnalyzed As Boolean) As Boolean
        Dim sExceptionInfo As String = String.Empty

        Try

            If msUserDatabase.Length = 0 Then
                UpdateAnalyzed = False
                Exit Function
            End If

            Call SetProfileListAnalyzed(oSymbolList.ListID, bIsAnalyzed)
            oSymbolList.IsAnalyzed = bIsAnalyzed
            Call UpdateAllAnalyzedList()
            UpdateAnalyzed = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Rewrites the profile table's IsAnalyzed column from the in-memory flags. One UPDATE clears
    ''' every row, then each list that GetLists reports as analyzed is set again. Example: if lists
    ''' 1, 5 and 7 are analyzed in memory and 7 is IsAlwaysAnalyzed, only list 5 ends up flagged in
    ''' the table.
    ''' </summary>
    Public Sub SaveAnalyzedLists()
        Dim oLists As CSymbolListCollection
        Dim oList As CSymbolList
        Dim sTempFile As String
        Dim sExceptionInfo As String = String.Empty

        Try

            sTempFile = ""

            If msUserDatabase.Length = 0 Then Exit Sub

            Call goGlobals.gdbProfile.Execute("UPDATE " & msProfileListTable & " SET [IsAnalyzed] = 0")
            ' After the bulk UPDATE the recordset is closed and reopened as a table-type recordset
            ' with ListIdIndex as its current index. A DAO table-type recordset needs Index set
            ' before Seek can be used on it.
            mrsProfileLists.Close()
            mrsProfileLists = goGlobals.gdbProfile.OpenRecordset(msProfileListTable, RecordsetTypeEnum.dbOpenTable)
            mrsProfileLists.Index = "ListIdIndex"

            oLists = GetLists(True, "")
            For Each oList In oLists
                ' List "1" and lists flagged IsAlwaysAnalyzed are left cleared in the table by
                ' this loop.
                If oList.ListID <> "1" AndAlso Not oList.IsAlwaysAnalyzed Then
                    Call SetProfileListAnalyzed(oList.ListID, True)
                End If
            Next

            ' Rebuilt only after every flag has been written, so the combined list reflects the
            ' final table state.
            Call UpdateAllAnalyzedList()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Renames a folder in the symbol folder table, and renames the object only after that update
    ''' succeeds. It returns False for a name that is empty after Trim, a name used by another
    ''' folder, or a failed update. The untrimmed sNewName is what gets stored.
    ''' </summary>
    Public Function RenameFolder(ByVal oFolder As CSymbolListFolder, _
                                 ByVal sNewName As String) As Boolean

        Dim sSQLCriteria As String
        Dim bIsEqual As Boolean
        Dim sExceptionInfo As String = String.Empty
        Try

            ' Compare the 2 strings (case insensitive)
            bIsEqual = String.Compare(sNewName, oFolder.FolderName, True) = 0

            ' Do some validation...
            If sNewName.Trim.Length = 0 Then
                ' Empty List Names not allowed!
                NSMsgBox("The OmniScan Folder name must contain one or more alphanumeric characters.", vbOKOnly, "OmniScan Folder Edit")
                RenameFolder = False
                Exit Function
            End If
            ' A name equal to the current one apart from case skips the duplicate check. For
            ' example, "growth" can be changed to "Growth" without being refused as a duplicate.
            If Not bIsEqual Then
                If FolderNameExists(Folders, sNewName) Then
                    ' UserFolder already exists in the database
                    NSMsgBox(modLocalize.TL(String.Format("The folder name '{0}' has already been used.{1}{1}Please select a unique name.", sNewName, vbCrLf)), MsgBoxStyle.Exclamation, "OmniScan")
                    ' Jumps to RenameFolder_Exit, which returns False and leaves the folder object
                    ' unchanged.
                    GoTo RenameFolder_Exit
                End If
            End If

            ' Alter the table
            sSQLCriteria = String.Format("UPDATE [{0}] SET [FolderName]='{1}' WHERE [FolderID]={2}", msSQLSymbolFolderTable, SQLFixup(sNewName), oFolder.FolderID)

            ' Attempt to update list in the database
            If Not UpdateDBWithListInfo(sSQLCriteria, IOmniScansList.enuListType.enuSystemList) Then GoTo RenameFolder_Exit

            ' Changing Name for Valid Input
            oFolder.FolderName = sNewName
            ' Reached only when UpdateDBWithListInfo accepted the UPDATE built from
            ' SQLFixup(sNewName) and the unquoted FolderID. Folder renames are always passed as
            ' enuSystemList.
            RenameFolder = True

            ' Leaves before RenameFolder_Exit so the True result is not overwritten with False.
            Exit Function

RenameFolder_Exit:
            RenameFolder = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function


    ''' <summary>
    ''' Picks one of three rename paths by the kind of list. Custom groups are renamed through
    ''' goGroupsManager, static lists by renaming their file under AppPath\My Symbols\, and all
    ''' other lists by an UPDATE of the symbol list table. Each path refuses a blank name or a name
    ''' already in use, shows a message and returns False. Each path changes oSymbolList.ListName
    ''' only after its own store has been updated.
    ''' </summary>
    Public Function RenameList(ByVal oSymbolList As CSymbolList, ByVal sNewName As String) As Boolean

        Dim sSQLCriteria As String
        Dim bIsEqual As Boolean
        Dim sExceptionInfo As String = String.Empty
        Try

            ' Compare the 2 strings (case insensitive)
            bIsEqual = String.Compare(sNewName, oSymbolList.ListName, True) = 0

            ' Do some validation...
            If sNewName.Trim.Length = 0 Then
                ' Empty List Names not allowed!
                NSMsgBox("The new name must contain one or more alphanumeric characters.", vbOKOnly, "OmniScan List Edit")
                RenameList = False
                Exit Function
            End If

            ' Custom groups: the new name must be free among groups and among this manager's
            ' lists. Unlike the SQL path below, there is no case-only exemption here.
            If oSymbolList.IsCustomGroup() Then
                ' Special code to handle Custom Group renaming
                If goGroupsManager.GroupNameExists(sNewName) OrElse Me.ListNameExists(sNewName) Then
                    NSMsgBox(modLocalize.TL(String.Format("The Custom Group name '{0}' has already been used.{1}{1}Please select a unique name.", sNewName, vbCrLf)), MsgBoxStyle.Exclamation, "Custom Group Edit")
                    RenameList = False
                    Exit Function
                End If
                goGroupsManager.Groups.Item(oSymbolList.ListID).Rename(sNewName)

                ' Changing Name for Valid Input
                oSymbolList.ListName = goGroupsManager.Groups.Item(oSymbolList.ListID).DisplayName
                ' ListName is read back from the group's DisplayName rather than copied from
                ' sNewName, so the list shows whatever form Rename gave the name.
                RenameList = True
                Exit Function
            End If

            ' Static lists: the name must be free as a file in the list folder and among this
            ' manager's list names. goGroupsManager.RenameList is given the current ListName, so
            ' ListName must still hold the old name at that call.
            If oSymbolList.IsStatic() Then
                ' Special code to handle My Symbols list renaming
                If goGroupsManager.ListExists(AppPath & "\My Symbols\", sNewName) OrElse Me.ListNameExists(sNewName) Then
                    NSMsgBox(modLocalize.TL(String.Format("The list name '{0}' has already been used.{1}{1}Please select a unique name.", sNewName, vbCrLf)), MsgBoxStyle.Exclamation, "My Symbols List Edit")
                    RenameList = False
                    Exit Function
                End If
                goGroupsManager.RenameList(AppPath & "\My Symbols\", oSymbolList.ListName, sNewName)

                ' Changing Name for Valid Input
                oSymbolList.ListName = sNewName
                RenameList = True
                Exit Function
            End If

            If Not bIsEqual Then
                ' While the strings are the same, SQL is case insensitive
                ' so we won't bother with checking if it already exists
                If Me.ListNameExists(sNewName) Then
                    ' List already exists in the database
                    NSMsgBox(modLocalize.TL(String.Format("The list name '{0}' has already been used.{1}{1}Please select a unique name.", sNewName, vbCrLf)), MsgBoxStyle.Exclamation, "OmniScan")
                    ' Jumps to RenameList_Exit, which returns False and leaves ListName unchanged.
                    GoTo RenameList_Exit
                End If
            End If

            ' Alter the table
            sSQLCriteria = String.Format("UPDATE [{0}] SET [ListName]='{1}', [LastEdited]=#{3}#" & _
                                        "WHERE [ListID]={2}" _
                                        , msSQLSymbolListTable, SQLFixup(sNewName), oSymbolList.ListID, DateFormatToUS(Now))

            ' Attempt to update list in the database
            If Not UpdateDBWithListInfo(sSQLCriteria, oSymbolList.ListType) Then GoTo RenameList_Exit

            ' Changing Name for Valid Input
            oSymbolList.ListName = sNewName
            ' Reached only when UpdateDBWithListInfo accepted the UPDATE. That UPDATE also stamps
            ' LastEdited with Now, formatted by DateFormatToUS inside # delimiters. Placeholders
            ' {2} and {3} are ListID and that date, in that argument order.
            RenameList = True

            ' Leaves before RenameList_Exit so the True result is not overwritten with False.
            Exit Function

RenameList_Exit:
            RenameList = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Wraps the one list in a new CSymbolListCollection so that ExportSymbolLists, which takes a
    ''' collection, can export it. The False argument is passed through, and the result is whatever
    ''' ExportSymbolLists returns.
    ''' </summary>
    Public Function ExportList(ByVal oSymbolList As CSymbolList) As Boolean
        Dim oLists As CSymbolListCollection
        Dim bResult As Boolean
        Dim sExceptionInfo As String = String.Empty
        Try

            oLists = New CSymbolListCollection
            bResult = False

            oLists.AddList(oSymbolList)
            bResult = Me.ExportSymbolLists(oLists, False)

            oLists = Nothing
            ExportList = bResult

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Backs up the folders that are not custom group, static or IsOmniVestFolder folders and whose
    ''' FolderID converts to a negative integer. For example, a folder with ID "-3" qualifies and
    ''' one with "2" does not. If no folder qualifies, BackupSymbolLists is not called and the
    ''' result is False. bManual is passed through unchanged.
    ''' </summary>
    Public Function ExportAllCustomLists(ByVal bManual As Boolean) As Boolean
        Dim oFolder As CSymbolListFolder
        Dim oLists As CSymbolListFolderCollection
        Dim bResult As Boolean
        Dim sExceptionInfo As String = String.Empty
        Try

            oLists = New CSymbolListFolderCollection
            bResult = False

            For Each oFolder In Folders
                If Not oFolder.IsCustomGroupFolder AndAlso Not oFolder.IsStaticFolder AndAlso Not oFolder.IsOmniVestFolder AndAlso CInt(oFolder.FolderID) < 0 Then
                    oLists.AddFolder(oFolder)
                End If
            Next

            If oLists.Count > 0 Then
                bResult = Me.BackupSymbolLists(oLists, bManual)
            End If

            oLists = Nothing
            oFolder = Nothing
            ExportAllCustomLists = bResult

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Delegates to ImportSymbolList for the given folder and returns its list. If a filtered
    ''' exception is caught, the result is Nothing.
    ''' </summary>
    Public Function ImportList(ByVal oFolder As CSymbolListFolder) As CSymbolList
        Dim oList As CSymbolList
        Dim sExceptionInfo As String = String.Empty
        Try

            oList = Me.ImportSymbolList(oFolder)
            ImportList = oList

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Collects lists from every folder except the one with FolderID "2". With bAnalyzedOnly False
    ''' and sBasedOn empty, every list in those folders passes the filters.
    ''' </summary>
    Public Function GetLists(ByVal bAnalyzedOnly As Boolean, ByVal sBasedOn As String) As CSymbolListCollection
        Dim oLists As CSymbolListCollection
        Dim oFolder As CSymbolListFolder
        Dim oList As CSymbolList
        Dim sExceptionInfo As String = String.Empty

        Try
            oLists = New CSymbolListCollection

            For Each oFolder In Folders
                If oFolder.FolderID = "2" Then
                    ' NOP - ignore OmniScan User Profile folder
                Else
                    For Each oList In oFolder.Lists
                        If Not bAnalyzedOnly OrElse oList.IsAnalyzed Then
                            ' An empty sBasedOn matches every list. Otherwise BasedOn must match
                            ' ignoring case, so "abc" matches a list based on "ABC".
                            If sBasedOn = "" OrElse String.Compare(oList.BasedOn, sBasedOn, True) = 0 Then
                                oLists.AddList(oList)
                            End If
                        End If

                        ' Called for every list, even one that failed the filters. It passes the
                        ' same collection and filters so that oList can add further lists of its
                        ' own.
                        oList.GetLists(oLists, bAnalyzedOnly, sBasedOn)
                    Next
                End If
            Next

            GetLists = oLists

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Resolves the start list by ID across all Folders and forwards to the object overload. An
    ''' unknown ID returns False without changing oSymbolList.
    ''' </summary>
    Public Function AddStartList(ByVal oSymbolList As CSymbolList, ByVal sSymbolListID As String) As Boolean
        Dim oStartList As CSymbolList
        Dim sExceptionInfo As String = String.Empty
        Try
            oStartList = Me.FindListByID(Folders, sSymbolListID)
            If Not oStartList Is Nothing Then
                AddStartList = Me.AddStartList(oSymbolList, oStartList)
                Exit Function
            End If

            AddStartList = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Adds the start list to the object, then persists the list through UpdateOmniScript with
    ''' False. The result is that call's result, and the in-memory addition stays in place even when
    ''' it returns False.
    ''' </summary>
    Public Function AddStartList(ByVal oSymbolList As CSymbolList, ByVal oStartList As CSymbolList) As Boolean
        Dim sExceptionInfo As String = String.Empty
        Try
            oSymbolList.AddStartList(oStartList)
            AddStartList = UpdateOmniScript(oSymbolList, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Resolves the start list by ID across all Folders and forwards to the object overload. An
    ''' unknown ID returns False and removes nothing.
    ''' </summary>
    Public Function DeleteStartList(ByVal oSymbolList As CSymbolList, ByVal sSymbolListID As String) As Boolean
        Dim oStartList As CSymbolList
        Dim sExceptionInfo As String = String.Empty
        Try
            oStartList = Me.FindListByID(Folders, sSymbolListID)
            If Not oStartList Is Nothing Then
                DeleteStartList = Me.DeleteStartList(oSymbolList, oStartList)
                Exit Function
            End If

            DeleteStartList = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Persists through UpdateOmniScript only when oSymbolList.DeleteStartList reports a removal.
    ''' If that start list was not attached, nothing is written and the result is False.
    ''' </summary>
    Public Function DeleteStartList(ByVal oSymbolList As CSymbolList, ByVal oStartList As CSymbolList) As Boolean
        Dim sExceptionInfo As String = String.Empty
        Try
            If oSymbolList.DeleteStartList(oStartList) Then
                DeleteStartList = UpdateOmniScript(oSymbolList, False)
                Exit Function
            End If

            DeleteStartList = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Returns the blank rule created by the list's CriteriaRules collection. Nothing is persisted
    ''' here.
    ''' </summary>
    Public Function AddBlankRule(ByVal oSymbolList As CSymbolList) As CCriteriaRule
        Dim sExceptionInfo As String = String.Empty
        Try
            AddBlankRule = oSymbolList.CriteriaRules.AddRule_Blank()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' True when the collection's Add returns a rule. No script update is made here.
    ''' </summary>
    Public Function AddRule(ByVal oSymbolList As CSymbolList, ByRef oCriteriaRule As CCriteriaRule) As Boolean
        Dim sExceptionInfo As String = String.Empty
        Try
            AddRule = oSymbolList.CriteriaRules.Add(oCriteriaRule) IsNot Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Removes the rule at nIndex, regenerates the script with CreateOmniScript using True, then
    ''' persists it with UpdateOmniScript. If persisting fails, the removed rule is put back at the
    ''' same index so the collection's order is restored, and False is returned.
    ''' </summary>
    Public Function DeleteRule(ByVal oSymbolList As CSymbolList, ByVal nIndex As Integer) As Boolean
        Dim oCriteriaRule As CCriteriaRule
        Dim sExceptionInfo As String = String.Empty

        Try

            If oSymbolList.CriteriaRules.Count >= nIndex Then
                oCriteriaRule = oSymbolList.CriteriaRules.Item(nIndex)
                oSymbolList.CriteriaRules.RemoveAt(nIndex)
                Call Me.CreateOmniScript(oSymbolList, True)
                If UpdateOmniScript(oSymbolList, False) Then
                    DeleteRule = True
                    Exit Function
                Else
                    oSymbolList.CriteriaRules.Insert(nIndex, oCriteriaRule)
                End If
            End If

            DeleteRule = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Moves the rule at nIndex up one place by removing it and reinserting it one index earlier.
    ''' For example, rules A, B, C with nIndex 2 become A, C, B. Index 0 is refused because nothing
    ''' is above it. The result is UpdateOmniScript's, and the new order is kept even when that
    ''' returns False.
    ''' </summary>
    Public Function MoveRuleUp(ByVal oSymbolList As CSymbolList, ByVal nIndex As Integer) As Boolean
        Dim oCriteriaRule As CCriteriaRule
        Dim sExceptionInfo As String = String.Empty
        Try
            If nIndex = 0 Then
                MoveRuleUp = False
                Exit Function
            End If
            If oSymbolList.CriteriaRules.Count >= nIndex Then
                oCriteriaRule = oSymbolList.CriteriaRules.Item(nIndex)
                oSymbolList.CriteriaRules.RemoveAt(nIndex)
                oSymbolList.CriteriaRules.Insert(nIndex - 1, oCriteriaRule)
                MoveRuleUp = UpdateOmniScript(oSymbolList, False)
                Exit Function
            End If
            MoveRuleUp = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Moves the rule at nIndex down one place by removing it and reinserting it one index later.
    ''' For example, A, B, C with nIndex 0: removing A leaves B, C, and inserting at 1 gives B, A,
    ''' C. The last index, Count - 1, is refused. The result is UpdateOmniScript's, and the new
    ''' order is kept even when that returns False.
    ''' </summary>
    Public Function MoveRuleDown(ByVal oSymbolList As CSymbolList, ByVal nIndex As Integer) As Boolean
        Dim oCriteriaRule As CCriteriaRule
        Dim sExceptionInfo As String = String.Empty
        Try
            If (nIndex = oSymbolList.CriteriaRules.Count - 1) Then
                MoveRuleDown = False
                Exit Function
            End If
            If oSymbolList.CriteriaRules.Count >= nIndex Then
                oCriteriaRule = oSymbolList.CriteriaRules.Item(nIndex)
                oSymbolList.CriteriaRules.RemoveAt(nIndex)
                oSymbolList.CriteriaRules.Insert(nIndex + 1, oCriteriaRule)
                MoveRuleDown = UpdateOmniScript(oSymbolList, False)
                Exit Function
            End If
            MoveRuleDown = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Sets the text and type on the given rule in place and returns that same object. Unlike the
    ''' delete and move methods, it writes nothing through UpdateOmniScript.
    ''' </summary>
    Public Function UpdateRule_Text(ByVal oCriteriaRule As CCriteriaRule, ByVal enuRuleType As enuCriteriaRuleType, ByVal sRuleText As String) As CCriteriaRule
        Dim sExceptionInfo As String = String.Empty
        Try
            With oCriteriaRule
                .RuleText = sRuleText
                .CriteriaRuleType = enuRuleType
            End With

            UpdateRule_Text = oCriteriaRule

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Edits the rule at nRuleIndex through the rule overload when the index is below Count. An
    ''' index at or past Count gives Nothing and changes no rule.
    ''' </summary>
    Public Function UpdateRule_Text(ByVal oSymbolList As CSymbolList, ByVal nRuleIndex As Integer, ByVal enuRuleType As enuCriteriaRuleType, _
                                    ByVal sRuleText As String) As CCriteriaRule
        Dim sExceptionInfo As String = String.Empty
        Try
            If (nRuleIndex < oSymbolList.CriteriaRules.Count) Then
                UpdateRule_Text = UpdateRule_Text(oSymbolList.CriteriaRules(nRuleIndex), enuRuleType, sRuleText)
                Exit Function
            End If

            UpdateRule_Text = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Function
#End Region

End Class
