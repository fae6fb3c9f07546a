' Manages the folders and lists of the symbol list manager in two places at once: the in-memory
' Folders collection and the list and folder tables of the lists database. The Get…Folder
' functions look up a system folder by its fixed ID and create it when it is absent. Before
' creating it, they rename any user folder that already holds the reserved name. The Add, Clone,
' Move and Delete routines build Access-style SQL and pass it to UpdateDBWithListInfo, then keep
' the folder collections in step with the result. Every public routine catches exceptions only
' when modOTError.FilterNativeException accepts them, logs them, and then returns the function's
' default value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Partial Public Class CSymbolListManager


#Region "Folders and List Constants"

    ''' <summary>
    ''' Maps a list type to the name offered for a new list of that type. Custom lists and
    ''' pair-trader lists share one name, and any other type gets an empty string.
    ''' </summary>
    Private Function GetDefaultListName(nListType As IOmniScansList.enuListType) As String
        Select Case nListType
            Case IOmniScansList.enuListType.enuCustomList, IOmniScansList.enuListType.enuPairTrader
                Return "New List"
            Case IOmniScansList.enuListType.enuStaticSymbolList
                Return "My Global Symbols"
            Case IOmniScansList.enuListType.enuCustomGroup
                Return "My Group"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing in server-scans mode. In this mode no My Symbols folder is ever looked up or
    ''' created.
    ''' </summary>
    Public Function GetMySymbolsFolder(colFolders As CSymbolListFolderCollection) As CSymbolListFolder
        Dim sNativeStack As String = String.Empty

        Try
            If gbServerScans Then
                Return Nothing
            End If

            Dim sNewName As String

            If colFolders Is Nothing Then
                colFolders = Me.Folders
            End If

            ' The My Symbols folder is identified by the literal ID "0", not by a named constant
            ' as the other system folders are.
            Dim oFolder As CSymbolListFolder = FindFolderByID(colFolders, "0")

            ' If the folder is not found by ID, a folder that merely carries the reserved name
            ' belongs to the user. It is renamed to a free name first, so the newly created system
            ' folder can take the reserved name without a clash.
            If oFolder Is Nothing Then
                oFolder = FindFolderByName(colFolders, MYSYMBOLS_FOLDER_NAME)
                If oFolder IsNot Nothing Then
                    sNewName = FindNewFolderName(colFolders, MYSYMBOLS_FOLDER_NAME)
                    RenameFolder(oFolder, sNewName)
                End If

                oFolder = CreateMySymbolsFolderAndList()

            End If

            ' Assigned only on success. If the filter catches an exception, the caller receives
            ' Nothing.
            GetMySymbolsFolder = oFolder

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Same lookup, rename and create sequence as GetMySymbolsFolder, but for the profile folder.
    ''' Like that function, it returns Nothing in server-scans mode.
    ''' </summary>
    Public Function GetMySymbolsProfileFolder(colFolders As CSymbolListFolderCollection) As CSymbolListFolder
        Dim sNativeStack As String = String.Empty

        Try
            If gbServerScans Then
                Return Nothing
            End If

            Dim sNewName As String

            If colFolders Is Nothing Then
                colFolders = Me.Folders
            End If

            Dim oFolder As CSymbolListFolder = FindFolderByID(colFolders, MYSYMBOLS_PROFILE_FOLDER_ID)

            If oFolder Is Nothing Then
                oFolder = FindFolderByName(colFolders, MYSYMBOLS_PROFILE_FOLDER_NAME)
                If oFolder IsNot Nothing Then
                    sNewName = FindNewFolderName(colFolders, MYSYMBOLS_PROFILE_FOLDER_NAME)
                    RenameFolder(oFolder, sNewName)
                End If

                oFolder = CreateMySymbolsProfileFolderAndList()

            End If

            GetMySymbolsProfileFolder = oFolder

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Unlike the two My Symbols lookups, this one has no server-scans check. It resolves or
    ''' creates the groups folder in every mode, renaming a same-named user folder out of the way
    ''' first.
    ''' </summary>
    Public Function GetMyGroupsFolder(colFolders As CSymbolListFolderCollection) As CSymbolListFolder
        Dim oFolder As CSymbolListFolder
        Dim sNewName As String
        Dim sNativeStack As String = String.Empty

        Try
            If colFolders Is Nothing Then
                colFolders = Me.Folders
            End If

            oFolder = FindFolderByID(colFolders, MYGROUPS_FOLDER_ID)

            If oFolder Is Nothing Then
                oFolder = FindFolderByName(colFolders, MYGROUPS_FOLDER_NAME)
                If oFolder IsNot Nothing Then
                    sNewName = FindNewFolderName(colFolders, MYGROUPS_FOLDER_NAME)
                    RenameFolder(oFolder, sNewName)
                End If

                oFolder = CreateMyCustomGroupsFolder()

            End If

            GetMyGroupsFolder = oFolder

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern for the OmniVest system folder: find it by fixed ID, rename any user folder
    ''' holding its name, then create it.
    ''' </summary>
    Public Function GetOmniVestFolder(colFolders As CSymbolListFolderCollection) As CSymbolListFolder
        Dim oFolder As CSymbolListFolder
        Dim sNewName As String
        Dim sNativeStack As String = String.Empty

        Try
            If colFolders Is Nothing Then
                colFolders = Me.Folders
            End If

            oFolder = FindFolderByID(colFolders, OMNIVEST_FOLDER_ID)

            If oFolder Is Nothing Then
                oFolder = FindFolderByName(colFolders, OMNIVEST_FOLDER_NAME)
                If oFolder IsNot Nothing Then
                    sNewName = FindNewFolderName(colFolders, OMNIVEST_FOLDER_NAME)
                    RenameFolder(oFolder, sNewName)
                End If

                oFolder = CreateOmniVestFolder()

            End If

            GetOmniVestFolder = oFolder

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function


    ''' <summary>
    ''' Builds static lists from the subdirectories of AppPath\My Symbols, with each subdirectory
    ''' standing for one list. It returns True only after every directory has been processed, and
    ''' returns False for a Nothing folder or a caught exception.
    ''' </summary>
    Public Function LoadMySymbolsLists(oStaticFolder As CSymbolListFolder) As Boolean
        Dim sNativeStack As String = String.Empty

        LoadMySymbolsLists = False

        Try
            If oStaticFolder Is Nothing Then Exit Function

            'always add my symbols list
            Dim sName As String

            Dim vFolder As String

            Dim colFolderNames() As String

            ' GetDirectories raises an exception when the My Symbols directory does not exist.
            ' That exception is handled here only if the native-exception filter accepts it.
            colFolderNames = System.IO.Directory.GetDirectories(modAppUtils.AppPath & "\My Symbols")

            ' The ID counter restarts on every load. As a result, the same directory order yields
            ' the same IDs each time this runs.
            mnLastMySymbolsId = MYSYMBOLS_LIST_ID_START

            Dim oList As CSymbolList

            For Each vFolder In colFolderNames
                sName = CFileDatabase.MakeReadableFileName(System.IO.Path.GetFileName(vFolder))
                ' The directory for the reserved My Symbols list is compared case-insensitively.
                ' It does not create a new list; it reuses the list already registered with ID
                ' "0", and only its count is refreshed below.
                If String.Compare(sName, MYSYMBOLS_LIST_NAME, True) = 0 Then
                    oList = FindListByID(Nothing, "0")
                Else
                    oList = New CSymbolList(sName)
                    ' IDs count down from the start value. For a start value S, the first extra
                    ' directory gets S-1, the second S-2, and so on, in the order GetDirectories
                    ' returns them.
                    mnLastMySymbolsId = mnLastMySymbolsId - 1
                    oList.ListID = mnLastMySymbolsId.ToString
                    oList.FolderID = "0"
                    oList.FolderLookupID = "0"
                    oList.SetDefaultProperties(IOmniScansList.enuListType.enuStaticSymbolList)
                    ' Relies on the Contains check of the folder's list collection, so a list it
                    ' already considers present is not added twice.
                    If oStaticFolder.Lists.Contains(oList) = False Then
                        oStaticFolder.Lists.AddList(oList)
                    End If
                End If
                ' FindListByID can return Nothing for the reserved list. In that case the
                ' directory is skipped for counting.
                If oList IsNot Nothing Then
                    oList.Count = CCustomGroupManager.ReadSymbolsCount(vFolder)
                End If
            Next

            LoadMySymbolsLists = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function


    Public Sub ClearMySymbolsFolder()
        Dim sNativeStack As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a row for the list into the list table. It then calls AddListDBField, but only after
    ''' UpdateDBWithListInfo reports success. It returns False on a failed insert or a caught
    ''' exception.
    ''' </summary>
    Public Function AddListToDB(oSymbolList As CSymbolList) As Boolean
        Dim sNativeStack As String = String.Empty

        AddListToDB = False

        Try
            'Add List Property to symbols table
            Dim sSQL As String
            Dim bSuccess As Boolean

            sSQL = ""
            bSuccess = True

            With oSymbolList
                ' Placeholder {1} fills both ListID and ParentListID, so a new list is its own
                ' parent, and {3} fills both ListName and Description. FolderLookupID,
                ' IsAlwaysAnalyzed and TotalCount are fixed at 0. Text values go through SQLFixup,
                ' and LastEdited is written as a #US-format# date literal.
                sSQL = String.Format("INSERT INTO [{0}] ([ListID],[FolderID],[FolderLookupID],[ParentListID],[ListName],[Description],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased],[BasedOn],[TotalCount],[Periodicity],[Compression],[LastEdited],[SQLText],[Script]) VALUES ({1},{2},0,{1},'{3}','{3}',{10},{11},{12},{13},0,{4},'{5}',0,{6},{7},#{8}#,'{9}','{14}')", _
                                     msSQLSymbolListTable, .ListID, .FolderID, modDBUtils.SQLFixup(.ListName), .IsQueryBased, .BasedOn, CInt(.Periodicity), .Compression, modDBUtils.DateFormatToUS(Now()), modDBUtils.SQLFixup(.SQLTextBasic), .IsEditable, .IsViewable, .IsDeletable, .IsAnalyzed, modDBUtils.SQLFixup(.Script))

                bSuccess = (Len(msUserDatabase) <> 0)
                If Not UpdateDBWithListInfo(sSQL, .ListType) Then
                    AddListToDB = False
                    Exit Function
                End If
            End With

            ' Runs only after the row insert succeeded, so a failed insert leaves no extra field
            ' change behind.
            AddListDBField(oSymbolList, True)

            Return True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function


    ' /// <summary>
    ' /// Clones the list.
    ' /// </summary>
    ' /// <param name="oSymbolList">The o symbol list.</param>
    ' /// <param name="nNewListType">Type of the n new list.</param>
    ' /// <param name="oFolder">The o folder.</param>
    ' /// <returns></returns>
    Function CloneList(oSymbolList As CSymbolList, nNewListType As IOmniScansList.enuListType, _
                       oFolder As CSymbolListFolder) As CSymbolList
        ' Copies a list into oFolder under a free name and a fresh ID. The copy's flags are forced
        ' to editable, deletable, viewable and analyzed. Order matters: the database row is
        ' inserted first, then AddListDBField runs, and only then are the symbol values copied.
        ' The copy's UPDATE writes into the clone's own column, so that column must be in place
        ' first. It returns Nothing if the insert fails or an exception is caught.
        Dim sNativeStack As String = String.Empty

        Try
            Dim oNewSymbolList As CSymbolList


            'add the list to this folder and db
            Dim sSQL As String
            Dim sName As String

            sName = FindNewListName(oSymbolList.ListName, True)

            oNewSymbolList = New CSymbolList(sName)

            With oNewSymbolList
                .IsAnalyzed = True

                'Don't set is analyzed to true for normal lists since it would only
                '   if it had been analyzed at least once
                .IsAlwaysAnalyzed = False

                .IsEditable = True
                .IsDeletable = True
                .IsViewable = True
                .IsQueryBased = oSymbolList.IsQueryBased
                .BasedOn = oSymbolList.BasedOn
                .ListType = nNewListType
                .Count = oSymbolList.Count
                .Description = oSymbolList.Description
                .FolderID = oFolder.FolderID
                .Script = oSymbolList.Script
                .UpdateInterval = oSymbolList.UpdateInterval
                .UpdatePeriodically = oSymbolList.UpdatePeriodically
                .ListID = CStr(GetNewID(True, nNewListType))
                ' The clone selects the symbols whose value in its own column is nonzero. This is
                ' the same condition AddSymbolsToClonedList uses when it fills that column.
                .SQLText = String.Format("[{0}] <> 0", .ListShortName)
                .ParentListID = .ListID

                ' The script is loaded onto the new list before it is added to the folder and
                ' before the SQL captures SQLTextBasic.
                LoadOmniScript(.Script, oNewSymbolList, False)

                oFolder.Lists.AddList(oNewSymbolList)

                ' The flag columns are written as literal -1, which is Access's True. Unlike
                ' AddListToDB, TotalCount receives the source list's count rather than 0.
                sSQL = String.Format("INSERT INTO {0} ([ListID],[FolderID],[FolderLookupID],[ParentListID],[ListName],[Description],[IsEditable],[IsViewable],[IsDeletable],[IsAnalyzed],[IsAlwaysAnalyzed],[IsQueryBased],[BasedOn],[TotalCount],[Periodicity],[Compression],[LastEdited],[SQLText],[Script]) VALUES ({1},{2},0,{1},'{3}','{3}',-1,-1,-1,-1,0,{4},'{5}',{6},{7},{8},#{9}#,'{10}','{11}')", _
                                     msSQLSymbolListTable, .ListID, .FolderID, modDBUtils.SQLFixup(.ListName), .IsQueryBased, .BasedOn, .Count, CInt(.Periodicity), .Compression, modDBUtils.DateFormatToUS(Now()), modDBUtils.SQLFixup(.SQLTextBasic), modDBUtils.SQLFixup(.Script))

            End With

            ' The database update is routed using the source list's type, not nNewListType.
            If Not UpdateDBWithListInfo(sSQL, oSymbolList.ListType) Then
                CloneList = Nothing
                Exit Function
            End If

            'if we are in licensed scans mode update Symbols table to have new field
            AddListDBField(oNewSymbolList, True)

            'Add Symbol PropertyValues to cloned list
            AddSymbolsToClonedList(oSymbolList.ListShortName, oNewSymbolList.ListShortName)

            ' Marks the clone as analyzed in the profile right away, since its symbol values were
            ' copied rather than computed.
            SetProfileListAnalyzed(oNewSymbolList.ListID, True)

            CloneList = oNewSymbolList

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Copies a list's membership values column to column in the Symbols table. Only rows where the
    ''' original column is nonzero are touched. For example, a symbol holding 3 for the original
    ''' list gets 3 in the clone's column, while rows holding 0 keep whatever the clone's column
    ''' already has.
    ''' </summary>
    Private Sub AddSymbolsToClonedList(ByVal sOriListShortName As String, ByVal sClonedListShortName As String)
        Dim sSQL As String

        sSQL = "UPDATE [Symbols] SET [" & modDBUtils.SQLFixup(sClonedListShortName) & "] = [" & modDBUtils.SQLFixup(sOriListShortName) & "] WHERE [" & modDBUtils.SQLFixup(sOriListShortName) & "] <> 0"
        Me.DAOSystemLists.Execute(sSQL, Reflection.Missing.Value)
    End Sub

    'Move the symbol list to a different folder, 
    Function MoveList(oSymbolList As CSymbolList, sNewFolderID As String) As Boolean
        ' Moves a list between two folders in Me.Folders and records the new FolderID and edit
        ' time in the database. It returns False when either folder cannot be found, and in that
        ' case nothing is changed.
        Dim oOldFolder As CSymbolListFolder
        Dim oNewFolder As CSymbolListFolder
        Dim sSQL As String
        Dim sNativeStack As String = String.Empty

        Try

            sSQL = String.Format("UPDATE [{0}] SET [FolderID]={1}, [LastEdited]=#{2}# WHERE [ListID]={3}", _
                                 msSQLSymbolListTable, modDBUtils.SQLFixup(sNewFolderID), modDBUtils.DateFormatToUS(Now()), oSymbolList.ListID)

            oOldFolder = FindFolderByID(Me.Folders, oSymbolList.FolderID)
            oNewFolder = FindFolderByID(Me.Folders, sNewFolderID)

            If oOldFolder Is Nothing OrElse oNewFolder Is Nothing Then
                MoveList = False
                Exit Function
            Else
                ' Both collection changes are guarded by Contains. Repeating a move therefore
                ' neither fails on a missing list nor leaves a duplicate entry.
                If oOldFolder.Lists.Contains(oSymbolList) = True Then
                    oOldFolder.Lists.Remove(oSymbolList)
                End If

                If oNewFolder.Lists.Contains(oSymbolList) = False Then
                    oNewFolder.Lists.AddList(oSymbolList)
                End If
            End If

            ' The object's FolderID changes only after the database update succeeds. If the update
            ' fails, the function returns its default of False.
            If Not UpdateDBWithListInfo(sSQL, oSymbolList.ListType) Then
                Exit Function
            End If
            oSymbolList.FolderID = sNewFolderID

            MoveList = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    ''' <summary>
    ''' Prompting variant: it asks the user to confirm before deleting.
    ''' </summary>
    Public Function DeleteFolder(oFolder As CSymbolListFolder) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            DeleteFolder = DeleteFolder(oFolder, False)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a folder together with every list in it. When bSilent is False, the user must answer
    ''' Yes first. The list rows are deleted from the database by FolderID, then each list is passed
    ''' to goTechnicalScans.DeleteList, and then the folder row is deleted. The folder leaves
    ''' Me.Folders only if that last delete succeeds. The function returns True whenever the
    ''' deletion was confirmed or silent.
    ''' </summary>
    Public Function DeleteFolder(oFolder As CSymbolListFolder, bSilent As Boolean) As Boolean
        Dim sSQL As String
        Dim bSuccess As Boolean
        Dim sListIDCondition As String
        Dim nRes As MsgBoxResult
        Dim sNativeStack As String = String.Empty


        Try

            sSQL = ""
            sListIDCondition = ""

            If Not bSilent Then
                If oFolder.Lists.Count > 0 Then
                    ' The message adapts to the list count. With 1 list it reads "1 list that is
                    ' contained"; with 3 it reads "3 lists that are contained".
                    nRes = NSMsgBox(String.Format(("Deleting the folder '{0}' will delete the" & vbCrLf & "{1} list{2} that {3} contained in it.  Continue?"), oFolder.FolderName, oFolder.Lists.Count.ToString(), IIf(oFolder.Lists.Count > 1, "s", ""), IIf(oFolder.Lists.Count > 1, "are", "is")), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "OmniScan Editor")
                Else
                    nRes = NSMsgBox("Are you sure you want to delete the folder '" & oFolder.FolderName & "'?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "OmniScan Editor")
                End If
            End If

            ' nRes is never set when bSilent is True, so bSilent has to be tested first.
            If bSilent OrElse nRes = MsgBoxResult.Yes Then
                sSQL = String.Format("DELETE FROM {0} WHERE [FolderID]={1}", msSQLSymbolListTable, CStr(oFolder.FolderID))
                bSuccess = UpdateDBWithListInfo(sSQL, 0)
                If oFolder.Lists.Count > 0 Then
                    Dim oList2 As CSymbolList

                    ' The lists are all handed to goTechnicalScans first, and the folder's
                    ' collection is cleared once afterwards. This avoids removing items from the
                    ' collection while it is being enumerated.
                    For Each oList2 In oFolder.Lists
                        If sListIDCondition.Length > 0 Then
                            sListIDCondition &= ","
                        End If
                        sListIDCondition &= String.Format("'{0}'", oList2.ListID)
                        goTechnicalScans.DeleteList(oList2)
                    Next
                    oFolder.Lists.Clear()
                End If
                sSQL = String.Format("DELETE FROM {0} WHERE [FolderID] = {1}", msSQLSymbolFolderTable, oFolder.FolderID)
                If UpdateDBWithListInfo(sSQL, 0) Then
                    Me.Folders.Remove(oFolder)
                End If
                DeleteFolder = True
            Else
                DeleteFolder = False
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Treats folders with a negative numeric FolderID as custom folders. Each custom list they
    ''' hold is deleted silently, and then every negative-ID folder row is deleted from the folder
    ''' table. CInt raises an exception for a FolderID that is not numeric. Me.Folders itself is not
    ''' changed here.
    ''' </summary>
    Public Function DeleteCustomFolders() As Boolean
        Dim oFolder As CSymbolListFolder
        Dim oList As CSymbolList
        Dim sSQL As String
        Dim sNativeStack As String = String.Empty

        Try

            'Remove from the default groups.  We won't use the group manager
            '   in order to avoid warning about removing groups that have user symbols
            For Each oFolder In Me.Folders
                If CInt(oFolder.FolderID) < 0 Then
                    ' Enumerates a snapshot copy of the lists, because DeleteList removes each
                    ' list from oFolder.Lists while the loop is running.
                    For Each oList In New ArrayList(oFolder.Lists)
                        ' Only lists of the custom-list type are deleted; lists of other types in
                        ' these folders stay where they are.
                        If oList.ListType = IOmniScansList.enuListType.enuCustomList Then
                            DeleteList(oList, True)
                        End If
                    Next
                End If
            Next oFolder

            sSQL = ""
            sSQL = String.Format("DELETE FROM {0} WHERE [FolderID] < 0", msSQLSymbolFolderTable)

            DeleteCustomFolders = UpdateDBWithListInfo(sSQL, 0)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function



#End Region


#Region "List Functions"

    ''' <summary>
    ''' Prompting variant: it asks the user to confirm before deleting the list.
    ''' </summary>
    Public Function DeleteList(oSymbolList As CSymbolList) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            DeleteList = DeleteList(oSymbolList, False)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a list in the way its kind requires. It returns False when the list's folder is not
    ''' found, when the user declines, or when the database delete fails.
    ''' </summary>
    Public Function DeleteList(oSymbolList As CSymbolList, bSilent As Boolean) As Boolean
        Dim sSQL As String
        Dim oFolder As CSymbolListFolder
        Dim bSuccess As Boolean
        Dim oGroupManager As CCustomGroupManager
        Dim nRes As MsgBoxResult
        Dim sNativeStack As String = String.Empty


        Try

            oFolder = FindFolderByID(Me.Folders, oSymbolList.FolderID)

            If oFolder IsNot Nothing Then
                If Not bSilent Then
                    nRes = NSMsgBox("Are you sure you want to delete the list named" & vbCrLf & "'" & oSymbolList.ListName & "'?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "OmniScan List Manager")
                End If

                If bSilent OrElse nRes = MsgBoxResult.Yes Then
                    ' Custom groups are removed through the groups manager and then dropped from
                    ' the folder. This branch returns before the list-table delete and the
                    ' goTechnicalScans call.
                    If oSymbolList.IsCustomGroup Then
                        goGroupsManager.RemoveGroup(oSymbolList.ListID)
                        oFolder.Lists.Remove(oSymbolList)
                        DeleteList = True
                        Exit Function
                    ElseIf oSymbolList.IsStatic Then
                        ' Static lists are kept in a directory under My Symbols named from the
                        ' list name. The groups in that directory are removed there, and the list
                        ' is dropped from the folder without touching the list table.
                        oGroupManager = New CCustomGroupManager
                        oGroupManager.Initialize(modAppUtils.AppPath & "\My Symbols\" & _
                                                  CFileDatabase.SymbolToFile(oSymbolList.ListName))

                        oGroupManager.RemoveAllGroups(True)
                        oFolder.Lists.Remove(oSymbolList)
                        DeleteList = True
                        Exit Function
                    ElseIf oSymbolList.IsOmniScan Then
                        ' For OmniScan lists, the list's column in the Symbols table is first set
                        ' to 0 in every row, and the list is marked not analyzed. Execution then
                        ' falls through to the row delete below, which every list type other than
                        ' groups and static lists goes through.
                        sSQL = String.Format("UPDATE [{0}] SET [{1}] = 0", msSQLSymbolsTable, oSymbolList.ListShortName)
                        moDBSystemLists.ExecuteNonQuery(sSQL)

                        SetProfileListAnalyzed(oSymbolList.ListID, False)
                    End If

                    sSQL = String.Format("DELETE FROM [{0}] WHERE [ListID]={1}", msSQLSymbolListTable, oSymbolList.ListID)

                    bSuccess = UpdateDBWithListInfo(sSQL, oSymbolList.ListType)

                    ' goTechnicalScans and the folder are updated only after the row delete
                    ' succeeds. On failure, the list stays in memory and False is returned.
                    If bSuccess Then
                        goTechnicalScans.DeleteList(oSymbolList)
                        oFolder.Lists.Remove(oSymbolList)
                        DeleteList = True
                        Exit Function
                    End If
                End If

            End If

            DeleteList = False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every list row with a negative ListID from the list table in a single statement. The
    ''' in-memory folders are not touched, and the result of UpdateDBWithListInfo is returned.
    ''' </summary>
    Public Function DeleteCustomLists() As Boolean
        Dim sSQL As String
        Dim bSuccess As Boolean
        Dim sListIDCondition As String
        Dim sNativeStack As String = String.Empty

        Try

            sSQL = ""
            sListIDCondition = ""

            sSQL = String.Format("DELETE FROM {0} WHERE [ListID] < 0", msSQLSymbolListTable)

            bSuccess = UpdateDBWithListInfo(sSQL, 0)

            DeleteCustomLists = bSuccess

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function


#End Region

End Class
