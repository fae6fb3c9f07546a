' Implements IAsyncResult for background operations. A worker stores any exception, calls
' SignalCompletion to set the flag and release the manual-reset wait handle, and then calls
' InvokeCallback. A CNSLock guards the completion flag, handle and exception, so waiting callers
' and the worker can use them from different threads. CheckForError lets the consumer rethrow the
' worker's exception on its own thread.
Option Explicit On

Imports System.Threading
Imports VelnoMex

Public Class CNSAsyncResult
    Implements IAsyncResult

    Dim moState As Object
    Dim moCallback As AsyncCallback
    Dim mbCompleted As Boolean
    Dim mbCompletedSynchronous As Boolean
    ''' <summary>
    ''' Manual-reset, so once set it stays signaled for every waiter, including ones that start
    ''' waiting later.
    ''' </summary>
    Dim moWaitHandle As ManualResetEvent
    Dim moException As Exception
    Dim moSyncLock As CNSLock

    Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
        moCallback = oCallback
        moState = oState

        ' Each result has its own lock, created with a timeout of 10000.
        moSyncLock = New CNSLock("", "NSAsyncResult", 10000)
        moSyncLock.AcquireWriterLock()
        Try
            moWaitHandle = New ManualResetEvent(False)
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
            Dim oHandle As System.Threading.WaitHandle
            moSyncLock.AcquireReaderLock()
            oHandle = moWaitHandle
            moSyncLock.ReleaseReaderLock()
            Return oHandle
        End Get
    End Property

    Public ReadOnly Property IsCompleted() As Boolean Implements System.IAsyncResult.IsCompleted
        Get
            Dim bCompleted As Boolean
            moSyncLock.AcquireReaderLock()
            bCompleted = mbCompleted
            moSyncLock.ReleaseReaderLock()
            Return bCompleted
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously() As Boolean Implements System.IAsyncResult.CompletedSynchronously
        Get
            Return mbCompletedSynchronous
        End Get
    End Property

    Public Sub SignalCompletion()
        moSyncLock.AcquireWriterLock()
        mbCompleted = True
        moWaitHandle.Set()
        moSyncLock.ReleaseWriterLock()
    End Sub

    ''' <summary>
    ''' Records that the work finished on the starting thread, then signals.
    ''' </summary>
    Public Sub SignalCompletionSynchronous()
        mbCompletedSynchronous = True
        SignalCompletion()
    End Sub

    Public Property Exception() As Exception
        Get
            Dim oException As Exception
            moSyncLock.AcquireWriterLock()
            oException = moException
            moSyncLock.ReleaseWriterLock()
            Return oException
        End Get
        Set(ByVal value As Exception)
            moSyncLock.AcquireWriterLock()
            moException = value
            moSyncLock.ReleaseWriterLock()
        End Set
    End Property

    ''' <summary>
    ''' Rethrows the stored exception object itself. The Finally releases the reader lock even as it
    ''' throws.
    ''' </summary>
    Public Sub CheckForError()
        moSyncLock.AcquireReaderLock()
        Try
            If moException IsNot Nothing Then
                Throw moException
            End If
        Finally
            moSyncLock.ReleaseReaderLock()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the callback on the calling thread, so callers signal completion before this.
    ''' </summary>
    Public Sub InvokeCallback()
        If moCallback IsNot Nothing Then
            moCallback.Invoke(Me)
        End If
    End Sub

End Class
