Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports ZenveLor.modOTError
Imports VelnoMex
Imports ICSharpCode.SharpZipLib.Zip


Public Class CConnection
  Implements IComparer

  Public Event FileReceiveProgress(ByVal oSender As Object, ByVal lTotalBytes As Long, ByVal lNumBytesTransfered As Long)
  Public Event FileSentProgress(ByVal oSender As Object, ByVal lTotalBytes As Long, ByVal lNumBytesTransfered As Long)
  ' Socket as well as internal input / output buffers.  Use a lock for syncronized
  ' access between threads.
  Private Const LOCK_TIMEOUT As Integer = 15000
  Private Const DEF_IN_BUF_SIZE As Integer = 16384
  Private Const DEF_OUT_BUF_SIZE As Integer = 16384
  Private Const DEF_MAX_IN_BUF_SIZE As Integer = 1024 * 1024
  Private Const DEF_MAX_OUT_BUF_SIZE As Integer = 1024 * 1024
  Private moSocket As Socket
  Private moSockLock As CNSLock
  ' Client Socket connection information.
  Private moEndPoint As IPEndPoint
  Private msRemoteHost As String
  Private mbDisconnectWhenFlushed As Boolean
  Private mbUseBinaryData As Boolean
  Private mbConnected As Boolean
  Private mbConnecting As Boolean
  Private mbCanceled As Boolean        ' Flags that connection has been cancelled
  ' Connection times.
  Private mdLastReadTime As DateTime
  Private mdLastWriteTime As DateTime
  Private mdLastTimeUpdate As DateTime
  Private mdRequestConnectTime As DateTime
  Private mdLastConnectTime As DateTime
  Private mdDisconnectTime As DateTime
  Private mdBeginConnectTime As DateTime
  Private mdEndConnectTime As DateTime
  ' Information for reconnecting.
  Private mnConnectTimeout As Integer
  Private mnReconnectInterval As Integer
  Private mnDelayConnect As Integer
  ' Input / output buffers.
  Private mabyInBuf(DEF_IN_BUF_SIZE) As Byte
  Private mnInBufLen As Integer
  Private mnInBufStart As Integer
  Private mnMaxInputBufferSize As Integer
  Private mabyOutBuf(DEF_OUT_BUF_SIZE) As Byte
  Private mnOutBufLen As Integer
  Private mnOutBufStart As Integer
  Private mnMaxOutputBufferSize As Integer
  ' Opaque connection information.
  Private mlTag As Long
  Private mbMustSendTimeUpdate As Boolean
  Private mbKeepAlive As Boolean
  Private mnConnectionType As enuConnectionType
  Private mnHandle As Integer  'Handle of this connection

  Public Sub New(ByVal sPerfCategory As String, ByVal oSocket As Socket)
    mbConnected = oSocket.Connected
    moSocket = oSocket : moEndPoint = oSocket.RemoteEndPoint
    mnHandle = GetConnectionHandle()

    ' AcceptInput polls for readability before receiving, and the send paths check CanSend before
    ' sending.
    moSocket.Blocking = False
    ' Set time and Connection parameters.
    mnConnectionType = enuConnectionType.enuServer
    mnConnectTimeout = Integer.MaxValue
    mnReconnectInterval = 3 : mnDelayConnect = 0
    ' These maximums must be set before SetSocketOptions, which sizes the socket send and receive
    ' buffers from them.
    mnMaxOutputBufferSize = DEF_MAX_OUT_BUF_SIZE : mnMaxInputBufferSize = DEF_MAX_IN_BUF_SIZE
    ' Setup the input / output buffer.
    SetSocketOptions()

    ' Set time information.
    mdBeginConnectTime = Date.MinValue : mdLastTimeUpdate = Date.MinValue

    moSockLock = New CNSLock(sPerfCategory, "Connection", LOCK_TIMEOUT)
    SetRemoteHost()
  End Sub

  Public Sub New(ByVal sPerfCategory As String, ByVal oEndPoint As IPEndPoint)
    ' Save connection information.
    mbConnected = False
    ' Save connection information.
    moEndPoint = oEndPoint

    mnHandle = GetConnectionHandle()
    ' Set time and Connection parameters.
    mnConnectTimeout = Integer.MaxValue
    mnReconnectInterval = 3 : mnDelayConnect = 0
    ' These must be set before CreateSocket, which calls SetSocketOptions.
    mnMaxOutputBufferSize = DEF_MAX_OUT_BUF_SIZE : mnMaxInputBufferSize = DEF_MAX_IN_BUF_SIZE
    mnConnectionType = enuConnectionType.enuClient

    ' Set time information.
    mdLastTimeUpdate = Date.MinValue

    moSockLock = New CNSLock(sPerfCategory, "Connection", LOCK_TIMEOUT)
    CreateSocket()
  End Sub

  Public ReadOnly Property Socket() As Socket
    Get
      Return moSocket
    End Get
  End Property

  Public Property Handle() As Integer
    Get
      Return mnHandle
    End Get
    Set(ByVal value As Integer)
      mnHandle = value
    End Set
  End Property

  Public Property UseBinaryData() As Boolean
    Get
      Return mbUseBinaryData
    End Get
    Set(ByVal value As Boolean)
      mbUseBinaryData = value
    End Set
  End Property

  Public ReadOnly Property RemoteHost() As String
    Get
      Return msRemoteHost
    End Get
  End Property

  ' Returns true if Connection has been Connected and has not been Disconnected.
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

  Public Property ConnectionType() As enuConnectionType
    Get
      Return mnConnectionType
    End Get
    Set(ByVal value As enuConnectionType)
      mnConnectionType = value
    End Set
  End Property

  ' Returns true if the input buffer contains data.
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

  ' Returns true if the input buffer contains a CommData message.
  Public ReadOnly Property HasPendingCommData() As Boolean
    Get
      Dim nMsgLen As Integer

      moSockLock.AcquireReaderLock()
      Try
        If mnInBufLen < 4 Then Return False
        ' Same framing rule as GetInput: the Int32 at mnInBufStart is the full message length, and
        ' the message is ready only when that many bytes are buffered.
        nMsgLen = BitConverter.ToInt32(mabyInBuf, mnInBufStart)
        Return nMsgLen > 0 And mnInBufLen >= nMsgLen
      Finally
        moSockLock.ReleaseReaderLock()
      End Try
    End Get
  End Property

  ' Return the number of bytes in the input buffer.
  Public ReadOnly Property Available() As Integer
    Get
      moSockLock.AcquireReaderLock()
      Try
        Return mnInBufLen
      Finally
        moSockLock.ReleaseReaderLock()
      End Try
    End Get
  End Property

  ' Returns the number of bytes in the output buffer.
  Public ReadOnly Property OutputBufferLength() As Integer
    Get
      moSockLock.AcquireReaderLock()
      Try
        Return mnOutBufLen
      Finally
        moSockLock.ReleaseReaderLock()
      End Try
    End Get
  End Property

  ' Return or set the maximum size of the output buffer.
  Public Property MaxOutputBufferSize() As Integer
    Get
      Return mnMaxOutputBufferSize
    End Get
    Set(ByVal value As Integer)
      mnMaxOutputBufferSize = value
    End Set
  End Property

  ' Return or set the maximum size of the input buffer.
  Public Property MaxInputBufferSize() As Integer
    Get
      Return mnMaxInputBufferSize
    End Get
    Set(ByVal value As Integer)
      mnMaxInputBufferSize = value
    End Set
  End Property

  Public ReadOnly Property HasErrors() As Boolean
    Get
      moSockLock.AcquireReaderLock()
      Try
        ' Poll with 0 checks the error state without waiting. An unconnected socket reports no
        ' errors.
        If moSocket.Connected Then Return moSocket.Poll(0, SelectMode.SelectError)
        Return False
      Finally
        moSockLock.ReleaseReaderLock()
      End Try
    End Get
  End Property

  ' Set or return whether or not to disconnect when the output buffer is flushed.
  Public Property DisconnectWhenFlushed() As Boolean
    Get
      Return mbDisconnectWhenFlushed
    End Get
    Set(ByVal value As Boolean)
      mbDisconnectWhenFlushed = value
    End Set
  End Property

  ' Set or return the opaque Tag information.
  Public Property Tag() As Long
    Get
      Return mlTag
    End Get
    Set(ByVal value As Long)
      mlTag = value
    End Set
  End Property

  Public Property KeepAlive() As Boolean
    Get
      Return mbKeepAlive
    End Get
    Set(ByVal value As Boolean)
      mbKeepAlive = value
    End Set
  End Property

  ' Set or return whether or not to actually send the time update.
  Public Property MustSendTimeUpdate() As Boolean
    Get
      Return mbMustSendTimeUpdate
    End Get
    Set(ByVal value As Boolean)
      mbMustSendTimeUpdate = value
    End Set
  End Property

  ' Return the time the connection attempt was begun.
  Public ReadOnly Property BeginConnectTime() As DateTime
    Get
      Return mdBeginConnectTime
    End Get
  End Property

  Public ReadOnly Property EndConnectTime() As DateTime
    Get
      Return mdEndConnectTime
    End Get
  End Property

  ' Set or return the time to wait for BeginConnect() to complete.  Once the timeout is reached,
  ' a CNSException will be thrown.
  Public Property ConnectTimeout() As Integer
    Get
      Return mnConnectTimeout
    End Get
    Set(ByVal value As Integer)
      mnConnectTimeout = value
    End Set
  End Property

  Public Property ReconnectInterval() As Integer
    Get
      Return mnReconnectInterval
    End Get
    Set(ByVal value As Integer)
      mnReconnectInterval = value
    End Set
  End Property

  Public Property DelayConnect() As Integer
    Get
      Return mnDelayConnect
    End Get
    Set(ByVal value As Integer)
      mnDelayConnect = value
    End Set
  End Property

  Public Property RequestConnectTime() As DateTime
    Get
      Return mdRequestConnectTime
    End Get
    Set(ByVal Value As DateTime)
      mdRequestConnectTime = Value
    End Set
  End Property

  ' Return the time of the last time update.
  Public ReadOnly Property LastTimeUpdate() As DateTime
    Get
      Return mdLastTimeUpdate
    End Get
  End Property

  ' Return the time the connection was made.
  Public ReadOnly Property LastConnectTime() As DateTime
    Get
      Return mdLastConnectTime
    End Get
  End Property

  ' Return the time the connection was disconnected.
  Public ReadOnly Property DisconnectTime() As DateTime
    Get
      Return mdDisconnectTime
    End Get
  End Property

  ' Methods.
  ' Begin an asyncronous connect to the server.
  Public Sub BeginConnect()
    moSockLock.AcquireWriterLock()
    Try
      mbConnecting = True
      ' Create the new socket.
      CreateSocket()

      ' The start time is kept across repeated attempts, so the connect timeout is measured from
      ' the first attempt. CheckConnectStatus resets it on timeout, and a completed connect ends
      ' the series, so the next attempt starts a new clock.
      If mdBeginConnectTime = Date.MinValue OrElse mdEndConnectTime >= mdBeginConnectTime Then mdBeginConnectTime = Now
      ' Begin an ASYNCRONOUS connect.  This connect cannot block, event if
      ' the Socket is blocking.  It will return immediately.
      moSocket.BeginConnect(moEndPoint, AddressOf ConnectCallback, Me)
      mdLastConnectTime = Now
    Finally
      moSockLock.ReleaseWriterLock()
    End Try
  End Sub

  ' Complete the connection.
  Public Sub EndConnect()
    moSockLock.AcquireWriterLock()
    Try
      mbConnecting = False : mbConnected = moSocket.Connected
      ' A successful connect starts with fresh default-size buffers, dropping anything left from
      ' an earlier connection.
      If mbConnected Then mabyInBuf = New Byte((DEF_IN_BUF_SIZE) - 1 + 1) {} : mabyOutBuf = New Byte((DEF_OUT_BUF_SIZE) - 1 + 1) {}

      mdEndConnectTime = Now
    Finally
      moSockLock.ReleaseWriterLock()
    End Try
  End Sub

  ' Check the status of Connection (i.e., for timeouts).
  Public Sub CheckConnectStatus()
    moSockLock.AcquireReaderLock()
    Try
      ' Check for Connect timeout.
      If mbConnected Then Exit Sub
      '  Sockets not connected to the server.
      '  Check Connect timeout (if we must connect).
      '  If this is a firewalled client calling the server, we assume the client will keep trying until a connection is established.
      If Not mbKeepAlive Then
        ' KeepAlive connections are never timed out here. Otherwise the elapsed whole seconds
        ' since the first attempt are compared with mnConnectTimeout, whose default
        ' Integer.MaxValue does not expire.
        If DateAndTime.DateDiff(DateInterval.Second, mdBeginConnectTime, Now) > mnConnectTimeout Then
          mdBeginConnectTime = Nothing
          Throw GetException(New CNSException("CheckConnectStatus", enuNSError.enuTimeout, "Connect timeout"))
        End If
      End If
    Finally
      moSockLock.ReleaseReaderLock()
    End Try
  End Sub

  ' Connect to the server.
  Public Sub Connect()
    moSockLock.AcquireWriterLock()

    Try
      '  Create and Blocking Connection.
      CreateSocket()
      moSocket.Connect(moEndPoint)
      mabyInBuf = New Byte((DEF_IN_BUF_SIZE) - 1 + 1) {} : mabyOutBuf = New Byte((DEF_OUT_BUF_SIZE) - 1 + 1) {}
    Catch oEx As Exception
      Throw GetException(oEx)
    Finally
      '  Set some information on the connection.
      mdLastConnectTime = Now : mbConnected = moSocket.Connected
      moSockLock.ReleaseWriterLock()
    End Try
  End Sub

  ' Disconnect from the server.
  Public Sub Disconnect()

    ' Socket needs to be disconnected.  Disconnect it.
    moSockLock.AcquireWriterLock()
    Try
      mbConnecting = False
      If mbConnected Then
        ' Disconnect the Socket. Only list the connection as disconnected
        ' if it does not have a valid handle.
        If moSocket.Handle.ToInt32 > 0 Then moSocket.Close()
        mbConnected = False
      End If
    Catch oEx As Exception
      LogException(oEx)
    Finally
      ' Set time information.
      mdDisconnectTime = Now
      ' Reset runs after the lock is released. The disconnect time is set even when closing the
      ' socket throws.
      moSockLock.ReleaseWriterLock() : Reset(False)
    End Try
  End Sub

  Public Sub Cancel()
    moSockLock.AcquireWriterLock()
    Try
      ' Once set, AcceptInput and SendOutput do nothing for this connection.
      mbCanceled = True
    Finally
      moSockLock.ReleaseWriterLock()
    End Try
    Reset(False)
  End Sub

  ' Accept input from the connect.
  Public Sub AcceptInput(ByVal nTimeToWait As Integer)
    Dim bLockedForWrite As Boolean

    moSockLock.AcquireWriterLock()
    Try
      Dim bHasErrors As Boolean
      Dim nLenA, nLenR As Integer

      bLockedForWrite = True
      ' Make sure we have a Connection.
      If Not mbConnected Or mbCanceled Then Exit Sub
      ' Make sure there is data to read.
      If Not moSocket.Poll(nTimeToWait, SelectMode.SelectRead) Then Exit Sub
      ' If the buffer was previously consumed, move the used brockn to the front.
      If mnInBufStart > 0 Then
        ' Copy the remaining arguments to the front of the buffer.
        Array.Copy(mabyInBuf, mnInBufStart, mabyInBuf, 0, mnInBufLen) : mnInBufStart = 0
      End If
      ' Get the amount of data available to read.  If nLenA = 0, then
      ' either the Connection is closing (in which case a read will throw an
      ' exception) or there is actually nothing to read (in which case
      ' should we disconnect and try again?  no).
      nLenA = moSocket.Available
      ' Poll reported the socket readable, yet no bytes are available, which is how a graceful
      ' close from the peer shows up.
      If nLenA = 0 Then
        ' The lock is released and the flag cleared before Disconnect, which takes the writer lock
        ' itself, so the Finally block does not release it a second time.
        moSockLock.ReleaseWriterLock() : bLockedForWrite = False
        Log("CConnection.AcceptInput", "{0}: No data on the socket (nLenA = 0, mnInBufStart = {1}, mnInBufLen = {2}). Socket was shutdown gracefully.", mnHandle, mnInBufStart, mnInBufLen)
        ' The connection is disconnected by the other side.  Disconnect from this side as well.
        Disconnect() : Exit Sub
      ElseIf mnInBufStart + mnInBufLen + nLenA > mabyInBuf.Length Then
        ' Data is available to read.  Check to make sure there is room in the input buffer.
        If mnInBufStart + mnInBufLen + nLenA > mnMaxInputBufferSize Then
          Throw New Exception(String.Format("CConnection.AcceptInput: Input buffer too large ({0} bytes).", mnInBufStart + mnInBufLen + nLenA))
        End If
        ' Increase buffer size.
        ReDim Preserve mabyInBuf(mnInBufStart + mnInBufLen + nLenA - 1)
      End If
      ' Now there is definitely room in the buffer.  Read the data.
      nLenR = Receive(mabyInBuf, mnInBufStart + mnInBufLen, nLenA)
      If nLenR <= 0 Then
        Log("CConnection.AcceptInput", "{0}: Receive didn't return any data (nLenR={1}), even data should be available on the socket.", mnHandle, nLenR)
        Exit Sub
      Else
        mnInBufLen += nLenR : mdLastReadTime = Now
      End If
    Catch oEx As Threading.ThreadAbortException
      ' Each catch releases the lock and clears the flag before calling Disconnect, for the same
      ' reason as above.
      moSockLock.ReleaseWriterLock() : bLockedForWrite = False
      Disconnect()
    Catch oEx As Exception
      moSockLock.ReleaseWriterLock() : bLockedForWrite = False
      LogException(oEx) : Disconnect() : Throw GetException(oEx)
    Finally
      If bLockedForWrite Then moSockLock.ReleaseWriterLock()
    End Try
  End Sub

