' Manages the tree of symbol list folders and lists, backed by a Jet system database and, once a
' profile is loaded, a per-profile database. Initialize must succeed before anything else. It
' prepares the My Symbols directory and upgrades the list backup format, then opens shared ADO and
' DAO handles to the system database. It then checks the required tables, optionally adjusts list
' fields, and loads lists, the criteria library and the all-analyzed list. InitializeProfile then
' swaps in a profile database, and Terminate releases every handle. Connections live in member
' fields that are created lazily by properties and reused by all members; most members route
' exceptions through a FilterNativeException filter into LogError.
#Region "Imports"
Imports System.IO
Imports System.Reflection

Imports dao

Imports ZenveLor.modOTError

Imports VelnoMex.CPeriod
Imports VelnoMex.CADOConnection
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VelnoMex.CIni

Imports VTEditor110.modEditor
#End Region

<ComClass("FB43114B-F6D6-49E1-A489-8CED3BEC6596", "BFD2B944-F9DF-4896-B613-11F01960B794", "1B40473E-57A2-47DC-841F-FC13E120DCA5")>
Partial Public Class CSymbolListManager

#Region "Constants"
   '' General Constants
   Public Const MYSYMBOLS_LIST_ID_START As Integer = -1000000
   ''' <summary>
   ''' The ListID and FolderLookupID of the per-profile My Symbols list. User-added My Symbols lists
   ''' get negative ids, so they never collide with this one.
   ''' </summary>
   Public Const MYSYMBOLS_LIST_ID As String = "0"
   Public Const MYSYMBOLS_LIST_NAME As String = "My Symbols"
   Public Const MYSYMBOLS_FOLDER_ID As String = "0"
   Public Const MYSYMBOLS_FOLDER_NAME As String = "My Symbols (All Profiles)"
   ''' <summary>
   ''' Used both as the per-profile folder's FolderID and as the folder argument when its single My
   ''' Symbols list is constructed.
   ''' </summary>
   Public Const MYSYMBOLS_PROFILE_FOLDER_ID As String = "1000000"
   Public Const MYSYMBOLS_PROFILE_FOLDER_NAME As String = "My Symbols (This Profile)"
   Public Const MYGROUPS_FOLDER_ID As String = "MYGROUPS"
   Public Const MYGROUPS_FOLDER_NAME As String = "My Custom Groups"
   Public Const OMNIVEST_FOLDER_ID As String = "OMNIVEST_ID"
   Public Const OMNIVEST_FOLDER_NAME As String = "OmniVest"
   Public Const PAIRTRADER_FOLDER_NAME As String = "PairTrader"
   Public Const SUMMARY_FOLDER_ID As String = "2"
   Public Const ETF_FOLDER_ID As String = "7"
   Public Const ALL_ETF_LIST_ID As String = "10305"
   Public Const FIRST_ETF_FAMILY_LIST_ID As Integer = 100001
   Public Const ALL_ANALYZED_LIST_ID As String = "1"
   Public Const POSITIONS_LIST_ID As String = "2"

   ''' <summary>
   ''' The three manual/auto/V1 backup file names. The OT_ constants below hold the same three
   ''' values.
   ''' </summary>
   Private Const BACKUP_LISTS_FILENAME_V1 As String = "OmniScanListBackup.osb"
   Private Const BACKUP_LISTS_FILENAME_MANUAL As String = "OmniScanListBackup_Manual.osb"
   Private Const BACKUP_LISTS_FILENAME_AUTO As String = "OmniScanListBackup_Auto.osb"

   Private Const OT_BACKUP_LISTS_FILENAME_V1 As String = "OmniScanListBackup.osb"
   Private Const OT_BACKUP_LISTS_FILENAME_MANUAL As String = "OmniScanListBackup_Manual.osb"
   Private Const OT_BACKUP_LISTS_FILENAME_AUTO As String = "OmniScanListBackup_Auto.osb"

   ''' <summary>
   ''' Matches the Jet/Access limit of 255 fields per table.
   ''' </summary>
   Private Const MAX_ACCESS_FIELDS As Integer = 255
   Private Const TABLE_LOCKED_ERROR As Integer = -534447384
   Private Const TOO_MANY_FIELDS_ERROR As Integer = -68092944

#End Region

#Region "Members Variables"

   ''' <summary>
   ''' Created on first read of Folders when nothing has been assigned.
   ''' </summary>
   Private moSymbolListFolders As CSymbolListFolderCollection
   Private moCriteriaLibrary As CCriteriaRuleLibrary

   ''' <summary>
   ''' Created (unopened) by DBSystemLists, opened by OpenDatabaseObjects, and closed and set to
   ''' Nothing by ReleaseDatabaseObjects. Initialize's table check reads this field directly, so it
   ''' must already exist by then.
   ''' </summary>
   Private moDBSystemLists As CADOConnection
   ''' <summary>
   ''' Created and opened together on first read of DBProfileLists, using whatever msUserDatabase
   ''' holds at that moment.
   ''' </summary>
   Private goDBProfileLists As CADOConnection
   ''' <summary>
   ''' DAO handle on the same system file as moDBSystemLists; both are opened and released together.
   ''' </summary>
   Private moDAOSystemLists As Database

   '' Table names
   Private msSQLSymbolListTable As String = "Lists"
   Private msSQLSymbolFolderTable As String = "Folders"
   Private msSQLSymbolsTable As String = "Symbols"
   Private msSQLSymbolListTableBackup As String = "ListsBackup"
   Private msSQLSymbolFolderTableBackup As String = "FoldersBackup"
   Private msProfileListTable As String = "OmniScanLists"

   ''' <summary>
   ''' Set once in Initialize. Connection strings copy it when a connection is created, so a later
   ''' change only affects connections created afterwards.
   ''' </summary>
   Private msSystemDatabase As String
   ''' <summary>
   ''' Empty means no profile is loaded. OpenDatabaseObjects skips the profile database while it is
   ''' empty, and InitializeProfile refuses an empty path.
   ''' </summary>
   Private msUserDatabase As String

   Private msVersion As String
   ''' <summary>
   ''' Set to True only as the last step of a successful Initialize; InitializeProfile returns False
   ''' while it is False.
   ''' </summary>
   Private mbIsInitialized As Boolean
   ''' <summary>
   ''' True when the system database has a Category table, checked at the end of Initialize.
   ''' </summary>
   Private mbETFDataReady As Boolean
   ''' <summary>
   ''' OpenDatabaseObjects treats Nothing here as "profile database not yet open" and calls
   ''' OpenProfileDatabase.
   ''' </summary>
   Private mrsProfileLists As Recordset

   ''' <summary>
   ''' Keyed by the period itself, so Values comes back in CPeriod sort order. It is only created by
   ''' Initialize, so Timeframes needs Initialize to have run.
   ''' </summary>
   Private mcolTimeframes As SortedList(Of VelnoMex.CPeriod, VelnoMex.CPeriod)

   ''' <summary>
   ''' Starts at 0 and is decremented before each use. The first list added through AddMySymbolsList
   ''' gets ListID "-1", the next "-2", and so on, staying clear of the profile list's "0".
   ''' </summary>
   Private mnLastMySymbolsId As Integer

   ''' <summary>
   ''' Cleared by ResetErrors so the too-many-fields condition can be reported again.
   ''' </summary>
   Private mbTooManyFieldDefinedErrorDisplayed As Boolean

