' Keeps an in-memory set of symbol-list folders built from files that the MarketScans application
' exports, and tells listeners when lists or their symbols change. Initialize reads the install
' path from the registry, loads the folders once and starts a frequent timer. Each tick reloads
' everything from disk into a fresh dictionary under a named mutex and the write lock, swaps it
' in, then compares old and new lists to raise ListAdded, ListRemoved, SymbolAdded and
' SymbolRemoved. GetLists and GetList take the same write lock and return copies, which GetListsEx
' and GetListSymbols flatten into arrays for the COM interface, and Terminate stops the timer
' before clearing the folders.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Threading
Imports Microsoft.VisualBasic
Imports ZenveLor
Imports VelnoMex
Imports VTNDSServices110.modTELDARELServices
Imports VTNDSServices110.mdlShared

''' <summary>
''' The three GUIDs passed to ComClass identify the class, its interface and its event interface for
''' COM clients, so changing them breaks existing COM callers.
''' </summary>
<ComClass("9EAFA6F0-2FF8-475D-BF7C-B492989AC045", "AF4435CF-26B4-4B8F-A637-A36BF7508EA7", "4E76E61A-6BD5-45BD-AEE2-DFD76BAF69D7")> _
Public Class CMarketScansManager
    Implements IMarketScans

#Region "Consts & enums & etc."
    ''' <summary>
    ''' Milliseconds, so 30 seconds. Used both for every TryEnterWriteLock on the folders lock and
    ''' for waiting on the timer's disposal in Terminate.
    ''' </summary>
    Private Shared LOCK_TIMEOUT As Integer = 30000
#End Region