#Region " Data Access "
  ' Return the next CommData in the stream.
  Public Function GetInput(ByRef oCommData As CBinaryData, ByVal bConsume As Boolean) As Boolean
    Dim bLockedForRead As Boolean

    moSockLock.AcquireReaderLock()
    Try
      Dim nMsgLen As Integer

      bLockedForRead = True
      '  Make sure there is still binary data available.
      If mnInBufLen < 4 Then Return False
      '  Make sure there is an entire CommData available.
      nMsgLen = BitConverter.ToInt32(mabyInBuf, mnInBufStart)
      If nMsgLen <= 0 Or mnInBufLen < nMsgLen Then Return False
      oCommData = New CBinaryData(mabyInBuf, mnInBufStart)
      If oCommData.Length = 0 Then Return False
      '  Release the lock so that the data can be consumed.
      moSockLock.ReleaseReaderLock() : bLockedForRead = False

      If bConsume Then Consume(oCommData.Length)
      Return True
    Catch oEx As Threading.ThreadAbortException
      Throw oEx
    Catch oEx As Exception
      If bLockedForRead Then moSockLock.ReleaseReaderLock() : bLockedForRead = False
      LogException(oEx) : Disconnect() : Throw GetException(oEx)
    Finally
      If bLockedForRead Then moSockLock.ReleaseReaderLock()
    End Try
  End Function

  ' Returns the input buffer.
  Public Sub GetInput(ByRef abyData() As Byte, ByRef nNumBytes As Integer, ByVal bConsume As Boolean)
    ' Get the remainder of the input buffer.
    moSockLock.AcquireReaderLock()
    Try
      If mnInBufStart = 0 Then
        ' When nothing has been consumed, the caller gets the internal input array itself rather
        ' than a copy. Its length is usually larger than nNumBytes, and later reads write into the
        ' same array.
        abyData = mabyInBuf
      Else
        ReDim abyData(mnInBufLen - 1)
        Array.Copy(mabyInBuf, mnInBufStart, abyData, 0, mnInBufLen)
      End If
      nNumBytes = mnInBufLen
      '  Release the lock so that the data can be consumed.
      moSockLock.ReleaseReaderLock()
    Catch oEx As Exception
      moSockLock.ReleaseReaderLock()
      LogException(oEx)
      Disconnect() : Throw GetException(oEx)
    End Try
    '  Consume all of the data, if necessary.
    If bConsume Then Consume(nNumBytes)
  End Sub

  ' Return the entire input stream as a String, and consume it.
  Public Function GetInput(ByVal bConsume As Boolean) As String
    Dim sData As String = Nothing

    moSockLock.AcquireReaderLock()
    Try
      If mnInBufLen > 0 Then
        Dim nLen As Integer = mnInBufLen
        sData = System.Text.Encoding.UTF8.GetString(mabyInBuf, mnInBufStart, nLen)
        ' Release the lock so that the data can be consumed.
        moSockLock.ReleaseReaderLock()
        If bConsume Then
          Consume(nLen)
        End If
      Else
        ' Release the lock.
        moSockLock.ReleaseReaderLock()
      End If
    Catch oEx As Exception
      moSockLock.ReleaseReaderLock()
      LogException(oEx)
      Disconnect() : Throw GetException(oEx)
    End Try

    Return sData
  End Function

  Public Sub GetInput(ByRef sData As String, ByRef nNumBytes As Integer, ByVal bConsume As Boolean)
    moSockLock.AcquireReaderLock()
    Try
      nNumBytes = mnInBufLen
      If mnInBufLen > 0 Then
        ' ASCII decoding turns every byte above 127 into '?'. The overload returning a String
        ' decodes as UTF-8 instead.
        sData = System.Text.Encoding.ASCII.GetString(mabyInBuf, mnInBufStart, mnInBufLen)
        ' Release the lock so that the data can be consumed.
        moSockLock.ReleaseReaderLock()
        If bConsume Then
          Consume(nNumBytes)
        End If
      Else
        moSockLock.ReleaseReaderLock()
      End If
    Catch oEx As Exception
      moSockLock.ReleaseReaderLock()
      LogException(oEx)
      Disconnect() : Throw GetException(oEx)
    End Try
  End Sub
  ' Consume a portion of the input stream.
  Public Sub Consume(ByVal nNumBytes As Integer)
    moSockLock.AcquireWriterLock()
    Try
      ' Consuming more than is buffered is clamped, so it only empties the buffer.
      If nNumBytes > mnInBufLen Then nNumBytes = mnInBufLen
      mnInBufStart += nNumBytes : mnInBufLen -= nNumBytes
      ' Once empty, the start goes back to 0 so the next read fills from the front without a copy.
      If mnInBufLen = 0 Then mnInBufStart = 0
    Finally
      moSockLock.ReleaseWriterLock()
    End Try
  End Sub

  ' Queue data to the output buffer.
  Public Sub QueueOutput(ByVal oData As CBinaryData)
    Dim oOutput() As Byte

    oOutput = oData.ToBinary()
    QueueOutput(oOutput, oOutput.Length)
  End Sub

  Public Sub QueueOutput(ByVal sData As String)
    Dim abyData() As Byte

    abyData = System.Text.Encoding.UTF8.GetBytes(sData)
    QueueOutput(abyData, abyData.Length)
  End Sub

  Public Sub QueueOutput(ByRef abyData() As Byte, ByVal nNumBytes As Integer)
    Dim nLenS, nOfs As Integer
    Dim bLockedForWrite As Boolean

    moSockLock.AcquireWriterLock()
    Try
      bLockedForWrite = True
      '  Queue new output to the socket.
      ' Send as much of the current output buffer as possible.
      If mbConnected Then
        ' Older buffered bytes go out before any new data, so bytes reach the socket in the order
        ' they were queued.
        If mnOutBufLen <> 0 And CanSend Then
          nLenS = Send(mabyOutBuf, mnOutBufStart, mnOutBufLen)
          If nLenS < 0 Then
            Log("CConnection.QueueOutput", "{0}: First Send() returned negative value ({1}).", mnHandle, nLenS) : Exit Sub
          Else
            mnOutBufStart += nLenS : mnOutBufLen -= nLenS
            If mnOutBufLen <= 0 Then mnOutBufStart = 0 : mnOutBufLen = 0
            mdLastWriteTime = Now
          End If
        End If
        ' If all of the data was sent and the output buffer is empty, send the new data as well.
        If mnOutBufLen = 0 And CanSend Then
          nLenS = Send(abyData, 0, nNumBytes)
          If nLenS < 0 Then
            Log("CConnection.QueueOutput", "{0}: Second Send() returned negative value ({1}).", mnHandle, nLenS) : Exit Sub
          Else
            ' nOfs counts the new bytes already sent. Example: 1000 bytes with 600 sent leaves
            ' nOfs = 600 and 400 bytes to append from that offset.
            nOfs = nLenS : nNumBytes -= nLenS : mdLastWriteTime = Now
          End If
        End If
      End If
      '  If there is no more data to be queued, then return.
      If nNumBytes = 0 Then Exit Sub

      ' Append the remaining output to the buffer.  Reset the buffer if necessary.
      If mnOutBufStart > 0 Then
        ' Copy the remaining args to the front of the buffer.
        Array.Copy(mabyOutBuf, mnOutBufStart, mabyOutBuf, 0, mnOutBufLen) : mnOutBufStart = 0
      End If
      ' Make sure there is room in the output buffer.  Resize if necessary.
      If mnOutBufLen + nNumBytes > mabyOutBuf.Length Then
        If mnOutBufLen + nNumBytes > mnMaxOutputBufferSize Then
          Throw New Exception(String.Format("CConnection.QueueOutput: Output buffer too large ({0} bytes).", mnOutBufLen + nNumBytes))
        End If
        ' Increase buffer size.
        ReDim Preserve mabyOutBuf(mnOutBufLen + nNumBytes - 1)
      End If
      ' Copy the extra data onto the buffer.
      Array.Copy(abyData, nOfs, mabyOutBuf, mnOutBufLen, nNumBytes) : mnOutBufLen += nNumBytes
    Catch oEx As Threading.ThreadAbortException
      moSockLock.ReleaseWriterLock() : bLockedForWrite = False
      Disconnect()
    Catch oEx As Exception
      moSockLock.ReleaseWriterLock() : bLockedForWrite = False
      LogException(oEx) : Disconnect() : Throw GetException(oEx)
    Finally
      If bLockedForWrite Then moSockLock.ReleaseWriterLock()
    End Try
  End Sub

  ' Send as much output as possible.
  Public Sub SendOutput()
    Dim bLockedForWrite As Boolean
    moSockLock.AcquireWriterLock()
    Try
      Dim nLenS As Integer

      bLockedForWrite = True
      ' Make sure connected.
      If Not mbConnected Or mbCanceled Then Exit Sub
      ' If there is no data to send, reset the buffer start.
      If mnOutBufLen = 0 Then
        If mbDisconnectWhenFlushed Then
          ' Only reached once every queued byte has been sent.
          Log("CConnection.SendOutput", "{0}:  Disconnecting because DisconnectWhenFlushed is set.", mnHandle)
          moSockLock.ReleaseWriterLock() : bLockedForWrite = False
          ' Disconnect on full flush, if specified.
          ' Note the lock is temporarily released here, since Disconnect() alters
          ' the connection state.
          Disconnect()
        End If
        mnOutBufStart = 0
        Exit Sub
      End If

      ' Send as much data as possible.
      If CanSend Then
        nLenS = Send(mabyOutBuf, mnOutBufStart, mnOutBufLen)
        If nLenS < 0 Then
          Log("CConnection.SendOutput", "{0}:  Send returned negative result ({1}).", mnHandle, nLenS)
          Exit Sub
        Else
          mnOutBufStart += nLenS : mnOutBufLen -= nLenS
          If mnOutBufLen <= 0 Then mnOutBufStart = 0 : mnOutBufLen = 0
          mdLastWriteTime = Now
        End If
      End If
    Catch oEx As Threading.ThreadAbortException
      moSockLock.ReleaseWriterLock() : bLockedForWrite = False
      Disconnect()
    Catch oEx As Exception
      moSockLock.ReleaseWriterLock() : bLockedForWrite = False
      LogException(oEx) : Disconnect() : Throw GetException(oEx)
    Finally
      If bLockedForWrite Then moSockLock.ReleaseWriterLock()
    End Try
  End Sub

  ' Flushes the output buffer.
  Public Sub FlushOutput()
    Dim bLockedForWrite As Boolean
    Dim nLenS As Integer

    moSockLock.AcquireWriterLock()
    Try
      bLockedForWrite = True
      ' Make sure we have a connection.
      If Not mbConnected Then Exit Sub

      While mnOutBufLen <> 0
        ' Send some data.
        If Not moSocket.Poll(1000000, SelectMode.SelectWrite) Then
          Throw New Exception("SelectWrite for socket timeout.")
        End If
        nLenS = Send(mabyOutBuf, mnOutBufStart, mnOutBufLen)
        If nLenS < 0 Then Exit While
        mnOutBufStart += nLenS : mnOutBufLen -= nLenS
        If mnOutBufLen = 0 Then mnOutBufStart = 0
        System.Threading.Thread.Sleep(1)
      End While
    Catch oEx As Threading.ThreadAbortException
      moSockLock.ReleaseWriterLock() : bLockedForWrite = False
      Disconnect()
    Catch oEx As Exception
      moSockLock.ReleaseWriterLock() : bLockedForWrite = False
      LogException(oEx) : Disconnect() : Throw GetException(oEx)
    Finally
      If bLockedForWrite Then moSockLock.ReleaseWriterLock()
    End Try
  End Sub
