' Wraps a worker thread with the flags and timing a worker loop polls: a stop request, a cancel
' flag, a last-activity timestamp and an exception slot that another thread reads. The
' constructors that take a thread procedure create the thread, and StartThread runs it. StopThread
' signals the thread through the stop event or aborts it, then waits and aborts it if it is still
' running; Dispose releases the event. A worker reports failure by setting Exception, and the
' owner calls CheckForError to rethrow it on its own thread.
Option Explicit On

Imports System.Threading

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CThread
    Implements IDisposable

#Region "Constants"
    Private Const LOCK_TIMEOUT As Integer = 10000
    ''' <summary>
    ''' Milliseconds StopThread waits for the thread to end before aborting it.
    ''' </summary>
    Private Const THREAD_CLOSE_TIMEOUT As Integer = 10000
#End Region

#Region "Private Variables"
    Private moThread As Thread
    Private msName As String
    Private mbSleeping As Boolean
    ''' <summary>
    ''' Read by the worker through MustStop and by Wait. StopThread sets it, and every StartThread
    ''' overload clears it.
    ''' </summary>
    Private mbStop As Boolean
    ''' <summary>
    ''' Set by Cancel and StopThread. Only StartThread(ThreadStart) clears it again.
    ''' </summary>
    Private mbCanceled As Boolean
    ''' <summary>
    ''' Now.Ticks, in 100-nanosecond units, taken at each start and after each Sleep or UpdateStats.
    ''' </summary>
    Private mlLastRunningTime As Long
    Private mbSafeStop As Boolean
    Private moSyncLock As VelnoMex.CNSLock
#End Region

#Region "Protected variables"
    ''' <summary>
    ''' StopThread sets this in safe-stop mode. As an AutoResetEvent it releases one waiting worker
    ''' and then resets itself.
    ''' </summary>
    Protected moEventStop As AutoResetEvent
    Protected moException As Exception
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates no thread. StartThread(ThreadStart) is the overload that gives this form a thread to
    ''' run.
    ''' </summary>
    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal bSafeStop As Boolean)

        msName = sName
        moEventStop = New AutoResetEvent(False)
        mbSafeStop = bSafeStop
        moSyncLock = New VelnoMex.CNSLock(sPerfCategory, sName, LOCK_TIMEOUT)

    End Sub

    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal oThreadProc As ThreadStart, ByVal bSafeStop As Boolean)

        msName = sName
        moThread = New Thread(oThreadProc)
        moThread.Name = msName
        moEventStop = New AutoResetEvent(False)
        mbSafeStop = bSafeStop
        moSyncLock = New VelnoMex.CNSLock(sPerfCategory, sName, LOCK_TIMEOUT)

    End Sub

    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal oThreadProc As ParameterizedThreadStart, ByVal bSafeStop As Boolean)

        msName = sName
        moThread = New Thread(oThreadProc)
        moThread.Name = msName
        moEventStop = New AutoResetEvent(False)
        mbSafeStop = bSafeStop
        moSyncLock = New VelnoMex.CNSLock(sPerfCategory, sName, LOCK_TIMEOUT)

    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Name() As String
        Get
            Name = msName
        End Get
    End Property

    Public ReadOnly Property LastRunningTime() As Long
        Get
            LastRunningTime = mlLastRunningTime
        End Get
    End Property

    Public Property IsSleeping() As Boolean
        Get
            IsSleeping = mbSleeping
        End Get
        Set(ByVal Value As Boolean)
            mbSleeping = Value
        End Set
    End Property

    Public ReadOnly Property MustStop() As Boolean
        Get
            MustStop = mbStop
        End Get
    End Property

    Public ReadOnly Property Canceled() As Boolean
        Get
            Canceled = mbCanceled
        End Get
    End Property

    Public ReadOnly Property Thread() As System.Threading.Thread
        Get

            Thread = moThread

        End Get
    End Property
#End Region

#Region "Thread Handling Methods"
    Public Overridable Sub StartThread()

        mbStop = False
        moThread.Start()
        mlLastRunningTime = Now.Ticks

    End Sub

    Public Overridable Sub StartThread(ByVal oParams As Object)

        mbStop = False
        moThread.Start(oParams)
        mlLastRunningTime = Now.Ticks

    End Sub

    ''' <summary>
    ''' After either kind of stop, the thread gets THREAD_CLOSE_TIMEOUT to finish and is aborted if
    ''' it is still running. The reference is then dropped, so a new run needs
    ''' StartThread(ThreadStart).
    ''' </summary>
    Public Overridable Sub StopThread()
        If moThread Is Nothing Then Return
        mbStop = True
        mbCanceled = True
        If moThread.IsAlive Then
            If mbSafeStop Then
                moEventStop.Set()
            Else
                moThread.Abort()
            End If

            If Not moThread Is Nothing AndAlso Not moThread.Join(THREAD_CLOSE_TIMEOUT) Then
                LogMsg(msName, "Thread safe close timeout. Aborting it...", moThread.Name)

                moThread.Abort()

                LogMsg(msName, "Thread successfully aborted.", moThread.Name)
            End If
        End If

        moThread = Nothing
    End Sub

    Public Overridable Sub Cancel()

        mbCanceled = True

    End Sub

    Public Property Exception() As Exception
        Get

            Dim oException As Exception

            moSyncLock.AcquireWriterLock()
            oException = moException
            moSyncLock.ReleaseWriterLock()

            Exception = oException

        End Get
        Set(ByVal Value As Exception)

            moSyncLock.AcquireWriterLock()
            ' Stores the value as the inner exception of a new one named after the thread, so the
            ' message says which thread failed.
            moException = New Exception(msName & " thread exception", Value)
            moSyncLock.ReleaseWriterLock()

        End Set
    End Property

    Public Sub CheckForError()

        Try
            moSyncLock.AcquireReaderLock()

            ' Rethrows on the calling thread. The lock is still released by the Finally block.
            If Not moException Is Nothing Then Throw moException

        Finally
            moSyncLock.ReleaseReaderLock()
        End Try

    End Sub

    Public Sub Sleep(ByVal nMilliseconds As Integer)

        mbSleeping = True
        System.Threading.Thread.Sleep(nMilliseconds)
        mlLastRunningTime = Now.Ticks
        mbSleeping = False

    End Sub

    ''' <summary>
    ''' Polls every millisecond until the time has passed or a stop is requested, so StopThread cuts
    ''' the wait short. Wait(500) with no stop returns after about 500 ms. Each step goes through
    ''' Sleep, so LastRunningTime keeps advancing while waiting.
    ''' </summary>
    Public Sub Wait(ByVal nMilliseconds As Integer)
        Dim oCurrentTime As TimeSpan
        Dim oIntervalTime As TimeSpan

        oCurrentTime = TimeSpan.FromTicks(Now.Ticks)
        oIntervalTime = TimeSpan.FromTicks(Now.Ticks + (nMilliseconds * TimeSpan.TicksPerMillisecond))

        While Not mbStop And oCurrentTime.CompareTo(oIntervalTime) < 0
            Sleep(1)
            oCurrentTime = TimeSpan.FromTicks(Now.Ticks)
        End While

    End Sub

    Public Sub UpdateStats()

        mlLastRunningTime = Now.Ticks

    End Sub

    Public Sub StartThread(ByVal oThreadProc As ThreadStart)

        mbStop = False
        mbCanceled = False
        moThread = New Thread(oThreadProc)
        moThread.Name = msName
        moThread.Start()
        mlLastRunningTime = Now.Ticks

    End Sub

    Private Shared Sub LogMsg(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        ZenveLor.modOTError.Log(sSource & ": " & sFormat, aoArg)
    End Sub
#End Region

#Region "Dispose and Finalize"
    ''' <summary>
    ''' Drops the thread reference and closes the stop event but does not stop a running thread, so
    ''' StopThread belongs before it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        moThread = Nothing

        If Not moEventStop Is Nothing Then
            moEventStop.Close()
            moEventStop = Nothing
        End If

        GC.SuppressFinalize(Me)

    End Sub
#End Region

End Class