#End Region

#Region "Public Methods"
   ''' <summary>
   ''' Re-arms the one-time too-many-fields error report by clearing its flag.
   ''' </summary>
   Public Sub ResetErrors()
      Const sPROCEDURE As String = "SymbolListManager.ResetErrors"

      Dim sTrace As String = String.Empty
      Try
         mbTooManyFieldDefinedErrorDisplayed = False

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Sub

   ''' <summary>
   ''' The getter lazily creates an empty collection. Setting Nothing is allowed and makes the next
   ''' Get build a new empty one.
   ''' </summary>
   Public Property Folders() As CSymbolListFolderCollection
      Get
         Const sPROCEDURE As String = "SymbolListManager.Folders:Get"

         Dim sTrace As String = String.Empty
         Try
            If (moSymbolListFolders Is Nothing) Then
               moSymbolListFolders = New CSymbolListFolderCollection
            End If

            Folders = moSymbolListFolders

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
         End Try
      End Get
      Set(value As CSymbolListFolderCollection)
         moSymbolListFolders = value
      End Set
   End Property

   Public ReadOnly Property IsInitialized() As Boolean
      Get
         Const sPROCEDURE As String = "SymbolListManager.IsInitialized:Get"

         Dim sTrace As String = String.Empty
         Try
            IsInitialized = mbIsInitialized

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Only meaningful after Initialize, which sets the flag from the Category table check.
   ''' </summary>
   Public ReadOnly Property ETFDataReady() As Boolean
      Get
         Const sPROCEDURE As String = "SymbolListManager.ETFDataReady:Get"

         Dim sTrace As String = String.Empty
         Try
            ETFDataReady = mbETFDataReady

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Creates the ADO connection without opening it; OpenDatabaseObjects opens it. Share Deny None
   ''' lets other connections, including the DAO handle, open the same file at the same time.
   ''' </summary>
   Public ReadOnly Property DBSystemLists() As CADOConnection
      Get
         Const sPROCEDURE As String = "SymbolListManager:DBSystemList:Get"
         Dim sTrace As String = String.Empty
         Try
            If (moDBSystemLists Is Nothing) Then
               moDBSystemLists = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msSystemDatabase)
            End If

            DBSystemLists = moDBSystemLists

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Unlike DBSystemLists, this opens the connection as soon as it is created. It should be read
   ''' only after InitializeProfile has stored the profile path in msUserDatabase.
   ''' </summary>
   Public ReadOnly Property DBProfileLists() As CADOConnection
      Get
         Const sPROCEDURE As String = "SymbolListManager:DBProfileList:Get"
         Dim sTrace As String = String.Empty

         Try
            If (goDBProfileLists Is Nothing) Then
               goDBProfileLists = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msUserDatabase)
               goDBProfileLists.Open()
            End If

            DBProfileLists = goDBProfileLists

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Same lazy open as in OpenDatabaseObjects. False requests non-exclusive access, and
   ''' Missing.Value leaves read-only and connect arguments at their DAO defaults.
   ''' </summary>
   <CLSCompliant(False)>
   Public ReadOnly Property DAOSystemLists() As Database
      Get
         Const sPROCEDURE As String = "SymbolListManager:DAOSystemLists:Get"
         Dim sTrace As String = String.Empty

         Try
            If (moDAOSystemLists Is Nothing) Then
               moDAOSystemLists = goDBEngine().OpenDatabase(msSystemDatabase, False, Missing.Value, Missing.Value)
            End If

            DAOSystemLists = moDAOSystemLists

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Returns the sorted list's live Values view, ordered by CPeriod comparison.
   ''' </summary>
   Public ReadOnly Property Timeframes() As IList(Of VelnoMex.CPeriod)
      Get
         Const sPROCEDURE As String = "SymbolListManager.Timeframes:Get"

         Dim sTrace As String = String.Empty
         Try
            Timeframes = mcolTimeframes.Values

         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Returns True only when every step completes. A missing required table or a failed
   ''' LoadAllLists calls Terminate and returns False, leaving mbIsInitialized False; an exception
   ''' caught by the filter also ends with the default False.
   ''' </summary>
   Public Function Initialize(bAllowCleanUp As Boolean) As Boolean
      Const sPROCEDURE As String = "SymbolListManager:Initialize"

      Dim sTrace As String = String.Empty
      Try
         Dim sRequiredTables() As String = {"Folders", "Lists", "IndustryGroups",
             "FundamentalCriteria", "CriteriaLibrary"}
         Dim nListsBackupVersion As Integer
         Dim bMissingTable As Boolean

         ' Create "My Symbols" directory and application's folders
         If (Not Directory.Exists(AppPath & "\My Symbols")) Then
            Directory.CreateDirectory(AppPath & "\My Symbols")
         End If

         ' Initialize our Timeframes collection...
         mcolTimeframes = New SortedList(Of VelnoMex.CPeriod, VelnoMex.CPeriod)

         ' A missing INI key defaults to "1", so older installs get their backup converted.
         ' Version "2" is written only if ConvertListsBackupV1ToV2 did not throw; a failure is
         ' logged and the conversion is retried on the next Initialize.
         nListsBackupVersion = Integer.Parse(LoadStringFromIni(GetDalrizaIniFile(), "OmniScan", "ListsBackupVersion", "1"))
         If (nListsBackupVersion = 1) Then
            Try
               ConvertListsBackupV1ToV2()
               SaveStringToIni(GetDalrizaIniFile(), "OmniScan", "ListsBackupVersion", "2")
            Catch ex As Exception
               LogException(ex, True)
            End Try
         End If

         ' Cleared so OpenDatabaseObjects below opens only the system database; a profile is
         ' attached later by InitializeProfile.
         msUserDatabase = ""

         msSystemDatabase = CFileDatabase.GetSymbolsDatabaseName(gsRootPath, modDataGlobal.GlobalCountry, ZenveLor.enuSymbolType.enuSymbolTypeStock, CFileDatabase.enuDatabaseType.enuWorking)

         OpenDatabaseObjects()

         ' ADO based check of the important tables
         For nIndex As Integer = 0 To sRequiredTables.Length - 1
            If (Not moDBSystemLists.TableExists(sRequiredTables(nIndex))) Then
               Log("{0}: Table does not exists. Upgrade to OmniScan with dbu files.", sRequiredTables(nIndex))

               bMissingTable = True
            End If
         Next

         If (bMissingTable) Then
            Log("OmniScan not installed or database is corrupted.")
            Terminate()
            Initialize = False
            Exit Function
         End If

         ' Reads the single Number value of the Version table, through the now-open system
         ' connection.
         msVersion = CStr(DBSystemLists.ExecuteScalar("SELECT Number FROM Version"))

         Dim sFieldsToAdd As Collections.Specialized.StringCollection
         Dim sFieldsToDelete As Collections.Specialized.StringCollection

         ' Field cleanup runs only when asked for. AddRemoveFields runs only when
         ' CleanupListFields returns True, and its errors are logged without failing Initialize.
         If (bAllowCleanUp) Then
            If (CleanupListFields(sFieldsToAdd, sFieldsToDelete)) Then
               Try
                  AddRemoveFields(sFieldsToAdd, sFieldsToDelete)

               Catch ex As Exception
                  Log("Symbol Lists Manager Add/Remove fields error: {0}", ex.Message)
               End Try
            End If
         End If

         If (Not LoadAllLists()) Then
            Terminate()
            Log("Initialize", "OmniScan: Load lists failed.")
            Initialize = False
            Exit Function
         End If

         'Initialize the Criteria Library
         moCriteriaLibrary = CCriteriaRuleLibrary.GetInstance()
         CCriteriaRuleLibrary.LoadCriteriaLibrary(DBSystemLists)

         'Initialize the All Analyzed List
         UpdateAllAnalyzedList()

         mbETFDataReady = DBSystemLists.TableExists("Category")
         ' Set last, so a failure at any earlier step leaves the manager uninitialized.
         mbIsInitialized = True

         Initialize = True

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Function

   ''' <summary>
   ''' Closes the system DAO and ADO handles and the profile database by way of
   ''' ReleaseDatabaseObjects.
   ''' </summary>
   Public Sub Terminate()
      Const sPROCEDURE As String = "SymbolListManager:Terminate"

      Dim sTrace As String = String.Empty
      Try
         ReleaseDatabaseObjects()

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Sub

   ''' <summary>
   ''' Needs a prior successful Initialize. The previous profile is closed before the new path is
   ''' stored. With an empty path, the function returns False and leaves no profile open.
   ''' </summary>
   Public Function InitializeProfile(sProfileDatabase As String) As Boolean
      Const sPROCEDURE As String = "SymbolListManager.InitializeProfile"

      Dim sTrace As String = String.Empty
      Try
         If Not mbIsInitialized Then
            InitializeProfile = False
            Exit Function
         End If

         TerminateProfile()
         msUserDatabase = sProfileDatabase

         If (msUserDatabase.Length = 0) Then
            InitializeProfile = False
            Exit Function
         End If

         '' Get a handle to the profile database
         OpenProfileDatabase()

         '' Set up the various user-defined objects
         LoadProfileStaticLists()
         '' Check to see that we have custom lists after a crash
         CleanupProfileLists()

         ' Runs after static lists are loaded and cleaned up, so the analyzed flags apply to the
         ' final set of profile lists. UpdateAllAnalyzedList then rebuilds the all-analyzed list
         ' from them.
         SetListsAnalyzedFlag()

         'Initialize the All Analyzed List
         UpdateAllAnalyzedList()

         InitializeProfile = True

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Function

   Public Sub TerminateProfile()
      Const sPROCEDURE As String = "SymbolListManager.TerminateProfile"

      Dim sTrace As String = String.Empty
      Try
         CloseProfileDatabase()

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Sub

   ''' <summary>
   ''' Each handle is null-checked, closed and set to Nothing. Repeated calls skip handles already
   ''' released, and a later OpenDatabaseObjects or property read creates fresh ones.
   ''' </summary>
   Public Sub ReleaseDatabaseObjects()
      Const sPROCEDURE As String = "SymbolListManager.ReleaseDatabaseObjects"

      Dim sTrace As String = String.Empty
      Try
         If (moDAOSystemLists IsNot Nothing) Then
            moDAOSystemLists.Close()
            moDAOSystemLists = Nothing
         End If

         If (moDBSystemLists IsNot Nothing) Then
            moDBSystemLists.Close()
            moDBSystemLists = Nothing
         End If

         CloseProfileDatabase()

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Sub

   Public Sub OpenDatabaseObjects()
      Const sPROCEDURE As String = "CSymbolListManager:OpenDatabaseObjects"

      Dim sTrace As String = String.Empty
      Try
         ' Reopens the system connection when it is missing or not in the Open state, creating it
         ' through DBSystemLists if needed.
         If (moDBSystemLists Is Nothing OrElse moDBSystemLists.State <> ConnectionState.Open) Then
            DBSystemLists.Open()
         End If

         If (moDAOSystemLists Is Nothing) Then
            moDAOSystemLists = goDBEngine().OpenDatabase(msSystemDatabase, False, Missing.Value, Missing.Value)
         End If

         ' Opens the profile database only when a profile path is set and it is not already open,
         ' judged by mrsProfileLists.
         If (msUserDatabase.Length <> 0) Then
            If (mrsProfileLists Is Nothing) Then
               OpenProfileDatabase()
            End If
         End If

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Sub

   ''' <summary>
   ''' Needs both the global profile DAO database and the system connection; otherwise it returns
   ''' False. An existing Lists table returns True at once. Otherwise the structure of the system
   ''' Lists table is copied into the profile, and the result reports whether Lists now exists.
   ''' </summary>
   Public Function AddProfileListsTable() As Boolean
      Const sPROCEDURE As String = "SymbolListManager.AddProfileListsTable"
      Dim sSQL As String
      Dim sTrace As String = String.Empty

      Try
         If (goGlobals.gdbProfile Is Nothing OrElse moDBSystemLists Is Nothing) Then
            AddProfileListsTable = False
            Exit Function
         End If

         '' Check to see if the Lists table exists first
         If (DAOTableExists(goGlobals.gdbProfile, "Lists")) Then
            AddProfileListsTable = True
            Exit Function
         End If

         '' This should be approximately equivalent to SELECT _OSLists.* AS Lists
         '' FROM _OSLists
         '' WHERE 0=1

         '' First we need to link in the system database temp table
         DAOCreateLinkedTable(goGlobals.gdbProfile, "_OSLists", "Lists", msSystemDatabase)
         ' WHERE 0=1 matches no rows, so SELECT INTO creates Lists with the linked table's columns
         ' and no data.
         sSQL = "SELECT _OSLists.* INTO [Lists] FROM [_OSLists] " & "WHERE 0=1"
         goGlobals.gdbProfile.Execute(sSQL)
         ' Refreshes TableDefs so the new Lists table is visible to DAO before the link is dropped
         ' and existence is checked.
         goGlobals.gdbProfile.TableDefs.Refresh()
         DAODeleteTable(goGlobals.gdbProfile, "_OSLists")

         AddProfileListsTable = DAOTableExists(goGlobals.gdbProfile, "Lists")

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Function

   ''' <summary>
   ''' Shared, so it needs no manager instance. It builds the empty all-profiles My Symbols folder
   ''' with its delete, edit and view flags off. Lists are added later by AddMySymbolsList.
   ''' </summary>
   Public Shared Function CreateMySymbolsFolderAndList() As CSymbolListFolder
      Const sPROCEDURE As String = "CSymbolListManager.CreateMySymbolsFolderAndList"

      Dim oSymbolListFolder As CSymbolListFolder
      Dim sTraceInfo As String = String.Empty
      Try
         oSymbolListFolder = New CSymbolListFolder(MYSYMBOLS_FOLDER_NAME)
         With oSymbolListFolder
            .FolderID = MYSYMBOLS_FOLDER_ID
            .IsDeletable = False
            .IsEditable = False
            .IsViewable = False
         End With
         CreateMySymbolsFolderAndList = oSymbolListFolder

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTraceInfo)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTraceInfo, False)
      End Try
   End Function

   ''' <summary>
   ''' Builds the per-profile My Symbols folder holding exactly one fixed list. That list has ID
   ''' "0", is always analyzed, cannot be deleted or edited, and takes its symbol count from the
   ''' file named My Symbols.
   ''' </summary>
   Private Function CreateMySymbolsProfileFolderAndList() As CSymbolListFolder
      ' If you change anything here please modify the backup list manager assume that "My Symbols (This Profile)" folder is a generated folder.
      Dim oSymbolListFolder As CSymbolListFolder

      Dim oMySymbolsList As CSymbolList
      oMySymbolsList = New CSymbolList(MYSYMBOLS_LIST_NAME, MYSYMBOLS_PROFILE_FOLDER_ID)
      With oMySymbolsList
         .ListID = MYSYMBOLS_LIST_ID
         .SetDefaultProperties(enuListType.enuStaticSymbolList)
         .IsAlwaysAnalyzed = True
         .IsDeletable = False
         .IsEditable = False
         .FolderLookupID = MYSYMBOLS_LIST_ID
         ' Count is read from the My Symbols file under the application's My Symbols directory,
         ' which Initialize creates.
         .Count = CCustomGroupManager.ReadSymbolsCount(AppPath & "\My Symbols\" & "My Symbols")
      End With

      oSymbolListFolder = New CSymbolListFolder(MYSYMBOLS_PROFILE_FOLDER_NAME)
      With oSymbolListFolder
         .FolderID = MYSYMBOLS_PROFILE_FOLDER_ID
         .IsDeletable = False
         .IsEditable = False
         .IsViewable = False
         .Lists.AddList(oMySymbolsList)
      End With

      CreateMySymbolsProfileFolderAndList = oSymbolListFolder
   End Function

   ''' <summary>
   ''' Returns an existing list of the same name unchanged. Otherwise it creates an editable,
   ''' deletable static list in the all-profiles My Symbols folder, with the next negative id. For
   ''' example, after two earlier additions the new list gets ListID and FolderLookupID "-3".
   ''' </summary>
   Public Function AddMySymbolsList(sListName As String) As CSymbolList
      Const sPROCEDURE As String = "SymbolListManager.AddMySymbolsList"

      Dim sTrace As String = String.Empty
      Try

         '' Is it already here?
         Dim oSymbolList As CSymbolList = FindListByName(sListName)

         If (Not (oSymbolList Is Nothing)) Then
            AddMySymbolsList = oSymbolList
            Exit Function
         End If

         '' Otherwise, add it to the collection
         oSymbolList = New CSymbolList(sListName, MYSYMBOLS_FOLDER_ID)
         ' Decremented before assignment, so ids are never reused within a session, even when
         ' earlier lists were removed.
         mnLastMySymbolsId = mnLastMySymbolsId - 1
         With oSymbolList
            .ListID = mnLastMySymbolsId.ToString
            .FolderLookupID = .ListID
            .SetDefaultProperties(enuListType.enuStaticSymbolList)
            .IsDeletable = True
            .IsAlwaysAnalyzed = False
            ' The list name is passed through CFileDatabase.SymbolToFile to form the file name,
            ' and the symbol count is read from that file.
            .Count = CCustomGroupManager.ReadSymbolsCount(AppPath & "\My Symbols\" & CFileDatabase.SymbolToFile(sListName))
            .IsEditable = True
         End With

         '' Add it to the My Symbols folder
         Dim oSymbolListFolder As CSymbolListFolder
         ' Looks up the folder built by CreateMySymbolsFolderAndList by its ID, with Nothing as
         ' the first argument; the new list is attached there.
         oSymbolListFolder = FindFolderByID(Nothing, MYSYMBOLS_FOLDER_ID)
         With oSymbolListFolder
            .Lists.AddList(oSymbolList)
         End With

         AddMySymbolsList = oSymbolList

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
      End Try
   End Function

   ''' <summary>
   ''' Builds the empty custom-groups folder with the same fixed, non-deletable, non-editable,
   ''' non-viewable flags as the My Symbols folder.
   ''' </summary>
   Public Function CreateMyCustomGroupsFolder() As CSymbolListFolder
      Const sPROCEDURE As String = "CSymbolListManager.CreateMyCustomGroupsFolder"

      Dim oSymbolListFolder As CSymbolListFolder
      Dim sTraceInfo As String = String.Empty

      Try
         oSymbolListFolder = New CSymbolListFolder(MYGROUPS_FOLDER_NAME)
         With oSymbolListFolder
            .FolderID = MYGROUPS_FOLDER_ID
            .IsDeletable = False
            .IsEditable = False
            .IsViewable = False
         End With

         CreateMyCustomGroupsFolder = oSymbolListFolder

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTraceInfo)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTraceInfo, False)
      End Try
   End Function

   ''' <summary>
   ''' Builds the empty folder identified by OMNIVEST_FOLDER_ID, with the same fixed flag settings
   ''' as the other built-in folders.
   ''' </summary>
   Public Function CreateOmniVestFolder() As CSymbolListFolder
      Const sPROCEDURE As String = "CSymbolListManager.CreateOmniVestFolder"

      Dim oSymbolListFolder As CSymbolListFolder
      Dim sTraceInfo As String = String.Empty
      Try
         oSymbolListFolder = New CSymbolListFolder(OMNIVEST_FOLDER_NAME)
         With oSymbolListFolder
            .FolderID = OMNIVEST_FOLDER_ID
            .IsDeletable = False
            .IsEditable = False
            .IsViewable = False
         End With
         CreateOmniVestFolder = oSymbolListFolder

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTraceInfo)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTraceInfo, False)
      End Try
   End Function

#End Region

End Class
