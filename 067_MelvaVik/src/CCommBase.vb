Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports ZenveLor.modOTError

''' <summary>
''' Common part of CCommServer and CCommClient: the protocol, the connection polls whose threads read
''' and write the connections, and the protocol's timer. A connection is handed to the poll that
''' holds the fewest; each poll is sized for nMaxConnPerPoll connections.
''' </summary>
<ComVisible(False)> Public MustInherit Class CCommBase

    Protected moProtocol As CProtocolBase
    Private maoConnPolls() As CConnectionPoll
    Private moTimerThread As CThread
    Private mnTimer As Integer

    '-----------------------------------------
    Protected Sub New(ByVal oProtocol As CProtocolBase, ByVal bClient As Boolean, ByVal nMaxConnPolls As Integer, ByVal nMaxConnPerPoll As Integer)
        Dim i As Integer

        moProtocol = oProtocol
        ReDim maoConnPolls(nMaxConnPolls - 1)
        For i = 0 To nMaxConnPolls - 1
            maoConnPolls(i) = New CConnectionPoll(Me, bClient, nMaxConnPerPoll)
        Next
    End Sub
    '-----------------------------------------
    Public ReadOnly Property Protocol() As CProtocolBase
        Get
            Protocol = moProtocol
        End Get
    End Property
    '-----------------------------------------
    Public Overridable Sub Initialize()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oPoll As CConnectionPoll

            For Each oPoll In maoConnPolls
                oPoll.StartProcessing()
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    Public Overridable Sub Terminate()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oPoll As CConnectionPoll

            ' The timer stops first, so the protocol's DoEvents no longer runs against closing
            ' connections.
            If moTimerThread IsNot Nothing Then
                CThreadPool.RemoveThread(moTimerThread)
                moTimerThread = Nothing
            End If
            For Each oPoll In maoConnPolls
                oPoll.StopProcessing()
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    ''' <summary>
    ''' Calls the protocol's DoEvents every nTimer milliseconds on a thread of its own.
    ''' </summary>
    Public Sub StartTimer(ByVal nTimer As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            mnTimer = nTimer
            If moTimerThread Is Nothing Then
                moTimerThread = New CThread(moProtocol.PerfCategory, moProtocol.Name + ":Timer", AddressOf TimerThread, True)
                CThreadPool.AddThread(moTimerThread)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '-----------------------------------------
    ''' <summary>
    ''' The base hands the connection to the poll holding the fewest connections: a client
    ''' connection that is not connected yet waits there to be connected, any other is read and
    ''' written from then on.
    ''' </summary>
    Public Overridable Sub ProcessNewConnection(ByVal oConnection As CConnection)
        Dim oPoll As CConnectionPoll
        Dim oLeast As CConnectionPoll = maoConnPolls(0)

        For Each oPoll In maoConnPolls
            If oPoll.Count < oLeast.Count Then oLeast = oPoll
        Next
        oLeast.AddConnection(oConnection)
    End Sub
    '-----------------------------------------
    ''' <summary>
    ''' The poll has already dropped the connection; the derived classes tell their protocol.
    ''' </summary>
    Public Overridable Sub ExpireConnection(ByVal oConnection As CConnection)
        CFileLog.TraceInfo("CommManager", "Handle {0}: connection expired.", oConnection.Handle)
    End Sub
    '-----------------------------------------
    Public MustOverride Sub ConnectionError(ByVal oConnection As CConnection, ByVal nError As ObviRia.enuNSError, ByVal sDescription As String)
    '-----------------------------------------
    Public MustOverride Sub ProcessData(ByVal oConnection As CConnection)
    '-----------------------------------------
    ''' <summary>
    ''' A poll or listener thread that failed reports here; it starts its loop again by itself
    ''' after 5 seconds.
    ''' </summary>
    Public Sub RequestRestart(ByVal sName As String, ByVal sReason As String)
        CFileLog.LogWarning("CommManager", "{0}: restart requested ({1}).", sName, sReason)
    End Sub
    '=========================================
    Private Sub TimerThread()
        Do While Not moTimerThread.MustStop
            Try
                moProtocol.DoEvents(moTimerThread)
                moTimerThread.UpdateStats()
                moTimerThread.Wait(mnTimer)
            Catch ex As Threading.ThreadAbortException
                Threading.Thread.ResetAbort()
                Exit Do
            Catch ex As Exception
                CFileLog.LogException(ex)
                moTimerThread.Wait(mnTimer)
            End Try
        Loop
    End Sub
    '-----------------------------------------
End Class
