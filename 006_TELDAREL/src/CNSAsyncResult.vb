''' <summary>
''' Completion object for asynchronous work. A worker stores any Exception, calls SignalCompletion
''' to set the flag and the manual-reset event, then calls InvokeCallback. A waiter blocks on
''' AsyncWaitHandle or polls IsCompleted, then calls CheckForError to rethrow the stored exception
''' on its own thread. A reader/writer lock guards the flag, the event and the exception.
''' </summary>
Public Class CNSAsyncResult
    Implements IAsyncResult

    ' Local variables
    Private moState As Object
    Private moCallback As AsyncCallback
    Private mbCompleted As Boolean
    Private mbCompletedSynchronous As Boolean
    ''' <summary>
    ''' Created unsignaled; once set it stays set, so waits that start after completion return at
    ''' once.
    ''' </summary>
    Private moWaitHandle As System.Threading.ManualResetEvent
    Private moException As Exception
    Private moSyncLock As VelnoMex.CNSLock

    ' Constructors
    Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
        moCallback = oCallback
        moState = oState
        moSyncLock = New VelnoMex.CNSLock("", "NSAsyncResult", 10000)
        moSyncLock.AcquireWriterLock()
        Try
            moWaitHandle = New System.Threading.ManualResetEvent(False)
            mbCompleted = False
        Finally
            moSyncLock.ReleaseWriterLock()
        End Try
    End Sub

    Public ReadOnly Property AsyncState() As Object Implements System.IAsyncResult.AsyncState
        Get
            Return moState
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements System.IAsyncResult.AsyncWaitHandle
        Get
            Dim Result As System.Threading.WaitHandle
            moSyncLock.AcquireReaderLock()
            Result = moWaitHandle
            moSyncLock.ReleaseReaderLock()
            Return Result
        End Get
    End Property

    Public ReadOnly Property IsCompleted() As Boolean Implements System.IAsyncResult.IsCompleted
        Get
            Dim Result As Boolean
            moSyncLock.AcquireReaderLock()
            Result = mbCompleted
            moSyncLock.ReleaseReaderLock()
            Return Result
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously() As Boolean Implements System.IAsyncResult.CompletedSynchronously
        Get
            Return mbCompletedSynchronous
        End Get
    End Property

    ''' <summary>
    ''' The flag and the event change under one writer lock, so a reader that sees IsCompleted True
    ''' can wait on the handle without blocking.
    ''' </summary>
    Public Sub SignalCompletion()
        moSyncLock.AcquireWriterLock()
        mbCompleted = True
        moWaitHandle.Set()
        moSyncLock.ReleaseWriterLock()
    End Sub

    Public Sub SignalCompletionSynchronous()
        ' Set before SignalCompletion so it is already True when waiters wake.
        mbCompletedSynchronous = True
        SignalCompletion()
    End Sub

    ' This proibits race conditions
    Public Property Exception() As Exception
        Get
            Dim Result As Exception
            ' The getter takes the writer lock, like the setter.
            moSyncLock.AcquireWriterLock()
            Result = moException
            moSyncLock.ReleaseWriterLock()
            Return Result
        End Get
        Set(ByVal Value As Exception)
            moSyncLock.AcquireWriterLock()
            moException = Value
            moSyncLock.ReleaseWriterLock()
        End Set
    End Property

    Public Sub CheckForError()
        moSyncLock.AcquireReaderLock()
        Try
            If moException IsNot Nothing Then
                ' Rethrows the stored exception object; the Finally releases the reader lock as it
                ' propagates.
                Throw moException
            End If
        Finally
            moSyncLock.ReleaseReaderLock()
        End Try
    End Sub

    Public Sub InvokeCallback()
        If moCallback IsNot Nothing Then
            ' Runs on the thread that calls this; ConnectThread calls it after SignalCompletion.
            moCallback.Invoke(Me)
        End If
    End Sub

End Class
