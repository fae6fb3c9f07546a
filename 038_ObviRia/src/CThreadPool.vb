' Runs named worker threads and watches them from one shared monitor thread. CThread wraps a
' System.Threading.Thread and adds stop and cancel flags, a stop event, a last-activity timestamp
' and an exception slot guarded by a lock. CThreadPool keeps a shared list of CThread objects
' behind one list lock. Initialize must run before any other shared member, because it creates the
' list and the lock and starts the monitor; Terminate undoes it on the last matching call. About
' once a second the monitor scans the list, logs threads idle longer than MaxLockTime, and removes
' stopped threads after recording their exceptions.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports VelnoMex

Imports System.Threading
Imports System.Runtime.InteropServices.Marshal

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CThread
    Implements IDisposable

    Private Const LOCK_TIMEOUT As Integer = 10000    '10 sec lock timeout
    ''' <summary>
    ''' Milliseconds StopThread waits in Join before it falls back to Abort.
    ''' </summary>
    Private Const THREAD_CLOSE_TIMEOUT As Integer = 10000

    Private moThread As Thread
    Private msName As String
    ''' <summary>
    ''' While True, CheckThread skips the idle-time test for this thread.
    ''' </summary>
    Private mbSleeping As Boolean
    ''' <summary>
    ''' Set by StopThread; Wait and thread procedures poll it through MustStop.
    ''' </summary>
    Private mbStop As Boolean
    Private mbCanceled As Boolean
    ''' <summary>
    ''' DateTime.Now ticks at the last sign of activity; 0 means never stamped, and CheckThread then
    ''' stamps it instead of timing it.
    ''' </summary>
    Private mlLastRunningTime As Long
    ''' <summary>
    ''' Chooses how StopThread asks the thread to end: signal moEventStop (True) or Abort (False).
    ''' </summary>
    Private mbSafeStop As Boolean
    Private moSyncLock As CNSLock
    ''' <summary>
    ''' Signalled only by StopThread in safe-stop mode; being an AutoResetEvent, a single successful
    ''' wait consumes the signal.
    ''' </summary>
    Protected moEventStop As AutoResetEvent
    Protected moException As Exception
    ''' <summary>
    ''' Creates no Thread, so moThread stays Nothing until StartThread(ThreadStart) builds one; the
    ''' other StartThread overloads use moThread as it is.
    ''' </summary>
    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal bSafeStop As Boolean)
        MyBase.New()

        msName = sName
        moEventStop = New AutoResetEvent(False)
        mbSafeStop = bSafeStop
        moSyncLock = New CNSLock(sPerfCategory, sName, LOCK_TIMEOUT)
    End Sub
    ''' <summary>
    ''' The thread is created but not started; naming it sName lets log lines and CheckThread traces
    ''' identify it.
    ''' </summary>
    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal oThreadProc As ThreadStart, ByVal bSafeStop As Boolean)
        MyBase.New()

        msName = sName
        moThread = New Thread(oThreadProc)
        moThread.Name = msName
        moEventStop = New AutoResetEvent(False)
        mbSafeStop = bSafeStop
        moSyncLock = New CNSLock(sPerfCategory, sName, LOCK_TIMEOUT)
    End Sub
    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal oThreadProc As ParameterizedThreadStart, ByVal bSafeStop As Boolean)
        MyBase.New()

        msName = sName
        moThread = New Thread(oThreadProc)
        moThread.Name = msName
        moEventStop = New AutoResetEvent(False)
        mbSafeStop = bSafeStop
        moSyncLock = New CNSLock(sPerfCategory, sName, LOCK_TIMEOUT)
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property
    Public ReadOnly Property LastRunningTime() As Long
        Get
            Return mlLastRunningTime
        End Get
    End Property
    Public Property IsSleeping() As Boolean
        Get
            Return mbSleeping
        End Get
        Set(ByVal bSleeping As Boolean)
            mbSleeping = bSleeping
        End Set
    End Property
    Public ReadOnly Property MustStop() As Boolean
        Get
            Return mbStop
        End Get
    End Property
    Public ReadOnly Property Canceled() As Boolean
        Get
            Return mbCanceled
        End Get
    End Property

    Public ReadOnly Property Thread() As Thread
        Get
            Thread = moThread
        End Get
    End Property
    ''' <summary>
    ''' A Thread object can be started only once, so this works only before the first run; the
    ''' timestamp is taken after Start, and unlike StartThread(ThreadStart) it leaves mbCanceled as
    ''' it was.
    ''' </summary>
    Public Overridable Sub StartThread()
        mbStop = False
        moThread.Start()
        mlLastRunningTime = Now().Ticks
    End Sub
    Public Overridable Sub StartThread(ByVal oParams As Object)
        mbStop = False
        moThread.Start(oParams)
        mlLastRunningTime = Now().Ticks
    End Sub
    ''' <summary>
    ''' Sets both flags, then for a live thread signals or aborts, waits in Join, and aborts if Join
    ''' times out. For example, a safe-stop thread that never checks the event is aborted after
    ''' 10,000 ms. Clearing moThread afterwards makes Thread return Nothing, which CheckThread
    ''' treats as a thread to drop from the pool.
    ''' </summary>
    Public Overridable Sub StopThread()
        If moThread Is Nothing Then Return

        mbStop = True
        mbCanceled = True   'suspected the thread to be canceled
        If moThread.IsAlive Then
            If mbSafeStop Then
                moEventStop.Set()
            Else
                moThread.Abort()
            End If

            'wait for the thread to stop
            If moThread IsNot Nothing AndAlso Not moThread.Join(THREAD_CLOSE_TIMEOUT) Then
                LogMsg(msName, "Thread safe close timeout. Aborting it...", moThread.Name)
                moThread.Abort()
                LogMsg(msName, "Thread successfully aborted.", moThread.Name)
            End If
        End If

        moThread = Nothing
    End Sub
    Public Overridable Sub Cancel()
        'set Canceled flag
        mbCanceled = True
    End Sub
    ''' <summary>
    ''' Both accessors take the writer lock. The setter never stores the value itself: it wraps it
    ''' as the InnerException of a new Exception named after the thread, so even assigning Nothing
    ''' leaves a non-Nothing wrapper behind.
    ''' </summary>
    Public Property Exception() As Exception
        Get
            moSyncLock.AcquireWriterLock()
            Exception = moException
            moSyncLock.ReleaseWriterLock()
        End Get
        Set(ByVal oValue As Exception)
            moSyncLock.AcquireWriterLock()
            moException = New Exception(msName & " thread exception", oValue)
            moSyncLock.ReleaseWriterLock()
        End Set
    End Property
    ''' <summary>
    ''' Rethrows the stored wrapper on the calling thread; the Finally releases the reader lock even
    ''' when the Throw leaves the method.
    ''' </summary>
    Public Sub CheckForError()
        Try
            moSyncLock.AcquireReaderLock()
            If moException IsNot Nothing Then Throw moException
        Finally
            moSyncLock.ReleaseReaderLock()
        End Try
    End Sub
    ''' <summary>
    ''' Marks the thread as sleeping so the monitor does not count the pause as idle time, then
    ''' restamps LastRunningTime on waking.
    ''' </summary>
    Public Sub Sleep(ByVal nMilliseconds As Integer)
        mbSleeping = True

        System.Threading.Thread.Sleep(nMilliseconds)

        mlLastRunningTime = Now().Ticks
        mbSleeping = False
    End Sub
    ''' <summary>
    ''' Polls in 1 ms steps until the deadline passes or mbStop is set, so Wait(500) returns after
    ''' about 500 ms, or soon after StopThread. Each Sleep(1) restamps LastRunningTime, so a waiting
    ''' thread never looks stuck.
    ''' </summary>
    Public Sub Wait(ByVal nMilliseconds As Integer)
        Dim lCurTm As TimeSpan = TimeSpan.FromTicks(Now.Ticks)
        Dim lRunTime As TimeSpan = TimeSpan.FromTicks(Now.Ticks + (nMilliseconds * TimeSpan.TicksPerMillisecond))
        Do While Not mbStop AndAlso lCurTm.CompareTo(lRunTime) < 0
            Call Sleep(1)
            lCurTm = TimeSpan.FromTicks(Now.Ticks)
        Loop
    End Sub
    ''' <summary>
    ''' Called by workers to show progress, and by CheckThread to restart the idle count after it
    ''' logs.
    ''' </summary>
    Public Sub UpdateStats()
        mlLastRunningTime = Now().Ticks
    End Sub
    ''' <summary>
    ''' Builds a fresh Thread on every call and clears both flags, so a CThread stopped by
    ''' StopThread can run again only through this overload.
    ''' </summary>
    Public Sub StartThread(ByVal oThreadProc As ThreadStart)
        mbStop = False
        mbCanceled = False
        moThread = New Thread(oThreadProc)
        moThread.Name = msName
        moThread.Start()
        mlLastRunningTime = Now().Ticks
    End Sub

    Private Shared Sub LogMsg(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Log(sSource & ": " & sFormat, aoArg)
    End Sub
    ''' <summary>
    ''' Only drops the thread reference and closes the event; it neither stops nor joins a running
    ''' thread.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moThread = Nothing
        If moEventStop IsNot Nothing Then
            moEventStop.Close()
            moEventStop = Nothing
        End If
        System.GC.SuppressFinalize(Me)
    End Sub


