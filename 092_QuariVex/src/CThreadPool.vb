' Keeps a shared registry of CThread workers and runs a background check thread that watches them
' for stopped or stalled state. Initialize and Terminate are reference-counted. The first
' Initialize builds the list, its reader/writer lock and the check thread, and only the matching
' last Terminate stops every registered thread and drops the list. AddThread and RemoveThread
' change the list under the writer lock. The check thread scans the list about once a second under
' the reader lock, then removes dead entries under the writer lock. Exceptions carried by threads
' leaving the pool are recorded in shared error fields that the properties read back.
Option Strict On
Option Explicit On
Imports System.Threading
Imports System.Diagnostics
Imports System.Collections
Imports VelnoMex

Public Class CThreadPool
       ''' <summary>
       ''' Watcher thread that runs CheckThread; InitializeCheckThread creates it and
       ''' TerminateCheckThread sets it back to Nothing.
       ''' </summary>
       Private Shared moCheckThread As CThread = Nothing
       ''' <summary>
       ''' Registered CThread objects; reads go through moListLock's reader lock and changes through
       ''' its writer lock, and the list is Nothing before the first Initialize and after the last
       ''' Terminate.
       ''' </summary>
       Private Shared moThreadList As ArrayList = Nothing
       Private Shared moListLock As CNSLock = Nothing
       Private Shared msPerfCategory As String = ""
       ''' <summary>
       ''' Set once any thread leaves the pool with an exception; nothing in this class resets it to
       ''' False.
       ''' </summary>
       Private Shared mbHasErrors As Boolean = False
       Private Shared moLastException As Exception = Nothing
       Private Shared mnLastErrNumber As Integer = 0

       ''' <summary>
       ''' Seconds a started, non-sleeping thread may go without a newer LastRunningTime before
       ''' CheckThread logs a possible deadlock.
       ''' </summary>
       Private Shared mnMaxLockTime As Integer = 30

       'Keep track of how many times we initialized the pool.
       'When mnRefCount reaches zero, we terminate the pool.
       'This way can have nested calls to Initializa/Terminate
       Private Shared mnRefCount As Integer = 0

#Region "Propeties"
       Public Shared ReadOnly Property NumThreads() As Integer
           Get
               ' The read is taken under the shared reader lock so it does not interleave with
               ' list changes; the Finally releases the lock even though Return leaves the block.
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
           'DateReceived -  12/09/2005
           Set(ByVal value As Integer)
               ' Stores value only while the current number is 0, so the first non-zero number
               ' sticks; setting 5 and then 7 leaves 5.
               Interlocked.CompareExchange(mnLastErrNumber, value, 0)
           End Set
       End Property

       Public Shared Property MaxLockTime() As Integer
           Get
               ' Not guarded by the lock; CheckThread picks up a new value on its next pass.
               Return mnMaxLockTime
           End Get
           Set(ByVal value As Integer)
               mnMaxLockTime = value
           End Set
       End Property
#End Region

#Region "Public Methods"
       Public Shared Sub Initialize(ByVal sPerfCategory As String, ByVal nMaxLockTime As Integer)
           ' Only the first call builds the shared state, and later nested calls can only raise
           ' the limit; Initialize with 30 then 60 gives 60, and a later 10 keeps 60.
           If mnRefCount = 0 Then
               msPerfCategory = sPerfCategory
               mnMaxLockTime = nMaxLockTime

               moThreadList = New ArrayList(20)
               moListLock = New CNSLock(sPerfCategory, "Thread Pool", 10000)
               ' Started after the list and lock exist, because the watcher's loop uses both
               ' straight away.
               InitializeCheckThread()
           Else
               If nMaxLockTime > mnMaxLockTime Then
                   mnMaxLockTime = nMaxLockTime
               End If
           End If
           mnRefCount += 1
       End Sub

       Public Shared Sub Terminate()
           ' Terminate calls beyond the number of Initialize calls are ignored.
           If mnRefCount = 0 Then
               Return
           End If

           mnRefCount -= 1
           If mnRefCount > 0 Then
               Return
           End If

           ' The watcher is stopped before the list is torn down, so it cannot scan or prune a
           ' list that is about to become Nothing.
           TerminateCheckThread()

           moListLock.AcquireWriterLock()
           Dim nUpperBound As Integer = moThreadList.Count - 1
           Dim oThread As CThread

           'We don't actually know the last error number returned from the thread...
           'Let clients take care of that.

           For i As Integer = 0 To nUpperBound
               oThread = CType(moThreadList.Item(i), CThread)
               ' Each thread's exception is recorded before it is stopped, so HasErrors and
               ' LastException also cover threads ended here.
               CheckThreadException(oThread)
               oThread.StopThread()
           Next
           moThreadList.Clear()
           moThreadList = Nothing
           moListLock.ReleaseWriterLock()
       End Sub

       Public Shared Sub AddThread(ByVal oThread As CThread)
           ' Starts the CThread only when it has no native thread or has not been started; one
           ' that is already running is registered as it is.
           If oThread.Thread Is Nothing OrElse oThread.Thread.ThreadState = Threading.ThreadState.Unstarted Then
               oThread.StartThread()
           End If
           moListLock.AcquireWriterLock()
           moThreadList.Add(oThread)
           moListLock.ReleaseWriterLock()
       End Sub

       Public Shared Sub AddThread(ByVal oThread As CThread, ByVal oParams As Object)
           If oThread.Thread Is Nothing OrElse oThread.Thread.ThreadState = Threading.ThreadState.Unstarted Then
               oThread.StartThread(oParams)
           End If
           moListLock.AcquireWriterLock()
           moThreadList.Add(oThread)
           moListLock.ReleaseWriterLock()
       End Sub

       Public Shared Sub AddThread(ByVal sName As String, ByVal oThreadProc As ThreadStart, ByVal bSafeStop As Boolean)
           Dim oThread As CThread = Nothing

           ' Builds the CThread under the pool's performance category and registers it without
           ' calling StartThread.
           oThread = New CThread(msPerfCategory, sName, oThreadProc, bSafeStop)

           moListLock.AcquireWriterLock()
           moThreadList.Add(oThread)
           moListLock.ReleaseWriterLock()
       End Sub

       Public Shared Sub RemoveThread(ByVal oThread As CThread)
           ' The error is captured and the thread stopped before the lock is taken, so the writer
           ' lock is held only for the removal.
           CheckThreadException(oThread)
           oThread.StopThread()
           moListLock.AcquireWriterLock()
           Try
               moThreadList.Remove(oThread) 'Must remove from list.
           Finally
               moListLock.ReleaseWriterLock()
           End Try
       End Sub
#End Region

#Region "Private Methods"
       Private Shared Sub InitializeCheckThread()
           ' Prevents a second watcher from being created while one exists.
           If moCheckThread Is Nothing Then
               moCheckThread = New CThread(msPerfCategory, "CThreadPool.CheckThread", AddressOf CheckThread, True)
               moCheckThread.StartThread()
           End If
       End Sub

       Private Shared Sub TerminateCheckThread()
           If moCheckThread Is Nothing = False Then
               moCheckThread.StopThread()
               moCheckThread = Nothing
           End If
       End Sub

       Private Shared Sub CheckThread()
		Dim nDeadTime As Long
		Dim oThread As CThread
		Dim oVBThread As System.Threading.Thread
		Dim oDeadList As New ArrayList(50)

           ' The outer loop restarts the scan after an unexpected exception; only MustStop or a
           ' thread abort ends it.
           While moCheckThread.MustStop = False

               Try
                   TraceInfo(msPerfCategory, "CheckThread loop (re)started")
                   While moCheckThread.MustStop = False
                       TraceVerbose(msPerfCategory, "Start Checking Threads...")
                       moListLock.AcquireReaderLock()
                       TraceVerbose(msPerfCategory, "Checking {0} Threads...", moThreadList.Count)

                       ' Dead threads are only collected here and removed after the scan, because
                       ' removing inside this indexed For would shift later entries.
                       For i As Integer = 0 To moThreadList.Count - 1
                           oThread = CType(moThreadList(i), CThread)
                           If oThread.Thread Is Nothing Then
                               TraceVerbose(msPerfCategory, "Thread removed. Null native thread object.", oThread.Name)
                               oDeadList.Add(oThread)
                           Else
                               oVBThread = oThread.Thread
                               TraceVerbose(msPerfCategory, "Checking Thread: {0}", oThread.Name)
                               ' ThreadState is a bit set, and a clear Unstarted bit means the
                               ' thread has been started; unstarted threads are neither pruned nor
                               ' timed.
                               If (oVBThread.ThreadState And System.Threading.ThreadState.Unstarted) = 0 Then
                                   If (oVBThread.ThreadState And System.Threading.ThreadState.Stopped) <> 0 Then
                                       'If the thread has stopped running, add it to the dead list
                                       oDeadList.Add(oThread)
                                   Else
                                       If oThread.IsSleeping = True Then
                                           'Cannot determine if the thread has frozen. Sometimes sleep is called to give time
                                           'to other thread to progress memory loading and kill the current thread as a lock
                                           '(No time for the GC for instance with long periods of Sleep) This could cause
                                           'long waiting periods.
                                           'However, the sleep call is commonly used "just in case" in loops (with thread.Sleep(1)...
                                           'and a deadlock in this mode is rarely detected.
                                           'So, I skip checking sleeping threads.
                                           TraceVerbose(msPerfCategory, "Thread sleeping: {0}", oThread.Name)
                                       Else
                                           If oThread.LastRunningTime > 0 Then
                                               ' Whole seconds since the last recorded run, with
                                               ' 10,000,000 ticks per second. A thread last seen 45
                                               ' s ago gives 45, which exceeds the default of 30
                                               ' and is logged. The thread is only logged and its
                                               ' stats refreshed, never stopped.
                                               nDeadTime = ((Now.Ticks - oThread.LastRunningTime) \ TimeSpan.TicksPerSecond)
                                               If nDeadTime > mnMaxLockTime Then
                                                   'If the thread was not a background thread, it would be keep the application running, so, because THIS css thread cannot :-) we don't kill the application
                                                   ZenveLor.modOTError.Log("{0} - detected possible deadlock (dead for {1} sec).", oVBThread.Name, nDeadTime)
                                                   oThread.UpdateStats()
                                               Else
                                                   TraceVerbose(msPerfCategory, "Thread OK: {0}", oThread.Name)
                                               End If
                                           Else
                                               TraceVerbose(msPerfCategory, "Thread LastRunningTime not set: {0}", oThread.Name)
                                               ' A zero LastRunningTime gives no baseline to time
                                               ' against, so UpdateStats is called instead of a
                                               ' deadlock check.
                                               oThread.UpdateStats()
                                           End If
                                       End If
                                   End If
                               End If
                               oVBThread = Nothing
                           End If

                       Next

                       moListLock.ReleaseReaderLock()
                       ' The reader lock is dropped before the writer lock is requested, and other
                       ' callers may change the list in between; ArrayList.Remove of an entry
                       ' already gone does nothing.
                       moListLock.AcquireWriterLock()

                       'cleanup dead threads.
                       For i As Integer = 0 To oDeadList.Count - 1
                           oThread = CType(oDeadList(i), CThread)
                           ' The exception of each dead thread is recorded before the thread
                           ' leaves the list.
                           CheckThreadException(oThread)
                           moThreadList.Remove(oDeadList(i))
                       Next
                       oDeadList.Clear()

                       moListLock.ReleaseWriterLock()
                       If moCheckThread.MustStop = False Then
                           ' Sleeps through the CThread wrapper, giving roughly one pass per
                           ' second.
                           moCheckThread.Sleep(1000)
                       End If
                   End While
               Catch oEx As System.Threading.ThreadAbortException
                   Try
                       ' ReleaseAll frees whichever lock the pass held when it was interrupted;
                       ' ResetAbort then lets the loop exit normally and reach the final trace.
                       moListLock.ReleaseAll()
                       TraceInfo(msPerfCategory, "CheckThread aborted")
                       System.Threading.Thread.ResetAbort()
                   Catch oEx1 As Exception
                       ZenveLor.modOTError.LogException(oEx1, False)
                   End Try
                   Exit While
               Catch oEx As Exception
                   Try
                       ' Locks are released and the loop pauses a second before the outer While
                       ' starts the scan again.
                       moListLock.ReleaseAll()
                       ZenveLor.modOTError.LogException(oEx, False)
                       System.Threading.Thread.Sleep(1000)
                   Catch oEx1 As Exception
                       ZenveLor.modOTError.LogException(oEx1, False)
                   End Try
               End Try
           End While
           TraceInfo(msPerfCategory, "CThreadPool.CheckThread stoped.")
       End Sub

       Private Shared Sub CheckThreadException(ByVal oThread As CThread)
           If oThread.Exception Is Nothing = False Then
               ' Only the most recent exception is kept, wrapped to mark it as coming from the
               ' pool; user-abort exceptions are recorded but not logged.
               moLastException = New Exception("Exception Reported By Thread Pool", oThread.Exception)
               If Not CNSException.IsNSException(oThread.Exception, enuNSError.enuUserAbort) Then
                   ZenveLor.modOTError.LogException(oThread.Exception, True)
               End If
               mbHasErrors = True
           End If
       End Sub

       ''' <summary>
       ''' Empty body, so trace calls made through this class produce no output.
       ''' </summary>
       Public Shared Sub TraceInfo(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
       End Sub

       Public Shared Sub TraceVerbose(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
       End Sub
#End Region

End Class
