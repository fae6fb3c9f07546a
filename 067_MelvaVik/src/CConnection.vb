Option Strict On
Imports ObviRia
Imports VelnoMex
Imports System.IO

<System.Runtime.InteropServices.ComVisible(False)> _
Partial Public Class CConnection
    Implements IComparer

    Public Event FileReceiveProgress(ByVal oSender As Object, ByVal lTotalBytes As Long, ByVal lNumBytesTransfered As Long)
    Public Event FileSentProgress(ByVal oSender As Object, ByVal lTotalBytes As Long, ByVal lNumBytesTransfered As Long)


    '***************** Constructor / Destructor ************************
    Public Sub New(ByVal sPerfCategory As String, ByVal oSocket As System.Net.Sockets.Socket)
        mbConnected = oSocket.Connected
        moSocket = oSocket
        moEndPoint = CType(oSocket.RemoteEndPoint, System.Net.IPEndPoint)
        mnHandle = GetConnectionHandle()
        ' Accepted sockets are made non-blocking so that the receive and send calls in AcceptInput
        ' and QueueOutput return at once.
        moSocket.Blocking = False
        mnConnectionType = enuConnectionType.enuServer
        'Default Connect Timeout to infinite
        mnConnectTimeout = Integer.MaxValue
        mnReconnectInterval = 3                 'Default Reconnect Interval: 3 times
        mnDelayConnect = 0                      'No delay
        mnMaxOutputBufferSize = DEF_MAX_OUT_BUF_SIZE
        mnMaxInputBufferSize = DEF_MAX_IN_BUF_SIZE
        ' This must run after the maximum sizes are set, because the kernel send and receive
        ' buffers are half of them, 524288 bytes each by default.
        SetSocketOptions()
        mdBeginConnectTime = System.DateTime.MinValue
        mdLastTimeUpdate = System.DateTime.MinValue
        ' The lock must exist before any locked property is read.
        moSockLock = New CNSLock(sPerfCategory, "Connection", LOCK_TIMEOUT)
        SetRemoteHost()
    End Sub

    Public Sub New(ByVal sPerfCategory As String, ByVal oEndPoint As System.Net.IPEndPoint)
        mbConnected = False
        moEndPoint = oEndPoint
        mnHandle = GetConnectionHandle()
        'Default Connect Timeout to infinite
        mnConnectTimeout = Integer.MaxValue
        mnReconnectInterval = 3                 'Default Reconnect Interval: 3 times
        mnDelayConnect = 0                      'No delay
        mnMaxOutputBufferSize = DEF_MAX_OUT_BUF_SIZE
        mnMaxInputBufferSize = DEF_MAX_IN_BUF_SIZE
        mnConnectionType = enuConnectionType.enuClient
        mdLastTimeUpdate = System.DateTime.MinValue
        moSockLock = New CNSLock(sPerfCategory, "Connection", LOCK_TIMEOUT)
        ' CreateSocket comes last for the same reason: it applies socket options derived from the
        ' maximum sizes set above.
        CreateSocket()
    End Sub

    '*************************** Properties *********************************
    Public ReadOnly Property Socket() As System.Net.Sockets.Socket
        Get
            Return moSocket
        End Get
    End Property

    Public Property Handle() As Integer
        Get
            Return mnHandle
        End Get
        Set(ByVal Value As Integer)
            mnHandle = Value
        End Set
    End Property

    Public Property UseBinaryData() As Boolean
        Get
            Return mbUseBinaryData
        End Get
        Set(ByVal Value As Boolean)
            mbUseBinaryData = Value
        End Set
    End Property

    Public ReadOnly Property RemoteHost() As String
        Get
            Return msRemoteHost
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            moSockLock.AcquireReaderLock()
            Try
                Return mbConnected
            Finally
                moSockLock.ReleaseReaderLock()
            End Try
        End Get
    End Property

    Public ReadOnly Property Connecting() As Boolean
        Get
            moSockLock.AcquireReaderLock()
            Try
                Return mbConnecting
            Finally
                moSockLock.ReleaseReaderLock()
            End Try
        End Get
    End Property

    Public ReadOnly Property Canceled() As Boolean
        Get
            moSockLock.AcquireReaderLock()
            Try
                Return mbCanceled
            Finally
                moSockLock.ReleaseReaderLock()
            End Try
        End Get
    End Property

    'Use this when you create a "client" connect using the "ClientManager" object
    Public Property ConnectionType() As enuConnectionType
        Get
            Return mnConnectionType
        End Get
        Set(ByVal Value As enuConnectionType)
            mnConnectionType = Value
        End Set
    End Property

    Public ReadOnly Property HasPendingInput() As Boolean
        Get
            moSockLock.AcquireReaderLock()
            Try
                Return mnInBufLen > 0
            Finally
                moSockLock.ReleaseReaderLock()
            End Try
        End Get
    End Property

    'Check to see if we have a proper binary data object
    'Return true when we have at least 1 complete packets
    Public ReadOnly Property HasPendingCommData() As Boolean
        Get
            moSockLock.AcquireReaderLock()
            Try
                Dim nLen As Integer

                If mnInBufLen < 4 Then Return False
                ' The first four bytes at mnInBufStart hold the packet length, and that length is
                ' compared against everything buffered. A packet counts as complete only once that
                ' many bytes are present. For example, a prefix of 120 with 80 bytes buffered
                ' returns False until 40 more bytes arrive.
                nLen = System.BitConverter.ToInt32(mabyInBuf, mnInBufStart)
                Return (nLen > 0) And (mnInBufLen >= nLen)
            Finally
                moSockLock.ReleaseReaderLock()
            End Try
        End Get
    End Property

    Public ReadOnly Property Available() As Integer
        Get
            'Need to be thread safe when getting/setting values
            moSockLock.AcquireReaderLock()
            Try
                Return mnInBufLen
            Finally
                moSockLock.ReleaseReaderLock()
            End Try
        End Get
    End Property

    Public ReadOnly Property OutputBufferLength() As Integer
        Get
            'Need to be thread safe when getting/setting values
            moSockLock.AcquireReaderLock()
            Try
                Return mnOutBufLen
            Finally
                moSockLock.ReleaseReaderLock()
            End Try
        End Get
    End Property

    Public Property MaxOutputBufferSize() As Integer
        Get
            Return mnMaxOutputBufferSize
        End Get
        Set(ByVal Value As Integer)
            mnMaxOutputBufferSize = Value
        End Set
    End Property

    Public Property MaxInputBufferSize() As Integer
        Get
            Return mnMaxInputBufferSize
        End Get
        Set(ByVal Value As Integer)
            mnMaxInputBufferSize = Value
        End Set
    End Property

    Public ReadOnly Property HasErrors() As Boolean
        Get
            moSockLock.AcquireReaderLock()
            Try
                If moSocket.Connected Then
                    ' A zero timeout makes Poll return at once without waiting.
                    Return moSocket.Poll(0, System.Net.Sockets.SelectMode.SelectError)
                Else
                    Return False
                End If
            Finally
                moSockLock.ReleaseReaderLock()
            End Try
        End Get
    End Property

    Public Property DisconnectWhenFlushed() As Boolean
        Get
            Return mbDisconnectWhenFlushed
        End Get
        Set(ByVal Value As Boolean)
            mbDisconnectWhenFlushed = Value
        End Set
    End Property

    Property Tag() As Long
        Get
            Return mlTag
        End Get
        Set(ByVal Value As Long)
            mlTag = Value
        End Set
    End Property

    'Keep the connection alive even if the connection fails
    Public Property KeepAlive() As Boolean
        Get
            Return mbKeepAlive
        End Get
        Set(ByVal bKeepAlive As Boolean)
            mbKeepAlive = bKeepAlive
        End Set
    End Property

    Public Property MustSendTimeUpdate() As Boolean
        Get
            Return mbMustSendTimeUpdate
        End Get
        Set(ByVal bMust As Boolean)
            mbMustSendTimeUpdate = bMust
        End Set
    End Property

    'Begin/End connect times
    Public ReadOnly Property BeginConnectTime() As System.DateTime
        Get
            Return mdBeginConnectTime
        End Get
    End Property

    Public ReadOnly Property EndConnectTime() As System.DateTime
        Get
            Return mdEndConnectTime
        End Get
    End Property

    Public Property ConnectTimeout() As Integer
        Get
            Return mnConnectTimeout
        End Get
        Set(ByVal Value As Integer)
            mnConnectTimeout = Value
        End Set
    End Property

    Public Property ReconnectInterval() As Integer
        Get
            Return mnReconnectInterval
        End Get
        Set(ByVal Value As Integer)
            mnReconnectInterval = Value
        End Set
    End Property

    Public Property DelayConnect() As Integer
        Get
            Return mnDelayConnect
        End Get
        Set(ByVal Value As Integer)
            mnDelayConnect = Value
        End Set
    End Property

    Public Property RequestConnectTime() As System.DateTime
        Get
            Return mdRequestConnectTime
        End Get
        Set(ByVal Value As System.DateTime)
            mdRequestConnectTime = Value
        End Set
    End Property

    Public ReadOnly Property LastTimeUpdate() As System.DateTime
        Get
            Return mdLastTimeUpdate
        End Get
    End Property

    'Time when Connect() and Disconnect() last occured
    Public ReadOnly Property LastConnectTime() As System.DateTime
        Get
            Return mdLastConnectTime
        End Get
    End Property

    Public ReadOnly Property DisconnectTime() As System.DateTime
        Get
            Return mdDisconnectTime
        End Get
    End Property


    '****************************** Methods **********************************
    'Starts connecting to the client. (non-blocking)
    'Need to call EndConnect() to  finish the connection
    Public Sub BeginConnect()
        moSockLock.AcquireWriterLock()
        Try
            mbConnecting = True
            CreateSocket()
            ' The first attempt time is kept across repeated BeginConnect calls, so ConnectTimeout
            ' covers the whole series of attempts. CheckConnectStatus clears it on timeout, and a
            ' completed connect ends the series, so the next attempt starts a new window.
            If mdBeginConnectTime = System.DateTime.MinValue OrElse mdEndConnectTime >= mdBeginConnectTime Then
                mdBeginConnectTime = Now
            End If
            moSocket.BeginConnect(moEndPoint, AddressOf ConnectCallback, Me)
            mdLastConnectTime = Now
        Finally
            moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub EndConnect()
        moSockLock.AcquireWriterLock()
        Try
            mbConnecting = False
            mbConnected = moSocket.Connected
            If mbConnected = True Then
                'We now have a valid connection to the client.  Clear the input
                'buffer so that only the incoming verison packet can be read.
                mabyInBuf = New Byte(16384) {}
                mabyOutBuf = New Byte(16384) {}
            End If
            mdEndConnectTime = Now
        Finally
            moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    'Check to see if the nonblocking connect timed out
    Public Sub CheckConnectStatus()
        moSockLock.AcquireReaderLock()
        Try
            'Check for already connected/expired timer condition
            If mbConnected Then Exit Sub
            If mbKeepAlive Then Exit Sub
            'Check for connect timed out first
            If DateDiff(DateInterval.Second, mdBeginConnectTime, Now) <= mnConnectTimeout Then Exit Sub
            mdBeginConnectTime = System.DateTime.MinValue
            Throw GetException(New CNSException("CheckConnectStatus", enuNSError.enuTimeout, "Connect timeout"))
        Finally
            moSockLock.ReleaseReaderLock()
        End Try
    End Sub

    'Use this to communicate with an external server/device.
    'Will block incoming data until connect to server is completed
    'This function can not be used in normal client/server communication.
    Public Sub Connect()
        moSockLock.AcquireWriterLock()
        Try
            CreateSocket()
            ' This is a blocking connect, and the lock is held until it completes.
            moSocket.Connect(moEndPoint)
            mabyInBuf = New Byte(16384) {}
            mabyOutBuf = New Byte(16384) {}
        Catch e As Exception
            Throw GetException(e)
        Finally
            ' Time and state are recorded even when the connect fails, so Connected reflects the
            ' socket after a failed attempt.
            mdLastConnectTime = Now
            mbConnected = moSocket.Connected
            moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub Disconnect()
        moSockLock.AcquireWriterLock()
        Try
            mbConnecting = False
            If mbConnected Then
                Try
                    ' The socket is closed only if its handle is positive. DisconnectTime is
                    ' recorded even when the connection was already down.
                    If moSocket.Handle.ToInt32 > 0 Then moSocket.Close()
                    mbConnected = False
                Catch e As Exception
                    LogException(e)
                End Try
            End If
        Finally
            mdDisconnectTime = Now
            moSockLock.ReleaseWriterLock()
            Reset(False)
        End Try
    End Sub

    '*** Recive/Send output functions
    Public Sub Cancel()
        moSockLock.AcquireWriterLock()
        Try
            ' Once this is set, AcceptInput and SendOutput return at once without touching the
            ' socket.
            mbCanceled = True
        Finally
            moSockLock.ReleaseWriterLock()
        End Try
        Reset(False)
    End Sub

    Public Sub AcceptInput(ByVal nTimeToWait As Integer)
        Dim nAvailable, nLenR As Integer
        Dim bWriterLockSet As Boolean = False

        'If we are not connected then just return (don't throw an error)
        moSockLock.AcquireWriterLock()
        Try
            bWriterLockSet = True
            If Not mbConnected Or mbCanceled Then Exit Sub

            'Check to see if we have input pending.  Don't wait 
            'for connections which are already open (nTimeout<0)
            If Not moSocket.Poll(nTimeToWait, System.Net.Sockets.SelectMode.SelectRead) Then Exit Sub

            ' Unread bytes are moved to the front before the size check, so the check below
            ' measures only data that is still live. For example, start 10000 and length 500
            ' become start 0 and length 500, which frees 10000 bytes at the end.
            If mnInBufStart > 0 Then
                Array.Copy(mabyInBuf, mnInBufStart, mabyInBuf, 0, mnInBufLen)
                mnInBufStart = 0
            End If
            nAvailable = moSocket.Available

            'Check for disconnect (this can happen if NAT happens on socket and module is not restarted)
            If nAvailable = 0 Then
                'At this point, Pool returns true and Available returns 0.  Under normal
                'circumstances, Poll only returns true if Available > 0.  For some reason,
                'no additional data waiting after reboot and the socket does not set its
                'state to disconnected/closed. To become aware of the dropped connection,
                'we can attempt to read zero bytes of data on the socket.  It is doubtful
                'that the Framework handles part of the TCP stack because the shutdown
                'procedures say that the Receive should fail and should not return 0. 
                'After Receive does return 0 (shutdown), we call Socket.Connected which
                'actually polls the socket and updates its internal "connected" value. 
                'Then, we poll again to see if the socket is now closed/shutdown.

                'Release the lock every so often to avoid deadlocks
                moSockLock.ReleaseWriterLock()
                bWriterLockSet = False

                Log("CConnection.AcceptInput", "{0}: No data on the socket (nLenA = 0, mnInBufStart = {1}, mnInBufLen = {2}). Socket was shutdown gracefully.", mnHandle, mnInBufStart, mnInBufLen)
                Disconnect()
                Exit Sub
            End If

            'This is an error condition.  Don't process more data.
            'Early error detection is needed to prevent reading a lot of bad/temp data
            'while not servicing the client connections.
            If mnInBufStart + mnInBufLen + nAvailable > mabyInBuf.Length Then
                If mnInBufStart + mnInBufLen + nAvailable > mnMaxInputBufferSize Then
                    'This should never be called because AcceptInput() is only called within the Read Thread.
                    'That thread is only processing clients and not processing the output for other clients. 
                    'Therefore, a full buffer will be processed quickly at which point a space will open.
                    '
                    'In the case of the server, the output is only "version" information.  Processing is extremely fast.
                    'So, when we get to a full output buffer, it means something went terribly wrong and should be flagged
                    'as a bug/error.  The program needs to be corrected.
                    Throw New Exception(String.Format("CConnection.AcceptInput: Input buffer too large ({0} bytes).", mnInBufStart + mnInBufLen + nAvailable))
                Else
                    'The server should not normally call this procedure but to increase the input and output
                    'buffer when the client is sending a lot of data.  A temp bug in the client will not 
                    'cause the server to malfunction.
                    ReDim Preserve mabyInBuf(mnInBufStart + mnInBufLen + nAvailable - 1)
                End If
            End If

            nLenR = Receive(mabyInBuf, mnInBufStart + mnInBufLen, nAvailable)

            'Shutdown error condition because the Poll function had indicated there was data
            'Should never happen.  Never encountered so far (socket shutdown results in nAvailable=0).
            'If this event occurs, we need to figure out what is going on and disconnect the socket.
            '
            'Note:  If a socket shutdown occurs, we are not guaranteed to be notified/called if 
            'the server suddently looses power.  Top detect a server power off condition, we check
            'to ensure we get a "Version Correct" packet from the server within a timeout period.
            'If not, the connection is dropped and re-established again (down to the authentication
            'layer and re-auth'd).
            If nLenR <= 0 Then
                Log("CConnection.AcceptInput", "{0}: Receive didn't return any data (nLenR={1}), even data should be available on the socket.", mnHandle, nLenR)
                Exit Sub
            End If
            ' The read time moves only when bytes actually arrive.
            mnInBufLen += nLenR
            mdLastReadTime = Now
        Catch e As System.Threading.ThreadAbortException
            'Thread abort is not an error condition.  It is a normal signal
            'by the CResumeThread.Stop() function to terminate the thread loop
            moSockLock.ReleaseWriterLock()
            bWriterLockSet = False
            Disconnect()
        Catch e As Exception
            moSockLock.ReleaseWriterLock()
            bWriterLockSet = False
            LogException(e)
            Disconnect()
            Throw GetException(e)
        Finally
            If bWriterLockSet Then moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    'See if we have a complete packet
    Public Function GetInput(ByRef oCommData As CBinaryData, ByVal bConsume As Boolean) As Boolean
        Dim nLen As Integer
        Dim bReaderLocked As Boolean

        'The "GetInput" (reader lock) is interleaved with the "Consume" (writer lock)
        'Thich avoids deadlock but creates a weakness in the code which can later be
        'abmused.
        moSockLock.AcquireReaderLock()
        Try
            bReaderLocked = True
            'Should have at least one packet
            If mnInBufLen < 4 Then Return False
            nLen = System.BitConverter.ToInt32(mabyInBuf, mnInBufStart)
            'If we don't have the right lenth, just return (should never happen)
            If nLen <= 0 Or mnInBufLen < nLen Then Return False
            'We now have at least one packet
            oCommData = New CBinaryData(mabyInBuf, mnInBufStart)
            'If we don't have the right lenth, just return (should never happen)
            If oCommData.Length = 0 Then Return False

            moSockLock.ReleaseReaderLock()
            bReaderLocked = False
            ' Consuming takes the writer lock, so the reader lock is dropped first. Passing
            ' bConsume False leaves the packet in place, which is how PeekInput works.
            If bConsume Then Consume(oCommData.Length)
            Return True
        Catch e As System.Threading.ThreadAbortException
            Throw e
        Catch e As Exception
            If bReaderLocked Then moSockLock.ReleaseReaderLock()
            bReaderLocked = False
            LogException(e)
            Disconnect()
            Throw GetException(e)
        Finally
            If bReaderLocked Then moSockLock.ReleaseReaderLock()
        End Try
    End Function

    Public Sub GetInput(ByRef abyData() As Byte, ByRef nNumBytes As Integer, ByVal bConsume As Boolean)
        'The "GetInput" (reader lock) is interleaved with the "Consume" (writer lock)
        'Thich avoids deadlock but creates a weakness in the code which can later be
        'abmused.
        moSockLock.AcquireReaderLock()
        Try
            ' With no offset the caller receives the connection's own array rather than a copy,
            ' and it is longer than the data, so only nNumBytes of it may be read.
            If mnInBufStart = 0 Then
                abyData = mabyInBuf
            Else
                ReDim abyData(mnInBufLen - 1)
                Array.Copy(mabyInBuf, mnInBufStart, abyData, 0, mnInBufLen)
            End If
            nNumBytes = mnInBufLen
            moSockLock.ReleaseReaderLock()
        Catch e As Exception
            moSockLock.ReleaseReaderLock()
            LogException(e)
            Disconnect()
            Throw GetException(e)
        End Try

        If bConsume Then Consume(nNumBytes)
    End Sub

    Public Function GetInput(ByVal bConsume As Boolean) As String
        Dim sRet As String = Nothing

        'The "GetInput" (reader lock) is interleaved with the "Consume" (writer lock)
        'Thich avoids deadlock but creates a weakness in the code which can later be
        'abmused.
        moSockLock.AcquireReaderLock()
        Try
            If mnInBufLen > 0 Then
                Dim nLen As Integer = mnInBufLen
                sRet = System.Text.Encoding.UTF8.GetString(mabyInBuf, mnInBufStart, nLen)
                moSockLock.ReleaseReaderLock()
                If bConsume Then Consume(nLen)
            Else
                moSockLock.ReleaseReaderLock()
            End If
        Catch e As Exception
            moSockLock.ReleaseReaderLock()
            LogException(e)
            Disconnect()
            Throw GetException(e)
        End Try

        'Reader lock is released before the writer lock is set
        Return sRet
    End Function

    Public Sub GetInput(ByRef sData As String, ByRef nNumBytes As Integer, ByVal bConsume As Boolean)
        'The "GetInput" (reader lock) is interleaved with the "Consume" (writer lock)
        'Thich avoids deadlock but creates a weakness in the code which can later be
        'abmused.
        moSockLock.AcquireReaderLock()
        Try
            nNumBytes = mnInBufLen
            If mnInBufLen > 0 Then
                ' ASCII decoding turns every byte above 127 into '?'. The string overload above
                ' uses UTF-8 instead.
                sData = System.Text.Encoding.ASCII.GetString(mabyInBuf, mnInBufStart, mnInBufLen)
                moSockLock.ReleaseReaderLock()
                'Reader lock is released before the writer lock is set
                If bConsume Then Consume(nNumBytes)
            Else
                moSockLock.ReleaseReaderLock()
            End If
        Catch e As Exception
            moSockLock.ReleaseReaderLock()
            LogException(e)
            Disconnect()
            Throw GetException(e)
        End Try
    End Sub

    Public Sub Consume(ByVal nNumBytes As Integer)
        moSockLock.AcquireWriterLock()
        Try
            ' The count is clamped to what is buffered. When the buffer empties, the start is
            ' reset to 0 so the next receive writes from the front. For example, 100 buffered and
            ' Consume(150) removes 100.
            If nNumBytes > mnInBufLen Then nNumBytes = mnInBufLen
            mnInBufStart += nNumBytes
            mnInBufLen -= nNumBytes
            If mnInBufLen = 0 Then mnInBufStart = 0
        Finally
            moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub QueueOutput(ByVal oData As CBinaryData)
        Dim abyData() As Byte

        abyData = oData.ToBinary()
        QueueOutput(abyData, abyData.Length)
    End Sub

    Public Sub QueueOutput(ByVal sData As String)
        Dim abyData() As Byte

        abyData = System.Text.Encoding.UTF8.GetBytes(sData)
        QueueOutput(abyData, abyData.Length)
    End Sub

    ''' <summary>
    ''' Byte order is kept by sending in three stages: older buffered bytes go out first, new bytes
    ''' go straight to the socket only when nothing older is pending, and any unsent tail is
    ''' appended. For example, with 5000 new bytes and an empty buffer, if the socket takes 3000,
    ''' then nLenSS = 3000 and the remaining 2000 bytes are copied from abyData(3000).
    ''' </summary>
    Public Sub QueueOutput(ByRef abyData() As Byte, ByVal nNumBytes As Integer)
        Dim nLenS, nLenSS As Integer
        Dim bWriterLockSet As Boolean = False

        'Not connected condition is not an error condition.  In case of the
        'server sending a lot of info at the time of logout, discard data sent
        'to the client which is not connected.
        moSockLock.AcquireWriterLock()
        Try
            bWriterLockSet = True
            If mbConnected = True Then
                'First step, send out any pending output
                If mnOutBufLen <> 0 And CanSend() Then
                    nLenS = Send(mabyOutBuf, mnOutBufStart, mnOutBufLen)
                    If nLenS < 0 Then
                        Log("CConnection.QueueOutput", "{0}: First Send() returned negative value ({1}).", mnHandle, nLenS)
                        Exit Sub
                    Else
                        mnOutBufStart += nLenS
                        mnOutBufLen -= nLenS
                        If mnOutBufLen <= 0 Then
                            mnOutBufStart = 0
                            mnOutBufLen = 0
                        End If
                        'Need to update the write time only when data is written,
                        'not only when it's added to the output queue.
                        mdLastWriteTime = Now
                    End If
                End If

                'Second step, try to send the current data (it could be lost
                'forever if the asynchronous send callback is used to finish
                'the current send becaue "abyData" is local data.  Don't want to
                '"Link to It" with CSocketState which keeps it as an object level variable
                If mnOutBufLen = 0 And CanSend() Then
                    nLenS = Send(abyData, 0, nNumBytes)
                    If nLenS < 0 Then
                        Log("CConnection.QueueOutput", "{0}: Second Send() returned negative value ({1}).", mnHandle, nLenS)
                        Exit Sub
                    Else
                        nLenSS = nLenS
                        nNumBytes -= nLenS
                        'Need to update the write time only when data is written,
                        'not only when it's added to the output queue.
                        mdLastWriteTime = Now
                    End If
                End If
            End If   'If mbConnected = True Then

            ' When not connected, both sends are skipped, so the whole block is appended to the
            ' buffer and is bounded by MaxOutputBufferSize.
            If nNumBytes = 0 Then Exit Sub
            If mnOutBufStart > 0 Then
                Array.Copy(mabyOutBuf, mnOutBufStart, mabyOutBuf, 0, mnOutBufLen)
                mnOutBufStart = 0
            End If

            'Increase the output buffer as needed.  Normally, after the above error
            'correction has taken place, the buffer should be too large to begine
            'getting enlarged after the Receive() call.
            If mnOutBufLen + nNumBytes > mabyOutBuf.Length Then
                If mnOutBufLen + nNumBytes > mnMaxOutputBufferSize Then
                    'This should never be called because QueueOutput() is only called within the Write Thread.
                    'That thread is only processing clients and not processing the input for other clients. 
                    'Therefore, a full buffer will be processed quickly at which point a space will open.
                    '
                    'In the case of the server, the output is always larger than the input data (font + data + version code).
                    'So, when we get to a full output buffer, it means something went terribly wrong and should be flagged
                    'as a bug/error.  The program needs to be corrected.
                    Throw New Exception(String.Format("CConnection.QueueOutput: Output buffer too large ({0} bytes).", mnOutBufLen + nNumBytes))
                Else
                    'This is OK (normal condition).  Servers should alwas increase the output buffer when the client
                    'is receiving a large amount of client data (dbs, screen shots, reports, etc.)
                    ReDim Preserve mabyOutBuf(mnOutBufLen + nNumBytes - 1)
                End If
            End If

            'This is no need to call a worker thread here (client only communicating
            'with exteranl serial/TCP device which has an input buffer large
            'enough so that we do not need to call a thread.
            'Timer logic (20 milliseconds) does nothing more than adding data to
            'the queue.  All send operation are done outside the timer loop with
            'a thread.
            System.Array.Copy(abyData, nLenSS, mabyOutBuf, mnOutBufLen, nNumBytes)
            mnOutBufLen += nNumBytes
        Catch e As System.Threading.ThreadAbortException
            'Thread abort is not an error condition.  It is a normal signal
            'by the CResumeThread.Stop() function to terminate the thread loop
            moSockLock.ReleaseWriterLock()
            bWriterLockSet = False
            Disconnect()
        Catch e As Exception
            moSockLock.ReleaseWriterLock()
            bWriterLockSet = False
            LogException(e)
            Disconnect()
            Throw GetException(e)
        Finally
            If bWriterLockSet Then moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    'SendOutput is only called by the Write Thread
    Public Sub SendOutput()
        Dim nLenSS As Integer
        Dim bWriterLockSet As Boolean

        'Not connected is not an error condition.  We are simply sending output
        'that did not get sent due to a lost connection.
        moSockLock.AcquireWriterLock()
        Try
            bWriterLockSet = True
            If Not mbConnected Or mbCanceled Then Exit Sub
            If mnOutBufLen = 0 Then
                ' The disconnect happens only once everything queued has been sent, so data queued
                ' before DisconnectWhenFlushed was set still goes out.
                If mbDisconnectWhenFlushed Then
                    Log("CConnection.SendOutput", "{0}:  Disconnecting because DisconnectWhenFlushed is set.", mnHandle)

                    'Release the lock before the Disconnect call to aboid a possible deadlock
                    'The ReleaseLock avoids a deadlock scenario. The Disconnect method locks the moSegLock.
                    'Server A sends data to client B.
                    'Server A disconnects asynchronously from client B (called from another thread) - moSendLock locked.
                    '   Note that moSendLock is set to disconnect when flushed.
                    'Then server A tries to sends the next block data to client B (moSendLock locked).
                    '
                    'Another method (not currently implemented in the MWController application, would be to copy the output data in 
                    'moSendLock to a "disconnected/lost connection send queue (large enough to avoid growth and overflow problems).
                    'After "moLostConnectionQueue" and "moSendQueueLock" are created, the Disconnect call would no longer be needed.
                    moSockLock.ReleaseWriterLock()
                    bWriterLockSet = False
                    Disconnect()
                End If
                'Reset everything so that we don't keep looping back to this condition.
                'The previous routine (QueueOutput or Send) called a resume thread which
                'sets the mnOutBufStart = 0.
                'Don't want to wait until QueueOutput() is called when our Index = 0 because
                '   the waiting period could be long under low output conditions.
                mnOutBufStart = 0
                Exit Sub
            End If

            'Second step, try to send the current data (it could be lost
            'forever if the asynchronous send callback is used to finish
            'the current send becaue "abyData" is a local paramenter.  Don't want 
            'to "Link to It" with CSocketState which keeps it as an object level variable
            If CanSend() Then
                nLenSS = Send(mabyOutBuf, mnOutBufStart, mnOutBufLen)
                If nLenSS < 0 Then
                    Log("CConnection.SendOutput", "{0}:  Send returned negative result ({1}).", mnHandle, nLenSS)
                    Exit Sub
                End If

                mnOutBufStart += nLenSS
                mnOutBufLen -= nLenSS
                If mnOutBufLen <= 0 Then
                    mnOutBufStart = 0
                    mnOutBufLen = 0
                End If
                mdLastWriteTime = Now
            End If   'If CanSend() Then
        Catch e As System.Threading.ThreadAbortException
            'Thread abort is not an error condition.  It is a normal signal
            'by the CResumeThread.Stop() function to terminate the thread loop
            moSockLock.ReleaseWriterLock()
            bWriterLockSet = False
            Disconnect()
        Catch e As Exception
            moSockLock.ReleaseWriterLock()
            bWriterLockSet = False
            LogException(e)
            Disconnect()
            Throw GetException(e)
        Finally
            If bWriterLockSet Then moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub FlushOutput()
        Dim nLen As Integer
        Dim bWriterLockSet As Boolean

        'First step, send out any pending output
        moSockLock.AcquireWriterLock()
        Try
            bWriterLockSet = True
            If Not mbConnected Then Exit Sub
            ' The writer lock is held for the whole flush, so every other locked member waits
            ' until the buffer is empty or the flush fails.
            While True                  'We exit the loop by a "return" condition
                If mnOutBufLen = 0 Then Exit Sub
                ' Poll takes microseconds, so each wait is 1 s. A socket that stays unwritable for
                ' that long aborts the flush, which then disconnects.
                If Not moSocket.Poll(1000000, System.Net.Sockets.SelectMode.SelectWrite) Then
                    Throw New Exception("SelectWrite for socket timeout.")
                End If

                'Second step, try to send the current data
                nLen = Send(mabyOutBuf, mnOutBufStart, mnOutBufLen)

                'Socket has been closed.
                If nLen < 0 Then Exit Sub

                mnOutBufStart += nLen
                mnOutBufLen -= nLen
                If mnOutBufLen = 0 Then mnOutBufStart = 0
                System.Threading.Thread.Sleep(1)
            End While
        Catch e As System.Threading.ThreadAbortException
            'Thread abort is not an error condition.  It is a normal signal
            'by the CResumeThread.Stop() function to terminate the thread loop
            moSockLock.ReleaseWriterLock()
            bWriterLockSet = False
            Disconnect()
        Catch e As Exception
            moSockLock.ReleaseWriterLock()
            bWriterLockSet = False
            LogException(e)
            Disconnect()
            Throw GetException(e)
        Finally
            If bWriterLockSet Then moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub SendTimeUpdate()
        If Not mbMustSendTimeUpdate Then Exit Sub
        'Keep the connection alive - send time update every 10 seconds
        If DateDiff(DateInterval.Second, mdLastTimeUpdate, Now) >= 10 Then
            Dim oData As New CBinaryData
            ' The time is stamped before queuing, so a failed queue still delays the next attempt
            ' by 10 s.
            mdLastTimeUpdate = Now
            oData.Type = CByte(CBinaryData.enuDataTypes.TimeUpdate)
            ' The time is sent in UTC in field 1.
            oData.SetDate(1, mdLastTimeUpdate.ToUniversalTime())
            QueueOutput(oData)
        End If
    End Sub

    ''' <summary>
    ''' Tells the other side of an error: ReceiveFile and the protocols read the code from field 1
    ''' and the description from field 2.
    ''' </summary>
    Public Sub SendError(ByVal nError As enuNSError, ByVal sDescription As String)
        Dim oData As New CBinaryData
        oData.Type = CByte(CBinaryData.enuDataTypes.NSError)
        oData.SetByte(1, CByte(nError))
        oData.SetString(2, sDescription)
        QueueOutput(oData)
    End Sub

    'Both Encryption and Compressing are optional parameters for the "bInCrypted" (and bInZipped)
    'But the "bOutCrypted" (and "bOutZipped") parameters are always returned correctly to indicate 
    'if the sent/received data was encrypted/compressed or not.
    'Send file using synchronous non-blocking I/0
    'This procedure blocks other class while running
    'It blocks the non-blocking Write thread while sending the file
    'This shouldn't be a problem because the Write thread is "idle" while
    'waiting for the Send file to complete
    Public Sub SendFile(ByVal sFileName As String, ByVal bZipped As Boolean, ByVal bBlock As Boolean, ByVal oThread As CThread)
        ' The wire sequence is a SendFile header (file name without its path, length, zipped
        ' flag), then SendFileData packets numbered from 1 (length, start offset, bytes), then
        ' EndFileSend (name, packet count). ReceiveFile checks each of these fields.
        Dim oFileStream As FileStream = Nothing
        Dim oCommData As New CBinaryData
        ' Array bounds are upper indexes, so chunks are 4097 bytes. For example, a 10000-byte file
        ' is sent as three packets of 4097, 4097 and 1806 bytes at offsets 0, 4097 and 8194.
        Dim abyData(4096) As Byte
        Dim abyOutput(8192) As Byte
        Dim nStartOffset As Integer
        Dim bOrigBlocking As Boolean
        Dim nPkt, nLen, nNumBytes As Integer

        Try
            oFileStream = New FileStream(sFileName, IO.FileMode.Open, IO.FileAccess.Read)
            If bBlock Then
                ' The socket is switched to blocking so that Send waits until the socket accepts
                ' the data. The original mode is restored in Finally, even on failure.
                bOrigBlocking = moSocket.Blocking
                moSocket.Blocking = True
            End If

            'Send "send file" packet
            oCommData.Type = CByte(CBinaryData.enuDataTypes.SendFile)
            oCommData.SetString(1, IO.Path.GetFileName(sFileName))
            ' CInt overflows for files of 2 GB or more, so such files fail here with
            ' OverflowException before anything is sent.
            oCommData.SetInt(2, CInt(oFileStream.Length))
            oCommData.SetByte(3, CType(bZipped, System.Byte))

            If bBlock Then
                nNumBytes = oCommData.ToBinary(abyOutput, 0)
                'Note that we are accessing the socket send function
                'directly.  There may be outstanding data waiting to
                'be sent which would cause a mix of output with old/new
                'output.
                '
                'Normally, we should be using the "queue output"
                'and "send output" routines to access the socket "send"
                'function.
                '
                'In this case, there are going to be times when the output
                'buffer must be set to size zero.
                '
                'However, for a short time, we have a semaphore while sending the
                'output that blocks the send function until it completes.  It means
                'disabling the other threads while the locks are set during a Send
                'halts more than we want (like receiving data or disconnecting).
                moSockLock.AcquireWriterLock()
                Try
                    If moSocket.Send(abyOutput, 0, nNumBytes, System.Net.Sockets.SocketFlags.None) <> nNumBytes Then
                        Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CConnection.SendFile", enuNSError.enuWinSock, "Failed to send the entire buffer to the client."))
                    End If
                Finally
                    moSockLock.ReleaseWriterLock()
                End Try
            Else
                SendFileOutput(False, oCommData, oThread)   'Put it in the output queue
            End If

            'Send data
            Do
                nStartOffset = CInt(oFileStream.Position)
                nLen = oFileStream.Read(abyData, 0, abyData.Length)
                If nLen = 0 Then Exit Do
                ' A short read shrinks the array so the packet carries exactly nLen bytes, and
                ' later reads use that smaller size. Offsets stay correct because they are taken
                ' from Position.
                If nLen <> abyData.Length Then ReDim Preserve abyData(nLen - 1)

                'Send read data
                oCommData.Reset()
                oCommData.Type = CType(CBinaryData.enuDataTypes.SendFileData, System.Byte)
                oCommData.SetInt(1, nPkt + 1)
                oCommData.SetInt(2, nLen)
                oCommData.SetInt(3, nStartOffset)
                oCommData.SetByteArray(4, abyData)
                If bBlock Then
                    nNumBytes = oCommData.ToBinary(abyOutput, 0)
                    moSockLock.AcquireWriterLock()
                    Try
                        'Perform the send within a lock to make sure no other data
                        'is being sent to the client
                        If moSocket.Send(abyOutput, 0, nNumBytes, System.Net.Sockets.SocketFlags.None) <> nNumBytes Then
                            Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CConnection.SendFile", enuNSError.enuWinSock, "Failed to send the entire buffer to the client."))
                        End If
                    Finally
                        moSockLock.ReleaseWriterLock()
                    End Try
                Else
                    SendFileOutput(False, oCommData, oThread)   'Put it in the output queue.
                End If
                nPkt += 1
                oThread.Sleep(1)
            Loop

            'Send "end file send" packet
            oCommData.Reset()
            oCommData.Type = CType(CBinaryData.enuDataTypes.EndFileSend, System.Byte)
            oCommData.SetString(1, IO.Path.GetFileName(sFileName))
            oCommData.SetInt(2, nPkt)
            If bBlock Then
                nNumBytes = oCommData.ToBinary(abyOutput, 0)
                moSockLock.AcquireWriterLock()
                Try
                    'Perform the send within a lock to make sure no other data
                    'is being sent to the client
                    If moSocket.Send(abyOutput, 0, nNumBytes, System.Net.Sockets.SocketFlags.None) <> nNumBytes Then
                        Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CConnection.SendFile", enuNSError.enuWinSock, "Failed to send the entire buffer to the client."))
                    End If
                Finally
                    moSockLock.ReleaseWriterLock()
                End Try
            Else
                SendFileOutput(False, oCommData, oThread)   'Put it in the output queue
            End If
        Catch e As CNSException
            SendError(e.ErrorCode, e.Message)
            Throw GetException(e)
        Catch e As Exception
            If TypeOf e Is System.Net.Sockets.SocketException Then
                SendError(enuNSError.enuInternetError, e.Message)
            Else
                SendError(enuNSError.enuSystemException, e.Message)
            End If
            Throw GetException(e)
        Finally
            If bBlock AndAlso Not oFileStream Is Nothing Then moSocket.Blocking = bOrigBlocking
            If Not oFileStream Is Nothing Then oFileStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Queues one packet and then sends from the output buffer until the limit for this mode is
    ''' met. It throws if the connection drops or the buffer stops shrinking.
    ''' </summary>
    Private Sub SendFileOutput(ByVal bFlush As Boolean, ByVal oData As CBinaryData, ByVal oThread As CThread)
        Dim bEnd As Boolean
        Dim lTimeout As Long = 300000000  '30 seconds
        Dim lClearBuffer As Long
        Dim nLastBufLen, nBufLen As Integer
        Dim nStartTime As Long

        QueueOutput(oData)
        nBufLen = Me.OutputBufferLength
        nLastBufLen = nBufLen
        nStartTime = Now.Ticks
        If bFlush Then
            bEnd = nBufLen > 0
        Else
            ' In queue mode the loop drains until at most half the maximum remains, which with the
            ' default is 1048576 \ 2 = 524288 bytes. This keeps file sending from filling the
            ' output buffer.
            bEnd = nBufLen > Me.mnMaxOutputBufferSize \ 2
        End If
        Do While bEnd
            SendOutput()
            If Not Me.Connected Then Throw GetException(New CNSException(enuNSError.enuWinSock, "Client connection no longer connected."))
            nBufLen = Me.OutputBufferLength
            lClearBuffer = Now.Ticks
            ' The timeout fires only when the buffer length has not changed over a whole window of
            ' 300000000 ticks (100 ns each, so 30 s). Any progress starts a new window, so a slow
            ' but moving peer never times out.
            If lClearBuffer - nStartTime > lTimeout Then
                If nBufLen = nLastBufLen Then
                    Throw GetException(New CNSException("SendFileOutput", enuNSError.enuTimeout, "Sending data to client very slow. Disconnected from the server."))
                Else
                    nLastBufLen = nBufLen
                    nStartTime = Now.Ticks
                End If
            End If
            oThread.Sleep(1)
            If bFlush Then
                bEnd = nBufLen > 0
            Else
                bEnd = nBufLen > Me.mnMaxOutputBufferSize \ 2
            End If
        Loop
    End Sub

    Public Sub ReceiveFile(ByVal sPath As String, ByVal nTimeout As System.TimeSpan, ByRef sFileName As String, ByRef bZipped As Boolean)
        Dim oFileStream As FileStream = Nothing
        Dim nNumBytes, nFileLen, nStartOffset, nNumPkts, nNumPktsRcvd, nPktNum, nPrevPktNum As Integer
        Dim abyData() As Byte
        Dim oInput As New CBinaryData

        Try
            Do While True
                ' The timeout is applied per packet, because ReadInput restarts its clock on each
                ' call.
                Me.ReadInput(nTimeout, oInput)
                Select Case oInput.Type
                    Case CBinaryData.enuDataTypes.SendFile
                        'Create file to output
                        sFileName = oInput.GetString(1)
                        nFileLen = oInput.GetInt(2)
                        nNumBytes = oInput.GetInt(4)   'Temporarilly assign nTotalBytes
                        bZipped = CBool(oInput.GetByte(3))
                        Dim sBaseDir As String = Path.GetFullPath(sPath & "\")
                        If Not sBaseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sBaseDir &= Path.DirectorySeparatorChar
                        Dim sTargetFile As String = Path.GetFullPath(sPath & "\" & sFileName)
                        ' The base path gets a trailing separator so the prefix test cannot match
                        ' a sibling folder. For example, base "C:\in\" rejects "C:\inbox\a.txt",
                        ' which "C:\in" alone would accept. GetFullPath resolves ".." first, so a
                        ' name like "..\a.txt" resolves outside sPath and is rejected. The
                        ' comparison ignores case.
                        If Not sTargetFile.StartsWith(sBaseDir, StringComparison.OrdinalIgnoreCase) Then
                            Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Bad file name received"))
                        End If
                        oFileStream = New FileStream(sTargetFile, FileMode.Create)

                    Case CBinaryData.enuDataTypes.SendFileData
                        nPktNum = oInput.GetInt(1)
                        ' nPrevPktNum starts at 0, so packets must arrive as 1, 2, 3 with no gaps
                        ' or repeats.
                        If nPktNum - nPrevPktNum <> 1 Then
                            Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Packets received in wrong order"))
                        End If
                        nStartOffset = oInput.GetInt(3)
                        ' Each chunk must start exactly where the file currently ends, so chunks
                        ' are written back to back.
                        If oFileStream.Position <> nStartOffset Then
                            Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Server/client file offset doesn't match"))
                        End If
                        nNumBytes = oInput.GetInt(2)
                        abyData = oInput.GetByteArray(4)
                        If abyData.Length <> nNumBytes Then
                            Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Bad data/packet length received"))
                        End If
                        oFileStream.Write(abyData, 0, abyData.Length)
                        nNumPktsRcvd += 1
                        nPrevPktNum = nPktNum
                        ' Progress is reported against the length given in the header, counting
                        ' through the end of this chunk.
                        RaiseEvent FileReceiveProgress(Me, nFileLen, nStartOffset + nNumBytes)

                    Case CBinaryData.enuDataTypes.EndFileSend
                        ' The bytes written must match the header length, and the packet count
                        ' must match the sender's count, before the file counts as received.
                        If nFileLen <> oFileStream.Length Then
                            Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Bad data/packet length received"))
                        End If
                        nNumPkts = oInput.GetInt(2)
                        If nNumPkts <> nNumPktsRcvd Then
                            Throw GetException(New CNSException(enuEventClass.enuFatal, enuEventCategory.enuCommunication, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Not all packets received"))
                        End If
                        oFileStream.Close()
                        oFileStream = Nothing
                        Exit Do

                        'Ignore the following packets
                    Case CBinaryData.enuDataTypes.TimeUpdate

                    Case CBinaryData.enuDataTypes.NSError
                        Throw GetException(New CNSException(CType(oInput.GetByte(1), enuNSError), oInput.GetString(2)))
                End Select
            Loop
        Catch e As Exception
            LogException(GetException(e))
            Disconnect()
            Throw GetException(e)
        Finally
            ' Any failure closes a partly written file but leaves it on disk.
            If Not oFileStream Is Nothing Then
                oFileStream.Close()
                oFileStream = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Disconnect and Cancel call this with False, which only clears the buffers.
    ''' </summary>
    Public Sub Reset(ByVal bProcessData As Boolean)
        Dim abyData() As Byte
        Dim bSetWriterLock As Boolean = False

        Try
            ' Only in processing mode is pending output flushed and any unread socket data read
            ' and discarded (1 ms poll). Both modes then clear the buffers.
            If bProcessData And Connected Then
                FlushOutput()
                moSockLock.AcquireWriterLock()
                bSetWriterLock = True
                If moSocket.Poll(1000, System.Net.Sockets.SelectMode.SelectRead) Then
                    If moSocket.Available > 0 Then
                        ReDim abyData(moSocket.Available - 1)
                        moSocket.Receive(abyData, abyData.Length, System.Net.Sockets.SocketFlags.None)
                    End If
                End If
            End If
            If Not bSetWriterLock Then moSockLock.AcquireWriterLock() : bSetWriterLock = True
            ResetInput()
            ResetOutput()
        Finally
            If bSetWriterLock Then moSockLock.ReleaseWriterLock()
        End Try
    End Sub

    '*********************** Public Shared Functions *********************8
    Public Shared Function EndPoint(ByVal sHost As String, ByVal nPort As Integer) As System.Net.IPEndPoint
        Dim oAddress As System.Net.IPAddress
        'www.abc.com
        If System.Char.IsDigit(sHost.Chars(0)) Then
            Try
                'a.b.c.d format
                oAddress = System.Net.IPAddress.Parse(sHost)
            Catch e As Exception
                ' Only the first address DNS returns is used, and it may be IPv4 or IPv6.
                oAddress = System.Net.Dns.GetHostEntry(sHost).AddressList(0)
            End Try
        Else
            oAddress = System.Net.Dns.GetHostEntry(sHost).AddressList(0)
        End If
        Return New System.Net.IPEndPoint(oAddress, nPort)
    End Function


    '******************* Private Methods *******************************
    Private ReadOnly Property CanSend() As Boolean
        Get
            'Check to see if we have output pending.
            If moSocket.Connected Then
                'Even when the output queue doesn't seem to be backing up, the state
                'can be hidden by a slow external server.
                Return moSocket.Poll(1000, Net.Sockets.SelectMode.SelectWrite)
            End If
        End Get
    End Property

    Private Function Send(ByRef abyData As Byte(), ByVal nOffset As Integer, ByVal nCount As Integer) As Integer
        Return moSocket.Send(abyData, nOffset, nCount, System.Net.Sockets.SocketFlags.None)
    End Function

    Private Function Receive(ByRef abyBuffer As Byte(), ByVal nOffset As Integer, ByVal nCount As Integer) As Integer
        Return moSocket.Receive(abyBuffer, nOffset, nCount, Net.Sockets.SocketFlags.None)
    End Function

    Private Sub ResetInput()
        mabyInBuf = New Byte(16384) {}
        mnInBufLen = 0
        mnInBufStart = 0
    End Sub

    Private Sub ResetOutput()
        mabyOutBuf = New Byte(16384) {}
        mnOutBufLen = 0
        mnOutBufStart = 0
    End Sub

    Private Sub SetSocketOptions()
        Dim nBufSize As Integer
        Dim oSocket As System.Net.Sockets.Socket

        oSocket = moSocket          'Simplifies coding
        ' DontLinger makes Close return without waiting for unsent data to drain.
        oSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.DontLinger, 1)
        nBufSize = CInt(mnMaxOutputBufferSize / 2)
        oSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendBuffer, nBufSize)
        nBufSize = CInt(mnMaxInputBufferSize / 2)
        oSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveBuffer, nBufSize)
        oSocket = Nothing
    End Sub

    'Called whenn the socket connection is complete
    Private Sub OnConnectCallback(ByVal ar As IAsyncResult)
        ' Failures are logged and turned into a disconnect rather than thrown on the callback
        ' thread.
        Try
            moSocket.EndConnect(ar)
            EndConnect()
        Catch e As Exception
            LogException(e)
            Disconnect()
        End Try
    End Sub

    'Start a socket client/connection
    Private Shared Sub ConnectCallback(ByVal ar As IAsyncResult)
        Dim oHndl As CConnection

        ' AsyncState carries the instance passed to BeginConnect, which lets this shared callback
        ' reach it.
        oHndl = CType(ar.AsyncState, CConnection)
        oHndl.OnConnectCallback(ar)
    End Sub

    Private Sub CreateSocket()
        ' Each call makes a new socket in the endpoint's address family, so reconnecting after
        ' Close starts fresh and IPv6 endpoints work.
        If Not moSocket Is Nothing Then moSocket.Close()
        moSocket = New System.Net.Sockets.Socket(moEndPoint.Address.AddressFamily, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        SetRemoteHost()
        SetSocketOptions()
    End Sub

    Public Sub ReadInput(ByVal nTimeout As System.TimeSpan, ByRef oInput As CBinaryData)
        Dim dStartTime As DateTime = Now
        oInput = Nothing
        Do While Not Me.HasPendingCommData
            If Not Me.Connected Then Throw GetException(New CNSException(enuNSError.enuServerDisconnect, "Disconnected from server."))
            If nTimeout < System.DateTime.Now.Subtract(dStartTime) Then Throw GetException(New CNSException("ReadInput", enuNSError.enuTimeout, "Socket read timeout."))
            ' The timeout is checked before each 10 ms poll, so the total wait can exceed nTimeout
            ' by about one poll.
            AcceptInput(10000)
        Loop
        ' This consumes the packet. PeekInput below is identical except that it leaves the packet
        ' buffered.
        GetInput(oInput, True)
    End Sub

    Friend Sub PeekInput(ByVal nTimeout As System.TimeSpan, ByRef oInput As CBinaryData)
        Dim dStartTime As DateTime = Now
        oInput = Nothing
        Do While Not Me.HasPendingCommData
            If Not Me.Connected Then Throw GetException(New CNSException(enuNSError.enuServerDisconnect, "Disconnected from server."))
            If nTimeout < System.DateTime.Now.Subtract(dStartTime) Then Throw GetException(New CNSException("ReadInput", enuNSError.enuTimeout, "Socket read timeout."))
            AcceptInput(10000)
        Loop
        GetInput(oInput, False)
    End Sub

    Private Sub SetRemoteHost()
        If moEndPoint Is Nothing Then
            msRemoteHost = "N/A"
        Else
            Dim oHostEntry As System.Net.IPAddress
            ' The host is stored as the address text with no DNS lookup, and is "N/A" when there
            ' is no endpoint.
            oHostEntry = System.Net.IPAddress.Parse(moEndPoint.Address.ToString)
            msRemoteHost = oHostEntry.ToString()
        End If
    End Sub

    Private Shared Sub Log(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        CFileLog.LogInfo(sSource, sFormat, aoArg)
    End Sub

    Private Sub LogException(ByVal e As Exception)
        CFileLog.LogException(GetException(e))
    End Sub

    Private Function GetException(ByVal e As Exception) As Exception
        ' CNSException stays CNSException, so Catch clauses typed on it still match after the host
        ' prefix is added.
        If TypeOf e Is CNSException Then
            Return New CNSException(msRemoteHost & " - " & e.Message, e)
        Else
            Return New Exception(msRemoteHost & " - " & e.Message, e)
        End If
    End Function


    '***************** IComparer interface function *************
    Private Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Connections are ordered by Handle. Because the method is Private, it can only be reached
        ' through IComparer.
        Dim oCon1 As CConnection
        Dim oCon2 As CConnection

        oCon1 = CType(x, CConnection)
        oCon2 = CType(y, CConnection)
        If oCon1.Handle < oCon2.Handle Then
            Return -1
        ElseIf oCon1.Handle = oCon2.Handle Then
            Return 0
        Else
            Return 1
        End If
    End Function

    '******************* Private Variables ******************************
    Private moSocket As System.Net.Sockets.Socket
    Private moSockLock As CNSLock
    Private moEndPoint As System.Net.IPEndPoint
    Private msRemoteHost As String
    Private mbDisconnectWhenFlushed As Boolean
    Private mbUseBinaryData As Boolean
    Private mbConnected As Boolean
    Private mbConnecting As Boolean
    Private mbCanceled As Boolean
    Private mdLastReadTime As System.DateTime
    Private mdLastWriteTime As System.DateTime
    Private mdLastTimeUpdate As System.DateTime     'Don't send frequent time packets 
    'BeginConnect times
    Private mdRequestConnectTime As System.DateTime
    Private mdLastConnectTime As System.DateTime
    Private mdDisconnectTime As System.DateTime
    Private mdBeginConnectTime As System.DateTime
    Private mdEndConnectTime As System.DateTime
    Private mnConnectTimeout As Integer             'Connection timeout in seconds
    Private mnReconnectInterval As Integer          'Connection timeout in seconds
    Private mnDelayConnect As Integer               'Used by the client lost connection routines
    ''' <summary>
    ''' The bounds are upper indexes, so each buffer starts at 16385 bytes.
    ''' </summary>
    Private mabyInBuf(DEF_IN_BUF_SIZE) As Byte
    Private mnInBufLen, mnInBufStart, mnMaxInputBufferSize As Integer
    Private mabyOutBuf(DEF_OUT_BUF_SIZE) As Byte
    Private mnOutBufLen, mnOutBufStart, mnMaxOutputBufferSize As Integer
    Private mlTag As Long
    Private mbMustSendTimeUpdate As Boolean             'Turn on/off SendTimeUpdate()
    Private mbKeepAlive As Boolean                      'Keep the connection alive even if it fails (used for serial port connections)
    Private mnConnectionType As enuConnectionType       'Client/Server/simulator connection
    Private mnHandle As Integer                         'Server/client connection handle
    Private Const LOCK_TIMEOUT As Integer = 15000
    Private Const DEF_IN_BUF_SIZE As Integer = 16384
    Private Const DEF_OUT_BUF_SIZE As Integer = 16384
    Private Const DEF_MAX_IN_BUF_SIZE As Integer = 1048576    '1 MB threshold
    Private Const DEF_MAX_OUT_BUF_SIZE As Integer = 1048576   '1 MB threshold

End Class