#Region "Private members"
    ''' <summary>
    ''' Stays empty when the registry has no MarketScans path, and every loader and updater returns
    ''' early in that case. Otherwise it ends in a backslash, because Directory.GetDirectories is
    ''' given it directly.
    ''' </summary>
    Private msExportPath As String
    ''' <summary>
    ''' Keyed by FolderID. UpdateMarketScansLists replaces the whole dictionary rather than editing
    ''' it, so code holding the old reference keeps seeing the old folders.
    ''' </summary>
    Private mcolFolders As Dictionary(Of String, CMarketScansFolder)
    ''' <summary>
    ''' Created with NoRecursion, so a thread that already holds it and tries to enter again gets a
    ''' LockRecursionException instead of a deadlock.
    ''' </summary>
    Private moFoldersLock As ReaderWriterLockSlim 'To be used in Initialize/Terminate functions
    Private moUpdateTimer As Threading.Timer
    ''' <summary>
    ''' Read once in Initialize from Debug.ini. When true, each symbol added or removed during a
    ''' sync is also logged.
    ''' </summary>
    Private mbDebugMarketScansSync As Boolean
#End Region

#Region "Events"
    ''' <summary>
    ''' The symbol events pass (symbol, list ID, list name), while the list events below pass the
    ''' name before the ID.
    ''' </summary>
    Public Event SymbolAdded(ByVal sSymbol As String, ByVal sListId As String, ByVal sListName As String)
    Public Event SymbolRemoved(ByVal sSymbol As String, ByVal sListId As String, ByVal sListName As String)
    Public Event ListAdded(ByVal sListName As String, ByVal sListId As String)
    Public Event ListRemoved(ByVal sListName As String, ByVal sListId As String)
#End Region

#Region "Folder/list classes"
    ''' <summary>
    ''' The parameterless constructor exists only as an empty CopyTo target in
    ''' CreateMySymbolsFolderAndList. The two-argument one is used for export directories, where
    ''' name and ID are the same string.
    ''' </summary>
    Public Class CMarketScansFolder
        Inherits CSymbolListFolder

        Public Sub New() 'For building dictionary
            MyBase.New(String.Empty)
        End Sub

        Public Sub New(ByVal sFolderName As String, ByVal sFolderId As String)
            MyBase.New(sFolderName)
            Me.FolderID = sFolderId
        End Sub
    End Class

    ''' <summary>
    ''' A list loaded from one export file, always set up as a system list. The base constructor
    ''' takes the name before the folder ID, unlike this constructor.
    ''' </summary>
    Public Class CMarketScansList
        Inherits CSymbolList

        Public Sub New(ByVal sFolderId As String, ByVal sListName As String, ByVal sListId As String)
            MyBase.New(sListName, sFolderId)
            Me.ListID = sListId
            SetDefaultProperties(IOmniScansList.enuListType.enuSystemList)
        End Sub

        ''' <summary>
        ''' Reads one symbol per line, trimming whitespace and skipping blank lines. Afterwards
        ''' LastCalculated is set to the file's last write time, so it reflects when MarketScans
        ''' last wrote the file, not when it was read.
        ''' </summary>
        Public Sub LoadSymbols(ByVal sFile As String)
            Dim sSymbol As String
            Using oReader As New StreamReader(sFile)
                While (oReader.EndOfStream = False)
                    sSymbol = oReader.ReadLine.Trim
                    If sSymbol = String.Empty Then
                        Continue While
                    End If

                    MyBase.AddStaticSymbol(sSymbol)
                End While
            End Using

            LastCalculated = IO.File.GetLastWriteTime(sFile)

        End Sub
    End Class
#End Region

#Region "Initialization/Termination routines"

    ''' <summary>
    ''' Must run before any other member, because the dictionary and lock it creates are used
    ''' everywhere else without null checks. A missing registry entry leaves the manager in a mode
    ''' where only the My Symbols folder can appear, and no timer is started.
    ''' </summary>
    Public Sub Initialize()

        Dim sNativeStack As String = String.Empty
        Try

            Dim sExePath As String = modAppUtils.GetEXEPathFromRegistry("MARKETSCANS")

            If sExePath = String.Empty Then
                'Set to default "safe mode"
                msExportPath = String.Empty
            Else
                msExportPath = sExePath & "\AutoExportScans\"
            End If

            mcolFolders = New Dictionary(Of String, CMarketScansFolder)
            moFoldersLock = New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion)
            ' Debug.ini is read from AppPath. A missing key gives False.
            mbDebugMarketScansSync = CIni.LoadStringBooleanFromIni(AppPath & "\Debug.ini", "General", "DebugMarketScansSync", False)

            ' The first load happens before the timer exists, so no list or symbol events are
            ' raised for lists present at startup.
            LoadMarketScansLists()

            'Start timer that will update MarketScans symbol lists
            If MarketScansInstalled() Then
                ' First tick after 5 ms, then every 2 ms. Overlapping ticks are dropped by the
                ' bRunning guard in UpdateMarketScansListsTimer, so in practice a reload starts
                ' soon after the previous one finishes.
                moUpdateTimer = New Threading.Timer( _
                    New Threading.TimerCallback(AddressOf UpdateMarketScansListsTimer), _
                    Nothing, 5, 2)
            End If

        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' Only exceptions for which FilterNativeException returns True are caught here. It
            ' also fills sNativeStack, which is appended to the logged stack. Any other exception
            ' propagates to the caller. Every public method below uses the same pattern.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The timer is disposed first so no tick can reload the folders after they are cleared. If
    ''' disposal times out, this is only logged and termination continues.
    ''' </summary>
    Public Sub Terminate()
        Dim sNativeStack As String = String.Empty
        Try
            'Stop the timer
            If moUpdateTimer IsNot Nothing Then
                If DisposeTimer(String.Empty, moUpdateTimer, LOCK_TIMEOUT) = False Then
                    Log("MarketScans Manager: dispose lists update timer timeout.")
                End If

                moUpdateTimer = Nothing
            End If

            ' If the lock cannot be taken within 30 seconds, the exception goes to the filtered
            ' catch below and the folders are left uncleared.
            If moFoldersLock.TryEnterWriteLock(LOCK_TIMEOUT) = False Then
                Throw New ApplicationException("Folders/lists syncronization lock timeout")
            End If

            Try
                mcolFolders.Clear()
            Finally
                moFoldersLock.ExitWriteLock()
            End Try

        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

#End Region

