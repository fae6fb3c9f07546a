' Loads, creates and maintains symbol lists and their folders, using the system lists database and
' the profile database. LoadAllLists builds a new folder collection in a fixed order: database
' lists, the MySymbols static and profile folders, OmniVest account folders, custom groups, then
' start-page lists. It then publishes the collection to Folders, even if loading fails part way.
' Each non-query list gets its own column in the Symbols table, which SetListData ensures,
' ResetListDBField zeroes and DeleteListDBField drops. GetNewID picks the database by list type
' and allocates IDs downward from -1 for system lists and custom groups, downward from
' MYSYMBOLS_LIST_ID_START for static lists, and upward from 1 for custom and PairTrader lists.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Xml
Imports VelnoMex
Imports VTNDSServices110
Imports ZenveLor
Imports VTEditor110
Imports QuariVex.modDataGlobal

Partial Public Class CSymbolListManager

#Region " ADO Methods "
    ''' <summary>
    ''' Returns True only after the list's column has been dropped. It returns False if the column
    ''' does not exist or if any step throws; thrown errors are logged.
    ''' </summary>
    Friend Function DeleteListDBField(ByVal oList As CSymbolList) As Boolean
        Try
            If DBSystemLists.FieldExists("Symbols", oList.ListShortName) = True Then
                ' StaticList may not have entry in DB

                ReleaseDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock, False)

                Try

                    Dim sSQL As String

                    goProcess.ProcessMajor = TL("Deleting fields and compacting database...")

                    sSQL = "ALTER TABLE [Symbols] DROP " & SQLFixup(oList.ListShortName)
                    DBSystemLists.ExecuteNonQuery(sSQL)

                    ReleaseDatabaseObjects()

                    goDBCD.CompactDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock)
                Finally
                    ' Runs in Finally so the stock database is reacquired even when the ALTER or
                    ' the compaction throws; that exception then reaches the outer Catch, which
                    ' logs it and returns False.
                    AcquireDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock, True)
                End Try

                goProcess.ProcessMajor = TL("Done.")

                Return True
            End If

            Return False

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Sets the list's column to 0 on every row of Symbols through DAO. sSQL is built before
    ''' Execute so a caught native exception is logged with the failing statement; exceptions the
    ''' filter rejects propagate to the caller.
    ''' </summary>
    Public Sub ResetListDBField(ByVal oList As CSymbolList)
        Dim sSQL As String = String.Empty
        Try
            sSQL = "UPDATE [Symbols] SET [" & SQLFixup(oList.ListShortName) & "] = 0"

            DAOSystemLists.Execute(sSQL)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSQL)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSQL, False)

        End Try
    End Sub
    ''' <summary>
    ''' Skips the reset when the Symbols table has no column for the list, so a list without a
    ''' column does not make the UPDATE fail. Here sSQL stays empty, so a logged exception carries
    ''' no statement text.
    ''' </summary>
    Public Sub ResetListDBField(ByVal oList As CSymbolList, ByVal bCheckFieldExists As Boolean)
        Dim sSQL As String = String.Empty
        Try
            If DBSystemLists.FieldExists("Symbols", SQLFixup(oList.ListShortName)) = True Then
                ' StaticList may not have entry in DB

                ResetListDBField(oList)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSQL)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSQL, False)

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns False if LoadLists fails or if a filtered exception is caught, and True otherwise.
    ''' The step order matters: LoadStaticList and LoadStaticListProfile both insert at index 0, so
    ''' a newly added profile folder ends up ahead of the MySymbols folder. Custom groups rely on
    ''' OmniVest data loaded before them, and start-page lists are converted last.
    ''' </summary>
    Public Function LoadAllLists() As Boolean
        Dim sSQL As String = String.Empty

        Try


            ' Clear all existing lists

            Dim colFolders As New CSymbolListFolderCollection

            Try

                ' Load from the database.
                If LoadLists(colFolders) = False Then
                    ' Returning here still runs the Finally, so Folders receives whatever
                    ' LoadLists managed to load.
                    Return False
                End If

                ' Load system and status lists.
                If LoadStaticList(colFolders) = False Then
                Else
                    ' Load MySymbols static lists, if exists.
                    LoadMySymbolsLists(colFolders(0))
                End If

                ' Runs whether or not the MySymbols static folder was found.
                LoadStaticListProfile(colFolders)

                ' Load OmniVest Data
                LoadOmniVest(colFolders)

                ' Custom group folders are built only for users with group trading authorization.
                If goSecurity.AuthorizedGroupTrader Then
                    ' Load Custom Groups (requires OmniVest Group data to be loaded...)
                    LoadCustomGroups(colFolders)
                End If

                ' Loads the Start Page list to Objects
                ' Do this last so that required Lists or Symbols, if any, appear first in the start page
                ConvertStartListsToObjects(colFolders)
            Finally
                ' Assigned in Finally, so Folders is replaced by the new collection even when a
                ' loader throws.
                Folders = colFolders
            End Try


            ' Reached only when every load step completed without throwing.
            UpdateTimeframesCollection()

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSQL)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSQL, False)

        End Try
    End Function
    ''' <summary>
    ''' Adds the PairTrader folder with FolderID 4000 only when the lookup finds no row:
    ''' ExecuteScalar yields Nothing or DBNull when no folder has that name. The INSERT has no
    ''' column list, so the values follow the table's column order.
    ''' </summary>
    Private Sub InsertPairTraderFolderIntoDB()
        Dim nRecs As Integer
        Dim sSQL As String = "SELECT * FROM Folders WHERE FolderName = 'PairTrader'"
        Dim oExecScalarRetVal As Object = moDBSystemLists.ExecuteScalar(sSQL)
        If oExecScalarRetVal Is Nothing OrElse IsDBNull(oExecScalarRetVal) Then
            sSQL = "INSERT INTO [Folders] VALUES(4000, 'PairTrader', 0, True, True, False, '')"
            nRecs = moDBSystemLists.ExecuteNonQuery(sSQL)
        End If
    End Sub

    ''' <summary>
    ''' Copies one Lists recordset row into oSymbolList and then ensures the list's Symbols column
    ''' when it is not query based.
    ''' </summary>
    Private Sub SetListData(ByVal oSymbolList As CSymbolList, ByVal rsList As DAO.Recordset)

        oSymbolList.ListID = rsList.Fields("ListID").Value
        oSymbolList.FolderID = rsList.Fields("FolderID").Value
        oSymbolList.FolderLookupID = rsList.Fields("FolderLookupID").Value
        oSymbolList.ParentListID = rsList.Fields("ParentListID").Value
        oSymbolList.Description = ScreenForNull(rsList.Fields("Description").Value, "")
        oSymbolList.Script = ScreenForNull(rsList.Fields("Script").Value, "")
        Dim sSQLText As String = ScreenForNull(rsList.Fields("SQLText").Value, "")

        ' Strips the ScanSortValues clause only on an exact text match that includes this list's
        ' ID. For ListID 12, "... AND [Symbols].[Symbol] IN (SELECT [Symbol] FROM [ScanSortValues]
        ' WHERE [ListId]=12)" loses that clause; a copy with different spacing or a different ID
        ' stays in place.
        oSymbolList.SQLText = sSQLText.Replace("AND [Symbols].[Symbol] IN (SELECT [Symbol] FROM [ScanSortValues] WHERE [ListId]=" & oSymbolList.ListID & ")", String.Empty)

        oSymbolList.Template = ScreenForNull(rsList.Fields("Template").Value, "")

        ' Null dates fall back to 1/1/1990.
        oSymbolList.LastEdited = ScreenForNull(rsList.Fields("LastEdited").Value, #1/1/1990#)
        oSymbolList.LastCalculated = ScreenForNull(rsList.Fields("LastCalculated").Value, #1/1/1990#)

        oSymbolList.IsAlwaysAnalyzed = rsList.Fields("IsAlwaysAnalyzed").Value

        ' A non-zero length is treated as True. With a user database name set, the analyzed flag
        ' comes from the profile; otherwise it copies IsAlwaysAnalyzed.
        If msUserDatabase.Length Then
            oSymbolList.IsAnalyzed = GetProfileListAnalyzed(oSymbolList.ListID)
        Else
            oSymbolList.IsAnalyzed = oSymbolList.IsAlwaysAnalyzed
        End If

        oSymbolList.IsDeletable = rsList.Fields("IsDeletable").Value
        oSymbolList.IsEditable = rsList.Fields("IsEditable").Value

        oSymbolList.IsQueryBased = rsList.Fields("IsQueryBased").Value
        ' With Option Strict Off the field value is converted to a Char, so only its first
        ' character is kept, in upper case.
        oSymbolList.BasedOn = Char.ToUpper(rsList.Fields("BasedOn").Value)
        oSymbolList.IsViewable = rsList.Fields("IsViewable").Value

        oSymbolList.Count = rsList.Fields("TotalCount").Value

        ' For backward compatibility with prior profiles this will end up being nothing since the TimeFrame lookup will not
        '  be initialized until here up the load sequence.
        oSymbolList.Periodicity = rsList.Fields("Periodicity").Value
        oSymbolList.Compression = rsList.Fields("Compression").Value

        LoadOmniScript(ScreenForNull(rsList.Fields("Script").Value, ""), oSymbolList, True)

        ' Only lists that are not query based get a Symbols column ensured here.
        If oSymbolList.IsQueryBased = False Then
            AddListDBField(oSymbolList, False)
        End If

    End Sub

    ''' <summary>
    ''' A Nothing argument falls back to Folders. The MySymbols folder is inserted at the front only
    ''' if it is not already present, so repeated calls add no duplicate. The function returns
    ''' whether a folder was found.
    ''' </summary>
    Private Function LoadStaticList(ByVal colFolders As CSymbolListFolderCollection) As Boolean

        If colFolders Is Nothing Then
            colFolders = Folders
        End If

        ' Try to load static MySymbols list.
        Dim oFolder As CSymbolListFolder = GetMySymbolsFolder(colFolders)

        If oFolder Is Nothing Then
            ' Don't add it.
        Else
            If colFolders.Contains(oFolder) = False Then
                colFolders.Insert(0, oFolder)
            End If
        End If

        Return (oFolder IsNot Nothing)

    End Function

    ''' <summary>
    ''' Same placement rule as LoadStaticList, but for the MySymbols profile folder. Because it also
    ''' inserts at index 0, calling it second puts this folder first.
    ''' </summary>
    Private Function LoadStaticListProfile(ByVal colFolders As CSymbolListFolderCollection) As Boolean


        If colFolders Is Nothing Then
            colFolders = Folders
        End If

        ' Try to load static MySymbols list.
        Dim oFolder As CSymbolListFolder = GetMySymbolsProfileFolder(colFolders)

        If oFolder Is Nothing Then
            ' Don't add it.
        Else
            If colFolders.Contains(oFolder) = False Then
                colFolders.Insert(0, oFolder)
            End If
        End If

        Return (oFolder IsNot Nothing)

    End Function

    ''' <summary>
    ''' Places the groups folder at index 0 when no folder with ID "0" exists, and at index 1
    ''' otherwise. Its lists are cleared and rebuilt on every call, with one list per group and the
    ''' group's Symbol as ListID. Returns False when there is no groups folder or when a filtered
    ''' exception is caught.
    ''' </summary>
    Public Function LoadCustomGroups(ByVal colFolders As CSymbolListFolderCollection) As Boolean
        Dim sSQL As String = String.Empty
        Dim oThisList As CSymbolList
        Dim oCust As CCustomGroup
        Dim oFolder As CSymbolListFolder

        Try


            If colFolders Is Nothing Then
                colFolders = Folders
            End If

            oFolder = GetMyGroupsFolder(colFolders)

            If oFolder IsNot Nothing Then
                If colFolders.Contains(oFolder) = False Then
                    If FindFolderByID(colFolders, "0") Is Nothing Then
                        colFolders.Insert(0, oFolder)
                    Else
                        colFolders.Insert(1, oFolder)
                    End If
                End If

                'Clear out the existing lists.
                oFolder.Lists.Clear()

                For Each oCust In goGroupsManager.Groups.Values

                    oThisList = New CSymbolList(oCust.DisplayName, oFolder.FolderID)
                    oThisList.ListID = oCust.Symbol
                    oThisList.SetDefaultProperties(enuListType.enuCustomList)
                    oThisList.Count = oCust.Count
                    oFolder.AddList(oThisList)
                Next

            End If

            Return (oFolder IsNot Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSQL)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSQL, False)

        End Try

    End Function

    ''' <summary>
    ''' When ShowOmniVestAccounts is off, the OmniVest folder is removed from the collection instead
    ''' of being loaded. When it is on, the folder is inserted at index 1 or 2 and its lists are
    ''' rebuilt from saved account directories. The return value reports whether a folder was found,
    ''' not whether any accounts were read.
    ''' </summary>
    Public Function LoadOmniVest(ByVal colFolders As CSymbolListFolderCollection) As Boolean
        Dim sSQL As String = String.Empty
        Dim nAccountId As Integer, nNumOrdersPos As Integer
        Dim oFolder As CSymbolListFolder
        Dim oThisList As CSymbolList
        Dim sName As String


        Try
            If colFolders Is Nothing Then
                colFolders = Folders
            End If

            oFolder = GetOmniVestFolder(colFolders)

            If oFolder IsNot Nothing Then

                If goGlobals.ShowOmniVestAccounts Then
                    If colFolders.Contains(oFolder) = False Then
                        If FindFolderByID(colFolders, OMNIVEST_FOLDER_ID) Is Nothing Then
                            colFolders.Insert(1, oFolder)
                        Else
                            colFolders.Insert(2, oFolder)
                        End If
                    End If

                    'Clear out the existing lists.
                    oFolder.Lists.Clear()

                    If goOmniVestManager IsNot Nothing Then
                        goProcess.ProcessMajor = TL("Loading OmniVest accounts...")
                        ' The read lock is released in the Finally, even if reading an account
                        ' file throws.
                        goOmniVestManager.LockAccountsRead()

                        Try

                            'Read account info from Saved Accounts
                            If Directory.Exists(AppPath & "\OmniVest\Accounts") Then
                                Dim arDirs() As String
                                Dim sDir As String
                                arDirs = Directory.GetDirectories(AppPath & "\OmniVest\Accounts")

                                ' Each subdirectory is one account. sName, nAccountId and
                                ' nNumOrdersPos are ByRef outputs overwritten on each pass.
                                For Each sDir In arDirs
                                    ReadAccountInfoFile(sDir, sName, nAccountId, nNumOrdersPos)

                                    oThisList = New CSymbolList(sName, oFolder.FolderID)
                                    ' Account ID 57 gives the ListID "OVA57".
                                    oThisList.ListID = "OVA" & NumericToUS(nAccountId)

                                    oThisList.SetDefaultOmniVestListProperties()

                                    oThisList.Count = nNumOrdersPos
                                    oFolder.AddList(oThisList)
                                Next
                            End If

                            'Make sure we analyze the list in order to have the Analyzed column updated correctly.
                            If Me.mrsProfileLists IsNot Nothing Then
                                ' The analyzed flags are refreshed only when profile lists have
                                ' been loaded into mrsProfileLists.
                                SetListsAnalyzedFlag()
                                UpdateAllAnalyzedList()
                            End If

                            goProcess.ProcessMajor = TL("Load OmniVest accounts completed.")
                        Finally
                            goOmniVestManager.UnlockAccountsRead()
                        End Try
                    End If
                Else
                    If colFolders.Contains(oFolder) = True Then
                        colFolders.Remove(oFolder)
                    End If
                End If
            End If


            Return (oFolder IsNot Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSQL)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSQL, False)

        End Try

    End Function

    ''' <summary>
    ''' Reads the Name, Id and Count attributes of the root AccountInfo element from the account
    ''' directory's AccountInfo.xml. Setting XmlResolver to Nothing stops the document from
    ''' resolving external resources. A missing or malformed file throws to the caller.
    ''' </summary>
    Private Sub ReadAccountInfoFile(ByVal sAccountPath As String, ByRef sName As String,
        ByRef nId As Integer, ByRef nNumOrdersPositions As Integer)
        Dim xmlAccount As New XmlDocument
        Dim xmlNode As XmlNode
        xmlAccount.XmlResolver = Nothing
        xmlAccount.Load(sAccountPath & "\AccountInfo.xml")

        With xmlAccount
            xmlNode = xmlAccount.SelectSingleNode("/AccountInfo")
            sName = GetXMLValue(xmlNode, "@Name")
            nId = StringToIntegerUS(GetXMLValue(xmlNode, "@Id"))
            nNumOrdersPositions = StringToIntegerUS(GetXMLValue(xmlNode, "@Count"))
        End With
    End Sub

    ''' <summary>
    ''' Splits at the last underscore. For "C:\Accts\Main_42", sId is "42", the prefix
    ''' "C:\Accts\Main" reduces to "Main", and nAccountId becomes 42. It returns False, leaving the
    ''' outputs unchanged, when there is no underscore, when the underscore is the first character,
    ''' or when the suffix is not numeric.
    ''' </summary>
    Public Function ParseOmniVestAccountName(ByVal sAccount As String, ByRef sAccountName As String, ByRef nAccountId As Integer) As Boolean
        Dim sSQL As String = String.Empty
        Dim nLastSlash As Integer
        Dim sId As String
        Try

            nLastSlash = sAccount.LastIndexOf("_")

            If nLastSlash <= 0 Then Return False

            sId = sAccount.Substring(nLastSlash + 1)

            If IsNumeric(sId) = False Then Return False

            sAccountName = Path.GetFileName(sAccount.Substring(0, nLastSlash))
            nAccountId = StringToIntegerUS(sId)

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSQL)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSQL, False)

        End Try

    End Function

    ''' <summary>
    ''' Changes only the in-memory Count; nothing is written to the database, and an unknown ID is
    ''' ignored.
    ''' </summary>
    Public Sub UpdateListCount(ByVal sListId As String, ByVal nNewCount As Integer)
        Dim sSQL As String = String.Empty
        Try
            Dim oThisList As CSymbolList
            oThisList = FindListByID(Folders, sListId)
            If oThisList IsNot Nothing Then oThisList.Count = nNewCount
            oThisList = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSQL)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSQL, False)

        End Try
    End Sub

    ''' <summary>
    ''' Name-based version of UpdateListCount, with the same in-memory-only behaviour.
    ''' </summary>
    Public Sub UpdateListCountByName(ByVal sListName As String, ByVal nNewCount As Integer)
        Dim sSQL As String = String.Empty
        Try
            Dim oThisList As CSymbolList
            oThisList = FindListByName(sListName)
            If oThisList IsNot Nothing Then oThisList.Count = nNewCount
            oThisList = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSQL)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSQL, False)

        End Try
    End Sub

    ''' <summary>
    ''' Runs the statement on the DAO database mapped from nListType and returns True when at least
    ''' one row changed. It has no handler, so errors reach the caller.
    ''' </summary>
    Friend Function UpdateDBWithListInfo(ByVal sSQLString As String, ByVal nListType As enuListType) As Boolean
        Dim nRecs As Integer = 0
        Dim dDB As DAO.Database

        dDB = GetCorrectDAODatabase(nListType)
        dDB.Execute(sSQLString)
        Return (dDB.RecordsAffected > 0)
    End Function

    ''' <summary>
    ''' Custom, PairTrader and system lists use the system lists connection, and static lists use
    ''' the profile connection. Any other type returns Nothing.
    ''' </summary>
    Private Function GetCorrectDBConnection(ByVal nListType As enuListType) As CADOConnection

        Select Case nListType
            Case enuListType.enuCustomList, enuListType.enuPairTrader, enuListType.enuSystemList
                Return DBSystemLists
            Case enuListType.enuStaticSymbolList
                Return Me.DBProfileLists
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Same mapping as GetCorrectDBConnection, with custom groups also sent to the system lists
    ''' database.
    ''' </summary>
    Private Function GetCorrectDAODatabase(ByVal nListType As enuListType) As DAO.Database

        Select Case nListType
            Case enuListType.enuCustomList, enuListType.enuPairTrader, enuListType.enuSystemList, enuListType.enuCustomGroup
                Return DAOSystemLists
            Case enuListType.enuStaticSymbolList
                Return goGlobals.gdbProfile
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' For bForList False with a static list type, folder IDs are taken from the system lists
    ''' database. Examples: system list or custom group with MIN -3 gives -4, and a MIN that is Null
    ''' or above -1 gives -1. Custom list with MAX 7 gives 8, and Null gives 1. A static list
    ''' continues below MYSYMBOLS_LIST_ID_START or starts at it. Types not listed fall through and
    ''' return 0.
    ''' </summary>
    Private Function GetNewID(ByVal bForList As Boolean, ByVal nListType As enuListType) As Integer

        Dim dDB As DAO.Database
        Dim rsMaxMin As DAO.Recordset
        Dim sSQL As String

        If bForList = False _
            AndAlso nListType = enuListType.enuStaticSymbolList Then
            dDB = GetCorrectDAODatabase(enuListType.enuCustomList)
        Else
            dDB = GetCorrectDAODatabase(nListType)
        End If

        ' [MAX/MIN] is a placeholder that each Case replaces with the aggregate it needs.
        sSQL = String.Format("SELECT [MAX/MIN]([{0}]) AS [MinMaxId] FROM [{1}]", CStr(IIf(bForList = True, "ListID", "FolderID")), CStr(IIf(bForList, msSQLSymbolListTable, msSQLSymbolFolderTable)))
        Try
        Select Case nListType
            Case enuListType.enuSystemList, enuListType.enuCustomGroup
                'Adding a system or status list; start new ListIDs at negative one and go down from there
                sSQL = Replace(sSQL, "[MAX/MIN]", "MIN")

                If bForList Then
                    'MyViews and MySymbols start in folders the same.
                    'So when we add a list we have to start in the negatives so we don't clash Lists between Views and Symbols
                    sSQL += " WHERE ListId > -1000000"
                End If

                rsMaxMin = dDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset, dao.RecordsetOptionEnum.dbReadOnly)

                If rsMaxMin.EOF = False AndAlso IsDBNull(rsMaxMin.Fields("MinMaxId").Value) = False Then
                    If CInt(rsMaxMin.Fields("MinMaxId").Value) <= -1 Then
                        Return CInt(rsMaxMin.Fields("MinMaxId").Value) - 1
                    End If
                End If

                Return -1
            Case enuListType.enuStaticSymbolList
                sSQL = Replace(sSQL, "[MAX/MIN]", "MIN")

                rsMaxMin = dDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset, dao.RecordsetOptionEnum.dbReadOnly)
                If rsMaxMin.EOF = False AndAlso IsDBNull(rsMaxMin.Fields("MinMaxId").Value) = False Then
                    If CInt(rsMaxMin.Fields("MinMaxId").Value) <= MYSYMBOLS_LIST_ID_START Then
                        Return CInt(rsMaxMin.Fields("MinMaxId").Value) - 1
                    End If
                End If

                Return MYSYMBOLS_LIST_ID_START

            Case enuListType.enuCustomList, enuListType.enuPairTrader
                sSQL = Replace(sSQL, "[MAX/MIN]", "MAX")

                rsMaxMin = dDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset, dao.RecordsetOptionEnum.dbReadOnly)
                If rsMaxMin.EOF = False AndAlso IsDBNull(rsMaxMin.Fields("MinMaxId").Value) = False Then
                    If CInt(rsMaxMin.Fields("MinMaxId").Value) >= 1 Then
                        Return CInt(rsMaxMin.Fields("MinMaxId").Value) + 1
                    End If
                End If

                Return 1

        End Select
        Finally
            ' rsMaxMin is still Nothing when the list type matched no Case, hence the check.
            If rsMaxMin IsNot Nothing Then rsMaxMin.Close()
        End Try

    End Function

    ''' <summary>
    ''' Always reads from the system lists database, whatever the list type. It uses MIN only for
    ''' system lists and MAX for every other type. The loop keeps the last row's value, which is the
    ''' aggregate's single row. Examples: MIN -1 gives -2, MIN 5 gives -1, MAX 0 gives 1, and an
    ''' empty table gives -1 or 1.
    ''' </summary>
    Private Function GetNewID_DAO(ByVal bForList As Boolean, ByVal nListType As enuListType) As Integer
        Dim nNewID As Integer = 0
        Dim vTemp As Object = DBNull.Value

        Dim sSQL As String = String.Format("SELECT {0}([{1}]) As NewID FROM [{2}]", Convert.ToString(IIf(nListType = enuListType.enuSystemList, "MIN", "MAX")), Convert.ToString(IIf(bForList, "ListID", "FolderID")), Convert.ToString(IIf(bForList, msSQLSymbolListTable, msSQLSymbolFolderTable)))
        Dim dDB As DAO.Database = DAOSystemLists
        Dim rsMaxMin As DAO.Recordset

        rsMaxMin = dDB.OpenRecordset(sSQL)
        Do Until rsMaxMin.EOF
            vTemp = rsMaxMin.Fields("NewID").Value
            rsMaxMin.MoveNext()
        Loop

        rsMaxMin.Close()
        If nListType = enuListType.enuSystemList Then
            'Adding a system or status list; start new ListIDs at negative one and go down from there
            If IsDBNull(vTemp) OrElse CInt(vTemp) > -1 Then
                nNewID = -1
            Else
                nNewID = CInt(vTemp) - 1
            End If
        Else
            If IsDBNull(vTemp) OrElse CInt(vTemp) < 1 Then
                nNewID = 1
            Else
                nNewID = CInt(vTemp) + 1
            End If
        End If

        Return nNewID

    End Function

End Class