End Class

Public Class CThreadPool
    Private Shared msPerfCategory As String = ""
    ''' <summary>
    ''' Seconds without a LastRunningTime update before CheckThread logs a possible deadlock.
    ''' </summary>
    Private Shared mnMaxLockTime As Integer = 30
    Private Shared moCheckThread As CThread
    Private Shared moThreadList As ArrayList
    Private Shared moListLock As CNSLock
    Private Shared mbHasErrors As Boolean
    Private Shared moLastException As Exception
    Private Shared mnLastErrNumber As Integer
    ''' <summary>
    ''' Number of Initialize calls not yet matched by Terminate; only the first call creates the
    ''' shared state and only the last tears it down.
    ''' </summary>
    Private Shared mnRefCount As Integer

    Public Shared ReadOnly Property NumThreads() As Integer
        Get
            Try
                moListLock.AcquireReaderLock()
                Return moThreadList.Count
            Finally
                moListLock.ReleaseReaderLock()
            End Try
        End Get
    End Property
    Public Shared ReadOnly Property HasErrors() As Boolean
        Get
            Try
                moListLock.AcquireReaderLock()
                Return mbHasErrors
            Finally
                moListLock.ReleaseReaderLock()
            End Try
        End Get
    End Property
    Public Shared ReadOnly Property LastException() As Exception
        Get
            Try
                moListLock.AcquireReaderLock()
                Return moLastException
            Finally
                moListLock.ReleaseReaderLock()
            End Try
        End Get
    End Property
    Public Shared Property LastErrNumber() As Integer
        Get
            Try
                moListLock.AcquireReaderLock()
                Return mnLastErrNumber
            Finally
                moListLock.ReleaseReaderLock()
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' CompareExchange stores Value only while the current value is 0, so the first nonzero
            ' number is kept: setting 5 and then 7 leaves 5.
            Interlocked.CompareExchange(mnLastErrNumber, Value, 0)
        End Set
    End Property
    Public Shared Property MaxLockTime() As Integer
        Get
            Return mnMaxLockTime
        End Get
        Set(ByVal Value As Integer)
            mnMaxLockTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Later calls can only raise the limit: Initialize(x, 30) followed by Initialize(x, 60) gives
    ''' 60, while a later 10 leaves 30.
    ''' </summary>
    Public Shared Sub Initialize(ByVal sPerfCategory As String, ByVal nMaxLockTime As Integer)
        If mnRefCount = 0 Then
            msPerfCategory = sPerfCategory
            mnMaxLockTime = nMaxLockTime

            moThreadList = New ArrayList(20)
            moListLock = New CNSLock(sPerfCategory, "Thread Pool", 10000)
            InitializeCheckThread()
        ElseIf nMaxLockTime > mnMaxLockTime Then
            mnMaxLockTime = nMaxLockTime
        End If
        mnRefCount = mnRefCount + 1
    End Sub
    ''' <summary>
    ''' Stops the monitor first so it is not removing entries while the pool stops them, then
    ''' records each thread's exception before stopping it. Afterwards moThreadList is Nothing, so
    ''' list-based members fail until Initialize runs again.
    ''' </summary>
    Public Shared Sub Terminate()
        Dim nIdx As Integer
        Dim oThread As CThread

        If mnRefCount = 0 Then Exit Sub
        mnRefCount = mnRefCount - 1
        If mnRefCount > 0 Then Exit Sub

        TerminateCheckThread()

        moListLock.AcquireWriterLock()

        For nIdx = 0 To moThreadList.Count - 1
            oThread = moThreadList(nIdx)
            CheckThreadException(oThread)
            oThread.StopThread()
        Next nIdx

        moThreadList.Clear()
        moThreadList = Nothing
        moListLock.ReleaseWriterLock()
    End Sub
    Public Shared Sub AddThread(ByVal oThread As CThread)
        ' Only threads that have not started yet are started here; a running thread is just
        ' registered.
        If oThread.Thread Is Nothing OrElse oThread.Thread.ThreadState = ThreadState.Unstarted Then
            oThread.StartThread()
        End If

        moListLock.AcquireWriterLock()
        moThreadList.Add(oThread)
        moListLock.ReleaseWriterLock()
    End Sub
    Public Shared Sub AddThread(ByVal oThread As CThread, ByVal oParams As Object)
        If oThread.Thread Is Nothing OrElse oThread.Thread.ThreadState = ThreadState.Unstarted Then
            oThread.StartThread(oParams)
        End If

        moListLock.AcquireWriterLock()
        moThreadList.Add(oThread)
        moListLock.ReleaseWriterLock()
    End Sub
    ''' <summary>
    ''' The new thread is registered but not started, and CheckThread skips Unstarted threads, so it
    ''' stays in the list unchecked until something starts it.
    ''' </summary>
    Public Shared Sub AddThread(ByVal sName As String, ByVal oThreadProc As ThreadStart, ByVal bSafeStop As Boolean)
        Dim oThread As CThread

        oThread = New CThread(msPerfCategory, sName, oThreadProc, bSafeStop)
        moListLock.AcquireWriterLock()
        moThreadList.Add(oThread)
        moListLock.ReleaseWriterLock()
    End Sub
    ''' <summary>
    ''' The exception is recorded and the thread stopped before the writer lock is taken, so the
    ''' Join wait inside StopThread does not hold the list lock.
    ''' </summary>
    Public Shared Sub RemoveThread(ByVal oThread As CThread)
        CheckThreadException(oThread)
        oThread.StopThread()

        moListLock.AcquireWriterLock()
        Try
            moThreadList.Remove(oThread)
        Finally
            moListLock.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' The monitor uses safe stop, but its loops test MustStop rather than the event, so it notices
    ''' a stop at its next check, within about its one-second sleep.
    ''' </summary>
    Private Shared Sub InitializeCheckThread()
        If moCheckThread Is Nothing Then
            moCheckThread = New CThread(msPerfCategory, "CThreadPool.CheckThread", AddressOf CheckThread, True)
            moCheckThread.StartThread()
        End If
    End Sub
    Private Shared Sub TerminateCheckThread()
        If Not moCheckThread Is Nothing Then
            moCheckThread.StopThread()
            moCheckThread = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The inner loop does one scan per second; the outer loop restarts it after a non-abort
    ''' exception and ends only when MustStop is set or after an abort.
    ''' </summary>
    Private Shared Sub CheckThread()
        Dim nIdx As Integer
        Dim oThread As CThread
        Dim oNativeThread As Thread
        Dim ColAbortIndexes As ArrayList
        Dim lCurTm As Long

        ColAbortIndexes = New ArrayList(50)

        Do While Not moCheckThread.MustStop
            Try
                TraceInfo(msPerfCategory, "CheckThread loop (re)started")
                Do While Not moCheckThread.MustStop
                    'check thread execution and state
                    TraceVerbose(msPerfCategory, "Start Checking Threads...")

                    moListLock.AcquireReaderLock()
                    TraceVerbose(msPerfCategory, "Checking {0} Threads...", moThreadList.Count)

                    For nIdx = 0 To moThreadList.Count - 1
                        oThread = CType(moThreadList(nIdx), CThread)

                        ' A Nothing Thread means StopThread has already run, so the entry is
                        ' queued for removal.
                        If oThread.Thread Is Nothing Then
                            TraceVerbose(msPerfCategory, "Thread removed. Null native thread object.", oThread.Name)
                            ColAbortIndexes.Add(oThread)
                        Else
                            oNativeThread = oThread.Thread
                            TraceVerbose(msPerfCategory, "Checking Thread: {0}", oThread.Name)

                            'check thread status is normal
                            If (oNativeThread.ThreadState And ThreadState.Unstarted) = 0 Then
                                If (oNativeThread.ThreadState And ThreadState.Stopped) <> 0 Then
                                    ColAbortIndexes.Add(oThread)
                                Else
                                    If Not oThread.IsSleeping Then
                                        If oThread.LastRunningTime > 0 Then
                                            ' Whole seconds since the last stamp, using integer
                                            ' division. For example, 450,000,000 ticks \
                                            ' 10,000,000 = 45, which exceeds the default 30.
                                            ' UpdateStats then restarts the count, so a stuck
                                            ' thread is logged about once per MaxLockTime rather
                                            ' than on every scan.
                                            lCurTm = (Now().Ticks - oThread.LastRunningTime) \ TimeSpan.TicksPerSecond
                                            If lCurTm > mnMaxLockTime Then
                                                'deadlock detected
                                                Log("{0} - detected possible deadlock (dead for {1} sec).", oNativeThread.Name, lCurTm)
                                                oThread.UpdateStats()
                                            Else
                                                TraceVerbose(msPerfCategory, "Thread OK: {0}", oThread.Name)
                                            End If
                                        Else
                                            TraceVerbose(msPerfCategory, "Thread LastRunningTime not set: {0}", oThread.Name)
                                            ' An unstamped thread is stamped now, so its idle time
                                            ' counts from its first scan.
                                            oThread.UpdateStats()
                                        End If
                                    Else
                                        TraceVerbose(msPerfCategory, "Thread sleeping: {0}", oThread.Name)
                                    End If
                                End If
                            End If
                            oNativeThread = Nothing
                        End If
                    Next nIdx
                    moListLock.ReleaseReaderLock()

                    'Remove the stopped threads.
                    'Need to do it outside of the for..next loop above since
                    'the collection cannot be modified within its loop and there is no
                    'good LINQ support (SelectWhere does not return indexes)
                    moListLock.AcquireWriterLock()
                    For nIdx = 0 To ColAbortIndexes.Count - 1
                        oThread = CType(ColAbortIndexes(nIdx), CThread)
                        ' Threads that ended on their own have their exceptions recorded here
                        ' before they leave the list.
                        CheckThreadException(oThread)
                        moThreadList.Remove(ColAbortIndexes(nIdx))
                    Next nIdx
                    ColAbortIndexes.Clear()
                    moListLock.ReleaseWriterLock()

                    ' Skipping the pause when a stop is pending keeps StopThread's Join short.
                    If Not moCheckThread.MustStop Then moCheckThread.Sleep(1000)
                Loop
            Catch oEx As System.Threading.ThreadAbortException
                Try
                    moListLock.ReleaseAll()
                    TraceInfo(msPerfCategory, "CheckThread aborted")
                    System.Threading.Thread.ResetAbort()
                Catch ex As Exception
                    LogException(ex, False)
                End Try
                Exit Do
            Catch ex As Exception
                Try
                    moListLock.ReleaseAll()
                    LogException(ex, False)
                    System.Threading.Thread.Sleep(1000)
                Catch ex1 As Exception
                    LogException(ex1, False)
                End Try
            End Try
        Loop

        TraceInfo(msPerfCategory, "CThreadPool.CheckThread stoped.")
    End Sub

    ''' <summary>
    ''' Each call overwrites moLastException, so LastException holds the latest failure. It is
    ''' wrapped twice: once by the CThread setter and once here. HasErrors stays True once set,
    ''' because nothing shown resets it.
    ''' </summary>
    Private Shared Sub CheckThreadException(ByVal oThread As CThread)
        If Not oThread.Exception Is Nothing Then
            moLastException = New Exception("Exception Reported By Thread Pool", oThread.Exception)
            'Don't log UserAbort exceptions
            If Not CNSException.IsNSException(oThread.Exception, enuNSError.enuUserAbort) Then
                LogException(oThread.Exception, True)
            End If
            mbHasErrors = True
        End If
    End Sub

    Public Shared Sub TraceInfo(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
    End Sub
    Public Shared Sub TraceVerbose(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
    End Sub
End Class
