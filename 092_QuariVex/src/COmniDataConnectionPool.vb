' Keeps one process-wide pool of COmniDataConnection objects, created lazily by Instance, with its
' size limit read from VTWeb.INI. The parameterless GetConnection makes a single attempt under a
' write lock. It reuses the first item whose Busy flag is clear or adds a new one while the pool
' is below the limit, then connects that item outside the lock if needed. The timed overload
' repeats that attempt every 100 ms until it succeeds, the global exit flag is set or the timeout
' passes. Credentials and retry settings are copied once from goOmniDataDownload and given to each
' new connection.
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports System
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class COmniDataConnectionPool
    ''' <summary>
    ''' Created only once, by Instance, while moInstanceLock is held.
    ''' </summary>
    Private Shared moInstance As COmniDataConnectionPool
    Private Shared ReadOnly moInstanceLock As New Object()

    Private mnMaxConnections As Integer
    Private moListConnections As New List(Of COmniDataConnection)(16)
    ''' <summary>
    ''' Only the write lock is ever taken, and NoRecursion makes a nested entry on the same thread
    ''' throw instead of re-entering.
    ''' </summary>
    Private moListConnectionsLock As New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion)

    Private mnTimeout As Int16
    Private mnNumRetries As Integer
    Private mnNumLoginRetries As Integer

    Private msUser As String
    Private msPassword As String
    '===================================================================================
    Protected Sub New()

    End Sub
    '===================================================================================
    Public Shared ReadOnly Property Instance() As COmniDataConnectionPool
        Get
            Dim lsError As String = String.Empty

            Try

                ' The Nothing check and the creation both happen inside the lock, so concurrent
                ' first callers share one instance. The limit comes from MaxServerConnections in
                ' the OptionData section.
                SyncLock moInstanceLock
                    If moInstance Is Nothing Then
                        moInstance = New COmniDataConnectionPool
                        moInstance.Initialize(StringToIntegerUS(CIni.LoadStringFromIni(AppPath() & "\Database\VTWeb.INI", "OptionData", "MaxServerConnections", "8")))
                    End If
                    Instance = moInstance
                End SyncLock
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lsError, False)
            End Try

        End Get
    End Property
    '===================================================================================
    Public Sub Initialize(ByVal nMaxConnection As Integer)
        Dim lsError As String = String.Empty

        Try

            With CType(goOmniDataDownload, CEODNSData)

                msUser = .User
                msPassword = .Password

                ' Settings are given minimum values: a stored timeout of 30 becomes 60, and a
                ' retry count of 1 becomes 2.
                mnTimeout = Math.Max(.Timeout, CType(60, Short))
                mnNumRetries = Math.Max(.Retries, 2)
                mnNumLoginRetries = Math.Max(.LoginRetries, 2)
	mnMaxConnections = nMaxConnection

            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lsError, False)
        End Try
    End Sub
    '===================================================================================
    Public Function GetConnection(ByVal nTimeoutSeconds As Integer) As COmniDataConnection
        Dim lsError As String = String.Empty

        Try
            Dim loConn As COmniDataConnection
            Dim timer As Stopwatch = Stopwatch.StartNew()

            ' The condition is tested after the body, so at least one attempt is made even when
            ' nTimeoutSeconds is zero or negative. With 5 seconds and a full pool this gives at
            ' most about 50 attempts.
            Do
                loConn = GetConnection()

                If loConn Is Nothing Then
                    Thread.Sleep(100)
                    ' DoEvents pumps the Windows message queue so that a UI thread waiting here
                    ' keeps responding.
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' The wait stops as soon as a connection is found or shutdown is flagged through
                ' gbExit.
                If loConn IsNot Nothing Or goGlobals.gbExit Then
                    Exit Do
                End If

            Loop While timer.Elapsed.TotalSeconds < nTimeoutSeconds

            Return loConn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lsError, False)
        End Try

        Return Nothing
End Function
'======================================================================================================
Public Function GetConnection() As COmniDataConnection
Dim loConn As COmniDataConnection = Nothing

Try
            ' Waits up to 30 seconds for exclusive access. On timeout the exception is logged by
            ' the handler below, and Nothing is returned.
            If Not moListConnectionsLock.TryEnterWriteLock(30 * 1000) Then
                Throw New TimeoutException("Failed to obtain a lock on the connections pool: Timeut.")
            End If

            ' On shutdown the lock is released here by hand, because this branch lies outside the
            ' Try/Finally that releases it otherwise.
            If goGlobals.gbExit Then
                moListConnectionsLock.ExitWriteLock()
                Return Nothing
            Else
                Try
                    For Each loItem As COmniDataConnection In moListConnections
                        If Not loItem.Busy Then
                            loConn = loItem
                            ' An idle item that is still connected keeps Busy False. A
                            ' disconnected item is marked Busy so that another caller does not
                            ' take it while it reconnects after the lock is released.
                            loItem.Busy = Not loItem.Connected
                            Exit For
                        End If
                    Next loItem

                    ' Checking the count and adding the item under the same write lock keeps the
                    ' list from growing past mnMaxConnections.
                    If loConn Is Nothing And (moListConnections.Count < mnMaxConnections) Then
                        loConn = New COmniDataConnection
                        loConn.Busy = True
                        loConn.Initialize(msUser, msPassword, mnTimeout, mnNumRetries, mnNumLoginRetries)
                        moListConnections.Add(loConn)
                    End If
                Finally
                    moListConnectionsLock.ExitWriteLock()
                End Try
            End If
            If loConn IsNot Nothing Then
                ' Connecting happens outside the lock, so a slow connect does not block other
                ' callers. The Finally clears Busy whether Connect succeeds or fails, so a failed
                ' item stays in the list and can be picked again on a later call.
                If Not loConn.Connected Then
                    loConn.Busy = True
                    Try
                        If Not loConn.Connect() Then
                            Return Nothing
                        End If
                    Finally
                        loConn.Busy = False
                    End Try

                End If
            End If
        Catch ex As Exception
            LogException(ex, False)
        End Try

        Return loConn
    End Function
    '===================================================================================
End Class