#End Region

#Region " Send / Receive "
  ' Send the latest server time to the client.
  Public Sub SendTimeUpdate()
    Dim oData As CBinaryData

    If Not mbMustSendTimeUpdate Then Exit Sub
    ' At most one update every 10 seconds. The first call goes through because the last update
    ' time starts at Date.MinValue.
    If DateAndTime.DateDiff(DateInterval.Second, mdLastTimeUpdate, Now) < 10 Then Exit Sub
    oData = New CBinaryData
    mdLastTimeUpdate = Now
    oData.Type = enuCommCodes.enuTimeUpdate
    ' The time is sent in UTC.
    oData.SetDate(enuCommCodes.enuTimeUpdate_Time, mdLastTimeUpdate.ToUniversalTime)
    QueueOutput(oData)
  End Sub

  ' Sends out an error.
  Public Sub SendError(ByVal nError As enuNSError, ByVal sDescription As String)
    Dim oData As CBinaryData

    oData = New CBinaryData
    oData.Type = enuCommCodes.enuServerError
    oData.SetByte(enuCommCodes.enuServerError_ErrorCode, nError)
    oData.SetString(enuCommCodes.enuServerError_Description, sDescription)
    QueueOutput(oData)
  End Sub

  ' Sends a file (or is it a really small file?).
  Public Sub SendFile(ByVal sFileName As String, ByVal bZipped As Boolean, ByVal bBlock As Boolean, ByVal oThread As CThread)
    Dim fs As FileStream = Nothing
    Dim oData As New CBinaryData
    Dim abyBuf(4096) As Byte
    Dim abyData(8192) As Byte
    Dim nPos, nLen, nOfs, nIndex As Integer
    Dim bBlocking As Boolean

    Try
      ' Open the file.
      fs = New FileStream(sFileName, FileMode.Open, FileAccess.Read)

      '  Temporarily set this to the blocking mode, if blocking is being used.
      If bBlock Then bBlocking = moSocket.Blocking : moSocket.Blocking = True
      '  Send a message with information about the file.
      oData.Type = enuCommCodes.enuFileTransBegin
      oData.SetString(enuCommCodes.enuFileTransBegin_FileName, Path.GetFileName(sFileName))
      oData.SetInt(enuCommCodes.enuFileTransBegin_FileLength, fs.Length)
      oData.SetByte(enuCommCodes.enuFileTransBegin_Zipped, bZipped)
      '  Block until this is sent.
      If bBlock Then
        nLen = oData.ToBinary(abyData, 0)
        moSockLock.AcquireWriterLock()
        Try
          ' In blocking mode each message is written straight to the socket, bypassing the output
          ' buffer. A short send is treated as fatal.
          If moSocket.Send(abyData, 0, nLen, SocketFlags.None) <> nLen Then
            Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CConnection.SendFile", _
                                            enuNSError.enuWinSock, "Failed to send the entire buffer to the client."))
          End If
        Finally
          moSockLock.ReleaseWriterLock()
        End Try
      Else
        SendFileOutput(False, oData, oThread)
      End If
      '  Send all of the data.
      Do
        ' The position is taken before the read, so each packet carries the file offset of its
        ' first byte, and the receiver checks it against its own write position.
        nPos = fs.Position
        nLen = fs.Read(abyBuf, 0, abyBuf.Length)
        If nLen = 0 Then Exit Do
        ' Shrinks the buffer so the data field holds exactly nLen bytes. Later reads then use the
        ' shorter size.
        If nLen <> abyBuf.Length Then ReDim Preserve abyBuf(nLen - 1)
        oData.Reset()
        oData.Type = enuCommCodes.enuFileTransData
        ' Packets are numbered from 1. ReceiveFile requires each number to be exactly one more
        ' than the last.
        oData.SetInt(enuCommCodes.enuFileTransData_PacketNum, nIndex + 1)
        oData.SetInt(enuCommCodes.enuFileTransData_PacketLength, nLen)
        oData.SetInt(enuCommCodes.enuFileTransData_Offset, nPos)
        oData.SetByteArray(enuCommCodes.enuFileTransData_Data, abyBuf)
        If bBlock Then
          nLen = oData.ToBinary(abyData, 0)
          moSockLock.AcquireWriterLock()
          Try
            If moSocket.Send(abyData, 0, nLen, SocketFlags.None) <> nLen Then
              Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CConnection.SendFile", _
                                              enuNSError.enuWinSock, "Failed to send the entire buffer to the client."))
            End If
          Finally
            moSockLock.ReleaseWriterLock()
          End Try
        Else
          SendFileOutput(False, oData, oThread)
        End If
        nIndex += 1
        '  Give a little cpu time.
        oThread.Sleep(1)
      Loop
      '  Send the end transfer.
      oData.Reset()
      oData.Type = enuCommCodes.enuFileTransEnd
      oData.SetString(enuCommCodes.enuFileTransEnd_FileName, Path.GetFileName(sFileName))
      ' nIndex is the number of data packets sent, which the receiver compares with its own count.
      oData.SetInt(enuCommCodes.enuFileTransEnd_NumPackets, nIndex)
      If bBlock Then
        nLen = oData.ToBinary(abyData, 0)
        moSockLock.AcquireWriterLock()
        Try
          If moSocket.Send(abyData, 0, nLen, SocketFlags.None) <> nLen Then
            Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CConnection.SendFile", _
                                            enuNSError.enuWinSock, "Failed to send the entire buffer to the client."))
          End If
        Finally
          moSockLock.ReleaseWriterLock()
        End Try
      Else
        SendFileOutput(False, oData, oThread)
      End If
    Catch oEx As CNSException
      ' The peer is told about the failure through the normal output queue before the exception
      ' goes up to the caller.
      SendError(oEx.ErrorCode, oEx.Message)
      Throw GetException(oEx)
    Catch oEx As Exception
      If TypeOf oEx Is SocketException Then
        SendError(enuNSError.enuInternetError, oEx.Message)
      Else
        SendError(enuNSError.enuSystemException, oEx.Message)
      End If
      Throw GetException(oEx)
    Finally
      ' Set the blocking to it's original state.
      If bBlock AndAlso Not fs Is Nothing Then moSocket.Blocking = bBlocking
      ' close the file.
      If Not fs Is Nothing Then fs.Close()
    End Try
  End Sub

  ' Sends the output and waits until there is an appropriate amount of free space in the output buffer.
  Private Sub SendFileOutput(ByVal bFlush As Boolean, ByVal oData As CBinaryData, ByVal oThread As CThread)
    Dim bFreeEnough As Boolean
    Dim nCurBufLen, nLastBufLen As Integer
    Dim nCurTime, nLastTime As Long
    ' Ticks are 100 ns, so 30 * 10000000 ticks is 30 seconds.
    Dim TIMEOUT As Long = 30 * 10000000

    ' Queue the output.
    QueueOutput(oData)
    nCurBufLen = OutputBufferLength
    nLastBufLen = nCurBufLen
    nLastTime = Now.Ticks
    '  Wait for the output buffer to have enough space so that the entire next packet will fit.
    If bFlush Then
      bFreeEnough = (nCurBufLen > 0)
    Else
      ' With the default 1048576-byte maximum, this waits while more than 524288 bytes are still
      ' queued. That leaves room for the next packet without reaching the limit.
      bFreeEnough = (nCurBufLen > mnMaxOutputBufferSize \ 2)
    End If

    Do While bFreeEnough
      '  Push the output.
      SendOutput()
      '  Check to make sure the socket is still connected.
      If Not Connected Then Throw GetException(New CNSException(enuNSError.enuWinSock, "Client connection no longer connected."))
      nCurBufLen = OutputBufferLength
      nCurTime = Now.Ticks
      ' If no data was sent in the TIMEOUT time, kill the connection.
      If nCurTime - nLastTime > TIMEOUT Then
        If nCurBufLen = nLastBufLen Then
          Throw GetException(New CNSException("SendFileOutput", enuNSError.enuTimeout, "Sending data to client very slow. Disconnected from the server."))
        Else
          nLastBufLen = nCurBufLen : nLastTime = Now.Ticks
        End If
      End If
      ' Give a little cpu time.
      oThread.Sleep(1)

      ' Determine whether or not the loop exit condition applies.
      If bFlush Then
        bFreeEnough = (nCurBufLen > 0)
      Else
        bFreeEnough = (nCurBufLen > mnMaxOutputBufferSize \ 2)
      End If
    Loop
  End Sub

  ' Receive a file (not necessarily a small file).
  Public Sub ReceiveFile(ByVal sPath As String, ByVal nTimeout As TimeSpan, ByRef sFileName As String, ByRef bZipped As Boolean)
    Dim oData As New CBinaryData
    Dim abySegment() As Byte
    Dim nOfs, nPacketNum, nPacketCount, nLastPacket, nPacketLen, nFileLen As Integer

    Dim fs As FileStream = Nothing

    Try
      Do
        ReadInput(nTimeout, oData)
        Select Case oData.Type

          ' Initiate a new file.
          Case enuCommCodes.enuFileTransBegin
            sFileName = oData.GetString(enuCommCodes.enuFileTransBegin_FileName)
            nFileLen = oData.GetInt(enuCommCodes.enuFileTransBegin_FileLength)
            nPacketLen = oData.GetInt(enuCommCodes.enuFileTransBegin_PacketLength)
            bZipped = (oData.GetByte(enuCommCodes.enuFileTransBegin_Zipped) <> 0)
            ' Create a file stream inside the target folder.
            Dim sFullName As String = GetReceivePath(sPath, sFileName)
            If sFullName Is Nothing Then Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Invalid file name received"))
            fs = New FileStream(sFullName, FileMode.Create)

            ' Send a chunck of data.
          Case enuCommCodes.enuFileTransData
            ' Check the packet number.
            nPacketNum = oData.GetInt(enuCommCodes.enuFileTransData_PacketNum)
            ' nLastPacket starts at 0, so the first data packet must be number 1. Gaps, repeats
            ' and reordering are all rejected.
            If nPacketNum - nLastPacket <> 1 Then Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Packets received in wrong order"))
            ' Check the offset.
            nOfs = oData.GetInt(enuCommCodes.enuFileTransData_Offset)
            ' The offset must equal the bytes written so far, so the file is only ever appended to
            ' in order.
            If fs.Position <> nOfs Then Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Server/client file offset doesn't match"))
            nPacketLen = oData.GetInt(enuCommCodes.enuFileTransData_PacketLength)
            ' Check the length.
            abySegment = oData.GetByteArray(enuCommCodes.enuFileTransData_Data)
            If abySegment.Length <> nPacketLen Then Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Bad data/packet length received"))

            ' Write out the data.  Increment the packet count.
            fs.Write(abySegment, 0, abySegment.Length)
            nPacketCount += 1 : nLastPacket = nPacketNum
            '  Trigger a progress event.
            RaiseEvent FileReceiveProgress(Me, nFileLen, nOfs + nPacketLen)


            ' Check the end of a transmission.
          Case enuCommCodes.enuFileTransEnd
            ' Check the length.
            If nFileLen <> fs.Length Then Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Bad data/packet length received"))
            ' Check the packet count.
            nPacketLen = oData.GetInt(enuCommCodes.enuFileTransEnd_NumPackets)
            If nPacketLen <> nPacketCount Then Throw GetException(New CNSException(enuEventClass.enuFatal, 1, "CCommData.ReceiveFile", enuNSError.enuInternetError, "Not all packets received"))
            ' We're done.
            fs.Close() : fs = Nothing
            Exit Do

            ' Handle Time update and fatal error.
          Case enuCommCodes.enuTimeUpdate
          Case enuCommCodes.enuServerError
            Throw GetException(New CNSException(oData.GetByte(enuCommCodes.enuServerError_ErrorCode), oData.GetString(enuCommCodes.enuServerError_Description)))
        End Select
      Loop
    Catch oEx As Exception
      LogException(GetException(oEx))
      Disconnect()
      Throw GetException(oEx)
    Finally
      If Not fs Is Nothing Then fs.Close() : fs = Nothing
    End Try
  End Sub
