' Entry point and driver for the Data Maintenance run. Main sets up paths, logging and globals,
' refuses a second instance, seeds the log from the main application's log, and starts MainThread.
' MainThread waits for the configured concurrent processes to exit, then queues the history update
' and database compaction jobs in CThreadPool at idle priority. It polls them through
' WaitCheckExit until they finish, the session ends, or a concurrent process appears. The shared
' flags mbShutdown and mbSafeExit coordinate the run with the session-ending handlers, and the
' final outcome is logged or handed to NSQA.exe for submission.
Imports System.IO
Imports ZenveLor
Imports QuariVex
Imports VelnoMex
Imports VTVBA110
Imports Microsoft.Win32
Imports System.Threading
Imports System.Diagnostics
Imports System.Text
Imports System.Runtime.InteropServices

Module modPrilaVikMaintenance

    ' Private members
    Private moMainThread As CThread
    Private moPrilaVikLib As New QuariVex.CNSDataLib
    Private moBaseLib As New ZenveLor.CBaseLib
    Private moUtils As New CUtility

    ' The country whose OmniData databases the jobs maintain.
    Friend Const gsUS As String = "US"

    ''' <summary>
    ''' Log file path relative to AppPath, read from the "Settings" section with a default under
    ''' Logs.
    ''' </summary>
    Private msLogFile As String
    Private msDalrizaIni As String
    ''' <summary>
    ''' Set by either session event handler; WaitCheckExit polls it to stop waiting and MainThread
    ''' uses it to log an interrupted run.
    ''' </summary>
    Private mbShutdown As Boolean
    ''' <summary>
    ''' Set only after the pool and library are terminated; OnShuttingdown holds the session end
    ''' until it becomes True.
    ''' </summary>
    Private mbSafeExit As Boolean

    <STAThread()> _
    Sub Main()
        ' When the executable sits in a "dlls" folder, the parent folder becomes the app path,
        ' e.g. C:\App\dlls becomes C:\App.
        Dim sAppPath As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        If System.IO.Path.GetFileName(sAppPath).ToLower() = "dlls" Then
            sAppPath = System.IO.Path.GetDirectoryName(sAppPath)
        End If

        moUtils.SetAppPath(sAppPath)

        msLogFile = CAppConfig.GetString("Settings", "LogFile", "Logs\OMNIDATA.LOG")

        modOTError.InitError(AppPath, msLogFile)
        LogHeader("Customer: " & vbTab & vbTab & "N/A (Cust# N/A)")

        ' These flags are set before any library is initialized below.
        SilentReport = True
        Standalone = True

        goGlobals = New CGlobals()
        goGlobals.OmniDataSplitAdjustment = True
        goGlobals.OmniDataDividendsAdjustment = True
        goGlobals.OmniDataDistributionsAdjustment = True

        Try
            msDalrizaIni = GetDalrizaIniFile()

            CFileLog.Initialize(AppPath, msLogFile)

            moBaseLib.InitError(AppPath, msLogFile, Nothing, Nothing)
            moPrilaVikLib.InitError(AppPath, msLogFile, True)
            VelnoMex.modUtility.InitError(AppPath, msLogFile)
            VTVBA110.modVBA.InitError(AppPath, msLogFile)

            Log("Starting Data Maintenance Process...")

            Dim sCommands() As String = _
                        System.Environment.GetCommandLineArgs()

            Dim bSilent As Boolean
            ' Only the first argument is checked, case-insensitively; MainThread parses the
            ' command line again on its own.
            If (sCommands.Length > 1 AndAlso (String.Compare(sCommands(1), "/Silent", True) = 0)) Then
                bSilent = True
            End If

            ' Exits before any thread or pool exists, so there is nothing to clean up.
            If moUtils.PrevInstance(modAppUtils.GetEXEName()) Then
                If bSilent Then
                    Log(modAppUtils.GetEXEName() & ": Another instance already running. Close the previous instance first.")
                Else
                    MsgBox("Another instance already running. Close the previous instance first.", MsgBoxStyle.Exclamation)
                End If
                Exit Sub
            End If

            Dim sMostRecentLogFileName As String = _
                    modAppUtils.AppPath & "\" & CAppConfig.GetString("Settings", "MainAppLogFile", "OT.LOG")

            ' Replaces this run's log with a copy of the main application's log, then trims it to
            ' its leading block through RemoveLogFileContent.
            If File.Exists(sMostRecentLogFileName) Then
                'Keep the most recent dalriza log from dalriza for logging before coming here
                'and use them along with this log file for tracing problem involved
                'data maintenance updating
                If File.Exists(AppPath & "\" & msLogFile) Then
                    File.Delete(AppPath & "\" & msLogFile)
                End If

                File.Copy(sMostRecentLogFileName, AppPath & "\" & msLogFile)
                RemoveLogFileContent()
            End If

            ' Main returns right after this; all maintenance work happens on this thread.
            moMainThread = New CThread("", "Data Maintenance", AddressOf MainThread, False)
            moMainThread.StartThread()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    Private Sub MainThread()
        Dim oException As System.Exception = Nothing
        Dim bSilent As Boolean
        Dim oUtility As New CUtility
        Dim nInst As Integer
        Dim sProcesses() As String
        Dim nNumProcesses As Integer

        Try
            AddHandler SystemEvents.SessionEnding, AddressOf OnShuttingdown
            AddHandler SystemEvents.SessionEnded, AddressOf OnShutdown

            ' How many concurent processes?
            Dim sCommands() As String = _
                        System.Environment.GetCommandLineArgs()

            If (sCommands.Length > 1 AndAlso (String.Compare(sCommands(1), "/Silent", True) = 0)) Then
                bSilent = True
            End If

            ' The list may include this executable's own name. Matching entries are removed by
            ' shifting later items left, so the wait below does not wait on itself.
            sProcesses = CAppConfig.GetStringArray("Settings", "ConcurrentProcess")
            nNumProcesses = sProcesses.Length

            For nInst = 0 To nNumProcesses - 1
                If (String.Compare(sProcesses(nInst), modAppUtils.GetEXEName(), True) = 0) Then
                    For iIndex As Integer = nInst To sProcesses.Length - 2
                        sProcesses(iIndex) = sProcesses(iIndex + 1)
                    Next
                    nNumProcesses = nNumProcesses - 1
                End If
            Next

            ' With no remaining entries this resizes to an empty array, and WaitProcesses then
            ' returns True at once.
            ReDim Preserve sProcesses(nNumProcesses - 1)

            ' A False return is a counted timeout; the sixth timeout in a row throws instead, and
            ' the outer Catch logs it.
            If WaitProcesses(sProcesses, TimeSpan.FromSeconds(60)) = False Then
                ' Something is stuck. Fail silently.
                Exit Sub
            End If

            Process.GetCurrentProcess().PriorityClass = ProcessPriorityClass.Idle

            'Set the bThreadsObeyForceUpdate flag to TRUE only if the OD path is the same as DALRIZA's one AND
            'that the ForceUpdate parameter is set in the INI
            Dim bForceUpdate As Boolean
            ' Any nonzero ForceUpdate value in the INI's Internal section forces the update.
            bForceUpdate = (LoadIntFromIni(msDalrizaIni, "Internal", "ForceUpdate", 0) <> 0)

            'Get the OmniData Path
            Dim sOmniDataPath As String
            sOmniDataPath = LoadStringFromIni(msDalrizaIni, "OmniData", "Path", GetDefaultOmniDataPath())

            ' Initialize
            moPrilaVikLib.Initialize(AppPath, sOmniDataPath, Nothing, Nothing, Nothing)

            ' Create and start threads
            CThreadPool.Initialize("", 300000)

            Try
                'The OD Update is REQUIRED for Statistical updates BECAUSE:
                'The new lightweight agents have been implemented so only
                'one file can be in the Updates folder at a time.
                CThreadPool.AddThread(New CUpdateHistory(sOmniDataPath, bSilent, bForceUpdate))
                CThreadPool.AddThread(New CCompactDatabase("Compact DB", False, bSilent))

                ' Returns when all pool threads are gone, a session end is seen, or a concurrent
                ' process starts running.
                WaitCheckExit(sProcesses)
            Finally
                Process.GetCurrentProcess().PriorityClass = ProcessPriorityClass.Normal

                ' Cleanup
                CThreadPool.Terminate()
                moPrilaVikLib.Terminate()
                ' Set only after termination, so a pending OnShuttingdown lets the session end
                ' only once cleanup is finished.
                mbSafeExit = True
                RemoveHandler SystemEvents.SessionEnding, AddressOf OnShuttingdown
                RemoveHandler SystemEvents.SessionEnded, AddressOf OnShutdown
            End Try

            ' A shutdown is reported first; otherwise the pool's last exception is unwrapped, and
            ' a user abort is logged without launching NSQA.exe.
            If mbShutdown = True Then
                Log("Data Maintenance Process interrupted: System Shutdown.")
            ElseIf CThreadPool.HasErrors Then
                oException = CNSException.GetInnerException(CThreadPool.LastException)
                If CNSException.IsNSException(oException, enuNSError.enuUserAbort) Then
                    Log("Data Maintenance Process Interrupted: User aborted the process.")
                Else
                    LogError(oException, CThreadPool.LastErrNumber, oException.Message, True)
                    ' Runs NSQA.exe from the app folder with the log file name, without waiting
                    ' for it to finish.
                    Shell(modAppUtils.AppPath & "\NSQA.exe /AutoSubmit /LogFile:" & msLogFile, AppWinStyle.NormalFocus, False, -1)
                End If
            Else
                Log("Data Maintenance Process done: No errors.")
            End If

        Catch ex As Exception
            CThreadPool.Terminate()
            moPrilaVikLib.Terminate()
            If CNSException.IsNSException(oException, enuNSError.enuUserAbort) Then
                Log("Data Maintenance Process Interrupted: User aborted the process.")
            Else
                LogError(ex, Err.Number, Err.Description, True)
                Shell(modAppUtils.AppPath & "\NSQA.exe /AutoSubmit /LogFile:" & msLogFile, AppWinStyle.NormalFocus, False, -1)
            End If
        End Try

        moMainThread.Dispose()
        moMainThread = Nothing

    End Sub

    ''' <summary>
    ''' Polls every 10 ms while CThreadPool still has threads. The first check is the shutdown flag,
    ''' then whether any listed process is running; either one ends the wait without stopping the
    ''' threads itself.
    ''' </summary>
    Private Sub WaitCheckExit(ByVal asProcesses() As String)
        Dim nInst As Integer
        Dim sProcessesRunning As String = Nothing

        While (CThreadPool.NumThreads > 0)

            If mbShutdown Then
                Log("Detected System Shudown. Exiting data maintenance process...")
                Exit While
            End If

            Dim abIsRunning() As Boolean

            ' Check if some other processes are running
            If moUtils.AnyProcessIsRunning(asProcesses, asProcesses.Length, abIsRunning) Then
                For nInst = 0 To asProcesses.Length - 1
                    If abIsRunning(nInst) Then
                        ' Builds a comma list with a trailing comma, e.g. "A.exe,B.exe," when both
                        ' are running.
                        sProcessesRunning = sProcessesRunning & asProcesses(nInst) & ","
                    End If
                Next nInst
                Log("Found concurent processes running: {0}. Exiting data maintenance process...", sProcessesRunning)
                Exit While
            End If

            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Loops until none of the listed processes is running. Each pass stops at the first process
    ''' still running and remembers its name for the log. The INI counter MaintenanceTimeouts tracks
    ''' consecutive timeouts across runs and is reset to 0 on success.
    ''' </summary>
    Private Function WaitProcesses(ByVal asProcesses() As String, ByVal nTimeout As TimeSpan) As Boolean
        Dim bResult As Boolean
        Dim bIsStillRunning As Boolean
        Dim nInst As Integer
        Dim dStartTime As Date
        Dim nNumTimeoutsInRow As Integer
        Dim sProcessesStillRunning As String = Nothing

        dStartTime = Now
        Do
            bIsStillRunning = False
            For nInst = 0 To asProcesses.Length - 1
                If moUtils.ProcessIsRunning(asProcesses(nInst)) Then
                    sProcessesStillRunning = asProcesses(nInst)
                    bIsStillRunning = True
                    Exit For
                Else
                    ' The pause is paid for each process found not running, so a list of n idle
                    ' processes costs about n times 100 ms per pass.
                    Thread.Sleep(100) ' Just in case the process just ended
                    Application.DoEvents()
                End If
            Next nInst
            If bIsStillRunning = False Then Exit Do
            ' With the stored counter at 0 through 4, the counter is incremented and saved and
            ' False is returned, e.g. 4 becomes 5. At 5 the counter is reset to 0 and an exception
            ' is thrown.
            If nTimeout < DateTime.Now.Subtract(dStartTime) Then
                nNumTimeoutsInRow = LoadIntFromIni(msDalrizaIni, "OmniData", "MaintenanceTimeouts", 0)
                If nNumTimeoutsInRow < 5 Then
                    nNumTimeoutsInRow = nNumTimeoutsInRow + 1
                    Log("Wait Processes timeout: {0} still running. Number of subsequent timeout failures so far={1}", sProcessesStillRunning, nNumTimeoutsInRow)
                    SaveIntToIni(msDalrizaIni, "OmniData", "MaintenanceTimeouts", nNumTimeoutsInRow)
                    Return False
                Else
                    SaveIntToIni(msDalrizaIni, "OmniData", "MaintenanceTimeouts", 0)
                    Throw New Exception(String.Format("Wait Processes timeout. {0} still running.", sProcessesStillRunning))
                End If
            End If
            Thread.Sleep(1)
            Application.DoEvents()
        Loop
        SaveIntToIni(msDalrizaIni, "OmniData", "MaintenanceTimeouts", 0)
        Return True
    End Function


    ''' <summary>
    ''' Handles the session ending on the system event thread. It sets mbShutdown so WaitCheckExit
    ''' stops, then blocks until MainThread sets mbSafeExit or the wait times out.
    ''' </summary>
    Private Sub OnShuttingdown(ByVal sender As Object, ByVal e As SessionEndingEventArgs)
        Dim sNativeErrorInfo As String = String.Empty

        Try
            mbShutdown = True
            Log("System Shutting Down. Waiting for a safe point to exit DataMaintenance...")

            ' Implement a wait so we cannot exit immediatly
            ' which would allow windows to go ahead and shutdown
            ' which could corrupt the IE control
            Dim timeCurrent As TimeSpan = New TimeSpan(Now.Ticks)

            While (True)
                If mbSafeExit = True Then
                    Log("System Shutting Down: Safe Exit Point Found.")
                    Exit Sub
                End If

                Dim timeNow As TimeSpan = New TimeSpan(Now.Ticks)

                ' Uses the whole-seconds part of the elapsed time, so the wait ends once 11
                ' seconds have passed, e.g. at 11.0 s but not at 10.9 s.
                If timeNow.Subtract(timeCurrent).Seconds > 10 Then
                    Log("System Shutting Down: Safe Exit Point Not Found (timeout).")
                    Exit Sub
                End If

                Thread.Sleep(1)
            End While
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub OnShutdown(ByVal sender As Object, ByVal e As SessionEndedEventArgs)
        Dim sNativeErrorInfo As String = String.Empty

        Try
            Log("System Shutdown.")
            ' Sets the same flag as OnShuttingdown, for the case where the session ends without
            ' that handler having run first.
            mbShutdown = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Strips trailing characters until the path ends with a separator, then appends OmniData. For
    ''' example, C:\Prog\Dalriza becomes C:\Prog\OmniData, while C:\Prog\ becomes C:\Prog\OmniData
    ''' unchanged. AppPath must contain a separator.
    ''' </summary>
    Public Function GetDefaultOmniDataPath() As String
        Dim sOmniDataPath As String = AppPath
        Do Until Right$(sOmniDataPath, 1) = "\" OrElse Right$(sOmniDataPath, 1) = IO.Path.DirectorySeparatorChar 'remove dalriza\
            sOmniDataPath = Left$(sOmniDataPath, Len(sOmniDataPath) - 1)
        Loop
        GetDefaultOmniDataPath = sOmniDataPath & "OmniData"
    End Function

    ''' <summary>
    ''' Rewrites the log as a fixed header line followed by the copied log's lines up to its first
    ''' blank line. Everything from the first blank line on is dropped.
    ''' </summary>
    Public Sub RemoveLogFileContent()
        Dim reader As New StreamReader(AppPath & "\" & msLogFile)

        'Read the log file
        Dim sCurrentLine As String
        sCurrentLine = reader.ReadLine()
        ' The first line read from the file is discarded and replaced by this header, which also
        ' makes the loop below start with a non-empty line.
        sCurrentLine = "DataMaintenance Log File"

        'Loop until we have reach the first non-empty line
        Dim sLogContent As String = ""
        ' Stops at end of file or at the first line that is empty or only whitespace.
        While Not (sCurrentLine Is Nothing) AndAlso (sCurrentLine.Trim() <> "")
            sLogContent = sLogContent & sCurrentLine & vbNewLine
            sCurrentLine = reader.ReadLine()
        End While

        reader.Close()
        ' Cannot hold after the header was appended, since the loop always appends at least that
        ' line.
        If sLogContent = "" Then
            sLogContent = "N/A"
        End If

        sLogContent = sLogContent & vbNewLine

        ' The StreamWriter overwrites the existing file with the trimmed content plus one trailing
        ' blank line.
        Dim writer As New StreamWriter(AppPath & "\" & msLogFile)
        writer.Write(sLogContent)
        writer.Close()

    End Sub

End Module
