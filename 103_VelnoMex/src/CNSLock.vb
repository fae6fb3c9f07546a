' Wraps a ReaderWriterLock with a default timeout fixed at construction, so callers can take
' shared or exclusive access without passing a timeout each time; a failed acquire is logged under
' the lock's name and then rethrown.
Option Strict On
Option Explicit On

Imports System.Threading
Imports ZenveLor

Public Class CNSLock

    Private moLock As ReaderWriterLock = New ReaderWriterLock
    Private msPerfCategory As String
    Private msName As String
    ''' <summary>
    ''' Default wait in milliseconds for the parameterless acquire methods; ReaderWriterLock treats
    ''' -1 as no limit.
    ''' </summary>
    Private mnTimeout As Integer


    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal nTimeout As Integer)
        msPerfCategory = sPerfCategory
        msName = sName
        mnTimeout = nTimeout
    End Sub


    Public Property Name() As String
        Get
            Name = msName
        End Get
        Set(ByVal value As String)
            msName = value
        End Set
    End Property


    Public Sub AcquireReaderLock()
        AcquireReaderLock(mnTimeout)
    End Sub

    Public Sub AcquireReaderLock(ByVal nTimeout As Integer)
        Try
            ' ReaderWriterLock throws ApplicationException when the timeout expires; rethrowing
            ' after logging means the caller still sees the failure.
            moLock.AcquireReaderLock(nTimeout)

        Catch oEx As Exception
            SetDeadlockCounter()
            LogWarning(msName & " lock", "AcquireReaderLock timeout.")
            Throw oEx
        End Try
    End Sub


    Public Sub ReleaseReaderLock()
        ' The held check makes the release a no-op on a thread holding no reader lock; each call
        ' drops one level of a recursively held lock.
        If moLock.IsReaderLockHeld() Then moLock.ReleaseReaderLock()
    End Sub

    Public Sub AcquireWriterLock()
        AcquireWriterLock(mnTimeout)
    End Sub

    Public Sub AcquireWriterLock(ByVal nTimeout As Integer)
        Try
            moLock.AcquireWriterLock(nTimeout)

        Catch oEx As Exception
            SetDeadlockCounter()
            LogWarning(msName & " lock", "AcquireWriterLock timeout.")
            Throw oEx
        End Try
    End Sub

    Public Sub ReleaseWriterLock()
        If moLock.IsWriterLockHeld() Then moLock.ReleaseWriterLock()
    End Sub

    Public Sub ReleaseAll()
        ReleaseReaderLock()
        ReleaseWriterLock()
    End Sub


    Private Shared Sub LogWarning(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Log(sSource & ": " & sFormat, aoArg)
    End Sub

    Private Sub SetDeadlockCounter()
    End Sub

End Class
