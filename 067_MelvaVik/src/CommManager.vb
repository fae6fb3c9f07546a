' Keeps pools of TCP connections moving between lock-guarded collections, and accepts incoming
' connections on listening sockets. CConnectionPoll holds connections in a sorted list of
' connected ones, a sorted list waiting to connect, a queue of disconnected ones awaiting expiry,
' and a queue of newly connected ones. Its data thread polls each connected connection for input
' and output, and expires or requeues those that fail. Its connect thread, run only in client
' pools, starts and checks connect attempts and hands finished ones to the new-connections queue.
' CListener binds one socket per port on a single adapter address and passes each accepted socket
' to the comm server as a server connection. StartProcessing and StartListen start the worker
' threads, and StopProcessing and StopListen remove them.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports ObviRia.CNSException
Imports ObviRia.enuNSError
Imports ObviRia.modMain
Imports ObviRia.ModResources
Imports VelnoMex
Imports ObviRia
Imports ZenveLor

''' <summary>
''' mnCount is raised whenever a connection enters the connected or to-connect list, and lowered
''' when a worker thread removes it from one. It is not changed for the two queues.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CConnectionPoll
    Private moCommManager As CCommBase
    ''' <summary>
    ''' When True, StartProcessing also runs the connect thread, the data thread drains the
    ''' new-connections queue first, and dropped keep-alive connections are put back on the
    ''' to-connect list.
    ''' </summary>
    Private mbClient As Boolean
    ''' <summary>
    ''' Initial capacity for all four collections and for the scratch lists of both worker threads.
    ''' </summary>
    Private mnCapacity As Integer

    '---Connected Connections-----------------------------------
    Private moListConnected As SortedList
    ''' <summary>
    ''' Each collection has its own lock. The data thread holds this one for a whole pass over the
    ''' connected list.
    ''' </summary>
    Private moConnectedLock As CNSLock

    '---ToConnect Connections-----------------------------------
    Private moListToConnect As SortedList
    Private moToConnectLock As CNSLock

    '---Disconnected Connections--------------------------------
    Private moListDisconnected As Queue
    Private moDisconnectedLock As CNSLock

    '---New Connections------------------------------------------
    'these are connections that have "connected" - but the server
    ' still needs to know the remote IDs before a CONNECT event can fire
    Private moListNewConnections As Queue
    Private moNewConnectionsLock As CNSLock

    '---mnCount--------------------------------------------------
    Private mnCount As Integer

    '---Threads---------------------------------------------------
    Private moProcessDataThread As CThread
    ''' <summary>
    ''' Created only when mbClient is True, so it stays Nothing in server pools.
    ''' </summary>
    Private moConnectThread As CThread

    ''' <summary>
    ''' A client pool also keeps connections waiting to be connected; nCapacity sizes the lists.
    ''' </summary>
    Public Sub New(ByVal oCommManager As CCommBase, ByVal bClient As Boolean, ByVal nCapacity As Integer)
        ' The protocol's perf category names every lock, so lock statistics are grouped per
        ' protocol.
        Dim sPerfCategory As String = oCommManager.Protocol.PerfCategory

        moCommManager = oCommManager
        mbClient = bClient
        mnCapacity = nCapacity
        moListConnected = New SortedList(nCapacity)
        moConnectedLock = New CNSLock(sPerfCategory, "Connected Connections", 10000)
        moListToConnect = New SortedList(nCapacity)
        moToConnectLock = New CNSLock(sPerfCategory, "ToConnect Connections", 10000)
        moListDisconnected = New Queue(nCapacity)
        moDisconnectedLock = New CNSLock(sPerfCategory, "Disconnected Connections", 10000)
        moListNewConnections = New Queue(nCapacity)
        moNewConnectionsLock = New CNSLock(sPerfCategory, "New Connections", 10000)
    End Sub

    ''' <summary>
    ''' Reads mnCount without taking any lock. It may lag a worker thread that is changing the
    ''' count.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Dim sEndFunc As String = "Property Get Count() As Integer"
            Try

                Count = mnCount

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEndFunc)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndFunc, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' StopProcessing runs first, so a restart never leaves a second worker thread. It also
    ''' disconnects and empties every collection, which drops connections added before this call.
    ''' </summary>
    Public Sub StartProcessing()
        Dim sEndFunc As String = "Sub StartProcessing()"
        Try

            StopProcessing()

            moProcessDataThread = New CThread(moCommManager.Protocol.PerfCategory, moCommManager.Protocol.Name + ":ProcessData", AddressOf ProcessDataThread, True)
            CThreadPool.AddThread(moProcessDataThread)

            If (mbClient) Then
                moConnectThread = New CThread(moCommManager.Protocol.PerfCategory, moCommManager.Protocol.Name + ":ConnectSockets", AddressOf ConnectSocketsThread, False)
                CThreadPool.AddThread(moConnectThread)
            End If


        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEndFunc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndFunc, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the worker threads from the thread pool before clearing. Each cleared entry is
    ''' disconnected only if it reports Connected.
    ''' </summary>
    Public Sub StopProcessing()
        Dim sEndFunc As String = "Sub StopProcessing()"
        Try

            If (moProcessDataThread IsNot Nothing) Then
                CThreadPool.RemoveThread(moProcessDataThread)
                moProcessDataThread = Nothing
            End If

            If (mbClient) Then
                If (moConnectThread IsNot Nothing) Then
                    CThreadPool.RemoveThread(moConnectThread)
                    moConnectThread = Nothing
                End If
            End If

            ClearConnectionList(moListConnected)
            ClearConnectionList(moListToConnect)
            ClearConnectionQueue(moListDisconnected)
            ClearConnectionQueue(moListNewConnections)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEndFunc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndFunc, False)
        End Try
    End Sub

    ''' <summary>
    ''' A client-type connection that is not yet connected goes to the to-connect list. Every other
    ''' connection goes straight to the connected list for the data thread to poll.
    ''' </summary>
    Public Sub AddConnection(ByVal oConnection As CConnection)
        Dim sEndFunc As String = "Sub AddConnection(CConnection oConnection)"
        Try

            If (oConnection.ConnectionType = enuConnectionType.enuClient) And (Not oConnection.Connected) Then
                moToConnectLock.AcquireWriterLock()
                Try

                    moListToConnect.Add(oConnection.Handle, oConnection)
                    ' The connect thread compares this stamp with DelayConnect. With a
                    ' DelayConnect of 15, the first BeginConnect waits until more than 15 whole
                    ' seconds have passed.
                    oConnection.RequestConnectTime = Now

                Finally
                    moToConnectLock.ReleaseWriterLock()
                End Try
            Else
                moConnectedLock.AcquireWriterLock()
                Try

                    moListConnected.Add(oConnection.Handle, oConnection)

                Finally
                    moConnectedLock.ReleaseWriterLock()
                End Try
            End If

            ' The count is changed atomically. Both worker threads also decrement it.
            Interlocked.Increment(mnCount)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEndFunc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndFunc, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each pass of the inner loop drains the new-connections queue (client pools only), then the
    ''' disconnected queue, then walks the connected list. An exception other than an abort ends the
    ''' pass, requests a restart and re-enters the outer loop after Sleep(5000).
    ''' </summary>
    Protected Sub ProcessDataThread()
        ' Static, so the scratch list survives between calls. Failed connections are collected
        ' here and removed only after the walk, because removing from a SortedList during an index
        ' walk would shift the remaining indices.
        Static saDisconnected As ArrayList = New ArrayList(mnCapacity)

        Dim bDataError As Boolean
        Dim nIdx As Integer
        Dim oConnection As CConnection
        Dim oEx As Exception
        Dim oTEx As ThreadAbortException

        CFileLog.TraceInfo("CommManager", moProcessDataThread.Name & " thread started.")

        Do While Not moProcessDataThread.MustStop
            Try


                Do While Not moProcessDataThread.MustStop

                    'Clean up newly connected..
                    If (mbClient) Then
                        ' The lock is held while ProcessNewConnection runs. The connect thread's
                        ' enqueue waits until the whole queue is drained.
                        moNewConnectionsLock.AcquireWriterLock()
                        Do While (moListNewConnections.Count > 0)
                            If (moProcessDataThread.MustStop) Then Exit Do

                            oConnection = moListNewConnections.Dequeue()
                            Try

                                ' Each failure is logged separately, so one bad connection does
                                ' not stop the drain.
                                moCommManager.ProcessNewConnection(oConnection)
                            Catch ex As Exception
                                oEx = ex
                                CFileLog.LogException(oEx)
                            End Try
                        Loop
                        moNewConnectionsLock.ReleaseWriterLock()
                    End If

                    moDisconnectedLock.AcquireWriterLock()
                    ' Connections queued by the previous pass's walk are expired here. Canceled
                    ' ones are dequeued and dropped without ExpireConnection.
                    Do While (moListDisconnected.Count > 0)
                        If (moProcessDataThread.MustStop) Then Exit Do

                        oConnection = moListDisconnected.Dequeue()
                        If (oConnection.Canceled = False) Then ExpireConnection(oConnection)
                    Loop
                    moDisconnectedLock.ReleaseWriterLock()

                    '---Loop through the Connections and process data-------------------------
                    moConnectedLock.AcquireWriterLock()
                    ' The connected lock is held for the whole walk, so AddConnection blocks until
                    ' the pass ends.
                    For nIdx = 0 To (moListConnected.Count - 1)
                        If (moProcessDataThread.MustStop) Then Exit For

                        oConnection = moListConnected.GetByIndex(nIdx)

                        ' ProcessConnectionData returns False only when it caught a non-abort
                        ' exception. A connection that simply lost its link is caught by the
                        ' Connected check instead.
                        bDataError = Not ProcessConnectionData(oConnection)
                        If (bDataError) Or (oConnection.Connected = False) Or (oConnection.Canceled) Then

                            saDisconnected.Add(oConnection)

                            'make sure to clear canceled to disconnect, we need to do this 
                            'in case the server Cancels before the last walk thru
                            If (oConnection.Canceled) Then oConnection.KeepAlive = False

                            ' The connection is disconnected in every case before the pool decides
                            ' between reconnecting and expiring it.
                            oConnection.Disconnect()

                            ' Reconnect path: the connection is expired now and added back to the
                            ' to-connect list. The count is raised here and lowered again when the
                            ' entry leaves the connected list below, so the net change is zero.
                            If (mbClient And oConnection.KeepAlive And (oConnection.Canceled = False)) Then
                                CFileLog.TraceInfo("ConnectionPool.ProcessDataThread", "Handle {0}: connection disconnected (try reconnect): Data Errors={1}, Connected={2}, Canceled={3}", oConnection.Handle, bDataError, oConnection.Connected, oConnection.Canceled)

                                ExpireConnection(oConnection)

                                moToConnectLock.AcquireWriterLock()
                                moListToConnect.Add(oConnection.Handle, oConnection)
                                Interlocked.Increment(mnCount)
                                moToConnectLock.ReleaseWriterLock()
                            Else
                                CFileLog.TraceInfo("ConnectionPool.ProcessDataThread", "Handle {0}: connection disconnected: Data Errors={1}, Connected={2}, Canceled={3}", oConnection.Handle, bDataError, oConnection.Connected, oConnection.Canceled)

                                ' Non-reconnecting connections are queued for the disconnected
                                ' drain at the start of the next pass.
                                moDisconnectedLock.AcquireWriterLock()
                                moListDisconnected.Enqueue(oConnection)
                                moDisconnectedLock.ReleaseWriterLock()
                            End If
                        End If

                        'every 10 connections give the others some time (Threading woes)
                        If (nIdx Mod 10 = 0) Then
                            moProcessDataThread.Sleep(2)
                        End If

                        moProcessDataThread.UpdateStats()
                        'Next Connection
                    Next nIdx

                    'Remove the connections that are not connected anymore
                    For Each oConnection In saDisconnected
                        If (moProcessDataThread.MustStop) Then Exit For

                        moListConnected.Remove(oConnection.Handle)
                        Interlocked.Decrement(mnCount)
                    Next oConnection
                    saDisconnected.Clear()

                    moConnectedLock.ReleaseWriterLock()


                    moProcessDataThread.UpdateStats()
                    moProcessDataThread.Sleep(5)
                Loop
            Catch ex As ThreadAbortException
                oTEx = ex
                Threading.Thread.ResetAbort()
                Exit Do
            Catch ex As Exception
                oEx = ex
                CFileLog.LogException(oEx)

                moCommManager.RequestRestart(moProcessDataThread.Name, "Exception")

                moProcessDataThread.Sleep(5000)
            Finally
                ' Runs after both an abort and an error, so a lock left taken by the interrupted
                ' pass is released before the loop retries or the thread ends.
                UnlockAll()
            End Try
        Loop

        CFileLog.TraceInfo("CommManager", moProcessDataThread.Name & " thread stoped.")

    End Sub

    ''' <summary>
    ''' Runs only in client pools and holds the to-connect lock for each full pass. Connected or
    ''' canceled entries leave the list. Other entries either start a new attempt or have their
    ''' current attempt checked.
    ''' </summary>
    Protected Sub ConnectSocketsThread()
        Static saConnected As ArrayList = New ArrayList(mnCapacity)

        Dim nIdx As Integer
        Dim oConnection As CConnection
        Dim oTEx As ThreadAbortException
        Dim oEx As Exception

        CFileLog.TraceInfo("CommManager", moConnectThread.Name & " thread started.")

        Do While (True)
            Try

                Do While (True)
                    moToConnectLock.AcquireWriterLock()
                    For nIdx = 0 To moListToConnect.Count - 1
                        oConnection = moListToConnect.GetByIndex(nIdx)

                        ' An entry that is still Connecting is skipped for this pass after
                        ' Sleep(1).
                        With oConnection
                            If (Not oConnection.Connecting) Then
                                ' Canceled entries are disconnected and lose KeepAlive, so the
                                ' data thread will not requeue them.
                                If (.Connected Or oConnection.Canceled) Then
                                    saConnected.Add(oConnection)
                                    If (oConnection.Canceled) Then
                                        .Disconnect()
                                        .KeepAlive = False

                                    Else
                                        'this can go ahead and stay as the SendTimeBase assures only one send per our standards.
                                        .SendTimeUpdate()

                                        'must place in the newconnection queue so that the connection atifacts are processed
                                        moNewConnectionsLock.AcquireWriterLock()
                                        ' Handed to the data thread, which calls the comm
                                        ' manager's ProcessNewConnection on its next pass.
                                        moListNewConnections.Enqueue(oConnection)
                                        moNewConnectionsLock.ReleaseWriterLock()
                                    End If

                                ElseIf (DateDiff(DateInterval.Second, .LastConnectTime, Now) > .ReconnectInterval) Then

                                    'note: will try reconnect every ReconnectInterval seconds, but this is throttled 
                                    '       so it won't try more then once every n seconds, and this
                                    '       will avoid reconnecting too often, regardless of the
                                    '       length of the ReconnectInterval
                                    If (DateDiff(DateInterval.Second, .RequestConnectTime, Now) > .DelayConnect) Then '15 secs default
                                        .BeginConnect()
                                    End If
                                Else
                                    ' Reached while less than ReconnectInterval seconds have
                                    ' passed since LastConnectTime. For example, with an interval
                                    ' of 30 and a last attempt 10 seconds ago, only the status of
                                    ' the attempt is checked. After 31 seconds, and with
                                    ' RequestConnectTime past DelayConnect, BeginConnect runs
                                    ' instead.
                                    CheckConnectStatus(oConnection)
                                End If
                            Else
                                moConnectThread.Sleep(1)
                            End If
                        End With

                        moConnectThread.UpdateStats()
                    Next nIdx

                    'Remove the newly connected or canceled ones from toconnect queue 
                    For Each oConnection In saConnected
                        ' Lowers the count raised by AddConnection or by the reconnect requeue in
                        ' the data thread.
                        moListToConnect.Remove(oConnection.Handle)
                        Interlocked.Decrement(mnCount)
                    Next

                    saConnected.Clear()
                    moToConnectLock.ReleaseWriterLock()

                    moConnectThread.UpdateStats()
                    moConnectThread.Sleep(5)
                Loop
            Catch ex As ThreadAbortException
                oTEx = ex
                Threading.Thread.ResetAbort()
                Exit Do
            Catch ex As Exception
                oEx = ex
                CFileLog.LogException(oEx)

                moCommManager.RequestRestart(moConnectThread.Name, "Exception")

                moConnectThread.Sleep(5000)
            Finally
                UnlockAll()
            End Try
        Loop

        CFileLog.TraceInfo("CommManager", moConnectThread.Name & " thread stoped.")

    End Sub

    ''' <summary>
    ''' AcceptInput(1000) runs first. Only a connection still connected afterwards gets ProcessData,
    ''' a time update and SendOutput. Binary connections test HasPendingInput, and others test
    ''' HasPendingCommData, so ProcessData runs only when input is waiting.
    ''' </summary>
    Private Function ProcessConnectionData(ByVal oConnection As CConnection) As Boolean
        Dim bDoAccept As Boolean

        Try

            oConnection.AcceptInput(1000)

            If (oConnection.Connected) Then

                bDoAccept = (If(oConnection.UseBinaryData, oConnection.HasPendingInput, oConnection.HasPendingCommData))
                If (bDoAccept) Then moCommManager.ProcessData(oConnection)

                'to make sure we have time updates.
                oConnection.SendTimeUpdate()

                'send the messages
                oConnection.SendOutput()
            End If

            ' True even when the connection is no longer connected. The caller checks Connected
            ' separately.
            Return True

        Catch ex As ThreadAbortException
            Dim oTEx As ThreadAbortException = ex
            Throw oTEx

        Catch ex As Exception
            Dim oEx As Exception = ex
            CFileLog.LogException(oEx)

            ' Any other failure is reported as enuSystemException, and the connection is
            ' disconnected before False is returned.
            moCommManager.ConnectionError(oConnection, enuNSError.enuSystemException, oEx.ToString)
            oConnection.Disconnect()

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lets the connection poll its pending connect attempt. A CNSException passes its own
    ''' ErrorCode to ConnectionError, while any other exception is logged and reported as
    ''' enuSystemException. Both cases disconnect first. The caller ignores the return value.
    ''' </summary>
    Private Function CheckConnectStatus(ByVal oConnection As CConnection) As Boolean
        Dim oEx2 As CNSException

        Try

            oConnection.CheckConnectStatus()
            Return True

        Catch ex As CNSException
            oEx2 = ex

            oConnection.Disconnect()

            moCommManager.ConnectionError(oConnection, oEx2.ErrorCode, oEx2.ToString)
            Return False

        Catch ex As ThreadAbortException
            Dim oTEx As ThreadAbortException = ex
            Throw oTEx

        Catch ex As Exception
            Dim oEx As Exception = ex
            CFileLog.LogException(oEx)

            oConnection.Disconnect()

            moCommManager.ConnectionError(oConnection, enuNSError.enuSystemException, oEx.ToString)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Disconnects only the entries that report Connected, then empties the list in one call.
    ''' </summary>
    Private Sub ClearConnectionList(ByVal oConnList As SortedList)
        Dim nIdx As Integer
        Dim oConnection As CConnection

        For nIdx = 0 To oConnList.Count - 1
            oConnection = CType(oConnList.GetByIndex(nIdx), CConnection)
            If (oConnection.Connected) Then oConnection.Disconnect()
        Next nIdx

        oConnList.Clear()
    End Sub

    ''' <summary>
    ''' Dequeues until the queue is empty, disconnecting connected entries on the way.
    ''' </summary>
    Private Sub ClearConnectionQueue(ByVal oConnQueue As Queue)
        Dim oConnection As CConnection

        Do While (oConnQueue.Count > 0)
            oConnection = oConnQueue.Dequeue
            If (oConnection.Connected) Then oConnection.Disconnect()
        Loop
    End Sub

    ''' <summary>
    ''' Failures are logged and swallowed, so one failing expiry does not abort the disconnected
    ''' drain or the reconnect path.
    ''' </summary>
    Private Sub ExpireConnection(ByVal oConnection As CConnection)
        Dim oEx As Exception

        Try

            moCommManager.ExpireConnection(oConnection)


        Catch ex As Exception
            oEx = ex
            CFileLog.LogException(oEx)

        End Try
    End Sub

    ''' <summary>
    ''' Logs and swallows failures from the comm manager's handling of a new connection.
    ''' </summary>
    Private Sub ProcessNewConnection(ByVal oConnection As CConnection)
        Dim oEx As Exception

        Try
            moCommManager.ProcessNewConnection(oConnection)


        Catch ex As Exception
            oEx = ex
            CFileLog.LogException(oEx)

        End Try
    End Sub

    ''' <summary>
    ''' Calls ReleaseAll on all four locks. The worker threads call it from Finally, so an exception
    ''' thrown between an acquire and its release cannot leave a lock held.
    ''' </summary>
    Private Sub UnlockAll()
        moConnectedLock.ReleaseAll()
        moDisconnectedLock.ReleaseAll()
        moToConnectLock.ReleaseAll()
        moNewConnectionsLock.ReleaseAll()
    End Sub
End Class

''' <summary>
''' Owns one listen thread that serves every configured port on a single adapter address.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CListener
    Private moCommServer As CCommServer
    ''' <summary>
    ''' An adapter of 0, or one beyond the number of resolved addresses, makes AddressList throw.
    ''' The thread then treats that as an error, requests a restart and retries after Sleep(5000).
    ''' </summary>
    Private mnAdapter As Integer
    ''' <summary>
    ''' One listening socket is created per port, index-aligned with the socket array in
    ''' ListenThread.
    ''' </summary>
    Private manPorts() As Integer

    Private moListenThread As CThread

    Public Sub New(ByVal oCommServer As CCommServer, ByVal nAdapter As Integer, ByVal anPorts() As Integer)
        moCommServer = oCommServer
        mnAdapter = nAdapter
        manPorts = anPorts
    End Sub

    Public ReadOnly Property Adapter() As Integer
        Get
            Dim sEndFunc As String = "Property Get Adapter() As Integer"
            Try

                Adapter = mnAdapter

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEndFunc)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndFunc, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the same array reference held since construction, not a copy.
    ''' </summary>
    Public ReadOnly Property Ports() As Integer()
        Get
            Dim sEndFunc As String = "Property Get Ports() As Integer()"
            Try

                Ports = manPorts

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEndFunc)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndFunc, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' StopListen runs first, so only one listen thread exists per listener.
    ''' </summary>
    Public Sub StartListen()
        Dim sEndFunc As String = "Sub StartListen()"
        Try
            StopListen()

            moListenThread = New CThread(moCommServer.Protocol.PerfCategory, moCommServer.Protocol.Name + ":ListenThread", AddressOf ListenThread, False)
            CThreadPool.AddThread(moListenThread)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEndFunc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndFunc, False)
        End Try
    End Sub

    Public Sub StopListen()
        Dim sEndFunc As String = "Sub StopListen()"
        Try

            If (moListenThread IsNot Nothing) Then
                CThreadPool.RemoveThread(moListenThread)
                moListenThread = Nothing
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEndFunc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndFunc, False)
        End Try
    End Sub

    ''' <summary>
    ''' The outer loop binds every port, then polls them until an exception. On an error, the
    ''' Finally block closes all sockets and the next iteration rebinds them after Sleep(5000).
    ''' </summary>
    Protected Sub ListenThread()
        Dim aoEndPoint(manPorts.Length - 1) As IPEndPoint
        Dim aoSocket(manPorts.Length - 1) As Socket
        Dim oSelectList As ArrayList = New ArrayList(manPorts.Length - 1)

        Dim nIdx As Integer
        Dim oConnection As CConnection
        Dim oHostEntry As IPHostEntry
        Dim oIP As IPAddress
        Dim oCurSocket As Socket
        Dim oNewSocket As Socket
        Dim oTEx As ThreadAbortException
        Dim oEx As Exception

        CFileLog.TraceInfo("CommManager", moListenThread.Name & " thread started.")

        Do While (True)
            Try
                ' The host (appSettings ListenHost, else this computer's name) is resolved again
                ' on every restart. mnAdapter is 1-based, so adapter 1 binds AddressList(0).
                oHostEntry = Dns.Resolve(CAppConfig.GetString("appSettings", "ListenHost", Dns.GetHostName))

                For nIdx = 0 To aoSocket.Length - 1
                    ' Every port is bound on the same resolved address, so all sockets of this
                    ' listener share one adapter.
                    aoEndPoint(nIdx) = New IPEndPoint(oHostEntry.AddressList(mnAdapter - 1), manPorts(nIdx))
                    aoSocket(nIdx) = New Socket(aoEndPoint(nIdx).Address.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                    SetSocketOptions(aoSocket(nIdx))
                    aoSocket(nIdx).Bind(aoEndPoint(nIdx))
                    ' Backlog of 200 pending connections per listening socket.
                    aoSocket(nIdx).Listen(200)
                    CFileLog.LogInfo("CommManager", "ENTERED Listen on Adapter {0}, Address/Port {1}.", mnAdapter, aoEndPoint(nIdx).ToString)
                Next nIdx

                Do While (True)

                    ' The select list is rebuilt every pass because Socket.Select removes sockets
                    ' that are not ready.
                    For nIdx = 0 To aoSocket.Length - 1
                        oSelectList.Add(aoSocket(nIdx))
                    Next nIdx

                    ' The timeout is in microseconds, so each wait lasts at most one millisecond.
                    Socket.Select(oSelectList, Nothing, Nothing, 1000)

                    For nIdx = 0 To oSelectList.Count - 1
                        oCurSocket = oSelectList(nIdx)
                        ' Select reported this socket readable, so Accept has a pending connection
                        ' to return.
                        oNewSocket = oCurSocket.Accept
                        Try
                            oIP = CType(oNewSocket.RemoteEndPoint, IPEndPoint).Address

                            CFileLog.TraceInfo("CommManager", "Received incoming connection on adapter {0}, IP={1}", mnAdapter, oIP.ToString)

                            oConnection = New CConnection(moCommServer.Protocol.PerfCategory, oNewSocket)
                            oConnection.ConnectionType = enuConnectionType.enuServer
                            moCommServer.ProcessNewConnection(oConnection)
                        Catch
                            oNewSocket.Close()
                            Throw
                        End Try
                    Next nIdx

                    ' Sleep(5) only when no socket was ready, so bursts of incoming connections
                    ' are accepted without delay.
                    If (oSelectList.Count = 0) Then
                        moListenThread.Sleep(5)
                    End If

                    Call oSelectList.Clear()
                    moListenThread.UpdateStats()
                Loop

            Catch ex As ThreadAbortException
                oTEx = ex
                Threading.Thread.ResetAbort()
                Exit Do
            Catch ex As Exception
                oEx = ex

                CFileLog.LogException(oEx)

                moCommServer.RequestRestart(moListenThread.Name, "Exception")

                moListenThread.Sleep(5000)
            Finally
                ' Every socket is closed and set to Nothing, so a restart builds fresh sockets.
                ' Slots that were never created are skipped.
                For nIdx = 0 To aoSocket.Length - 1
                    If (aoSocket(nIdx) IsNot Nothing) Then aoSocket(nIdx).Close()
                    aoSocket(nIdx) = Nothing
                Next nIdx
                oSelectList.Clear()
            End Try
        Loop


        CFileLog.TraceInfo("CommManager", moListenThread.Name & " thread stoped.")

    End Sub

    ''' <summary>
    ''' Applied before Bind. ReuseAddress lets a rebind after a restart use ports whose earlier
    ''' sockets have not fully closed. OutOfBandInline delivers urgent data in the normal stream,
    ''' and KeepAlive turns on TCP keep-alive probes.
    ''' </summary>
    Private Sub SetSocketOptions(ByVal oSocket As Socket)
        With oSocket
            .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
            .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.OutOfBandInline, 1)
            .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, 1)
        End With
    End Sub
End Class
