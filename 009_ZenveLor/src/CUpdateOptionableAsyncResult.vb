' Tracks one asynchronous options-data update for a symbol, country, exchange and symbol type, and
' hands it back to callers through the IAsyncResult contract. The worker records any failure in
' Exception, then calls SignalCompletion or SignalCompletionSynchronous, which set the completed
' flag and the ManualResetEvent together under the write lock. InvokeCallback then passes this
' same object to the callback. Waiters block on AsyncWaitHandle or poll IsCompleted, and
' afterwards call CheckForError to rethrow a stored failure. A ReaderWriterLockSlim guards the
' flag, the event and the exception.
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class CUpdateOptionableAsyncResult
    Implements IAsyncResult

#Region "Private Member Variables"
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    Private moState As Object
    ''' <summary>
    ''' Optional. InvokeCallback does nothing when it is Nothing, and otherwise passes this object
    ''' as the IAsyncResult argument.
    ''' </summary>
    Private moCallback As IOptionsDataManager.UpdateOptionableAsyncCallback

    ''' <summary>
    ''' mbCompleted is written only inside SignalCompletion under the write lock.
    ''' mbCompletedSynchronous is set just before that call and is read without the lock.
    ''' </summary>
    Private mbCompleted, mbCompletedSynchronous As Boolean
    ''' <summary>
    ''' A ManualResetEvent stays signalled after Set and releases every waiting thread.
    ''' </summary>
    Private moWaitHandle As ManualResetEvent
    Private moException As Exception
    ''' <summary>
    ''' Guards mbCompleted, moWaitHandle and moException. Readers of the flag and handle take the
    ''' read lock so several can check at once, while signalling and both Exception accessors take
    ''' the write lock.
    ''' </summary>
    Private moSyncLock As ReaderWriterLockSlim
#End Region

    Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                   ByVal oState As Object, ByVal oCallback As IOptionsDataManager.UpdateOptionableAsyncCallback)
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
        moState = oState
        moCallback = oCallback
        ' Created unsignalled, so a wait on AsyncWaitHandle blocks until SignalCompletion calls
        ' Set, and stays released from then on.
        moWaitHandle = New ManualResetEvent(False)
        moSyncLock = New ReaderWriterLockSlim()
    End Sub


#Region "Async Result Impl"
    Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
        Get
            Const sFILENAME = "IOptionsDataManager.vb"
            Dim sNativeErrInfo As String = String.Empty
            Try

                ' Returns the caller-supplied state object unchanged, whether or not the operation
                ' has completed.
                AsyncState = Me.moState

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
            End Try
        End Get 'AsyncState
    End Property

    Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements System.IAsyncResult.AsyncWaitHandle
        Get
            Const sFILENAME = "IOptionsDataManager.vb"
            Dim sNativeErrInfo As String = String.Empty
            Try

                moSyncLock.EnterReadLock()
                AsyncWaitHandle = Me.moWaitHandle
                moSyncLock.ExitReadLock()
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
            End Try
        End Get 'AsyncWaitHandle
    End Property

    Public ReadOnly Property IsCompleted() As Boolean Implements System.IAsyncResult.IsCompleted
        Get
            Const sFILENAME = "IOptionsDataManager.vb"
            Dim sNativeErrInfo As String = String.Empty
            Try

                ' Polling alternative to waiting on the handle: it stays False until
                ' SignalCompletion runs, then True for good.
                moSyncLock.EnterReadLock()
                IsCompleted = Me.mbCompleted
                moSyncLock.ExitReadLock()
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
            End Try
        End Get 'IsCompleted
    End Property

    Public ReadOnly Property CompletedSynchronously() As Boolean Implements System.IAsyncResult.CompletedSynchronously
        Get
            Const sFILENAME = "IOptionsDataManager.vb"
            Dim sNativeErrInfo As String = String.Empty
            Try

                CompletedSynchronously = Me.mbCompletedSynchronous
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
            End Try
        End Get 'CompletedSynchronously

    End Property

    Public Sub SignalCompletion()
        Const sFILENAME = "IOptionsDataManager.vb"
        Dim sNativeErrInfo As String = String.Empty
        Try

            ' The flag and the event change under one write lock, so a thread holding the read
            ' lock never sees IsCompleted True while the event is still unset.
            moSyncLock.EnterWriteLock()
            Me.mbCompleted = True
            Me.moWaitHandle.[Set]()
            moSyncLock.ExitWriteLock()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
        End Try
    End Sub

    Public Sub SignalCompletionSynchronous()
        Const sFILENAME = "IOptionsDataManager.vb"
        Dim sNativeErrInfo As String = String.Empty
        Try

            ' Assigned before SignalCompletion so the flag is already in place when the event
            ' releases waiters.
            Me.mbCompletedSynchronous = True
            Me.SignalCompletion()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
        End Try
    End Sub

    Public Property Exception() As Exception
        Get
            Const sFILENAME = "IOptionsDataManager.vb"
            Dim sNativeErrInfo As String = String.Empty
            Try

                moSyncLock.EnterWriteLock()
                Exception = moException
                moSyncLock.ExitWriteLock()
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
            End Try
        End Get 'Exception
        Set(ByVal value As Exception)
            ' Assigning the failure before SignalCompletion lets a thread released by the wait
            ' find it in CheckForError.
            moSyncLock.EnterWriteLock()
            moException = value
            moSyncLock.ExitWriteLock()
        End Set

    End Property

    ''' <summary>
    ''' Call after completion: with no stored failure it returns quietly, otherwise it rethrows the
    ''' exception the worker recorded.
    ''' </summary>
    Public Sub CheckForError()
        Const sFILENAME = "IOptionsDataManager.vb"
        Dim sNativeErrInfo As String = String.Empty
        Try

            moSyncLock.EnterReadLock()
            ' The Finally releases the read lock even when the stored exception is thrown, so the
            ' lock is not left held while the exception propagates.
            Try
                If moException IsNot Nothing Then
                    Throw moException
                End If
            Finally
                moSyncLock.ExitReadLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
        End Try
    End Sub

#End Region

    Public Sub InvokeCallback()
        Const sFILENAME = "IOptionsDataManager.vb"
        Dim sNativeErrInfo As String = String.Empty
        Try

            ' With no callback supplied the call is a no-op. Any exception the callback raises
            ' reaches the handler below, not the caller of InvokeCallback's caller directly.
            If moCallback IsNot Nothing Then
                moCallback(Me)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
        End Try
    End Sub
End Class
