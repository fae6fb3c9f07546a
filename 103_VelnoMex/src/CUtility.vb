' Finds, counts, starts and ends Windows processes by executable name, keeps dated copies of the
' application log, and trims a suffix from strategy names. Every name-based process query
' (ProcessIsRunning, PrevInstance, NumInstances, ProcessID, KillInstance) goes through
' IterateProcesInstances, which walks the process list with a Toolhelp snapshot on Win32Windows
' platforms or with psapi calls on Win32NT. It counts name matches and returns the last matching
' process ID. Most public members wrap their work in a filtered Catch that logs only exceptions
' FilterNativeException accepts and then return the type's default value. SaveLogBackUp prunes old
' copies before it names and writes a new one.
Imports ZenveLor.modTable
Imports Microsoft.Win32
Imports dao

Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Threading
Imports System.IO
Imports ZenveLor.modGeneral
Imports ZenveLor.modOTError
Imports ZenveLor

Imports VelnoMex.modGeneral
Imports ADODB


<ComClass("0D2230F1-3833-405D-9E8B-93A5FA17D9D3", "19E2BDD2-FB80-46E9-A8D2-81DB897D6648")> _
Partial Public Class CUtility
    ''========================================================================
    '' PRIVATE : GENERAL CLASS-LEVEL DECLARATIONS
    ''========================================================================

    '' Table names
    Private Const CONDITION_INFO_TABLE As String = "ConditionInfo"
    Private Const SYMBOL_INFO_TABLE As String = "SymbolInfo"
    Private Const PATTERN_ANALYSIS_TABLE As String = "PatternAnalysis"
    Private Const PATTERN_RESULTS_TABLE As String = "PatternResults"
    Private Const STRATEGY_FINDER_RESULTS_TABLE As String = "StrategyFinderResults"
    Private Const HOT_STRATEGY_FINDER_PROFILE As String = "StrategyFinder"

    '' PlaySound flags
    Private Const SND_ASYNC As Int32 = &H1
    Private Const SND_NODEFAULT As Int32 = &H2
    Private Const SND_FILENAME As Int32 = &H20000

    '' Log files
    Private Const LOGFILEFORMAT As String = "yyMMdd_HHmmss"

    Private Const CUR_VT_SYM32_VERSION As String = "VT11PR3F_2"

    '' Misc objects
    Private ReadOnly moTimers As New Dictionary(Of CCallbackData, Threading.Timer) ' DelayCall's timers that have not fired, by their data

    '' VelmeVik Lists
    Private masVTListTables() As String

    '' Table for Groups
    Private moGroups As List(Of String)

    '' Table for Removed Groups
    Private msRemovedGroups() As String

    '' Table for Removed TimeFrames
    Private msRemovedTimeFrames() As String

    '' Table for TimeFrames
    Private moTimeFrames As SortedList(Of String, CPeriod)

    '' Table for caching of GAsignals values
    Private mcolGASignalsCache As New Dictionary(Of String, CGASignals)