#Region "Public functions"

    Public Function MarketScansInstalled() As Boolean Implements IMarketScans.IsInstalled
        Dim sNativeStack As String = String.Empty
        Try
            ' Installed means only that the registry returns a non-empty MarketScans path; the
            ' directory itself is not checked.
            Return modAppUtils.GetEXEPathFromRegistry("MARKETSCANS") <> String.Empty
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return False
        End Try
    End Function

    Public Function MarketScansRunning() As Boolean Implements IMarketScans.IsRunning
        Dim sNativeStack As String = String.Empty
        Try
            Return New VelnoMex.CUtility().ProcessIsRunningNET("MARKETSCANS")
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown ID. Otherwise returns a new CSymbolList filled by CopyTo from
    ''' the live list, so callers can change the result without touching the manager's state.
    ''' bAnalyzedOnly is passed straight to CopyTo.
    ''' </summary>
    Public Function GetList(ByVal sListId As String, ByVal bAnalyzedOnly As Boolean) As CSymbolList

        Dim sNativeStack As String = String.Empty
        Try
            Dim oList As CSymbolList
            Dim oListCopy As CSymbolList

            oList = FindListByID(sListId)
            If oList Is Nothing Then
                Return Nothing
            End If

            oListCopy = New CSymbolList(oList.ListName, oList.FolderID)
            oList.CopyTo(oListCopy, bAnalyzedOnly)

            Return oListCopy

        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when MarketScans is not installed. Otherwise it copies every folder,
    ''' including My Symbols, into a new collection while holding the lock, so the result does not
    ''' change when a later sync swaps mcolFolders.
    ''' </summary>
    Public Function GetLists(ByVal bAnalyzedOnly As Boolean) As CSymbolListFolderCollection

        Dim sNativeStack As String = String.Empty
        Try
            If MarketScansInstalled() = False Then
                Return Nothing
            End If

            'Never write lock in case querying thread and updating thread enter lock 
            'simultaneously and read threads prevent writer from entering the lock
            If moFoldersLock.TryEnterWriteLock(LOCK_TIMEOUT) = False Then
                Throw New ApplicationException("Folders/lists syncronization lock timeout")
            End If

            Dim oFolder As CSymbolListFolder
            Dim oFolderCopy As CSymbolListFolder

            Try
                Dim oRetFolders As New CSymbolListFolderCollection()
                For Each oFolder In mcolFolders.Values
                    ' The copy is built from FolderName only; any other folder properties reach
                    ' the copy only if CopyTo sets them.
                    oFolderCopy = New CSymbolListFolder(oFolder.FolderName)
                    oFolder.CopyTo(oFolderCopy, bAnalyzedOnly)
                    oRetFolders.AddFolder(oFolderCopy)
                Next

                Return oRetFolders
            Finally
                moFoldersLock.ExitWriteLock()
            End Try

        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Clears and refills the current dictionary in place, unlike UpdateMarketScansLists, which
    ''' builds a new one and swaps it in.
    ''' </summary>
    Private Sub LoadMarketScansLists()

        'Run from partular thrads only once (CMarketScansManager.Initialize())
        'so does not need to check for already running
        'Then switch folders safely
        If moFoldersLock.TryEnterWriteLock(LOCK_TIMEOUT) = False Then
            Throw New ApplicationException("Folders/lists syncronization lock timeout")
        End If

        Try
            mcolFolders.Clear()
            LoadMarketScansLists(mcolFolders)
        Finally
            moFoldersLock.ExitWriteLock()
        End Try

    End Sub

    ''' <summary>
    ''' Fills colFolders with the My Symbols folder, then one folder per subdirectory of the export
    ''' path. Files in a subdirectory become lists only if their name, without extension, contains a
    ''' '#' after the first character. For example, "Gap Up#123.txt" gives list name "Gap Up" with
    ''' ID "123", while "#5.txt" (iPos 0) and "Movers.txt" (iPos -1) are skipped.
    ''' </summary>
    Private Sub LoadMarketScansLists(ByVal colFolders As Dictionary(Of String, CMarketScansFolder))

        If MarketScansInstalled() = False Then
            Return
        End If

        'Create my symbols folder and list anyway
        CreateMySymbolsFolderAndList(colFolders)

        If msExportPath = String.Empty Then
            Return
        End If

        If Directory.Exists(msExportPath) = False Then
            Return
        End If

        Dim sFolders() As String = Directory.GetDirectories(msExportPath)
        Dim oFolder As CMarketScansFolder
        Dim sListName As String
        Dim oList As CMarketScansList
        Dim iPos As Integer

        For Each sFolderPath As String In sFolders
            ' Folder name and ID are both the directory name. Dictionary.Add throws if that key is
            ' already present, such as a key equal to the My Symbols folder's ID.
            oFolder = New CMarketScansFolder(Path.GetFileName(sFolderPath), Path.GetFileName(sFolderPath))
            Dim sFiles() As String = Directory.GetFiles(sFolderPath)
            For Each sFile As String In sFiles
                sListName = Path.GetFileNameWithoutExtension(sFile)
                ' LastIndexOf is used, so a name like "A#B#7" gives list "A#B" with ID "7".
                iPos = sListName.LastIndexOf("#")
                If iPos > 0 Then
                    oList = New CMarketScansList(oFolder.FolderID, sListName.Substring(0, iPos), sListName.Substring(iPos + 1))
                    oList.LoadSymbols(sFile)
                    ' Every exported list is marked analyzed, so GetList and GetLists with
                    ' bAnalyzedOnly set still include these lists as far as that flag is
                    ' concerned.
                    oList.IsAnalyzed = True
                    oFolder.AddList(oList)
                End If
            Next
            ' A directory with no matching files is still added, as an empty folder.
            colFolders.Add(oFolder.FolderID, oFolder)
        Next

    End Sub

    ''' <summary>
    ''' Runs only on the timer thread. Under the write lock it snapshots the current lists by
    ''' ListID, reloads from disk and swaps in the new dictionary. After releasing the lock it
    ''' raises events for the differences, so handlers can call GetLists or FindListByID without
    ''' hitting the NoRecursion lock.
    ''' </summary>
    Private Sub UpdateMarketScansLists()

        If msExportPath = String.Empty Then
            Return
        End If

        If Directory.Exists(msExportPath) = False Then
            Return
        End If

        If moFoldersLock.TryEnterWriteLock(LOCK_TIMEOUT) = False Then
            Throw New ApplicationException("Folders/lists syncronization lock timeout")
        End If

        Dim colNewFolders As Dictionary(Of String, CMarketScansFolder)
        Dim colOldLists As Dictionary(Of String, CSymbolList)
        Dim colFoldersCopy As Dictionary(Of String, CMarketScansFolder)
        Dim colOldListsCopy As Dictionary(Of String, CSymbolList)
        Dim oOldList As CSymbolList
        Dim oNewList As CSymbolList
        Dim oMSMutex As Threading.Mutex

        Dim oFolderCopy As CMarketScansFolder
        Dim oListCopy As CSymbolList
        Dim oFolderAdd As CMarketScansFolder
        Dim oListAdd As CSymbolList
        Try
            ' The capacities are only initial sizing hints. For example, 3 folders gives (3 + 1) *
            ' 50 = 200 slots for the old lists.
            colFoldersCopy = New Dictionary(Of String, CMarketScansFolder)(mcolFolders.Count)
            colOldListsCopy = New Dictionary(Of String, CSymbolList)((mcolFolders.Count + 1) * 50)

            For Each oFolderCopy In mcolFolders.Values
                colFoldersCopy.Add(oFolderCopy.FolderID, oFolderCopy)
                For Each oListCopy In oFolderCopy.Lists
                    ' Lists are keyed by ListID across all folders, so the same ID in two folders
                    ' makes Add throw. The timer's retry loop then catches and logs that
                    ' exception.
                    colOldListsCopy.Add(oListCopy.ListID, oListCopy)
                Next
            Next

            colNewFolders = New Dictionary(Of String, CMarketScansFolder)(mcolFolders.Count)

            'The only place - inside UpdateMarketScansLists must be one MarketScans lists load
            'ALL other LoadMarketScansLists() calls are from startup code when no one uses CMarketScansManager yet
            'as during Initialization no events could fire
            oMSMutex = New Threading.Mutex(False, "MarketScansAutoSync")
            ' The named mutex is shared by name with any other process that opens
            ' "MarketScansAutoSync". Waiting at most 10 seconds, a timeout skips this sync
            ' entirely; the Finally below still releases the folders lock.
            If oMSMutex.WaitOne(10000) = False Then
                Log("MarketScans manager -> update MarketScans lists: mutex wait timeout.")
                oMSMutex.Close()
                Return
            End If

            Try
                LoadMarketScansLists(colNewFolders)
                ' The swap happens only after the load succeeds. If LoadMarketScansLists throws,
                ' mcolFolders keeps its previous contents.
                mcolFolders = colNewFolders

            Finally
                oMSMutex.ReleaseMutex()
                oMSMutex.Close()
            End Try

            ' Despite its name, colOldLists holds the freshly loaded lists, while colOldListsCopy
            ' holds the lists from before the reload.
            colOldLists = New Dictionary(Of String, CSymbolList)((colNewFolders.Count + 1) * 50)
            For Each oFolderAdd In colNewFolders.Values
                For Each oListAdd In oFolderAdd.Lists
                    colOldLists.Add(oListAdd.ListID, oListAdd)
                Next
            Next

        Finally
            moFoldersLock.ExitWriteLock()
        End Try
        'End of lock

        Dim bFound As Boolean
        ' A ListID absent from the previous snapshot raises ListAdded. Such lists get no
        ' SymbolAdded events for their initial symbols.
        For Each oNewList In colOldLists.Values
            'Check for list add
            bFound = colOldListsCopy.ContainsKey(oNewList.ListID)
            If bFound = False Then
                'Add list
                RaiseEvent ListAdded(oNewList.ListName, oNewList.ListID)
            End If
        Next

        ' A ListID absent from the new load raises ListRemoved, with no SymbolRemoved events for
        ' its symbols.
        For Each oOldList In colOldListsCopy.Values
            'Check for list remove
            bFound = colOldLists.ContainsKey(oOldList.ListID)
            If bFound = False Then
                'Remove list event
                RaiseEvent ListRemoved(oOldList.ListName, oOldList.ListID)
            End If
        Next

        ' For lists present in both loads, symbols are compared in both directions. For example,
        ' old {AAPL, MSFT} and new {MSFT, IBM} raise SymbolAdded for IBM and SymbolRemoved for
        ' AAPL.
        For Each oNewList In colOldLists.Values
            If colOldListsCopy.TryGetValue(oNewList.ListID, oOldList) = False Then
                'New list added
                Continue For
            End If

            For Each sSymbol As String In oNewList.StaticSymbols
                If oOldList.StaticSymbols.Contains(sSymbol) = False Then
                    If mbDebugMarketScansSync = True Then
                        Log("MarketScansManager: {0} symbol added to {1}.", sSymbol, oNewList.ListName)
                    End If
                    RaiseEvent SymbolAdded(sSymbol, oNewList.ListID, oNewList.ListName)
                End If
            Next

            For Each sSymbol As String In oOldList.StaticSymbols
                If oNewList.StaticSymbols.Contains(sSymbol) = False Then
                    If mbDebugMarketScansSync = True Then
                        Log("MarketScansManager: {0} symbol removed from {1}.", sSymbol, oNewList.ListName)
                    End If
                    RaiseEvent SymbolRemoved(sSymbol, oOldList.ListID, oOldList.ListName)
                End If
            Next

        Next

    End Sub

    ''' <summary>
    ''' Because the timer fires every 2 ms on pool threads, the static flag lets only one tick run a
    ''' sync; others return at once. The flag is reset in Finally, which also runs on the early
    ''' Returns inside the Try.
    ''' </summary>
    Private Sub UpdateMarketScansListsTimer(ByVal oState As Object)
        Const nRetryCount As Integer = 3

        Static bRunning As Boolean
        Static oRunningLock As New Object

        ' The check and set happen inside SyncLock, so two ticks cannot both see False and both
        ' start a sync.
        SyncLock oRunningLock
            If bRunning = True Then
                Return
            End If

            bRunning = True
        End SyncLock

        Try
            Dim nCount As Integer

            If msExportPath = String.Empty Then
                Return
            End If

            If Directory.Exists(msExportPath) = False Then
                Return
            End If

            ' Up to three attempts, one second apart. The exception from the third failure is
            ' rethrown to the outer Catch and logged, and the next tick tries again.
            For nCount = 1 To nRetryCount
                Try
                    UpdateMarketScansLists()
                    Exit For
                Catch
                    If nCount = nRetryCount Then
                        Throw
                    End If
                    Thread.Sleep(1000)
                End Try
            Next
        Catch ex As Exception
            LogException(ex, False)
        Finally
            bRunning = False
        End Try

    End Sub

    ''' <summary>
    ''' Raises SymbolAdded with the caller's arguments on the caller's thread, so another component
    ''' can forward an event through this object.
    ''' </summary>
    Public Sub SymbolAddedThreadSync(ByVal sSymbol As String, ByVal sListId As String, ByVal sListName As String)

        Dim sNativeStack As String = String.Empty
        Try
            RaiseEvent SymbolAdded(sSymbol, sListId, sListName)
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    Public Sub SymbolRemovedThreadSync(ByVal sSymbol As String, ByVal sListId As String, ByVal sListName As String)
        Dim sNativeStack As String = String.Empty
        Try
            RaiseEvent SymbolRemoved(sSymbol, sListId, sListName)
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' This method takes the ID first but raises ListAdded with the name first.
    ''' ListRemovedThreadSync below does the same.
    ''' </summary>
    Public Sub ListAddedThreadSync(ByVal sListId As String, ByVal sListName As String)

        Dim sNativeStack As String = String.Empty
        Try
            RaiseEvent ListAdded(sListName, sListId)
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    Public Sub ListRemovedThreadSync(ByVal sListId As String, ByVal sListName As String)
        Dim sNativeStack As String = String.Empty
        Try
            RaiseEvent ListRemoved(sListName, sListId)
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

#End Region

#Region "Private and helper functions"
    ''' <summary>
    ''' Returns the live list object, not a copy; GetList is the method that copies. Nothing is
    ''' returned for a null, empty or unknown ID. Each top-level list is matched directly first,
    ''' then searched through its own FindListByID for nested lists.
    ''' </summary>
    Public Function FindListByID(ByVal sListID As String) As CSymbolList

        Dim sNativeStack As String = String.Empty
        Try
            If sListID Is Nothing OrElse sListID = String.Empty Then
                Return Nothing
            End If

            'Trim MG prefix
            If IsMGSymbol(sListID) = True Then
                ' When IsMGSymbol is true, the first two characters are dropped before searching,
                ' so a prefixed ID and its plain form find the same list.
                sListID = sListID.Substring(2)
            End If

            'Never write lock in case querying thread and updating thread enter lock 
            'simultaneously and read threads prevent writer from entering the lock
            If moFoldersLock.TryEnterWriteLock(LOCK_TIMEOUT) = False Then
                Throw New ApplicationException("MarketScansManager.FindListByID: Folders/lists syncronization lock timeout")
            End If

            Try
                For Each oFolder As CSymbolListFolder In mcolFolders.Values
                    For Each oList As CSymbolList In oFolder.Lists
                        Dim oSubList As CSymbolList
                        If oList.ListID = sListID Then
                            Return oList
                        End If
                        oSubList = oList.FindListByID(sListID)
                        If oSubList IsNot Nothing Then
                            Return oSubList
                        End If
                    Next
                Next
            Finally
                ' Runs on every exit from the Try, including the early Returns inside the loops,
                ' so the lock is always released.
                moFoldersLock.ExitWriteLock()
            End Try

            Return Nothing
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks CSymbolListManager for its My Symbols folder and copies it into an empty
    ''' CMarketScansFolder. The dictionary key is whatever FolderID that copy holds after CopyTo.
    ''' </summary>
    Private Sub CreateMySymbolsFolderAndList(ByVal colFolders As Dictionary(Of String, CMarketScansFolder))
        Dim oMyFolder As CSymbolListFolder = CSymbolListManager.CreateMySymbolsFolderAndList()
        Dim oMyScansFolder As New CMarketScansFolder
        oMyFolder.CopyTo(oMyScansFolder, False)

        colFolders.Add(oMyScansFolder.FolderID, oMyScansFolder)
    End Sub