#End Region

  ' Returns the full path of a received file, or Nothing if it would lie outside the folder.
  Private Shared Function GetReceivePath(ByVal sPath As String, ByVal sFileName As String) As String
    Dim sBase As String = Path.GetFullPath(sPath & "\")
    Dim sFull As String = Path.GetFullPath(sPath & "\" & sFileName)
    ' Example: with sPath "C:\in", "..\x.txt" resolves to "C:\x.txt", which does not start with
    ' "C:\in\" and is refused. An empty name resolves to the folder itself, whose length is not
    ' greater than the base, so it is refused too.
    If sFull.Length <= sBase.Length OrElse Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Return Nothing
    Return sFull
  End Function

  ' Reset the connection (closing the socket and clearing the input / output buffers).
  Public Sub Reset(ByVal bProcessData As Boolean)
    Dim abyBuf() As Byte
    Dim bLockedForWrite As Boolean
    bLockedForWrite = False
    Try
      '  If the socket is connected and required, flush the output buffer.
      If bProcessData And Connected Then
        FlushOutput()

        ' Process any remaining data.
        moSockLock.AcquireWriterLock()
        bLockedForWrite = True
        If moSocket.Poll(1000, SelectMode.SelectRead) Then
          If moSocket.Available > 0 Then
            ReDim abyBuf(moSocket.Available - 1)
            ' Reads exactly the bytes reported available so the drain does not wait for more.
            moSocket.Receive(abyBuf, abyBuf.Length, SocketFlags.None)
          End If
        End If
      End If

      ' Reset the socket.
      If Not bLockedForWrite Then moSockLock.AcquireWriterLock() : bLockedForWrite = True
      ResetInput() : ResetOutput()
    Finally
      If bLockedForWrite Then moSockLock.ReleaseWriterLock()
    End Try
  End Sub

  Public Shared Function EndPoint(ByVal sHost As String, ByVal nPort As Integer) As IPEndPoint
    Dim oAddress As IPAddress
    ' Create the end-point.
    If Char.IsDigit(sHost.Chars(0)) Then
      Try
        ' perhaps the string is a dotted IP address.  
        ' If it is, IPAddress.Parse correctly resolves an address of the form "xxx.xxx.xxx.xxx".
        oAddress = IPAddress.Parse(sHost)
      Catch e As Exception
        ' The first address DNS returns is used.
        oAddress = Dns.GetHostEntry(sHost).AddressList(0)
      End Try
    Else
      oAddress = Dns.GetHostEntry(sHost).AddressList(0)
    End If
    Return New IPEndPoint(oAddress, nPort)
  End Function

#Region " Socket wrappers "
  ' Returns true if the Connection is ready to send data.  This routine will
  ' block for up to 1 second to see if data can be sent to the Connection.
  Private ReadOnly Property CanSend() As Boolean
    Get
      ' Poll timeouts are in microseconds, so 1000 waits at most 1 ms.
      Return moSocket.Connected AndAlso moSocket.Poll(1000, SelectMode.SelectWrite)
    End Get
  End Property

  ' Send data to the connect (will block if the Socket is blocking, or)
  Private Function Send(ByRef abyData() As Byte, ByVal nOffset As Integer, ByVal nCount As Integer) As Integer
    Send = moSocket.Send(abyData, nOffset, nCount, SocketFlags.None)
  End Function

  ' Receive data from the connect (will block if the Socket is blocking).
  Private Function Receive(ByRef abyBuffer() As Byte, ByVal nOffset As Integer, ByVal nCount As Integer) As Integer
    Receive = moSocket.Receive(abyBuffer, nOffset, nCount, SocketFlags.None)
  End Function
#End Region

#Region " Encapsulated functions "

#Region " Input / output Buffers "
  ' Reset the input buffer.
  Private Sub ResetInput()
    ' ReDim without Preserve drops the contents. An upper bound of 16384 gives 16385 bytes.
    ReDim mabyInBuf(DEF_IN_BUF_SIZE)
    mnInBufLen = 0 : mnInBufStart = 0
  End Sub

  ' Reset the output buffer.
  Private Sub ResetOutput()
    ReDim mabyOutBuf(DEF_OUT_BUF_SIZE)
    mnOutBufLen = 0 : mnOutBufStart = 0
  End Sub
#End Region

#Region " Socket Connection "
  ' Set the socket options.
  Private Sub SetSocketOptions()
    Dim nBufSize As Integer

    With moSocket
      ' Set the socket not to linger when closed.
      .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontLinger, 1)
      ' Set the send and receive buffers to half their maximum size.
      '  The remaining half is used to resize the output buffer, if needed.
      nBufSize = mnMaxOutputBufferSize / 2
      .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, nBufSize)
      nBufSize = mnMaxInputBufferSize / 2
      .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, nBufSize)
    End With
  End Sub

  '   Handle the completion of the async call to .BeginConnect() method.
  Private Sub OnConnectCallback(ByVal ar As IAsyncResult)
    Try
      ' A failed async connect is logged and turned into a disconnect instead of being thrown on
      ' the callback thread.
      moSocket.EndConnect(ar) : EndConnect()
    Catch oEx As Exception
      LogException(oEx) : Disconnect()
    End Try
  End Sub

  '   Callback method for the .BeginConnect() method.
  Private Shared Sub ConnectCallback(ByVal ar As IAsyncResult)
    ' AsyncState is the connection passed to BeginConnect.
    Dim oConnection As CConnection = ar.AsyncState
    oConnection.OnConnectCallback(ar)
  End Sub

  Private Sub CreateSocket()
    '   Create the Socket
    If Not moSocket Is Nothing Then moSocket.Close()
    moSocket = New Socket(moEndPoint.Address.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
    SetRemoteHost()
    SetSocketOptions()
  End Sub
#End Region

  ' Read a single input from the certificate Manager server.
  '   Read the next complete CommData from the input stream.
  Public Sub ReadInput(ByVal nTimeout As TimeSpan, ByRef oInput As CBinaryData)
    Dim dStart As DateTime

    dStart = Now()
    oInput = Nothing

    ' Wait for availability of an entire CommData on the input stream.
    Do While Not HasPendingCommData
      '  Check to see if the cert manager has disconnected.
      If Not Connected Then Throw GetException(New CNSException(enuNSError.enuServerDisconnect, "Disconnected from server."))
      ' Check for timeout.
      If nTimeout < (DateTime.Now.Subtract(dStart)) Then Throw GetException(New CNSException("ReadInput", enuNSError.enuTimeout, "Socket read timeout."))
      ' Each wait lasts up to 10000 microseconds (10 ms). The timeout and the connected state are
      ' checked between waits.
      AcceptInput(10000)
    Loop

    ' Get the next comm data and consume it.
    GetInput(oInput, True)
  End Sub

  ' Read a single input from the certificate Manager server.
  '   Read the next complete CommData from the input stream but does not consume it.
  Friend Sub PeekInput(ByVal nTimeout As TimeSpan, ByRef oInput As CBinaryData)
    Dim dStart As DateTime

    dStart = Now()
    oInput = Nothing

    '   Wait for availability of an entire CommData on the input stream.
    Do While Not HasPendingCommData
      '  Check to see if the cert manager has disconnected.
      If Not Connected Then Throw GetException(New CNSException(enuNSError.enuServerDisconnect, "Disconnected from server."))
      '   Check for timeout.
      If nTimeout < (DateTime.Now.Subtract(dStart)) Then Throw GetException(New CNSException("ReadInput", enuNSError.enuTimeout, "Socket read timeout."))
      AcceptInput(10000)
    Loop

    ' Get the next comm data (do not consume it).
    GetInput(oInput, False)
  End Sub

#End Region

  Private Sub SetRemoteHost()
    Dim oAddress As IPAddress
    If moEndPoint Is Nothing Then
      msRemoteHost = "N/A"
    Else
      ' Parsing the address text back yields its plain string form. Without an endpoint the host
      ' is "N/A".
      oAddress = IPAddress.Parse(moEndPoint.Address.ToString)
      msRemoteHost = oAddress.ToString
    End If
  End Sub

#Region " Logging and Exception methods "
  Private Shared Sub Log(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
    ZenveLor.modOTError.Log(sSource & ": " & sFormat, aoArg)
  End Sub

  Private Sub LogException(ByVal e As Exception)
    ZenveLor.modOTError.LogException(GetException(e), True)
  End Sub

  Private Function GetException(ByVal e As Exception) As Exception
    If TypeOf e Is CNSException Then
      ' Keeps the CNSException type so callers catching CNSException still match. Every message is
      ' prefixed with the remote host.
      Return New CNSException(msRemoteHost & " - " & e.Message, e)
    Else
      Return New Exception(msRemoteHost & " - " & e.Message, e)
    End If
  End Function
#End Region

  Private Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
    Dim oX As CConnection = DirectCast(x, CConnection)
    Dim oY As CConnection = DirectCast(y, CConnection)

    ' Orders connections by Handle. Equal handles compare as equal.
    If oX.Handle < oY.Handle Then
      Return -1
    ElseIf oX.Handle = oY.Handle Then
      Return 0
    Else
      Return 1
    End If
  End Function

End Class