#Region " API DECLARATIONS "

    ' ''============================================================================================
    ' '' VARIOUS KERNEL32 API CONSTANT AND FUNCTIONS, AND GENERAL API FOR WINDOWS SHELL MANAGEMENT

    Private Const SW_SHOW As Int32 = 5
    Private Const SW_RESTORE As Int32 = 9
    ''' <summary>
    ''' Used as the character length of the name buffers that the Toolhelp and psapi calls fill in
    ''' IterateProcesInstances.
    ''' </summary>
    Private Const MAX_PATH As Int32 = 260

    '' - play a sound file
    Private Declare Function PlaySoundDLL Lib "Winmm.dll" Alias "PlaySound" (ByVal sPath As String, _
        ByVal hModule As Integer, ByVal nFlags As Integer) As Boolean

    '' - get the thread that created a window
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal _
        hWnd As Integer, ByVal lpdwProcessId As Integer) As Integer

    '' - attaches the input processing mechanism of one thread to that of another thread
    Private Declare Function AttachThreadInput Lib "user32" (ByVal idAttach As Integer, ByVal _
        idAttachTo As Integer, ByVal fAttach As Integer) As Integer

    '' - allows application to get Handle of the window that has the keyboard focus
    Private Declare Function GetForegroundWindow Lib "user32" () As Integer

    '' - bring a window to the foreground
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal _
        hWnd As Integer) As Integer

    '' - If a window is minimized
    Private Declare Function IsIconic Lib "user32" (ByVal hWnd As Integer) As Integer

    '' - set window style
    Private Declare Function ShowWindow Lib "user32" (ByVal hWnd As Integer, ByVal _
        nCmdShow As Integer) As Integer


    ''' <summary>
    ''' Fills the entry with the snapshot's first process and returns nonzero while there are
    ''' entries left. The caller must set dwSize beforehand.
    ''' </summary>
    Private Declare Function Process32First Lib "kernel32" (ByVal hSnapshot As Integer, _
       ByRef lppe As PROCESSENTRY32) As Integer

    Private Declare Function Process32Next Lib "kernel32" (ByVal hSnapshot As Integer, _
        ByRef lppe As PROCESSENTRY32) As Integer

    '' OPEN PROCESS

    Private Declare Function OpenProcess Lib "Kernel32.dll" (ByVal dwDesiredAccessas As Integer, _
    ByVal bInheritHandle As Integer, ByVal dwProcId As Integer) As Integer

    ''' <summary>
    ''' SYNCHRONIZE and PROCESS_TERMINATE are the access rights KillProcess asks for. The query and
    ''' read rights below are what the module lookup in IterateProcesInstances needs.
    ''' </summary>
    Private Const SYNCHRONIZE As Int32 = &H100000
    Private Const PROCESS_TERMINATE As Int32 = (&H1)
    Private Const PROCESS_QUERY_INFORMATION As Int32 = (&H400)
    Private Const PROCESS_VM_READ As Int32 = (&H10)
    Private Const TH32CS_SNAPPROCESS As Int32 = (&H2)

    '' API function to create a new process and it's primary thread
    Private Declare Function CreateProcess Lib "Kernel32.dll" Alias "CreateProcessA" _
        (ByVal lpApplicationName As String, _
        ByVal lpCommandLine As String, _
        ByRef lpProcessAttributes As SECURITY_ATTRIBUTES, _
        ByRef lpThreadAttributes As SECURITY_ATTRIBUTES, _
        ByVal bInheritHandles As Boolean, _
        ByVal dwCreationFlags As UInt32, _
        ByVal lpEnvironment As IntPtr, _
        ByVal lpCurrentDirectory As String, _
        ByRef lpStartupInfo As STARTUPINFO, _
        ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean

    ''' <summary>
    ''' Receives the first array element ByRef so the whole Integer array acts as the output buffer.
    ''' cbNeeded returns the number of bytes actually written, not the size a complete list would
    ''' need.
    ''' </summary>
    Private Declare Function EnumProcesses Lib "Psapi.dll" _
        (ByRef lpidProcess As Integer, _
        ByVal cb As Integer, _
        ByRef cbNeeded As Integer) As Integer


    ''' <summary>
    ''' ANSI variant: writes the module path into the preallocated string and returns the number of
    ''' characters copied, or 0 on failure.
    ''' </summary>
    Private Declare Function GetModuleFileNameExA Lib "Psapi.dll" _
        (ByVal hProcess As Integer, _
        ByVal hModule As Integer, _
        ByVal ModuleName As String, _
        ByVal nSize As Integer) As Integer


    ''' <summary>
    ''' Only the first handle it returns is used; that handle is the process's executable module.
    ''' </summary>
    Private Declare Function EnumProcessModules Lib "Psapi.dll" _
        (ByVal hProcess As Integer, _
        ByRef lphModule As Integer, _
        ByVal cb As Integer, _
        ByRef cbNeeded As Integer) As Integer


    Private Declare Function CreateToolhelp32Snapshot Lib "kernel32" _
        (ByVal dwFlags As Integer, _
        ByVal th32ProcessID As Integer) As Integer


    Private Declare Function CloseHandle Lib "Kernel32.dll" _
      (ByVal hObject As Integer) As Integer


    Private Declare Function TerminateProcess Lib "Kernel32.dll" _
        (ByVal hObject As Integer, _
        ByVal nExitCode As Integer) As Integer

    '' - system time
    <DllImport("kernel32.dll", EntryPoint:="GetSystemTime")> _
    Private Shared Sub GetSystemTime(ByRef lpSystemTime As SYSTEMTIME)
    End Sub

    <DllImport("kernel32.dll", EntryPoint:="SetSystemTime")> _
    Private Shared Function SetSystemTime(ByRef lpSystemTime As SYSTEMTIME) As UInt32
    End Function

    '' - shell execute
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" _
        (ByVal hWnd As Integer, _
        ByVal lpOperation As String, _
        ByVal lpFile As String, _
        ByVal lpParameters As String, _
        ByVal lpDirectory As String, _
        ByVal nShowCmd As Integer) As Integer

    '' ============================================================================================
#End Region

    ''' <summary>
    ''' A COM-registered class needs a public parameterless constructor, so this one is kept even
    ''' though it adds nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shared counterpart of ProcessIsRunning, for callers without an instance. It returns True
    ''' when at least one process with the given name (no extension) exists.
    ''' </summary>
    Public Shared Function ProcessIsRunningShared(ByVal sProcessName As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            Return NumInstances(sProcessName) > 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Function ProcessIsRunning(ByVal sProcessName As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            Return NumInstances(sProcessName) > 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the .NET Process class instead of the Win32 walk. The inner Try turns any failure into
    ''' False and logs nStep, where 1 means the lookup itself threw. Because of that, the outer
    ''' filtered Catch only sees errors raised while logging.
    ''' </summary>
    Public Function ProcessIsRunningNET(ByVal sProcessName As String) As Boolean
        Dim nStep As Integer
        Dim sNativeStack As String = String.Empty
        Try
            Try
                nStep = 1
                Dim aoProcesses() As Process = Process.GetProcessesByName(sProcessName)
                nStep = 2
                If aoProcesses Is Nothing Then
                    Return False
                End If
                Return aoProcesses.Length > 0
            Catch exStep As Exception
                Log("ProcessIsRunning, Step=" & CStr(nStep) & vbCrLf & exStep.ToString())
                Return False
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Precondition: asProcessName holds at least nNumProcesses names. abRunning is reallocated to
    ''' exactly that length. Example: names {"a","b"} with only b running gives abRunning = {False,
    ''' True} and returns True. A count of 0 gives an empty array and False.
    ''' </summary>
    Public Function AnyProcessIsRunning(ByVal asProcessName() As String, ByVal nNumProcesses As Integer, ByRef abRunning() As Boolean) As Boolean
        Dim sNativeStack As String = String.Empty
        Dim bAnyRunning As Boolean
        Try
            ReDim abRunning(nNumProcesses - 1)
            For i As Integer = 0 To nNumProcesses - 1
                abRunning(i) = ProcessIsRunning(asProcessName(i))
                bAnyRunning = bAnyRunning Or abRunning(i)
            Next
            Return bAnyRunning
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The threshold is 1 rather than 0 because the calling process is itself counted among the
    ''' instances of its own name.
    ''' </summary>
    Public Function PrevInstance() As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            If NumInstances(Process.GetCurrentProcess().ProcessName) > 1 Then
                Return True
            End If
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Launches the program through CreateProcess with default attributes, no inherited handles, no
    ''' creation flags and the parent's environment (IntPtr.Zero). It returns as soon as the process
    ''' is created and does not wait for it.
    ''' </summary>
    Public Shared Function StartInstance(ByVal sPath As String, ByVal sCommandLine As String, ByVal sWorkingDirectory As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Dim tProcessAttributes As SECURITY_ATTRIBUTES
        Dim tProcessInfo As PROCESS_INFORMATION
        Dim tThreadAttributes As SECURITY_ATTRIBUTES
        Dim tStartupInfo As STARTUPINFO
        Try
            ' CreateProcess reads nLength to learn the structure size, so both attribute blocks
            ' get their marshalled size before the call.
            tProcessAttributes.nLength = Marshal.SizeOf(tProcessAttributes)
            tThreadAttributes.nLength = Marshal.SizeOf(tThreadAttributes)
            Return CreateProcess(sPath, sCommandLine, tProcessAttributes, tThreadAttributes, False, 0, IntPtr.Zero, sWorkingDirectory, tStartupInfo, tProcessInfo)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Deletes "VT_" backups older than 30 days by comparing file names as strings. The
    ''' yyMMdd_HHmmss stamp has fixed two-digit fields ordered from year down to second, so an
    ''' earlier stamp sorts lower. It is called only from SaveLogBackUp.
    ''' </summary>
    Private Sub CleanOldLogs()
        Dim asFiles() As String
        Dim dOldest As Date = Now.AddDays(-30)
        Dim i As Integer
        Dim sOldest As String = String.Format("{0:" & LOGFILEFORMAT & "}", dOldest)
        If Not Directory.Exists(AppPath & "\LOGS") Then
            Exit Sub
        End If
        asFiles = Directory.GetFiles(AppPath & "\LOGS")
        Dim sFile As String
        For i = 0 To asFiles.Length - 1
            sFile = Path.GetFileName(asFiles(i))
            ' A name equal to the cutoff plus ".log" compares higher than the bare cutoff string,
            ' so a file from exactly that second is kept.
            If sFile.StartsWith("VT_") AndAlso sFile < "VT_" & sOldest Then
                File.Delete(asFiles(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prunes first so the new copy can never be removed in the same call. File.Copy does not
    ''' overwrite, so an existing target name makes it throw.
    ''' </summary>
    Public Sub SaveLogBackUp()
        Dim sNativeStack As String = String.Empty
        Try
            CleanOldLogs()
            Dim sFileName As String = CreateUniqueLogFileName()
            File.Copy(AppPath & "\VelmeVik.log", AppPath & "\logs\" & sFileName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Ensures the logs folder exists and builds a name stamped to the second. On a clash it tries
    ''' a single "_1" variant and does not check that one, so a third backup in the same second
    ''' returns a name that already exists.
    ''' </summary>
    Private Function CreateUniqueLogFileName() As String
        If Not Directory.Exists(AppPath & "\Logs") Then
            Directory.CreateDirectory(AppPath & "\logs")
        End If
        Dim sTimeStamp As String = String.Format("{0:" & LOGFILEFORMAT & "}", Now)
        Dim sFileName As String = "VT_" & sTimeStamp & ".log"
        If File.Exists(AppPath & "\logs\" & sFileName) Then
            sTimeStamp &= "_1"
            sFileName = "VT_" & sTimeStamp & ".log"
        End If
        Return sFileName
    End Function

    ''' <summary>
    ''' True only when two or more processes share the given name. Use it for a process other than
    ''' the caller, where one instance is not already implied.
    ''' </summary>
    Public Function PrevInstance(ByVal sProcessName As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            If NumInstances(sProcessName) > 1 Then
                Return True
            End If
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' UBound of the matching process array is its length minus one. One process (the caller
    ''' itself) gives 0 and False; two give 1 and True.
    ''' </summary>
    Public Function PrevInstanceNET() As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            If UBound(Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName), 1) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Opens the process with terminate rights and ends it with exit code 0. The handle is closed
    ''' whether or not termination succeeded, and the close result is ignored. An ID of 0, or an
    ''' OpenProcess failure such as denied access, returns False.
    ''' </summary>
    Private Shared Function KillProcess(ByVal nProcessID As Integer) As Boolean
        If nProcessID = 0 Then
            Return False
        End If
        Dim bResult As Boolean
        Dim hProcess As Integer = OpenProcess(SYNCHRONIZE Or PROCESS_TERMINATE, 0, nProcessID)
        If hProcess = 0 Then
            Return False
        End If
        Dim nRet As Integer = TerminateProcess(hProcess, 0)
        bResult = Not (nRet = 0)
        nRet = CloseHandle(hProcess)
        Return bResult
    End Function

    ''' <summary>
    ''' Ends only one process, the last match found by the enumeration, even when several instances
    ''' are running. If enumeration fails, its count is reset to 0, so this returns False.
    ''' </summary>
    Public Shared Function KillInstance(ByVal sProcessName As String) As Boolean
        Dim nNumInstances As Integer
        Dim sNativeStack As String = String.Empty
        Try
            Dim nProcessID As Integer = IterateProcesInstances(sProcessName, nNumInstances)
            If nNumInstances = 0 Then
                Return False
            End If
            Return KillProcess(nProcessID)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Shared Function NumInstances(ByVal sProcessName As String) As Integer
        Dim sNativeStack As String = String.Empty
        Dim nNumInstances As Integer
        Try
            IterateProcesInstances(sProcessName, nNumInstances)
            Return nNumInstances
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the last matching process, or 0 when none match.
    ''' </summary>
    Public Shared Function ProcessID(ByVal sProcessName As String) As Integer
        Dim sNativeStack As String = String.Empty
        Dim nNumInstances As Integer
        Try
            Return IterateProcesInstances(sProcessName, nNumInstances)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the last process whose executable name, without extension and ignoring
    ''' case, equals sProcessName. The match count comes back through nNumInstances. On any failure
    ''' the count is reset to 0 and the error is logged along with the last nStep reached.
    ''' </summary>
    Private Shared Function IterateProcesInstances(ByVal sProcessName As String, ByRef nNumInstances As Integer) As Integer
        Dim nProcessID As Integer
        Dim nStep As Integer
        Dim tEntry As PROCESSENTRY32
        Dim anModules(500) As Integer
        nNumInstances = 0
        Dim anProcessIDs() As Integer
        Dim nBufferSize As Integer
        Dim nBytesNeeded As Integer
        Dim hProcess As Integer
        Dim hSnapshot As Integer
        Dim nMore As Integer
        Dim i As Integer
        Dim nNumProcesses As Integer
        Dim nRet As Integer
        Dim sModuleName As String
        Dim sName As String
        Try
            Select Case Environment.OSVersion.Platform
                Case PlatformID.Win32Windows
                    nStep = 1
                    ' A snapshot handle of 0 is treated as failure and sent to the outer Catch as
                    ' an ApplicationException.
                    hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)
                    If hSnapshot = 0 Then
                        Throw New ApplicationException("CreateToolhelp32Snapshot failed.")
                    End If
                    nStep = 2
                    tEntry.sExeFile = New String(ChrW(0), MAX_PATH)
                    ' dwSize must be set before Process32First. It is the structure's length with
                    ' a 4-byte slot swapped for MAX_PATH characters.
                    tEntry.dwSize = Len(tEntry) - 4 + MAX_PATH
                    nMore = Process32First(hSnapshot, tEntry)
                    Do While nMore <> 0
                        nStep = 3
                        sName = tEntry.sExeFile
                        ' Entries whose name contains characters that Path methods reject are
                        ' skipped rather than allowed to throw out of the loop.
                        If sName.IndexOfAny(Path.GetInvalidPathChars()) < 0 Then
                            sName = Path.GetFileNameWithoutExtension(sName)
                            ' Names are compared without extension and ignoring case, so "App"
                            ' matches "app.exe". Each match overwrites nProcessID, which leaves
                            ' the last one found.
                            If String.Compare(sName, sProcessName, True) = 0 Then
                                nNumInstances += 1
                                nProcessID = tEntry.th32ProcessID
                            End If
                        End If
                        nStep = 4
                        ' The name buffer is refilled with nulls before each Process32Next call,
                        ' so nothing from a longer previous name remains.
                        tEntry.sExeFile = New String(ChrW(0), MAX_PATH)
                        nMore = Process32Next(hSnapshot, tEntry)
                    Loop
                    nStep = 5
                    CloseHandle(hSnapshot)

                Case PlatformID.Win32NT
                    ReDim anProcessIDs(-1)
                    nStep = 6
                    ' Buffer growth loop: nBytesNeeded starts above nBufferSize to force a first
                    ' pass of 256 bytes (64 IDs). If EnumProcesses fills the buffer exactly (256
                    ' of 256 bytes), the list may be truncated, so the loop doubles to 512 and
                    ' retries. A reply of, say, 200 bytes ends it.
                    nBufferSize = 128
                    nBytesNeeded = 256
                    Do While nBufferSize <= nBytesNeeded
                        nBufferSize = nBufferSize * 2
                        ' Len(New Integer) is 4, so a 256-byte buffer gives indices 0 to 63.
                        ReDim anProcessIDs(nBufferSize \ Len(New Integer) - 1)
                        nRet = EnumProcesses(anProcessIDs(0), nBufferSize, nBytesNeeded)
                        nStep = 7
                        If nRet = 0 Then
                            Throw New ApplicationException("EnumProcesses failed.")
                        End If
                    Loop
                    nStep = 8
                    ' Converts the bytes written into a count of process IDs, 4 bytes each.
                    nNumProcesses = nBytesNeeded \ 4
                    For i = 0 To nNumProcesses - 1
                        nStep = 9
                        ' Processes that refuse query or read access return a 0 handle and are
                        ' skipped without counting.
                        hProcess = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, 0, anProcessIDs(i))
                        If hProcess <> 0 Then
                            nStep = 10
                            ' nBytesNeeded is overwritten here, but nNumProcesses has already been
                            ' taken from it, so the For bound is unaffected.
                            nRet = EnumProcessModules(hProcess, anModules(0), anModules.Length * Len(New Integer), nBytesNeeded)
                            If nRet <> 0 Then
                                sModuleName = New String(ChrW(0), MAX_PATH)
                                nStep = 12
                                ' A 0 return closes the handle and throws. That aborts the whole
                                ' enumeration, and the outer Catch resets the count to 0.
                                nRet = GetModuleFileNameExA(hProcess, anModules(0), sModuleName, sModuleName.Length)
                                If nRet = 0 Then
                                    CloseHandle(hProcess)
                                    Throw New ApplicationException("GetModuleFileNameEx failed.")
                                End If
                                nStep = 13
                                ' Keeps only the characters actually copied and drops the null
                                ' padding.
                                sModuleName = Left(sModuleName, nRet)
                                If sModuleName.IndexOfAny(Path.GetInvalidPathChars()) < 0 Then
                                    sName = Path.GetFileNameWithoutExtension(sModuleName)
                                    If String.Compare(sName, sProcessName, True) = 0 Then
                                        nNumInstances += 1
                                        nProcessID = anProcessIDs(i)
                                    End If
                                End If
                            End If
                            nStep = 14
                            CloseHandle(hProcess)
                        End If
                    Next

                ' Platforms other than Win32Windows and Win32NT end in the generic Catch, which
                ' gives a count of 0 and a log entry.
                Case Else
                    Throw New ApplicationException("Operating System does not support this functionality.")
            End Select
        Catch exAbort As ThreadAbortException
            nNumInstances = 0
        Catch ex As Exception
            nNumInstances = 0
            Log("NumInstances, OS={0}, Step={1}{2}{3}", Environment.OSVersion.ToString(), nStep, vbCrLf, ex.ToString())
        End Try
        Return nProcessID
    End Function

    ''' <summary>
    ''' Each character of sSeparators is a separate delimiter. Split("a,b;c", ",;") gives
    ''' {"a","b","c"}, and adjacent delimiters produce empty entries.
    ''' </summary>
    Public Function Split(ByVal sString As String, ByVal sSeparators As String) As String()
        Dim sNativeStack As String = String.Empty
        Try
            Return sString.Split(sSeparators.ToCharArray())
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Function CleanStrategyName(ByVal sStrategyName As String) As String
        Dim sNativeStack As String = String.Empty
        Try
            Return CleanStrategyNameEx(sStrategyName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Removes everything from the last " (+" in the name onward by searching the reversed string.
    ''' Example: "Alpha (+2)" reverses to ")2+( ahplA", the match is at position 3, Mid from 6 gives
    ''' "ahplA", and reversing back gives "Alpha". Nothing, empty strings and names without the
    ''' marker come back unchanged.
    ''' </summary>
    Public Shared Function CleanStrategyNameEx(ByVal sStrategyName As String) As String
        Dim sNativeStack As String = String.Empty
        Try
            If sStrategyName Is Nothing OrElse sStrategyName.Length = 0 Then
                Return sStrategyName
            End If
            sStrategyName = StrReverse(sStrategyName)
            Dim nPos As Integer = InStr(1, sStrategyName, "+( ", CompareMethod.Text)
            If nPos > 0 Then
                sStrategyName = StrReverse(Mid(sStrategyName, nPos + 3))
            Else
                sStrategyName = StrReverse(sStrategyName)
            End If
            Return sStrategyName
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
End Class
