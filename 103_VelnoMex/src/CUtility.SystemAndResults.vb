' Groups utility members of CUtility: text casing, setting the system clock, describing the OS,
' resolving a shared data folder and a file-type's associated program, replacing files from a
' staged folder with backups, scheduling delayed callbacks, and managing per-profile results
' databases. The results methods build paths from AppPath, so SetAppPath must run before them, and
' they hand finished databases to SetDBResults or SetDBResultsDSS, which close whatever was held
' before. DelayCall and NotifyTimer share the moTimers map under a lock. Most public members put
' their body in a Try whose handler runs only when FilterNativeException returns True; otherwise
' the exception continues to the caller.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ADODB
Imports Microsoft.Win32
Imports System.IO
Imports ZenveLor

Partial Public Class CUtility
    
    ' Table names and concept versions for any results used by the application

    Public Shared Function NiceCase(ByVal sStr As String) As String
        Dim nIdx As Integer

        Const sFuncName As String = "NiceCase"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            ' The input is returned unchanged when it is empty after trimming, so an all-blank
            ' string comes back with its blanks.
            NiceCase = sStr
    
            ' Lower-cases the whole string, upper-cases the first character and then each
            ' character after a space, so "  hELLO wORLD " becomes "Hello World".
            sStr = LCase(Trim(sStr))
            If Len(sStr) = 0 Then Exit Function
            Mid(sStr, 1 + nIdx, 1) = UCase(Mid(sStr, 1 + nIdx, 1))
            nIdx = InStr(sStr, " ")
            ' The second test stops on a trailing space, so Mid is never asked for a position past
            ' the end; with "a  b" the second space's follower is "b", giving "A  B".
            While nIdx > 0 And nIdx + 1 <= Len(sStr)
                Mid(sStr, 1 + nIdx, 1) = UCase(Mid(sStr, 1 + nIdx, 1))
                nIdx = InStr(nIdx + 1, sStr, " ")
            End While
            NiceCase = sStr
    
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            ' When the filter accepts the exception, it is logged with the native stack text the
            ' filter was given, and the function returns whatever had been assigned so far.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Function

    ''' <summary>
    ''' Sets the machine clock from a Date, converting it to universal time first.
    ''' </summary>
    Public Shared Sub SetDate(ByVal dDate As Date)
        Dim dtDate As Date
        Dim tSystemTime As SYSTEMTIME

        Const sFuncName As String = "SetDate"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            ' Resetting the structure leaves every field not set below, such as the day of week,
            ' at zero.
            tSystemTime = Nothing
            ' A Date of unspecified kind is treated as local here, so the fields below hold the
            ' UTC equivalent of the value the caller passed.
            dtDate = dDate.ToUniversalTime
            tSystemTime.wYear = CShort(dtDate.Year)
            tSystemTime.wMonth = CShort(dtDate.Month)
            tSystemTime.wDay = CShort(dtDate.Day)
            tSystemTime.wHour = CShort(dtDate.Hour)
            tSystemTime.wMinute = CShort(dtDate.Minute)
            tSystemTime.wSecond = CShort(dtDate.Second)
            tSystemTime.wMilliseconds = CShort(dtDate.Millisecond)

            SetSystemTime(tSystemTime)
    
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub
    
    ''' <summary>
    ''' Prefers the framework's OS name and version and falls back to CWindowsOSInfo when reading
    ''' them throws.
    ''' </summary>
    Public Function OSDescription() As String
        Const sFuncName As String = "OSDescription"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            Dim sDescription As String
            Try
                sDescription = My.Computer.Info.OSFullName & " (" & My.Computer.Info.OSVersion & ")"
            Catch ex As Exception
                ' Any failure of the first source is logged with its type and message rather than
                ' raised, and the fallback text is used instead.
                Dim oOSInfo As New CWindowsOSInfo
                sDescription = oOSInfo.Description
                Log(ex.GetType.ToString & "; " & ex.Message)
            End Try
            ' The leading "Microsoft " prefix is dropped without regard to case, so only the
            ' product name and the version in parentheses remain.
            If sDescription.StartsWith("Microsoft ", StringComparison.CurrentCultureIgnoreCase) Then
                sDescription = sDescription.Substring("Microsoft ".Length)
            End If
            OSDescription = sDescription

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Function
    
    Public Function GetDirectoryCommonApplicationData() As String
        Const sFuncName As String = "GetDirectoryCommonApplicationData"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            Dim sDirectoryCommonApplicationData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' When the special folder cannot be resolved, the path is empty and "" is returned
            ' without creating anything.
            If sDirectoryCommonApplicationData.Length = 0 Then
                GetDirectoryCommonApplicationData = ""
                Exit Function
            End If
            ' A fixed subfolder is appended and created on first use, so callers always get a path
            ' that exists.
            sDirectoryCommonApplicationData &= "\Dalriza Systems"
            If Not Directory.Exists(sDirectoryCommonApplicationData) Then
                Directory.CreateDirectory(sDirectoryCommonApplicationData)
            End If
            GetDirectoryCommonApplicationData = sDirectoryCommonApplicationData
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Function
    
    ''' <summary>
    ''' Looks up the program registered to open a file extension under HKEY_CLASSES_ROOT and returns
    ''' its path, or "" on any failure.
    ''' </summary>
    Public Function GetAssociatedProgram(ByVal sFileExtension As String) As String
        Const sFuncName As String = "GetAssociatedProgram"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        'Don't use CError for early bound class to avoid dependencies for VTRAPI!
        Try
            Dim oKey As RegistryKey
            Dim oSubKey As RegistryKey

            Dim sValueString As String
            Dim sSplit() As String

            oKey = Microsoft.Win32.Registry.ClassesRoot
            oSubKey = Microsoft.Win32.Registry.ClassesRoot
    
            Try

                ' A missing dot is added, so "txt" and ".txt" behave alike; an empty extension
                ' makes Substring throw, which the inner handler turns into "".
                If sFileExtension.Substring(0, 1) <> "." Then
                    sFileExtension = "." & sFileExtension
                End If

                oKey = oKey.OpenSubKey(sFileExtension.Trim)
                ' The extension key's default value names the file type, whose shell\open\command
                ' key holds the launch command line.
                sValueString = CStr(oKey.GetValue(""))

                oSubKey = oSubKey.OpenSubKey(sValueString & "\shell\open\command")
                ' Splitting on double quotes handles quoted and unquoted commands: for
                ' "C:\A\app.exe" "%1" the first piece is empty, so piece 1, C:\A\app.exe, is used;
                ' for notepad.exe %1 the first piece is the whole line and only %1 is removed.
                sSplit = Split(CStr(oSubKey.GetValue(Nothing)), """")
                If sSplit(0).Trim.Length > 0 Then
                    GetAssociatedProgram = sSplit(0).Replace("%1", "")
                Else
                    GetAssociatedProgram = sSplit(1).Replace("%1", "")
                End If
            Catch ex As Exception
                ' A missing key gives Nothing, so the next call throws and lands here; every
                ' lookup failure therefore yields "".
                GetAssociatedProgram = ""
            Finally
                ' Both variables start as the shared root key, which is not closed; only subkeys
                ' this method opened are released.
                If oKey IsNot Nothing AndAlso oKey IsNot Microsoft.Win32.Registry.ClassesRoot Then oKey.Close()
                If oSubKey IsNot Nothing AndAlso oSubKey IsNot Microsoft.Win32.Registry.ClassesRoot Then oSubKey.Close()
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Function

    ''' <summary>
    ''' Copies staged files from a fixed subfolder of sRootPath into sRootPath once per new version,
    ''' moving any file they replace into a fresh backup folder. sRootPath is concatenated directly,
    ''' so it must end with a separator.
    ''' </summary>
    Public Sub ReplaceFiles(ByVal sRootPath As String, ByVal sBackupDir As String, ByVal sExtension As String, ByVal sIniDBPath As String, ByVal sIniTable As String, ByVal sIniVersionItem As String, ByVal sMessage As String, ByVal sTitle As String, ByVal bReplaceOnlyIfExists As Boolean)
        Const sFuncName As String = "ReplaceFiles"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            Dim aFiles() As String
            Dim i, nCount As Integer
            Dim bDoMsg As Boolean
            Dim oIni As CIni = Nothing
            Dim sIniVersion As String
            Dim sIniValue, sBackupPath, sFile, sName, sTemp As String

            Try
                sTemp = ""
                sName = sRootPath & "Dalriza"
                ' Without the staged Version.txt there is nothing to install; the Finally below
                ' still runs with oIni still Nothing.
                If Not File.Exists(sName & "\Version.txt") Then Exit Sub
                oIni = New CIni(sIniDBPath, sIniTable)
                sIniVersion = CIni.LoadStringFromIni(sName & "\Version.txt", "General", sIniVersionItem, "")
                sIniValue = oIni.LoadData("General", sIniVersionItem, "")
                ' The staged version and the one last recorded in the CIni store are compared
                ' case-insensitively; a match means this version was already applied.
                If StrComp(sIniVersion, sIniValue, vbTextCompare) = 0 Then Exit Sub
                aFiles = Directory.GetFiles(sName, "*" & sExtension)
                For i = 0 To aFiles.Length - 1
                    sFile = Path.GetFileNameWithoutExtension(aFiles(i))
                    ' Builds the comma-separated names shown in the message; it lists every staged
                    ' file, including ones later skipped by bReplaceOnlyIfExists.
                    If StrComp(sFile, "Version", vbTextCompare) <> 0 Then
                        If sTemp.Length > 0 Then
                            sTemp &= ", "
                        End If
                        sTemp &= sFile
                    End If
                Next i
                sBackupPath = sRootPath & sBackupDir
                ' Picks the first backup folder name not in use: if "Backup" and "Backup1" exist,
                ' the files go to "Backup2".
                While Directory.Exists(sBackupPath)
                    nCount += 1
                    sBackupPath = sRootPath & sBackupDir & nCount.ToString
                End While
                If Not Directory.Exists(sBackupPath) Then
                    Directory.CreateDirectory(sBackupPath)
                End If
                bDoMsg = False
                For i = 0 To aFiles.Length - 1
                    sFile = Path.GetFileName(aFiles(i))
                    If StrComp(sFile, "Version.txt", vbTextCompare) = 0 Then Continue For
                    ' The current file is moved away first, so the Copy below, which does not
                    ' overwrite, finds its target free.
                    If File.Exists(sRootPath & sFile) Then
                        File.Move(sRootPath & sFile, sBackupPath & "\" & sFile)
                    ElseIf bReplaceOnlyIfExists Then
                        Continue For
                    End If
                    If File.Exists(aFiles(i)) Then
                        File.Copy(aFiles(i), sRootPath & sFile)
                        bDoMsg = True
                    End If
                Next i
                ' The version is recorded even when no file was copied, so the next call exits
                ' early at the comparison above.
                oIni.SaveData("General", sIniVersionItem, sIniVersion)
                ' The message appears only if at least one file was copied, and never during
                ' automated testing.
                If bDoMsg AndAlso Not goGlobals.AutoTesting Then
                    MsgBox(sMessage & vbCrLf & vbTab & sTemp & vbCrLf & vbCrLf & TL("A backup of the originals can be found under %1.", sBackupPath & "\"), vbInformation, sTitle)
                End If
            Finally
                If Not oIni Is Nothing Then
                    oIni.Dispose()
                End If
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub
    
    Public Sub DelayCall(ByVal nDelay As Integer, ByVal nID As Integer, ByVal oFunction As INSGenericCallback)
        Const sFuncName As String = "DelayCall"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            Dim oData As New CCallbackData
            oData.moFunction = oFunction
            oData.mnID = nID
            ' This is a one-shot timer, since the period is Infinite, and nDelay is in
            ' milliseconds. Keeping the timer in moTimers keeps it reachable until it fires.
            SyncLock moTimers
                ' The lock is held while the timer is created and stored; even if it fires at
                ' once, NotifyTimer blocks at its own lock until the entry exists. A delay of 0
                ' fires immediately and Timeout.Infinite never fires.
                moTimers(oData) = New System.Threading.Timer(AddressOf NotifyTimer, oData, nDelay, Timeout.Infinite)
            End SyncLock
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when a DelayCall timer elapses, passing the stored ID to the
    ''' stored callback.
    ''' </summary>
    Private Sub NotifyTimer(ByVal oState As Object)
        ' No error handling since this is invoked from another thread..
        Dim oData As CCallbackData

        oData = CType(oState, CCallbackData)
        ' The callback runs before the lock is taken, so a slow callback does not hold up other
        ' DelayCall requests.
        oData.moFunction.MyCallback(oData.mnID)

        SyncLock moTimers
            ' Disposing the timer and dropping its entry ends the one-shot cycle; each DelayCall
            ' makes its own key, so entries never collide.
            moTimers(oData).Dispose()
            moTimers.Remove(oData)
        End SyncLock
    
    End Sub

    Public Sub InitializeResults(ByVal sProfileName As String) 'Used by the desktop to initialize and activate the Results database
        Const sFuncName As String = "InitializeResults"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            Dim oResultsDB As dao.Database = Nothing
            Dim oResultsDir As IO.DirectoryInfo = New IO.DirectoryInfo(AppPath & "\Results\")
            Dim oResultsDBFile As IO.FileInfo = New IO.FileInfo(AppPath & "\Results\" & sProfileName & ".otr")

            ' Closes any results database already held before the file is created or opened.
            Call SetDBResults(Nothing)

            If Not oResultsDir.Exists Then oResultsDir.Create()
            'But we need to create the database 
            Try
                If Not oResultsDBFile.Exists Then
                    ' A new file is created and checked with the flag True; an existing one is
                    ' opened and checked with False.
                    oResultsDB = goDBEngine.CreateDatabase(oResultsDBFile.FullName, ";LANGID=0x0409;CP=1252;COUNTRY=0")
                    CheckResultsVersion(oResultsDB, oResultsDBFile, True)
                Else
                    oResultsDB = goDBEngine.OpenDatabase(oResultsDBFile.FullName, False, False)
                    CheckResultsVersion(oResultsDB, oResultsDBFile, False)
                End If

                Call InitializeResultsInternal(sProfileName, oResultsDB)
            Catch
                ' On failure the database opened here is closed before rethrowing, so only a
                ' completely set up database reaches SetDBResults.
                If oResultsDB IsNot Nothing Then oResultsDB.Close()
                Throw
            End Try

            ' Ownership of the open database passes to SetDBResults, which closes it when it is
            ' next replaced.
            Call SetDBResults(oResultsDB)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub

    Public Sub DeleteResults(ByVal sProfileName As String)
        Const sFuncName As String = "DeleteResults"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            Dim oResultsDBFile As IO.FileInfo = New IO.FileInfo(AppPath & "\Results\" & sProfileName & ".otr")
            ' Only the file is removed; the database and condition manager held through
            ' SetDBResults are left as they are.
            If oResultsDBFile.Exists Then oResultsDBFile.Delete()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub

    Public Sub InitializeResultsDSS(ByVal sProfileName As String, ByVal bForce As Boolean)  'Used by the desktop to initialize and activate the DSS Results database
        Const sFuncName As String = "InitializeResultsDSS"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            Dim oResultsDB As dao.Database
            Dim oResultsDir As IO.DirectoryInfo = New IO.DirectoryInfo(AppPath & "\Results\")
            Dim oResultsDBFile As IO.FileInfo = New IO.FileInfo(AppPath & "\Results\" & sProfileName & "_DSS.otr")

            ' Unless bForce is set, an existing DSS database is kept and nothing is reopened.
            If Not bForce Then
                If goDBResultsDSS() IsNot Nothing Then Exit Sub
            End If

            ' Same steps as InitializeResults, but for the "<profile>_DSS.otr" file and the DSS
            ' slot.
            Call SetDBResultsDSS(Nothing)

            If Not oResultsDir.Exists Then oResultsDir.Create()
            'But we need to create the database 
            If Not oResultsDBFile.Exists Then
                oResultsDB = goDBEngine.CreateDatabase(oResultsDBFile.FullName, ";LANGID=0x0409;CP=1252;COUNTRY=0")
                CheckResultsVersion(oResultsDB, oResultsDBFile, True)
            Else
                oResultsDB = goDBEngine.OpenDatabase(oResultsDBFile.FullName, False, False)
                CheckResultsVersion(oResultsDB, oResultsDBFile, False)
            End If

            Call InitializeResultsInternal(sProfileName, oResultsDB)

            Call SetDBResultsDSS(oResultsDB)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub

    Public Sub DeleteResultsDSS(ByVal sProfileName As String)
        Const sFuncName As String = "DeleteResultsDSS"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            ' Removes the DSS file only; the database held through SetDBResultsDSS is untouched.
            Dim oResultsDBFile As IO.FileInfo = New IO.FileInfo(AppPath & "\Results\" & sProfileName & "_DSS.otr")
            If oResultsDBFile.Exists Then oResultsDBFile.Delete()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub

    ''' <summary>
    ''' Creates any missing results tables, then sets up the query definitions on every call,
    ''' whether the tables were new or not.
    ''' </summary>
    Private Sub InitializeResultsInternal(ByVal sProfileName As String, ByVal oResultsDB As dao.Database)
        If Not DAOTableExists(oResultsDB, SYMBOL_INFO_TABLE) Then
            Call CreateSymbolInfoTable(oResultsDB)
        End If
        If Not DAOTableExists(oResultsDB, CONDITION_INFO_TABLE) Then
            Call CreateConditionInfoTable(oResultsDB)
        End If
        If Not DAOTableExists(oResultsDB, PATTERN_ANALYSIS_TABLE) Then
            Call CreatePatternAnalysisTable(oResultsDB)
        End If
        If Not DAOTableExists(oResultsDB, PATTERN_RESULTS_TABLE) Then
            Call CreatePatternResultsTable(oResultsDB)
        End If
        ' The strategy finder table is made only for that one profile, compared
        ' case-insensitively; And evaluates the table check for every profile.
        If StrComp(sProfileName, HOT_STRATEGY_FINDER_PROFILE, vbTextCompare) = 0 And Not DAOTableExists(oResultsDB, STRATEGY_FINDER_RESULTS_TABLE) Then
            Call CreateStrategyFinderResultsTable(oResultsDB)
        End If

        ' Query definitions are set up for symbol info, condition info and pattern analysis, but
        ' not for pattern results or strategy finder results.
        Call SetupSymbolInfoQueryDefs(oResultsDB)
        Call SetupConditionInfoQueryDefs(oResultsDB)
        Call SetupPatternAnalysisQueryDefs(oResultsDB)
    End Sub

    Public Sub SetAppPath(ByVal sPath As String)
        Const sFuncName As String = "SetAppPath"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            ' Stores the path module-wide; the results methods append "\Results\" to it directly.
            modAppUtils.AppPath = sPath
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub
    
    Public ReadOnly Property AppPath() As String
        Get
            Const sFuncName As String = "AppPath"
            Dim nFileNumber As Integer
            Dim sNativeStackInfo As String
    
            sNativeStackInfo = String.Empty
    
            Try
                ' Reads the value SetAppPath stored; it is the base for every results file path in
                ' this class.
                AppPath = modAppUtils.AppPath
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
            End Try
    
        End Get
    End Property

    <CLSCompliant(False)> _
    Public Sub SetDBEngine(ByVal oDBEngine As dao.DBEngine)
        Const sFuncName As String = "SetDBEngine"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            ' Keeps the DAO engine passed in the class field.
            moDBEngine = oDBEngine
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub

    <CLSCompliant(False)> _
    Public Sub SetDBResults(ByVal oDBResults As dao.Database)
        Const sFuncName As String = "SetDBResults"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            ' The previous database is closed before being replaced, so callers must not keep
            ' using it afterwards.
            If moDBResults IsNot Nothing Then moDBResults.Close()

            moDBResults = oDBResults
            ' A new condition manager is built on every call, including when Nothing is passed to
            ' clear the slot.
            moConditionsMgr = New CConditionManager(moDBResults)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub

    <CLSCompliant(False)> _
    Public Sub SetDBResultsDSS(ByVal oDBResultsDSS As dao.Database)
        Const sFuncName As String = "SetDBResultsDSS"
        Dim nFileNumber As Integer
        Dim sNativeStackInfo As String
    
        sNativeStackInfo = String.Empty
    
        Try
            ' Same close-then-replace order as SetDBResults, for the DSS database and its
            ' condition manager.
            If moDBResultsDSS IsNot Nothing Then moDBResultsDSS.Close()

            moDBResultsDSS = oDBResultsDSS
            moConditionsMgrDSS = New CConditionManager(moDBResultsDSS)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    
    End Sub

    ''' <summary>
    ''' For each list table reported missing, creates the table and registers it in LISTS, then
    ''' stamps the VERSION table.
    ''' </summary>
    Private Sub UpgradeVTTablesPR2009R1(ByVal oConn As Connection)
        Dim sTables() As String = Nothing
        Dim i As Integer

        CheckVTListsMissingTables(oConn, sTables)
        If sTables.Length > 0 Then
            For i = 0 To sTables.Length - 1
                ' Any name containing "Commodities" (case-sensitive) is left for other code and
                ' neither created nor listed.
                If sTables(i).IndexOf("Commodities") > -1 Then Continue For
                CreateVTFundsIndexesTable(oConn, sTables(i))
                UpdateSymbols32ListsTable(oConn, sTables(i))
            Next i
        End If
        ' The version stamp is written even when no tables were missing.
        oConn.Execute("UPDATE [VERSION] SET [NUMBER] = 'VT11PR3F_2'")
    End Sub

    ''' <summary>
    ''' Adds one LISTS row for the given table, taking the first free SortOrder gap or else the next
    ''' number after the last row.
    ''' </summary>
    Private Sub UpdateSymbols32ListsTable(ByVal oConn As Connection, ByVal sTableName As String)
        Dim nSortOrder As Integer
        Dim nPrevSortOrder As Integer
        Dim nDiff As Integer
        Dim rs As Recordset
        Dim sTName As String
        Dim sSQL As String

        rs = New Recordset
        nPrevSortOrder = 0
        nDiff = 0

        ' Rows are read in SortOrder so gaps can be found between neighbours.
        rs.Open("SELECT * FROM LISTS ORDER BY SortOrder", oConn, CursorTypeEnum.adOpenDynamic)
        While Not rs.EOF
            sTName = CStr(rs.Fields("TableName").Value)
            If StrComp(sTName, "Stocks", vbTextCompare) = 0 Then
                ' The "Stocks" row sets the previous SortOrder but is not itself checked for a
                ' gap.
                nPrevSortOrder = CInt(rs.Fields("SortOrder").Value)
                rs.MoveNext()
            ElseIf StrComp(sTName, sTableName, vbTextCompare) = 0 Then
                rs.Close()
                Return
            Else
                nSortOrder = CInt(rs.Fields("SortOrder").Value)
                ' A gap of two or more after a positive previous value ends the scan: with
                ' SortOrders 1, 2, 5 the gap 5 − 2 = 3 is found.
                If nPrevSortOrder > 0 Then
                    If nSortOrder - nPrevSortOrder >= 2 Then
                        nDiff = nSortOrder - nPrevSortOrder
                        Exit While
                    End If
                End If
                nPrevSortOrder = nSortOrder
                rs.MoveNext()
            End If
        End While
        rs.Close()

        ' With no gap the new row goes after the last one read (1, 2, 3 gives 4, and an empty
        ' LISTS gives 1); with a gap it goes right after its lower side (1, 2, 5 gives 3).
        If nDiff = 0 Then
            nDiff = nSortOrder + 1
        Else
            nDiff = nPrevSortOrder + 1
        End If

        sSQL = "INSERT INTO [LISTS] (TableName, DisplayName, SortOrder) VALUES('"
        ' INDEXES, FUNDS_AL and FUNDS_MZ get values, matched case-insensitively; INDEXES keeps its
        ' table name as the display name, and table names go through SQLFixup before being placed
        ' in the literal.
        Select Case sTableName.ToUpper
            Case "INDEXES"
                sSQL &= SQLFixup(sTableName) & "', '" & SQLFixup(sTableName) & "', " & CStr(nDiff)
            Case "FUNDS_AL"
                sSQL &= SQLFixup(sTableName) & "', 'Funds (A-L)', " & CStr(nDiff)
            Case "FUNDS_MZ"
                sSQL &= SQLFixup(sTableName) & "', 'Funds (M-Z)', " & CStr(nDiff)
        End Select
        sSQL &= ")"
        oConn.Execute(sSQL)
    End Sub

End Class
