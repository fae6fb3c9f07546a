' Buffers log lines from any thread in a shared queue and writes them to one log file from a
' single background thread. LogIt stamps each line that passes the frequency filter and enqueues
' it. LoggingThread wakes every 10 ms, swaps the filled queue for an empty spare under the queue
' lock, and writes the batch outside that lock through LogItInternal. LogItInternal opens the file
' with InitLogWriter, which first moves an oversized log to the archive folder, and closes it
' again after each batch. Initialize prunes old archives and starts the thread; Terminate signals
' it to drain the queue and stop.
Option Strict On

Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils
Imports VelnoMex.modUtility
Imports System.Threading
Imports System.IO
Imports System.Text

Public Class CLogUtils
    Private Const THREAD_NAME_LOGGING As String = "Contoso Software : Brokerage Logging Thread"
    Private Const BROKERAGELOG As String = "Brokerage.txt"
    ''' <summary>
    ''' Appended straight after AppPath(), and file names are joined straight after it, so it keeps
    ''' both its leading and trailing backslash.
    ''' </summary>
    Private Const ARCHIVE_FOLDER As String = "\Brokerage\Logs\"
    Private Const INI_SECTION_SETTINGS As String = "LogSettings"
    Private Const INI_ITEM_FREQUENCY As String = "Frequency"

    'Use a ReaderWriterLock for better performance when logging
    'from a lot of different threads...
    Private Const LOCK_TIME_OUT As Integer = 10000  '10 Second timeout

    ''' <summary>
    ''' LogIt keeps a line only when its level is at least the current Frequency; with Frequency at
    ''' enuMedium (2), enuNormal (1) lines are dropped and enuMedium and enuHigh lines are queued.
    ''' </summary>
    Public Enum enuLogFrequency
        enuNormal = 1
        enuMedium = 2
        enuHigh = 3
    End Enum

    ''' <summary>
    ''' Size in bytes at which InitLogWriter archives the live log; it is checked once per batch, so
    ''' the file can pass this size by up to one batch.
    ''' </summary>
    Private Const MAX_LOG_SIZE As Integer = 20000000

    ''' <summary>
    ''' Open only while LogItInternal writes a batch: InitLogWriter opens it and LogItInternal's
    ''' Finally closes it.
    ''' </summary>
    Private Shared moLogFile As StreamWriter
    Private Shared mnFrequency As enuLogFrequency

    ''' <summary>
    ''' InitLogWriter takes this lock and moLogLock, and LogItInternal releases both, so together
    ''' they span the writing of one batch.
    ''' </summary>
    Private Shared moThreadLock As New VelnoMex.CNSLock("", "Brokerage Log Thread Lock", LOCK_TIME_OUT)
    Private Shared moLogLock As New ReaderWriterLock
    ''' <summary>
    ''' Guards both queues; LogIt and QueueCountLogUpdates hold it briefly, and the logging thread
    ''' holds it only for the swap.
    ''' </summary>
    Private Shared moLogQueueLock As New ReaderWriterLockSlim
    Private Shared moExitThreadEvent As ManualResetEvent
    Private Shared moLoggingThread As Thread
    ''' <summary>
    ''' New lines go into mqLogUpdates; mqLogUpdates2 is the spare that the logging thread swaps in
    ''' and drains, so callers never wait on file I/O.
    ''' </summary>
    Private Shared mqLogUpdates As New Generic.Queue(Of String)
    Private Shared mqLogUpdates2 As New Generic.Queue(Of String)

    Public Shared Sub Initialize(ByVal oINI As VelnoMex.CIni)
        Dim sNativeStack As String = String.Empty

        Try
            Dim oDirInfo As New DirectoryInfo(AppPath() & ARCHIVE_FOLDER)
            Dim dtCutoff As Date
            ' The cutoff is 15 days before now, to the second; at 09:00 on the 20th, any archive
            ' last written before 09:00 on the 5th is deleted.
            dtCutoff = Now.AddDays(-15)
            If oDirInfo.Exists Then
                For Each oFileInfo In oDirInfo.GetFiles
                    If oFileInfo.LastWriteTime < dtCutoff Then
                        Try
                            oFileInfo.Delete()
                        Catch exDelete As IOException
                            ' A file that cannot be deleted now is tried again on the next Initialize.
                        Catch exDelete As UnauthorizedAccessException
                            ' A file that cannot be deleted now is tried again on the next Initialize.
                        End Try
                    End If
                Next
            End If

            If oINI IsNot Nothing Then
                ' The INI keeps the frequency as an integer, which is cast to the enum here.
                mnFrequency = CType(oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_FREQUENCY, CInt(enuLogFrequency.enuNormal)), CLogUtils.enuLogFrequency)
            Else
                mnFrequency = enuLogFrequency.enuNormal
            End If

            ' The event is created before the thread starts because LoggingThread waits on it from
            ' its first pass.
            moExitThreadEvent = New ManualResetEvent(False)
            moLoggingThread = New Thread(AddressOf LoggingThread)
            moLoggingThread.Name = THREAD_NAME_LOGGING
            moLoggingThread.Start()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    Public Shared Sub Terminate()
        Dim sNativeStack As String = String.Empty

        Try

            If moLoggingThread IsNot Nothing Then
                If (moLoggingThread.ThreadState = System.Threading.ThreadState.Running) OrElse (moLoggingThread.ThreadState = System.Threading.ThreadState.WaitSleepJoin) Then
                    moExitThreadEvent.Set()
                    ' Waits up to 5 seconds. Once the exit event is set, the loop keeps
                    ' draining until the queue is empty and then exits.
                    If Not moLoggingThread.Join(5000) Then
                        Log("CLogUtils_LoggingThread couldn't be terminated gracefully. Aborting it...")
                        moLoggingThread.Abort()
                        Log("CLogUtils_LoggingThread aborted.")
                    End If
                    ' Clearing both fields turns a second Terminate call into a no-op.
                    moLoggingThread = Nothing
                    moExitThreadEvent = Nothing
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    Public Shared Property Frequency() As enuLogFrequency
        Get
            Dim sNativeStack As String = String.Empty
            Try

                Return mnFrequency

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal nFrequency As enuLogFrequency)
            mnFrequency = nFrequency
        End Set
    End Property

    Public Shared Sub LogIt(ByVal sLog As String, ByVal nFrequency As enuLogFrequency)
        Dim sNativeStack As String = String.Empty
        Try

            ' The comparison is on the enum values, so an enuNormal (1) line is dropped whenever
            ' Frequency is enuMedium (2) or enuHigh (3).
            If CInt(nFrequency) < CInt(mnFrequency) Then Exit Sub
            ' The stamp is already 16 characters, so PadRight(10) adds nothing; a line reads as
            ' month abbreviation, day, time, then the text.
            sLog = Format(Now, "MMM dd, HH:mm:ss").PadRight(10) & " " & sLog
            Try
                moLogQueueLock.EnterWriteLock()
                mqLogUpdates.Enqueue(sLog)
            Finally
                moLogQueueLock.ExitWriteLock()
            End Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes at once to its own daily file, skipping the queue and the frequency filter. For
    ''' example, "Throttle" goes to MMddyy_Throttle.txt. AppendAllText does not create folders,
    ''' so the archive folder is created first if it is missing.
    ''' </summary>
    Public Shared Sub LogTradeThrottle(ByVal sMsg As String, ByVal bEmptyLineFirst As Boolean, ByVal sLogFileName As String)
        Dim sNativeStack As String = String.Empty
        Try
            Dim sPathName As String

            sPathName = AppPath() & ARCHIVE_FOLDER & Format(Now, "MMddyy") & "_" & sLogFileName & ".txt"
            Directory.CreateDirectory(AppPath() & ARCHIVE_FOLDER)

            ' When bEmptyLineFirst is set, a blank line is written before the entry to separate
            ' groups of entries; each entry is stamped "MMddyy HH:mm:ss".
            File.AppendAllText(sPathName, TIIf(bEmptyLineFirst, vbNewLine, "") & Format(Now, "MMddyy HH:mm:ss") & ": " & sMsg & vbNewLine)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Counts only lines still waiting in the queue; a batch the logging thread has already swapped
    ''' out is not included.
    ''' </summary>
    Public Shared Function QueueCountLogUpdates() As Integer
        Dim sNativeStack As String = String.Empty
        Try
            Try
                moLogQueueLock.EnterReadLock()
                QueueCountLogUpdates = mqLogUpdates.Count
            Finally
                moLogQueueLock.ExitReadLock()
            End Try
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Moves the live log into the archive folder under a name stamped to the second, then queues
    ''' "Log Created", which only a later batch writes and only when Frequency is enuNormal.
    ''' </summary>
    Public Shared Sub ArchiveLog()
        Dim sNativeStack As String = String.Empty

        Try
            Dim oLog As FileInfo
            Dim oLogArchive As FileInfo
            Dim oDirInfo As New DirectoryInfo(AppPath() & ARCHIVE_FOLDER)
            oLog = New FileInfo(AppPath() & "\" & BROKERAGELOG)
            If Not oDirInfo.Exists Then oDirInfo.Create()

            ' The archive folder is still created when there is no live log to move.
            If Not oLog.Exists Then Exit Sub

            Dim sTime As String = String.Format("{0:MMddyy_HHmmss}", Now)
            oLogArchive = New FileInfo(AppPath() & ARCHIVE_FOLDER & sTime & "_" & BROKERAGELOG)
            ' Two archives made within the same second would share a name, so an older one with
            ' that name is deleted before the copy.
            If oLogArchive.Exists Then oLogArchive.Delete()
            oLog.CopyTo(AppPath() & ARCHIVE_FOLDER & sTime & "_" & BROKERAGELOG)
            oLog.Delete()
            LogIt("Log Created", CLogUtils.enuLogFrequency.enuNormal)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one batch: it opens the file through InitLogWriter, writes the text, then in Finally
    ''' closes the file and releases both locks that InitLogWriter took, even when opening failed.
    ''' Input of Nothing returns before any lock is taken.
    ''' </summary>
    Private Shared Sub LogItInternal(ByVal sLog As String)
        If sLog Is Nothing Then
            Exit Sub
        End If
        Try
            If goTraceSwitch.TraceVerbose OrElse True Then
                InitLogWriter()
                If moLogFile IsNot Nothing Then
                    moLogFile.WriteLine(sLog)
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Closing after every batch means the next batch reopens the file and checks its size
            ' again.
            If moLogFile IsNot Nothing Then
                moLogFile.Close()
            End If

            If moThreadLock IsNot Nothing Then moThreadLock.ReleaseWriterLock()
            ' IsWriterLockHeld is checked because InitLogWriter can fail before it acquires
            ' moLogLock.
            If moLogLock IsNot Nothing AndAlso moLogLock.IsWriterLockHeld Then moLogLock.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Called only from LogItInternal, which releases the locks taken here. It takes moThreadLock
    ''' first, then waits with no time limit (-1) for moLogLock.
    ''' </summary>
    Private Shared Sub InitLogWriter()
        moThreadLock.AcquireWriterLock()

        moLogLock.AcquireWriterLock(-1)
        ' Any writer still open is closed first, so only one writer ever holds the file.
        If moLogFile IsNot Nothing Then
            moLogFile.Close()
            moLogFile = Nothing
        End If
        'Archive the log if necc.
        Dim oFileInfo As New FileInfo(AppPath() & "\" & BROKERAGELOG)
        If oFileInfo.Exists Then
            ' A 20,000,100-byte log is at or above MAX_LOG_SIZE, so it is archived before the new
            ' batch is written.
            If oFileInfo.Length >= MAX_LOG_SIZE Then ArchiveLog()
        End If

        'Open the log file
        If Not oFileInfo.Exists Then
            moLogFile = oFileInfo.CreateText
        Else
            ' FileMode.Append creates the file if it is missing. FileShare.ReadWrite lets other
            ' readers open the log while it is being appended.
            moLogFile = New StreamWriter(New FileStream(AppPath() & "\" & BROKERAGELOG, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
        End If
        ' AutoFlush passes each WriteLine straight through to the file stream.
        moLogFile.AutoFlush = True
    End Sub

    ''' <summary>
    ''' Each pass waits up to 10 ms for the exit event. After the event is set, the loop keeps
    ''' writing batches until a pass finds the queue empty, and only then leaves.
    ''' </summary>
    Private Shared Sub LoggingThread()
        Dim oLogsToWrite As StringBuilder
        Dim bExit As Boolean

        Do
            Try
                bExit = moExitThreadEvent.WaitOne(10, True)
                moLogQueueLock.EnterWriteLock()
                Try
                    ' Exit Do and Continue Do both run the Finally below, so the queue lock is
                    ' always released.
                    If mqLogUpdates.Count = 0 Then
                        If bExit Then Exit Do
                        Continue Do
                    End If
                    ' If callers have queued 3 lines, mqLogUpdates2 holds those 3 after the swap
                    ' and new lines go into the empty queue; the lock is held only for the three
                    ' assignments.
                    Dim colTemp As Generic.Queue(Of String) = mqLogUpdates2
                    mqLogUpdates2 = mqLogUpdates
                    mqLogUpdates = colTemp
                Finally
                    moLogQueueLock.ExitWriteLock()
                End Try
                'Dump the string to log....
                oLogsToWrite = New StringBuilder(mqLogUpdates2.Count * 100)
                While mqLogUpdates2.Count > 0
                    oLogsToWrite.AppendLine(mqLogUpdates2.Dequeue)
                End While
                ' Trim drops the newline that AppendLine leaves at the end, since WriteLine adds
                ' its own.
                Call LogItInternal(oLogsToWrite.ToString.Trim)

            Catch ex As Exception
                ' Lines in a failed batch were already dequeued, so they are not retried; the loop
                ' goes on with the next pass.
                LogException(ex, True)
            End Try
        Loop


    End Sub

End Class