#End Region

#Region "Scan lists export functions"
    ''' <summary>
    ''' Flattens every list of every folder into two parallel arrays of names and IDs, and returns
    ''' the count. When MarketScans is not installed, GetLists returns Nothing, so both arrays come
    ''' back empty and the result is 0.
    ''' </summary>
    Public Function GetListsEx(ByRef asListsNames() As String, ByRef asListsIds() As String) As Integer Implements IMarketScans.GetLists

        Dim sNativeStack As String = String.Empty
        Try
            Dim oScannerLists As CSymbolListFolderCollection
            Dim nScanCount As Integer
            Dim oScansFolder As CSymbolListFolder
            Dim oScansList As CSymbolList

            oScannerLists = GetLists(False)
            If oScannerLists Is Nothing Then oScannerLists = New CSymbolListFolderCollection()
            nScanCount = 0

            ' ReDim 20 gives 21 slots, indices 0 to 20.
            ReDim asListsNames(20)
            ReDim asListsIds(20)
            For Each oScansFolder In oScannerLists
                For Each oScansList In oScansFolder.Lists
                    ' The arrays grow only when full. At 21 lists, nScanCount = 21 equals Length,
                    ' so the upper bound becomes 31, giving 32 slots.
                    If nScanCount >= asListsNames.Length Then
                        ReDim Preserve asListsNames(nScanCount + 10)
                        ReDim Preserve asListsIds(nScanCount + 10)
                    End If
                    asListsNames(nScanCount) = oScansList.ListName
                    asListsIds(nScanCount) = oScansList.ListID
                    nScanCount += 1
                Next
            Next

            ' Trims to exactly nScanCount elements; with zero lists the upper bound -1 gives empty
            ' arrays.
            ReDim Preserve asListsNames(nScanCount - 1)
            ReDim Preserve asListsIds(nScanCount - 1)

            ' If an exception is caught below, nothing is returned explicitly, so callers get the
            ' Integer default of 0.
            Return nScanCount
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Works on a copy from GetList, so the live list is not locked while the array is filled. An
    ''' unknown or empty list yields an empty array and 0.
    ''' </summary>
    Public Function GetListSymbols(ByVal sListId As String, ByRef atSymbols() As tSymbol) As Integer Implements IMarketScans.GetListSymbols

        Dim sNativeStack As String = String.Empty
        Try
            Dim oList As CSymbolList
            Dim sSymbol As String

            oList = GetList(sListId, False)

            If oList Is Nothing OrElse oList.StaticSymbols.Count = 0 Then
                ReDim atSymbols(-1)
                Return 0
            End If

            ReDim atSymbols(oList.StaticSymbols.Count - 1)
            For nLoop As Integer = 0 To oList.StaticSymbols.Count - 1
                sSymbol = oList.StaticSymbols(nLoop)
                ' Every symbol is reported with country "US".
                atSymbols(nLoop).sCountry = "US"
                ' Entries may hold "symbol<TAB>exchange". "IBM" followed by a tab and "NYSE"
                ' splits at the first tab into symbol "IBM" and exchange "NYSE". A symbol without
                ' a tab is given exchange "NASDAQ".
                If sSymbol.Contains(vbTab) Then
                    atSymbols(nLoop).sSymbol = sSymbol.Substring(0, sSymbol.IndexOf(vbTab))
                    atSymbols(nLoop).sExchange = sSymbol.Substring(sSymbol.IndexOf(vbTab) + 1)
                Else
                    atSymbols(nLoop).sSymbol = sSymbol
                    atSymbols(nLoop).sExchange = "NASDAQ"
                End If
            Next

            Return oList.StaticSymbols.Count

        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function
#End Region

End Class
