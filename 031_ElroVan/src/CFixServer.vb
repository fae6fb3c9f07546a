' Runs FIX-style message sessions on background threads, in a mode chosen by mnDOTYPE. Init either
' starts DoFileLog, which writes queued log entries into dated folders, or starts DoMessageLoop,
' which reconnects each connection, sends at most one queued message or a heartbeat per pass, and
' reads and sequences incoming messages through ProcessMessage. Accepted inbound messages go to
' the received queue through AddToTransferQueue. Outbound messages come from a transfer queue
' handed over by ConnectQueue; DoMessageTransfer drains it into BroadcastMessage, which picks the
' target connection's send queue. Queues are shared under ReaderWriterLockSlim locks,
' AutoResetEvents wake the waiting thread, and mbExit stops every loop.
Imports System.Threading
Imports ZenveLor
Imports VelnoMex

Partial Public Class CFixServer
    ''' <summary>
    ''' Sets the starting capacity of each queue. DoMessageLoop also uses it as a 1000 ms sleep
    ''' after a failed client connection.
    ''' </summary>
    Private Const INITIALQUEUECAPACITY As Integer = 1000
    Private ROOTLOGPATH As String
    Private ROOTPATH As String 'path where we have our data files. Found in Cache, (RootPath key)
    Private ACCOUNTBACKUP_ROOTPATH As String 'path where we have our account backup data files, Testing before going live Found in Cache, (AccountBackupPath key)
    Dim FIXIP As String
    ''' <summary>
    ''' Connect only ever dials element 0 of this array.
    ''' </summary>
    Dim manFIXPORT() As Integer
    Const SILVERLIGHTPOLICYPORT As Integer = 943
    Const SILVERLIGHTPOLICYREQUEST As String = "<policy-file-request/>"
    ''' <summary>
    ''' Decides which thread Init starts, how BroadcastMessage routes, and which branches
    ''' ProcessMessage and Connect take. Init throws when it is enuNone.
    ''' </summary>
    Private ReadOnly mnDOTYPE As enuDoType
    Private ReadOnly msServerPassword As String
    Private ReadOnly HEARTBEATINTERVAL As Integer
    Private ReadOnly FIXVERSION As String
    Private ReadOnly TARGETCOMPID As String
    Private ReadOnly SENDERCOMPANYID As String
    Private ReadOnly SENDERSUBID As String
    Private ReadOnly ONBEHALFOFCOMPID As String
    Private ReadOnly CANADACLIENTID As String
    Private ReadOnly PASSWORD As String
    Private ReadOnly msDSN As String
    ''' <summary>
    ''' When True, SendAllMessages drops execution reports and cancel rejects without sending them.
    ''' On a single listener, DoMessageLoop also calls the RT and BP update hooks for logged-in
    ''' connections.
    ''' </summary>
    Private ReadOnly mbMaster As Boolean
    Private ReadOnly mbDEMO As Boolean
    Private ReadOnly masREPCODES() As String
    Private ReadOnly masOFFICECODES() As String
    Private ReadOnly mbIncludeUserID As Boolean
    Private ReadOnly msRTDataUserName As String
    Private ReadOnly msRTDataPassword As String
    Private ReadOnly msConfigName As String
    Private ReadOnly mnTRADERCHECKINTERVAL As Integer 'seconds
    Private ReadOnly mnMARGINCHECKINTERVAL As Integer 'seconds
    Private mnRTCHECKINTERVAL As Integer 'seconds
    Private ReadOnly mnHUNGORDERCHECKINTERVAL As Integer 'seconds
    Private ReadOnly mnHUNGORDERCHECKDETECTION As Integer 'seconds
    Private ReadOnly mnGATEWAYINTERVAL As Integer 'seconds
    ''' <summary>
    ''' ProcessMessage updates a connection's denial count each time its read sequence number is a
    ''' multiple of one third of this value. Zero turns the check off.
    ''' </summary>
    Private mnNumDenialMessages As Integer
    Private ReadOnly mnSocketReceiveTimeout As Integer
    Private ReadOnly mnSocketSendTimeout As Integer
    Private msWelcomeMessage As String = ""
    Private mbIPBlockCheckEnabled As Boolean
    Private mbDenialCheckEnabled As Boolean
    Private mbLoadSeqNumbers As Boolean
    ''' <summary>
    ''' These TimeSpans are compared with Now.TimeOfDay, so they are times of day and not durations.
    ''' </summary>
    Private moRTUpdatesStart As TimeSpan
    Private moRTUpdatesEnd As TimeSpan
    Private moHungOrderCheckStart As TimeSpan
    Private moHungOrderCheckEnd As TimeSpan
    ''' <summary>
    ''' Connect resets sequence numbers inside the window from moIBDisconnectStart to
    ''' moIBDisconnectEnd. DoMessageLoop clears the pending transfer queue when it reconnects inside
    ''' that same window.
    ''' </summary>
    Private moIBDisconnectStart As TimeSpan
    Private moIBDisconnectEnd As TimeSpan
    ''' <summary>
    ''' In OATS log mode, entries written at or after this time of day are filed under the next
    ''' day's date.
    ''' </summary>
    Private moOATSCutOff As TimeSpan
    Private mbOATSUploadEnabled As Boolean
    Private msGatewayResponsePath As String
    Private mdStarted As DateTime
    Private moGatewayLock As Threading.ReaderWriterLockSlim
    Private mbGatewayResponse_Available As Boolean
    Private msGatewayResponse_IPAddress As String
    Private mnGatewayResponse_Port As Integer
    Private msGatewayResponse_Msg As String
    Private mnTraceLevel As Integer
    Private moThread As Threading.Thread
    Private moThreadTransfer As Threading.Thread
    Private moThreadListen As Threading.Thread
    Private moThreadCleanup As Threading.Thread
    Private mnTWSPort As Integer
    Private mnTWSClientID As Integer
    Private mbGXisIB As Boolean
    ''' <summary>
    ''' While this is False, Connect returns False at once and nothing connects. Shutdown sets it to
    ''' False before it stops the loops.
    ''' </summary>
    Private mbAllowConnect As Boolean
    ''' <summary>
    ''' Every worker loop in this class checks this flag at the bottom of each pass, so each loop
    ''' makes one more pass after the flag is set.
    ''' </summary>
    Private mbExit As Boolean
    Private msUserID As String
    Private msPassword As String
    Private mbRepLogin As Boolean
    Private msSilverLightPolicy As String
    ''' <summary>
    ''' Its text form is the connection ID for the single connection that DoMessageLoop creates in
    ''' client and single-listener modes.
    ''' </summary>
    Private mnLastConnectionID As Integer

    Private moLockConnections As System.Threading.ReaderWriterLockSlim
    Private mcolConnections As SortedList(Of String, CFixConnection) 'has all connections, active or inactive. Activce ones have a date logged in.

    ''' <summary>
    ''' moLog and moOATSLog are separate CFixServer instances. Their AddMsgToLog only queues
    ''' entries, and every caller checks for Nothing because Init creates them only when file
    ''' logging is on.
    ''' </summary>
    Private moLog As CFixServer
    Private moOATSLog As CFixServer
    ''' <summary>
    ''' AddToTransferQueue fills this queue, under moRcvdLock, with inbound messages that passed
    ''' sequencing. It then sets moRcvdSignal.
    ''' </summary>
    Private moRcvdQueue As Queue(Of CMessage)
    Private moRcvdLock As ReaderWriterLockSlim
    Private moRcvdSignal As AutoResetEvent

    Private moTransferQueue As Queue(Of CMessage) 'Used to transfer messages from moRcvdLogin/moRcvdQueue to the RcvdMsgEvent for processing that needs to be done as a queue 
    ''' <summary>
    ''' The lock and signal supplied by ConnectQueue. They guard moTransferQueue, which
    ''' DoMessageTransfer drains and DoMessageLoop may clear.
    ''' </summary>
    Private moTransferLock As ReaderWriterLockSlim
    Private moTransferSignal As AutoResetEvent

    ''' <summary>
    ''' Two queues used as a pair. AddMsgToLog always writes to moLogQueue, and DoFileLog swaps the
    ''' two under the lock so it can write moFileLogQueue to disk without holding the lock.
    ''' </summary>
    Private moLogQueue As Queue(Of CFixLogMessage)
    Private moLogLock As ReaderWriterLockSlim
    Private moLogSignal As AutoResetEvent
    Private moFileLogQueue As Queue(Of CFixLogMessage)
    Private msLogDir As String
    Private mnLogType As enuLogType
    Private mbFileLog As Boolean
    ''' <summary>
    ''' A counter appended to the IDs of placeholder positions that FindPosition creates, so each ID
    ''' is distinct within this instance.
    ''' </summary>
    Private mlHistID As Long

    Private mbSkipSendingMessage As Boolean
    ''' <summary>
    ''' Holds Connect's reset-sequence decision across the encryption handshake until
    ''' ReceivedEncryptionConfirmation sends the Logon.
    ''' </summary>
    Private mbLogonResetSeq As Boolean

    Private moFuturesSymbolsLock As ReaderWriterLockSlim
    Private mcolFuturesSymbols As Dictionary(Of String, CFixFuturesSymbol)
    Private mdLastNightlyProcess As DateTime
    Private mdLastRTReset As DateTime

    ''' <summary>
    ''' Each speed pair holds the last measured duration and the largest seen since start.
    ''' madMessageLoopSpeed is a ring buffer of recent loop durations.
    ''' </summary>
    Private mdMessageLoopWorst As TimeSpan
    Private madMessageLoopSpeed() As TimeSpan
    Private mdListenForNewConnectionsSpeedWorst As TimeSpan
    Private mdListenForNewConnectionsSpeed As TimeSpan
    Private mdSpeedReadFixMsgWorst As TimeSpan
    Private mdSpeedReadFixMsg As TimeSpan
    Private mdSpeedSendFixMsgWorst As TimeSpan
    Private mdSpeedSendFixMsg As TimeSpan
    Private mdHungOrderSpeedWorst As TimeSpan
    Private mdHungOrderSpeed As TimeSpan
    Private mdReLoadTradersSpeedWorst As TimeSpan
    Private mdReLoadTradersSpeed As TimeSpan
    Private mdRTUpdateSpeedWorst As TimeSpan
    Private mdRTUpdateSpeed As TimeSpan

    ''' <summary>
    ''' The size of the log backlog at the last swap, and the largest such size seen.
    ''' </summary>
    Private mnNumMessagesToLogMax As Integer
    Private mnNumMessagesToLog As Integer


    Friend Enum enuDoType As Integer
        enuNone
        enuTCPConnect
        enuTCPListenSingle
        enuTCPListenMulti
        enuFileLog
        enuTCPGateway
    End Enum

    Enum enuCreationSource As Integer
        enuFixMessage = 0
        enuSOD = 1
        enuMTS = 2
        enuIBFTP = 3
        enuIBFTP_AccountMargin = 4
    End Enum

    ''' <summary>
    ''' Chooses the file layout that DoFileLog uses: server account and general files, a single
    ''' dated OATS file, or per-account client files.
    ''' </summary>
    Public Enum enuLogType As Integer
        enuFIXServer
        enuOATS
        enuClient
    End Enum

    ''' <summary>
    ''' Used by FindPosition when it searches positions by order ID. enuNonMLegOnly skips positions
    ''' marked multi-leg.
    ''' </summary>
    Private Enum enuMultiLegFilter As Integer
        enuAny
        enuNonMLegOnly
    End Enum

    ''' <summary>
    ''' Stores the login details, creates the logging instances in TCP modes, builds the received
    ''' queue and an unstarted transfer thread, then starts the worker thread for the mode. It does
    ''' not create moLockConnections, mcolConnections, moLogLock or moLogSignal, so these must exist
    ''' before the threads started here use them.
    ''' </summary>
    Private Sub Init(ByVal sUserID As String, ByVal sPassword As String, ByVal bRepLogin As Boolean)
        Dim dLastRTReset As Date = #1/1/1970#
        Dim dListenForNewConnectionsSpeed As Date = #1/1/1970#
        Dim dListenForNewConnectionsSpeedStart As Date = #1/1/1970#
        Dim sDoType As String = ""

        msUserID = sUserID
        msPassword = sPassword
        mbRepLogin = bRepLogin
        Randomize()  'used in Form1.GetSSLKey
        ' Logging instances exist only for the four TCP modes and only when mbFileLog is set.
        ' Otherwise moLog stays Nothing and every logging call in the loops is skipped.
        If (mnDOTYPE = enuDoType.enuTCPConnect Or mnDOTYPE = enuDoType.enuTCPListenMulti Or mnDOTYPE = enuDoType.enuTCPListenSingle Or mnDOTYPE = enuDoType.enuTCPGateway) AndAlso mbFileLog = True Then
            moLog = New CFixServer("LOGSERVER", ROOTPATH, ROOTLOGPATH, msLogDir, False, Nothing, 0, mbGXisIB, Nothing, Nothing, False)
            moLog.LogDirectory = msLogDir
            moLog.LogType = enuLogType.enuClient
            ' A master single listener gets an OATS log in "OATS_Client\". The two configs matched
            ' by IsNexaConnection get one in "OATS_NEXA\". Any other combination has no OATS log.
            If mnDOTYPE = enuDoType.enuTCPListenSingle AndAlso mbMaster = True Then
                moOATSLog = New CFixServer("LOGSERVER", ROOTPATH, ROOTLOGPATH, "OATS_Client\", False, Nothing, 0, mbGXisIB, Nothing, Nothing, False)
                moOATSLog.LogType = enuLogType.enuOATS
                moOATSLog.LogDirectory = "OATS_Client\"
            ElseIf IsNexaConnection() = True Then
                moOATSLog = New CFixServer("LOGSERVER", ROOTPATH, ROOTLOGPATH, "OATS_NEXA\", False, Nothing, 0, mbGXisIB, Nothing, Nothing, False)
                moOATSLog.LogType = enuLogType.enuOATS
                moOATSLog.LogDirectory = "OATS_NEXA\"
            End If
        End If

        ' The received queue is built in every mode. The transfer thread is only created here;
        ' ConnectQueue starts it.
        moRcvdQueue = New Queue(Of CMessage)(INITIALQUEUECAPACITY)
        moThreadTransfer = New Threading.Thread(AddressOf DoMessageTransfer)
        moThreadTransfer.Name = msConfigName & "_Transfer"

        ' enuNone is rejected only after the queue and thread objects above have been built.
        If mnDOTYPE = enuDoType.enuNone Then
            Throw New ArgumentException("enuDoType.enuNone is an invalid configuration!")
        Else
            If mnDOTYPE = enuDoType.enuFileLog Then
                ' File-log mode makes ROOTLOGPATH if needed, creates both halves of the log queue
                ' pair, and starts DoFileLog at once.
                moLogQueue = New Queue(Of CFixLogMessage)(INITIALQUEUECAPACITY)
                If IO.Directory.Exists(ROOTLOGPATH) = False Then
                    IO.Directory.CreateDirectory(ROOTLOGPATH)
                End If
                moFileLogQueue = New Queue(Of CFixLogMessage)(INITIALQUEUECAPACITY)
                moThread = New System.Threading.Thread(AddressOf DoFileLog)
                moThread.Name = msConfigName & "_FileLog"
                moThread.Start()
            Else

                If mnDOTYPE = enuDoType.enuTCPConnect Or _
                            mnDOTYPE = enuDoType.enuTCPListenMulti Or _
                            mnDOTYPE = enuDoType.enuTCPListenSingle Or _
                              mnDOTYPE = enuDoType.enuTCPGateway Then
                    ' TCP modes run DoMessageLoop. No thread is started here for file-log mode.
                    moThread = New System.Threading.Thread(AddressOf DoMessageLoop)
                    moThread.Name = msConfigName & "_MessageLoop"
                    moThread.Start()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adopts the caller's queue, lock and signal as the source of outbound messages and starts
    ''' DoMessageTransfer. Thread.Start throws ThreadStateException on a second call, so this can
    ''' only succeed once for each instance.
    ''' </summary>
    Public Sub ConnectQueue(ByVal oTransferQueue As Queue(Of CMessage), ByVal oTransferLock As ReaderWriterLockSlim, ByVal oTransferSignal As AutoResetEvent)
        Dim sNativeTrace As String = String.Empty

        Try

            moTransferQueue = oTransferQueue
            moTransferLock = oTransferLock
            moTransferSignal = oTransferSignal

            'Now start the thread for the COnnection before we link it to us
            moThreadTransfer.Start()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Consumers of inbound messages should read this queue under RcvdLock, the same lock
    ''' AddToTransferQueue takes. The setter replaces the queue reference directly.
    ''' </summary>
    Public Property RcvdQueue As Queue(Of CMessage)
        Get
            Dim sNativeTrace As String = String.Empty

            Try
                Return moRcvdQueue
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
                ' When the filter accepts an exception, it is logged and the getter ends without a
                ' Return, so the caller gets Nothing. The same pattern applies to the other
                ' wrapped getters in this class.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                        sNativeTrace, False)
            End Try
        End Get
        Set(value As Queue(Of CMessage))
            moRcvdQueue = value
        End Set
    End Property

    Public ReadOnly Property RcvdLock As ReaderWriterLockSlim
        Get
            Dim sNativeTrace As String = String.Empty

            Try
                Return moRcvdLock
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                        sNativeTrace, False)
            End Try
        End Get
    End Property

    Friend ReadOnly Property RcvdSignal As AutoResetEvent
        Get
            Return moRcvdSignal
        End Get
    End Property

    ''' <summary>
    ''' Only valid in client and single-listener modes, where DoMessageLoop puts exactly one
    ''' connection in the list. It returns Nothing when the list is empty. In other modes it throws,
    ''' and that exception then goes through the filter below.
    ''' </summary>
    Public ReadOnly Property Connection As CFixConnection
        Get
            Dim sNativeTrace As String = String.Empty

            Try
                If mnDOTYPE = enuDoType.enuTCPConnect Or mnDOTYPE = enuDoType.enuTCPListenSingle Then
                    moLockConnections.EnterReadLock()
                    Try
                        If mcolConnections.Count = 0 Then Return Nothing
                        ' SortedList keys are in sorted order, so Keys(0) is the entry with the
                        ' smallest ConnectionID.
                        Return mcolConnections.Item(mcolConnections.Keys(0))
                    Finally
                        moLockConnections.ExitReadLock()
                    End Try
                Else
                    Throw New Exception("Connection Property can only be used for DoTypes TCPConnect and TCPListenSignle")
                End If
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                        sNativeTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Moves outbound messages from the shared transfer queue into connection send queues through
    ''' BroadcastMessage. It needs ConnectQueue to have set moTransferQueue and moTransferLock
    ''' first.
    ''' </summary>
    Private Sub DoMessageTransfer()
        Dim oMsg As CMessage 'used to read messages to the COnnection.sendqueue
        Dim lQty As Integer
        Dim moTransferTemp As Queue(Of CMessage)

        Do
            Try

                'Test whether any messages even having waiting
                moTransferLock.EnterReadLock()
                Try
                    lQty = moTransferQueue.Count
                    If lQty = 0 Then
                        ' Resetting the signal while the queue is empty means the WaitOne below
                        ' waits for a fresh Set or the timeout, and does not return straight away
                        ' on a stale Set.
                        moTransferSignal.Reset()
                    End If
                Finally
                    moTransferLock.ExitReadLock()
                End Try

                If lQty > 0 Then

                    moTransferLock.EnterWriteLock()
                    Try
                        ' Copy and clear under the write lock. Producers are then blocked only for
                        ' the copy, and BroadcastMessage runs with no lock held.
                        moTransferTemp = New Queue(Of CMessage)(moTransferQueue)
                        moTransferQueue.Clear()
                    Finally
                        moTransferLock.ExitWriteLock()
                    End Try

                    '---Now we have the messages, send them
                    Do While moTransferTemp.Count > 0
                        oMsg = moTransferTemp.Dequeue
                        Try
                            ' Each message has its own Try, so one message that throws is logged
                            ' and the rest of the batch is still routed.
                            BroadcastMessage(oMsg)
                        Catch ex As Exception
                            If moLog IsNot Nothing Then
                                moLog.AddMsgToLog(ex, "", msConfigName, True, False)
                            End If
                        End Try
                    Loop

                End If

                ' Waits up to 25 ms, or less if a producer sets the signal, before the next check.
                moTransferSignal.WaitOne(25) ' relatively quick too

            Catch ex As Exception
                ' The exception is logged and the loop goes on.
                If moLog IsNot Nothing Then
                    moLog.AddMsgToLog(ex, "", msConfigName, True, False)
                End If
            End Try
        Loop Until mbExit
    End Sub

    ''' <summary>
    ''' Main loop for TCP modes. Each pass takes a snapshot of the connections. For each one it
    ''' reconnects if needed, sends one queued message, reads every available message, checks for
    ''' silence, and hands pending work to the thread pool. After mbExit it sends Logout to
    ''' connected peers and shuts down moLog.
    ''' </summary>
    Private Sub DoMessageLoop()
        Dim nPos As Integer
        Dim lstConnections As List(Of CFixConnection)
        Dim oConnection As CFixConnection
        Dim oListener As Net.IPAddress = Nothing
        Dim dLastListenForNewConnections As DateTime = Now
        Dim dListenForNewConnectionsCanDo As DateTime = Now.AddSeconds(10 - mnMARGINCHECKINTERVAL)
        Dim dDoRTUpdates As DateTime = Now
        Dim dDoBPUpdates As DateTime = Now
        Dim dDoOATSUpdates As DateTime = Now
        Dim dPingCheck As DateTime = Now
        Dim dPingCheckInterval As DateTime = #1/1/1970#
        Dim dHungOrderCheck As DateTime = #1/1/1970#
        Dim dStart As DateTime

        ' Client and single-listener modes create their one connection before the loop, keyed by
        ' its ConnectionID. The Connection property later depends on this entry. Multi-listener
        ' and gateway modes begin with whatever mcolConnections already holds.
        If mnDOTYPE = enuDoType.enuTCPConnect Or mnDOTYPE = enuDoType.enuTCPListenSingle Then
            oConnection = New CFixConnection(FIXVERSION, TARGETCOMPID, SENDERCOMPANYID, SENDERSUBID, ONBEHALFOFCOMPID, CANADACLIENTID, ROOTPATH, mnLastConnectionID.ToString(), msConfigName, mnDOTYPE, False, mbMaster, mbIncludeUserID, mnTraceLevel, moLog, moOATSLog, mbGXisIB)
            moLockConnections.EnterWriteLock()
            Try
                mcolConnections.Add(oConnection.ConnectionID, oConnection)
            Finally
                moLockConnections.ExitWriteLock()
            End Try

            'THIS SHOULD GET FROM DATABASE AT SERVER STARTUP
        ElseIf mnDOTYPE = enuDoType.enuTCPListenMulti Then


        ElseIf mnDOTYPE = enuDoType.enuTCPGateway Then


        End If


        Do
            dStart = Now
            Try
                '-----------------------------------------------------
                'SEND AND RECV MESSAGES

                moLockConnections.EnterReadLock()
                Try
                    ' Copies the connection list under the read lock, so network I/O below runs
                    ' without the lock and the collection can change meanwhile.
                    lstConnections = New List(Of CFixConnection)(mcolConnections.Values)
                Finally
                    moLockConnections.ExitReadLock()
                End Try

                For Each oConnection In lstConnections

                    Try
                        '---FOR GXISIB WE AUTOMATICALLY CONNECT/RECONNECT TO IB EACH DAY
                        If IsNexaConnection() = True Then
                            If Connected(oConnection) = False Then 'connect and regin from IB
                                If Now.TimeOfDay > moIBDisconnectStart Then 'FOr thr IBConnect server, IB sends disconnect each
                                    'day, we don't want to send the messages that we can back as we sent our disconnect
                                    If Now.TimeOfDay < moIBDisconnectEnd AndAlso moTransferLock IsNot Nothing Then 'FOr thr IBConnect server, IB sends disconnect each
                                        moTransferLock.EnterWriteLock()
                                        Try
                                            'Clear the moTransferQueue since we are disconnecting, we are not going to be able to 
                                            'send these and they will lock up on the TickTimer.
                                            If moTransferQueue IsNot Nothing Then
                                                moTransferQueue.Clear()
                                            End If
                                        Finally
                                            moTransferLock.ExitWriteLock()
                                        End Try
                                    End If
                                End If

                                ' Connect is called whatever the time of day. The window only
                                ' decides whether the transfer queue is cleared first.
                                Connect(oConnection)
                            ElseIf Now > oConnection.LastMsgReceived.AddMinutes(2) Then 'disconnect in order to free up resources
                                If moLog IsNot Nothing Then
                                    moLog.AddMsgToLog("", msConfigName & ": Connected but no messages received in the last 2 minutes: " & oConnection.LastMsgReceived, True)
                                End If
                                oConnection.Disconnect()
                            End If
                            'For non IB users, if connected, connecting flag is true and allowconnect is true then
                            'this is a false connect and we need to disconnect
                        Else
                            If Connected(oConnection) = False Then
                                ' For other configs, a connection that dropped while logged in,
                                ' with connecting allowed, queues a Logout into the received queue
                                ' and ends the main loop. Exit Do skips the timing update and goes
                                ' straight to the shutdown steps after the loop.
                                If oConnection.LoggedIn = True AndAlso mbAllowConnect Then
                                    AddToTransferQueue(New CMessage5_Logout(CMessage.enuSendTo.enuServer, "", "", False))
                                    mbExit = True 'we are connected but not logged in, we don't want to follow the expected
                                    'path which is log out first. So we'll just send a logout and exit this application
                                    Exit Do
                                Else
                                    ' Connect returns False and does nothing while mbAllowConnect
                                    ' is False, so this retries on every pass without effect until
                                    ' connecting is allowed.
                                    Connect(oConnection)
                                End If
                            End If
                        End If

                        ' Checked again because the Connect call above may have just opened the
                        ' socket.
                        If Connected(oConnection) Then
                            Try
                                'Message read and send parts just evaluate whether stuff has arrived or can be sent. Should never block.
                                'SEND QUEUED MESSAGES

                                If mbMaster = True AndAlso oConnection.LoggedIn Then
                                    If mnDOTYPE = enuDoType.enuTCPConnect Then
                                        'No need to do these functions 
                                    ElseIf mnDOTYPE = enuDoType.enuTCPListenSingle Then
                                        SendRTUpdates()
                                        SendBPUpdates()
                                    End If
                                End If

                                ' SendAllMessages sends at most one message per call, and then
                                ' every message already waiting is read. A long send queue
                                ' therefore drains one message per pass.
                                SendAllMessages(oConnection)

                                'GET NEW MESSAGE
                                ReadAllMessages(oConnection)

                            Catch ex As Exception
                                If moLog IsNot Nothing Then
                                    moLog.AddMsgToLog(ex, "", msConfigName, True, True)
                                End If
                            End Try

                            'Check
                            'For OnRamp if no applications sent for 4 seconds(two heartbeats) check the TestReqID
                            If oConnection.LastMsgReceived < Now.AddSeconds(0 - (2 * HEARTBEATINTERVAL + 2)) Then
                                ' The limit is 2 × HEARTBEATINTERVAL + 2 seconds. With an interval
                                ' of 30 the connection is dropped after 62 seconds with nothing
                                ' received.
                                oConnection.Disconnect()
                            End If
                        End If

                        'CODE BELOW TAKEN FROM DoMessageTransfer
                        If oConnection.Dispatched = False AndAlso oConnection.HasWork() Then
                            ' The flag is set before the work item is queued, so later passes do
                            ' not queue another DoTransfer while the flag stays True.
                            oConnection.Dispatched = True
                            Threading.ThreadPool.QueueUserWorkItem((New Threading.WaitCallback(AddressOf oConnection.DoTransfer)), Nothing)
                        End If


                    Catch ex As Exception
                        If moLog IsNot Nothing Then
                            ' An error on one connection is logged (and e-mailed only in client
                            ' and single-listener modes). The connection is marked disconnected so
                            ' the next pass reconnects it. The loop then moves on to the next
                            ' connection.
                            moLog.AddMsgToLog(ex, "", msConfigName, mnDOTYPE = enuDoType.enuTCPConnect Or mnDOTYPE = enuDoType.enuTCPListenSingle, False)
                        End If
                        oConnection.Connected = False
                        If mnDOTYPE = enuDoType.enuTCPConnect Then
                            ' In client mode this waits 1000 ms before the next connection or
                            ' pass. The value is borrowed from INITIALQUEUECAPACITY.
                            System.Threading.Thread.Sleep(INITIALQUEUECAPACITY) 'wait 1 second to retry
                        End If

                    End Try
  
 
                Next

                    ' A 1 ms sleep per pass keeps the loop from spinning on a whole CPU core.
                    System.Threading.Thread.Sleep(1)

            Catch ex As Exception
                If moLog IsNot Nothing Then
                    moLog.AddMsgToLog(ex, "", msConfigName, True, False)
                End If
                ' After an unexpected error in the pass itself, the loop waits 100 ms before
                ' trying again.
                System.Threading.Thread.Sleep(100)
            End Try

            ' nPos moves forward first, so the very first duration goes into index 1. With a
            ' 10-slot buffer the writes go to 1…9, then 0, then 1 again. The worst value is kept
            ' separately and never falls.
            nPos = (nPos + 1) Mod madMessageLoopSpeed.Length
            madMessageLoopSpeed(nPos) = Now.Subtract(dStart)
            If madMessageLoopSpeed(nPos) > mdMessageLoopWorst Then
                mdMessageLoopWorst = madMessageLoopSpeed(nPos)
            End If
        Loop Until mbExit

        Try
            ' After the loop, a new snapshot is taken and each connected peer is sent a Logout.
            ' Errors in this step are ignored so shutdown always finishes.
            moLockConnections.EnterReadLock()
            Try
                lstConnections = New List(Of CFixConnection)(mcolConnections.Values)
            Finally
                moLockConnections.ExitReadLock()
            End Try

            For Each oConnection In lstConnections
                If oConnection.Connected Then
                    Try
                        oConnection.SendMsg(New CMessage5_Logout(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID), mbGXisIB)
                    Catch ex As Exception
                        'Dont do anything on the error
                    Finally

                    End Try
                End If
            Next
        Catch ex As Exception

        End Try

        If moLog IsNot Nothing Then
            ' Shutdown on the log instance sets its mbExit, which makes its DoFileLog do one final
            ' flush pass and then stop.
            moLog.Shutdown(False)
        End If
    End Sub

    ''' <summary>
    ''' Sends at most one message from the connection's send queue. It peeks under the read lock,
    ''' filters and sends, then dequeues under the write lock. When the queue is empty and the
    ''' connection is logged in, it sends a heartbeat once the interval has passed.
    ''' </summary>
    Private Sub SendAllMessages(ByVal oConnection As CFixConnection)
        Dim dStart As DateTime = Now
        Dim bPeek As Boolean
        Dim sOfficeCode As String
        Dim sRepCode As String
        Dim sSecurityCode As String
        Dim oMsgTemp As CMessage
        Dim oMsg As CMessage = Nothing
        Dim oMsgEMail As CMessageC_EMail = Nothing
        Dim oMsgExecRpt As CMessage8_ExecutionReport = Nothing
        Dim oMsgOrder As CMessageXe_Order = Nothing
        Dim oAccount As CGXTAccount = Nothing
        Dim oPos As CGXTPosition


        'READ ALL EXISTING MESSAGES--------------------------------------------------------------------
        oMsgTemp = Nothing

        bPeek = False
        oMsg = Nothing

        oConnection.moSendLock.EnterReadLock()
        Try
            If oConnection.moSendQueue.Count > 0 AndAlso oConnection.Connected Then
                ' Peek leaves the message at the head until the Finally block below. A Nothing at
                ' the head is simply dequeued and not sent.
                oMsg = oConnection.moSendQueue.Peek
                bPeek = True
            End If
        Finally
            oConnection.moSendLock.ExitReadLock()
        End Try

        'IF A MESSAGE EXISTS THEN SEND IT, ELSE RESET QUEUE SIGNAL----------------------
        If bPeek Then
            If oMsg Is Nothing Then
                oConnection.moSendLock.EnterWriteLock()
                Try
                    oMsg = oConnection.moSendQueue.Dequeue()
                Finally
                    oConnection.moSendLock.ExitWriteLock()
                End Try
            Else
                Try
                    'BELOW ARE SPECIFIC FOR SERVER WHERE IF MASTER/DEMO, DO NOT SEND FILLS TO PRIMARY CONNECTION, USED TO AVOID
                    'FILLS FROM USER 102/DEMO LOG ON TO APPEAR IN USER 101
                    If mbMaster = True Then
                        If TypeOf (oMsg) Is CMessage8_ExecutionReport Then
                            ' Jumping to SkipSendingMsg2 leaves the Try, so the Finally still
                            ' runs. A skipped message is therefore dequeued and, if marked
                            ' StoreForResend, kept in the history like a sent one.
                            GoTo SkipSendingMsg2
                        ElseIf TypeOf (oMsg) Is CMessage9_OrderCancelReject Then
                            GoTo SkipSendingMsg2
                        End If
                    End If
                    If TypeOf (oMsg) Is CMessageC_EMail Then
                        ' The e-mail reaches ProcessEMailMsg before the subject checks below run,
                        ' so it is processed even when those checks then drop it.
                        ProcessEMailMsg(oConnection, CType(oMsg, CMessageC_EMail))
                    End If
SkipSendingMsg:
                    ' On a master single-listener, e-mails are sent only when the subject starts
                    ' with "WELRITEC " or "RE: WELRITEC " in any case. Others are dequeued unsent.
                    If TypeOf (oMsg) Is CMessageC_EMail AndAlso mbMaster AndAlso mnDOTYPE = enuDoType.enuTCPListenSingle Then
                        If CType(oMsg, CMessageC_EMail).Subject.ToUpper.StartsWith("RE: WELRITEC ") = False _
                                AndAlso CType(oMsg, CMessageC_EMail).Subject.ToUpper.StartsWith("WELRITEC ") = False Then
                            GoTo SkipSendingMsg2
                        End If

                    End If

                    ' Over NEXACONNECT/IBCONNECT, e-mails with a "WELRITEC " subject are dequeued
                    ' unsent.
                    If TypeOf (oMsg) Is CMessageC_EMail AndAlso IsNexaConnection() = True Then
                        'Don't send the WELRITEC EMails through nexaconnect because they are not allowing us to send email.
                        If CType(oMsg, CMessageC_EMail).Subject.ToUpper.StartsWith("WELRITEC ") = True Then
                            GoTo SkipSendingMsg2
                        End If
                    End If

                    ' If SendMsg throws, the Finally still dequeues the message, so it is not
                    ' retried. The exception goes on to DoMessageLoop's handler for this
                    ' connection.
                    oConnection.SendMsg(oMsg, mbGXisIB)
                Finally

                    oConnection.moSendLock.EnterWriteLock()
                    Try
                        oMsg = oConnection.moSendQueue.Dequeue()
                        ' The send signal is reset only once the queue is empty.
                        If oConnection.moSendQueue.Count = 0 Then
                            oConnection.moSendSignal.Reset()
                        End If
                    Finally
                        oConnection.moSendLock.ExitWriteLock()
                    End Try

                    If oMsg.StoreForResend = True Then
                        ' Only messages marked StoreForResend are kept. ProcessMessage replays
                        ' them when the peer sends a ResendRequest, and covers every other number
                        ' with a gap fill.
                        oConnection.moHistoricalMessages.Add(oMsg)
                    End If
                End Try
SkipSendingMsg2:
            End If
        ElseIf oConnection.LoggedIn Then
            ' A heartbeat is sent only when the send queue is empty and no message has gone out
            ' for HEARTBEATINTERVAL seconds. With 30 and a last send at 10:00:00, the first pass
            ' after 10:00:30 sends one.
            If Now > oConnection.LastMsgSend.AddSeconds(HEARTBEATINTERVAL) Then 'SEND HEART BEAT IF TIME AND SENDERQUEUE IS EMPTY
                oConnection.SendMsg(New CMessage0_Heartbeat(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, False, ""), mbGXisIB)
            End If
        End If

        mdSpeedSendFixMsg = Now.Subtract(dStart)
        If mdSpeedSendFixMsg > mdSpeedSendFixMsgWorst Then
            mdSpeedSendFixMsgWorst = mdSpeedSendFixMsg
        End If


    End Sub

    ''' <summary>
    ''' Routes one outbound message to a connection's send queue according to the mode and the
    ''' message's SendToType. It ignores Nothing and throws for combinations it cannot route.
    ''' </summary>
    Private Sub BroadcastMessage(ByVal oMsg As CMessage)
        Dim lstConnections As List(Of CFixConnection) = Nothing
        Dim oConnection As CFixConnection
        Dim oMsgEMail As CMessageC_EMail
        Dim sNativeTrace As String = ""

        If oMsg Is Nothing Then
            Return
        End If

        ' In multi-listener mode, a message addressed to the server that carries SendToSend is
        ' re-addressed to its SendToTypeSend and SendToSend target before routing.
        If oMsg.SendToType = CMessage.enuSendTo.enuServer AndAlso _
                    mnDOTYPE = enuDoType.enuTCPListenMulti AndAlso _
                    oMsg.SendToSend IsNot Nothing Then
            'WE ROUTE THE MESSAGE BY THE SENDTOSEND
            oMsg.SetSendTo(oMsg.SendToTypeSend, oMsg.SendToSend)
        End If

        If mnDOTYPE = enuDoType.enuTCPListenSingle OrElse mnDOTYPE = enuDoType.enuTCPConnect Then
            ' In the single-connection modes every message goes to the one connection, whatever
            ' its SendTo says.
            Me.Connection.AddMsgToSend(oMsg)
        ElseIf mnDOTYPE = enuDoType.enuTCPListenMulti AndAlso oMsg.SendToType = CMessage.enuSendTo.enuConnection Then
            moLockConnections.EnterReadLock()
            Try
                ' A connection ID not found in the list means the message is dropped without any
                ' error.
                If mcolConnections.ContainsKey(oMsg.SendTo) Then
                    oConnection = CType(mcolConnections.Item(oMsg.SendTo), CFixConnection)
                Else
                    oConnection = Nothing
                End If
            Finally
                moLockConnections.ExitReadLock()
            End Try
            If oConnection IsNot Nothing Then
                oConnection.AddMsgToSend(oMsg)
            End If
        ElseIf mnDOTYPE = enuDoType.enuTCPListenMulti AndAlso oMsg.SendToType = CMessage.enuSendTo.enuAccount Then
            'WE HAVE THE ACCOUNTID not the CONNECTIONID

        ElseIf oMsg.SendToType = CMessage.enuSendTo.enuServer AndAlso oMsg.SendToSend = msConfigName Then 'this is when server sends an internal email or something
            ' For server-internal messages, only e-mails whose subject starts with "WELRITEC ADMIN"
            ' (any case) are processed; anything else is dropped silently.
            If TypeOf oMsg Is CMessageC_EMail Then
                oMsgEMail = CType(oMsg, CMessageC_EMail)
                If oMsgEMail.Subject.StartsWith("WELRITEC ADMIN", StringComparison.CurrentCultureIgnoreCase) Then
                    ProcessEMailMsg(Nothing, oMsgEMail)
                End If
            End If
        Else
            ' DoMessageTransfer catches this for each message and logs it, so one unroutable
            ' message does not stop the rest of the batch.
            Throw New Exception("BroadcastMessage called for invalid DoType(" & mnDOTYPE & ") and SendToType(" & oMsg.SendToType & "): " & vbCrLf & oMsg.Name & ": " & oMsg.Message)
        End If
    End Sub

    Private Sub AddToTransferQueue(ByVal oMsg As CMessage)
        ' The message is enqueued under the write lock. The signal is set after the lock is
        ' released, so a waiting consumer wakes and can take the lock at once.
        moRcvdLock.EnterWriteLock()
        Try
            moRcvdQueue.Enqueue(oMsg)
        Finally
            moRcvdLock.ExitWriteLock()
        End Try
        moRcvdSignal.Set()
    End Sub

    Private Sub SendBPUpdates()

    End Sub

    Private Sub SendRTUpdates()

    End Sub

    Private Sub ReadAllMessages(ByVal oConnection As CFixConnection)
        Dim oMsg As CMessage
        Dim dStart As DateTime

        dStart = Now
        ' Messages are read and processed one at a time on this thread, in arrival order, so the
        ' sequence checks in ProcessMessage see them in the order they were received.
        While oConnection.DataAvailable
            '-----------------------------------------------------
            'GET NEW MESSAGE
            oMsg = oConnection.ReadMsg 'we do not process the messages until the logon process runs
            ProcessMessage(oConnection, oMsg)
        End While

        mdSpeedReadFixMsg = Now.Subtract(dStart)
        If mdSpeedReadFixMsg > mdSpeedReadFixMsgWorst Then
            mdSpeedReadFixMsgWorst = mdSpeedReadFixMsg
        End If

    End Sub

    ''' <summary>
    ''' Checks the sequence number of one inbound message, handles session-level messages here, and
    ''' forwards the rest to the received queue or to DoProcessMessage. The expected number is moved
    ''' forward before the checks, and branches that reject a message move it back.
    ''' </summary>
    Private Sub ProcessMessage(ByVal oConnection As CFixConnection, ByVal oMsg As CMessage)
        Dim bProcessMsg As Boolean
        Dim nTempReadSeqNumber As Integer
        Dim nSendFromSeqNumber As Integer
        Dim nSendToSeqNumber As Integer
        Dim nOrigSendSeqNumber As Integer
        Dim bOkToResend As Boolean
        Dim oAccount As CGXTAccount
        Dim oMsgLogon As CMessageA_Logon
        Dim oMsgEMail As CMessageC_EMail
        Dim oMsgRegister As CMessageXa_Routes
        Dim oMsgRegister2 As CMessageXb_Accounts
        Dim oMsgExecRpt As CMessage8_ExecutionReport = Nothing
        Dim oMsgOrder As CMessageXe_Order = Nothing
        Dim oMsgResend As CMessage2_ResendRequest
        Dim sSecurityCode As String
        Dim sOfficeCode As String
        Dim sRepCode As String
        Dim bResetRead As Boolean
        Dim sNativeTrace As String = ""

        oMsgEMail = Nothing
        oAccount = Nothing
        oMsgExecRpt = Nothing
        bResetRead = False

        If oMsg Is Nothing Then
            Return
        End If

        'RESET SEQUENCE
        If oMsg.RcvdSeqNumber < oConnection.ReadSeqNumber AndAlso oMsg.RcvdSeqNumber = 1 AndAlso mnDOTYPE = enuDoType.enuTCPConnect AndAlso oMsg.PosDuplicate = False Then
            If moLog IsNot Nothing Then
                moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(
                                  CMessage.enuTCPDirection.enuRCVD,
                                  Now, oMsg.UserID, oMsg.Account, oConnection.RemoteIPAddress, "Sequence RESET to 1"), False)
            End If
            oConnection.ReadSeqNumber = 1
            oConnection.SendSeqNumber = 1
            If IsNexaConnection() = True Then
                oConnection.SaveSendSeqNumbers()
            End If
            If IsNexaConnection() = True Then
                oConnection.SaveReadSeqNumbers()
            End If
            oConnection.ClearHistoricalMessages()
            bResetRead = True
        End If

        ' nTempReadSeqNumber keeps the number that was expected. The counter is advanced at once
        ' and the branches below compare the received number with the saved value.
        nTempReadSeqNumber = oConnection.ReadSeqNumber
        oConnection.ReadSeqNumber += 1
        ' The two configs matched by IsNexaConnection save the read counter after every change.
        If IsNexaConnection() = True Then
            oConnection.SaveReadSeqNumbers()
        End If

        If mnNumDenialMessages <> 0 Then
            ' Integer division: with 300 configured, 300 \ 3 = 100, so the denial count is updated
            ' when ReadSeqNumber reaches 100, 200, 300 and so on.
            If (oConnection.ReadSeqNumber Mod (mnNumDenialMessages \ 3)) = 0 Then 'increment the denial count every 33% of configured seq numbers
                oConnection.UpdateDenialCount()
            End If
        End If

        ' A multi-listener connection flagged by IsDenialAttack is cleaned and dropped. Its
        ' message is not processed because bProcessMsg stays False.
        If mnDOTYPE = enuDoType.enuTCPListenMulti AndAlso oConnection.IsDenialAttack() Then
            oConnection.CleanDenialAttack()
            oConnection.Disconnect()
        ElseIf TypeOf (oMsg) Is CMessageA_Logon Then
            oMsgLogon = CType(oMsg, CMessageA_Logon)
            If mnDOTYPE = enuDoType.enuTCPListenSingle Or mnDOTYPE = enuDoType.enuTCPListenMulti Then

            ElseIf mnDOTYPE = enuDoType.enuTCPGateway Then

            ElseIf mnDOTYPE = enuDoType.enuTCPConnect Then
                ' In client mode, a Logon asking for a reset sets both counters to 2, because the
                ' Logon itself used number 1, and clears history.
                If oMsgLogon.ResetSeqNumbers = True Then
                    oConnection.ReadSeqNumber = 2
                    oConnection.SendSeqNumber = 2
                    oConnection.ClearHistoricalMessages()
                End If
                oConnection.LoggedIn = True
                oConnection.SendMsg(New CMessage1_TestRequest(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, msConfigName), mbGXisIB)
                ' A Logon numbered above the expected value triggers a request for the gap, and
                ' the read counter jumps past the Logon. For example, expecting 10 with a Logon
                ' numbered 15 sends ResendRequest 10 to 14 and sets ReadSeqNumber to 16.
                If oMsgLogon.ResetSeqNumbers = False AndAlso oMsgLogon.RcvdSeqNumber > nTempReadSeqNumber Then
                    oConnection.SendMsg(New CMessage2_ResendRequest(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, nTempReadSeqNumber, oMsg.RcvdSeqNumber - 1), mbGXisIB)
                    nTempReadSeqNumber = oMsgLogon.RcvdSeqNumber
                    oConnection.ReadSeqNumber = nTempReadSeqNumber + 1
                End If

                'no need to listen for new connections
            End If
            ' Every Logon is forwarded to the received queue, but bProcessMsg stays False, so
            ' nothing after the processed-message step runs for it.
            AddToTransferQueue(oMsg)

        ElseIf (mnDOTYPE = enuDoType.enuTCPListenSingle Or mnDOTYPE = enuDoType.enuTCPListenMulti) AndAlso oConnection.LoggedIn = False Then
            'reject all other messages until logged in
            oConnection.SendMsg(New CMessage3_Reject(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, _
                     "Not logged in.", 0, oMsg.UserID), mbGXisIB)
            ' In listener modes, anything before login gets a Reject and a disconnect. The read
            ' counter stays advanced.
            oConnection.Disconnect()

        ElseIf bResetRead = False AndAlso oMsg.RcvdSeqNumber < nTempReadSeqNumber Then
            'CHECK TO SEE IF MESSAGE WAS SENT TWICE AND WASN'T REQUESTED BY US
            If oMsg.PosDuplicate Then
                'THIS SHOULD BE A MESSAGE WE DID PROCESS, SO ROLLBACK AND PROCESS
                oConnection.ReadSeqNumber -= 1
                ' A lower number with the possible-duplicate flag rolls the counter back. The
                ' message is processed only if its type allows reprocessing and
                ' MsgHasBeenProcessed has not seen it; otherwise it is just logged as ignored.
                If oMsg.ReProcessPossibleDupes AndAlso
                            oConnection.MsgHasBeenProcessed(oMsg) = False Then
                    If moLog IsNot Nothing Then
                        moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(
                                          CMessage.enuTCPDirection.enuRCVD,
                                          Now, oMsg.UserID, oMsg.Account, oConnection.RemoteIPAddress, "Received possible DUPE (43=Y). Process msg (" & oMsg.UniquePossibleDupeKey & ")."), oMsg.LogInMainAccountFile)
                    End If
                    bProcessMsg = True
                Else
                    If moLog IsNot Nothing Then
                        moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(
                                          CMessage.enuTCPDirection.enuRCVD,
                                          Now, oMsg.UserID, oMsg.Account, oConnection.RemoteIPAddress, "Received possible DUPE (43=Y). Ignoring msg (" & oMsg.UniquePossibleDupeKey & ")."), oMsg.LogInMainAccountFile)
                    End If
                End If
            Else
                If moLog IsNot Nothing Then
                    moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(
                                CMessage.enuTCPDirection.enuRCVD,
                                Now, oMsg.UserID, oMsg.Account, oConnection.RemoteIPAddress, "Received invalid read sequence number (fatal): " & oMsg.RcvdSeqNumber & " < " & nTempReadSeqNumber), False)
                End If
                ' A lower number without the duplicate flag is treated as fatal: it is logged,
                ' e-mailed, and the connection is dropped.
                EMail(msConfigName & " " & "Received invalid read sequence number (fatal)", "Received invalid read sequence number (fatal): " & oMsg.RcvdSeqNumber & " < " & nTempReadSeqNumber, True, "")
                oConnection.Disconnect()
            End If
        ElseIf bResetRead = False AndAlso oMsg.RcvdSeqNumber > nTempReadSeqNumber Then
            If moLog IsNot Nothing Then
                moLog.AddMsgToLog(oMsg.Account, CMessage.FormatMessage(
                                  CMessage.enuTCPDirection.enuRCVD,
                                  Now, oMsg.UserID, oMsg.Account, oConnection.RemoteIPAddress, "Sequence MISMATCH. Received: " & oMsg.RcvdSeqNumber & " expected: " & nTempReadSeqNumber), False)
            End If
            ' A higher number asks the peer to resend from the expected number to the received
            ' one, moves the counter back, and does not process this message. For example,
            ' expecting 20 and receiving 25 sends ResendRequest 20 to 25 and leaves ReadSeqNumber
            ' at 20.
            oConnection.SendMsg(New CMessage2_ResendRequest(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, nTempReadSeqNumber, oMsg.RcvdSeqNumber), mbGXisIB)
            oConnection.ReadSeqNumber -= 1
        Else
            ' Only an in-order message, or any message after a detected reset, reaches the
            ' handlers below.
            bProcessMsg = True
        End If

        If oMsg.ReProcessPossibleDupes Then
            ' The message is recorded whether or not it was processed, so a later copy flagged as
            ' a possible duplicate is recognised by MsgHasBeenProcessed.
            oConnection.AddProcessedMsg(oMsg)
        End If

        If Not bProcessMsg Then
            Exit Sub
        End If

        If TypeOf (oMsg) Is CMessage0_Heartbeat Then
            'DIDN'T DO ANYTHING, SINCE WE SET LAST TEST DATE ABOVE

        ElseIf TypeOf (oMsg) Is CMessage1_TestRequest Then
            'add to our msg que and process 
            oConnection.SendMsg(New CMessage0_Heartbeat(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, True, CType((oMsg), CMessage1_TestRequest).MsgId), mbGXisIB)

        ElseIf TypeOf (oMsg) Is CMessage2_ResendRequest Then
            'RESENDS
            oMsgResend = CType(oMsg, CMessage2_ResendRequest)
            ' The current send counter is saved and put back at the end. A range end of 0 means
            ' "up to the current number". An end below SendSeqNumber − 1 is widened to
            ' SendSeqNumber; for example, with SendSeqNumber 40, a request for 30 to 35 becomes 30
            ' to 40.
            nOrigSendSeqNumber = oConnection.SendSeqNumber
            nSendFromSeqNumber = oMsgResend.SeqenceIDStart
            nSendToSeqNumber = oMsgResend.SeqenceIDEnd
            If nSendToSeqNumber = 0 Then
                nSendToSeqNumber = oConnection.SendSeqNumber
            End If
            If nSendToSeqNumber < oConnection.SendSeqNumber - 1 Then
                nSendToSeqNumber = oConnection.SendSeqNumber
            End If
            bOkToResend = True

            ' Outside the two configs matched by IsNexaConnection, a range wider than 50 is not
            ' replayed. It is e-mailed, and only the final gap fill below is sent. For example, 10
            ' to 80 spans 70.
            If IsNexaConnection() = False AndAlso nSendToSeqNumber - nSendFromSeqNumber > 50 Then
                bOkToResend = False
                EMail("Rcvd: INVALID ResendRequest (too many messages to resend): " & nSendFromSeqNumber & " -> " & nSendToSeqNumber, oMsgResend.ToStringFixViewer(True) & vbCrLf & "Ignoring, just sending last msg", True, "")
            End If
            ' The counter is set to the start of the range so replayed messages and gap fills are
            ' numbered from there.
            oConnection.SendSeqNumber = nSendFromSeqNumber

            If bOkToResend = True Then
                ' The scan stops at the first stored message above the range, which assumes the
                ' history holds messages in ascending send order.
                For nn As Integer = 0 To oConnection.moHistoricalMessages.Count - 1
                    oMsg = oConnection.moHistoricalMessages(nn)
                    If oMsg.SendSeqNumber >= nSendFromSeqNumber AndAlso oMsg.SendSeqNumber <= nSendToSeqNumber Then
                        ' Numbers between stored messages are covered by a gap-fill SequenceReset.
                        ' For example, with a range starting at 30 and the first stored message at
                        ' 33, a reset to 33 is sent and then 33 is replayed with its original
                        ' sending time.
                        If oMsg.SendSeqNumber > oConnection.SendSeqNumber Then
                            'CREATE A SEQUENCE RESET BECAUSE WE ARE SKIPPING SENDING HISTORICAL MESSAGES
                            oConnection.SendMsg(New CMessage4_SequenceReset(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, True, oMsg.SendSeqNumber), CFixConnection.enuMsgStatus.enuResendRequest, Format(Now.ToUniversalTime, "yyyyMMdd-HH:mm:ss"), mbGXisIB)
                            oConnection.SendSeqNumber = oMsg.SendSeqNumber
                        End If
                        oConnection.SendMsg(oMsg, CFixConnection.enuMsgStatus.enuResendRequest, oMsg.OrigSendingTime, mbGXisIB)
                    ElseIf oMsg.SendSeqNumber > nSendToSeqNumber Then
                        Exit For
                    End If
                Next
            End If
            ' A gap after the last replayed message, up to the end of the range, is filled the
            ' same way. The saved counter is then restored.
            If oConnection.SendSeqNumber < nSendToSeqNumber Then
                oConnection.SendMsg(New CMessage4_SequenceReset(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, True, nSendToSeqNumber), CFixConnection.enuMsgStatus.enuResendRequest, Format(Now.ToUniversalTime, "yyyyMMdd-HH:mm:ss"), mbGXisIB)
                oConnection.SendSeqNumber = nSendToSeqNumber
            End If
            oConnection.SendSeqNumber = nOrigSendSeqNumber

        ElseIf TypeOf (oMsg) Is CMessage4_SequenceReset Then
            If CType(oMsg, CMessage4_SequenceReset).GapFill = True Then
                ' Only a gap-fill reset moves the read counter, and it moves it to NewSeqNumber. A
                ' reset that is not a gap fill is accepted and ignored.
                oConnection.ReadSeqNumber = CType(oMsg, CMessage4_SequenceReset).NewSeqNumber
            End If

        ElseIf TypeOf (oMsg) Is CMessage5_Logout Then
            AddToTransferQueue(oMsg)

        ElseIf TypeOf (oMsg) Is CMessage8_ExecutionReport Then
            AddToTransferQueue(oMsg)

        ElseIf TypeOf (oMsg) Is CMessage9_OrderCancelReject Then
            AddToTransferQueue(oMsg)

        ElseIf TypeOf (oMsg) Is CMessageD_OrderSingle OrElse
               TypeOf (oMsg) Is CMessageF_OrderCancel OrElse
               TypeOf (oMsg) Is CMessageG_OrderCancelReplace Then
            ' Order messages and e-mails are handled at once on this thread by DoProcessMessage,
            ' not queued.
            DoProcessMessage(New CFixWorkMsg(oConnection, oMsg))

        ElseIf TypeOf (oMsg) Is CMessageC_EMail Then
            DoProcessMessage(New CFixWorkMsg(oConnection, oMsg))

        ElseIf TypeOf (oMsg) Is CMessage3_Reject OrElse
               TypeOf (oMsg) Is CMessageXa_Routes OrElse
               TypeOf (oMsg) Is CMessageXb_Accounts OrElse
               TypeOf (oMsg) Is CMessageXc_PositionUpdate OrElse
               TypeOf (oMsg) Is CMessageXd_AccountUpdate OrElse
               TypeOf (oMsg) Is CMessageXe_Order Then
            'CLIENT CONNECTION JUST TRANSFER, WE DO NOT NEED TO CHANGE THE MODEL
            AddToTransferQueue(oMsg)

        Else
            ' This exception passes through ReadAllMessages to DoMessageLoop's handler, which logs
            ' it. Any further buffered messages are read on the next pass.
            Throw New ArgumentException("Unhandled message type: " & oMsg.Name)
        End If

    End Sub

    ''' <summary>
    ''' The Object parameter matches the WaitCallback delegate shape. Here it is called directly
    ''' with a CFixWorkMsg. Logons are ignored, orders are forwarded, and e-mails are processed and
    ''' then forwarded. Errors are logged with the raw message text and e-mailed.
    ''' </summary>
    Private Sub DoProcessMessage(ByVal oData As Object)
        Dim bFound As Boolean
        Dim lPos As Long
        Dim nPos As Integer
        Dim sAccountID As String
        Dim sSymbol As String
        Dim sSecurityType As String
        Dim sOrderID As String
        Dim oPos As CGXTPosition

        Dim oMsgLogon As CMessageA_Logon
        Dim oMsgExecRpt As CMessage8_ExecutionReport = Nothing
        Dim oMsgOrder As CMessageXe_Order = Nothing
        Dim oMsgEMail As CMessageC_EMail
        Dim oMsgRegister As CMessageXa_Routes
        Dim oMsgRegister2 As CMessageXb_Accounts
        Dim oAccount As CGXTAccount
        Dim oOrder As CGXTOrder
        Dim oMsgPtr As CMessage = Nothing
        Dim oConnection As CFixConnection = CType(oData, CFixWorkMsg).Connection
        Dim oMsg As CMessage = CType(oData, CFixWorkMsg).Msg
        Dim dStart As DateTime = Now
        Dim oLogon As CGXTLogon
        Dim sPrevAcctStatus As String
        Dim nAcctStatus As Integer
        Dim sNewAcctStatus As String
        Dim sNativeTrace As String = ""


        oMsgLogon = Nothing
        oAccount = Nothing
        oMsgExecRpt = Nothing
        oLogon = Nothing

        Try
            If TypeOf (oMsg) Is CMessageA_Logon Then
                Exit Sub

            ElseIf TypeOf (oMsg) Is CMessageD_OrderSingle OrElse TypeOf (oMsg) Is CMessageF_OrderCancel OrElse TypeOf (oMsg) Is CMessageG_OrderCancelReplace Then

                AddToTransferQueue(oMsg)

            ElseIf TypeOf (oMsg) Is CMessageC_EMail Then
                ProcessEMailMsg(oConnection, CType(oMsg, CMessageC_EMail))
                AddToTransferQueue(oMsg)


            Else
                Throw New ArgumentException("Unhandled message type: " & oMsg.Name)
            End If

        Catch ex As Exception
            If moLog IsNot Nothing Then
                moLog.AddMsgToLog(ex, oMsg.Message, msConfigName, True, True)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Finds the position for an order. It tries the symbol's own position first, then any position
    ''' holding sOrderID (subject to the multi-leg filter), then the symbol's position even if it
    ''' lacks the order. If none of these exists, it creates a placeholder. sSymbol and sOrderID
    ''' must not be Nothing, because their Length is read.
    ''' </summary>
    Private Function FindPosition(ByVal oAccount As CGXTAccount, ByVal sSymbol As String, ByVal sSecurityType As String, ByVal sOrderID As String, ByVal nMultiLegOrderFilter As enuMultiLegFilter) As CGXTPosition
        Dim oPos As CGXTPosition = Nothing

        If oAccount.PositionExists(sSymbol) = True Then
            oPos = oAccount.Position(sSymbol)
            ' When an order ID is given, the symbol's position counts as a first-pass match only
            ' if it already holds that order.
            If sOrderID.Length > 0 Then
                If oPos.OrderExists(sOrderID) Then
                    Return oPos
                Else
                    oPos = Nothing
                End If
            Else
                Return oPos
            End If
        End If

        If sOrderID.Length > 0 Then
            For Each oPos In oAccount.Positions.Values
                If oPos.OrderExists(sOrderID) Then
                    'Fixes an issue where orders didn't sync to the clients account.
                    If (nMultiLegOrderFilter = enuMultiLegFilter.enuAny) OrElse _
                        (nMultiLegOrderFilter = enuMultiLegFilter.enuNonMLegOnly AndAlso _
                        oPos.IsMultiLeg = False) Then
                        Return oPos
                    End If
                End If
            Next
        End If

        ' Reached when the symbol's position exists but holds neither the order nor any other
        ' match. That position is returned anyway.
        If oAccount.PositionExists(sSymbol) = True Then
            Return oAccount.Position(sSymbol)
        Else
            If sSymbol.Length > 0 Then 'this can happen on mutltileg when the first leg has matched the symbol
                If sSecurityType.Length = 0 Then
                    ' A blank security type is inferred from the symbol by DetermineSecurityType.
                    sSecurityType = DetermineSecurityType(sSymbol)
                End If
                ' The placeholder's ID has the form symbol-account-HistN. For symbol ABC, account
                ' 123 and mlHistID 7 it is "ABC-123-Hist7", and the counter then becomes 8.
                oPos = New CGXTPosition(oAccount.OfficeCode, oAccount.CorrespondentCode, oAccount.AccountNumber, "", oAccount.CurrencyCode, sSymbol, sSecurityType, sSymbol & "-" & oAccount.AccountNumber & "-Hist" & mlHistID, mcolFuturesSymbols)
                mlHistID += 1
                oAccount.AddPosition(oPos)

            Else
                ' With an empty symbol and no match, Nothing is returned and no position is
                ' created.
                oPos = Nothing
            End If
            Return oPos
        End If

    End Function


    Private Sub ProcessEMailMsg(ByVal oConnection As CFixConnection, ByVal oMsg As CMessageC_EMail)

    End Sub

    ''' <summary>
    ''' Exact, case-sensitive match on the config name. These two names turn on the disconnect
    ''' window, sequence persistence, the exemption from the 50-message resend cap and the "WELRITEC "
    ''' e-mail filter.
    ''' </summary>
    Private Function IsNexaConnection() As Boolean
        If msConfigName = "NEXACONNECT" OrElse msConfigName = "IBCONNECT" Then Return True
        Return False
    End Function

    Private Function Connected(ByVal oConnection As CFixConnection) As Boolean

        ' Multi-listener and file-log modes always count as connected. Other modes need the flag,
        ' a socket, and a connected socket.
        If mnDOTYPE <> enuDoType.enuTCPListenMulti AndAlso mnDOTYPE <> enuDoType.enuFileLog Then
            If oConnection.Connected = False OrElse oConnection.Socket Is Nothing OrElse oConnection.Socket.Connected = False Then Return False
        End If
        Return True
    End Function

    Private Function Connect(ByVal oConnection As CFixConnection) As Boolean
        'Allow connect is never going to set which means we never connect
        'Needs to be investigated and most likely eliminated, kept like this to avoid having to test.
        Dim oListener As Net.IPAddress = Nothing
        Dim bValidConnect As Boolean = False
        Dim bRes As Boolean = False


        If mbAllowConnect = False Then Return False
        ' Any existing session is disconnected first, so a reconnect always starts from a new
        ' socket.
        If oConnection.Connected Then oConnection.Disconnect()

        ' Single-listener mode takes no action here and falls through to the end, so the function
        ' returns its default of False.
        If mnDOTYPE = enuDoType.enuTCPListenSingle Then

        ElseIf mnDOTYPE = enuDoType.enuTCPConnect Then
            'if oaccount is nothing then this is a rep so do not have a socket as we are tracking the master attached account only
            'creat the socket client
            Dim nClient As New Net.Sockets.TcpClient
            ' A new client socket with the configured timeouts is dialled to FIXIP on the first
            ' port. If the connection fails, the socket is cleared and False is returned.
            oConnection.Socket = New CFixSocket(nClient, mnSocketSendTimeout, mnSocketReceiveTimeout)
            If mnTraceLevel = 4 Then
            End If
            oConnection.Connect(FIXIP, manFIXPORT(0))
            If mnTraceLevel = 4 Then
            End If
            If oConnection.Socket Is Nothing OrElse oConnection.Socket.Connected = False Then
                oConnection.Socket = Nothing
                Return False
            End If
            oConnection.Socket.CreateStream()

            ' A connection that has never sent anything (SendSeqNumber 0) always resets its
            ' sequence numbers.
            If oConnection.SendSeqNumber = 0 Then
                bValidConnect = True
            End If

            'IB Disconnects all connections at 11:45pm ET Monday through Saturday, and 10:00pm ET Sunday.
            If IsNexaConnection() = True Then
                ' The two configs matched by IsNexaConnection reset only when reconnecting inside
                ' the disconnect window. Outside it they keep their counters, so the session
                ' carries on. All other configs reset on every connect.
                If Now.TimeOfDay > moIBDisconnectStart Then
                    'This is the new time when IB disconnects us, only reset the sequence numbers after it disconnects

                    If Now.TimeOfDay < moIBDisconnectEnd Then
                        bValidConnect = True
                        '----------RESET THE DATA-BASE READ/SEND SEQUENCE CODE HEERE
                    End If
                End If
            Else
                bValidConnect = True
            End If

            ' A reset starts both counters at 1 and clears history, so older messages cannot be
            ' replayed.
            If bValidConnect = True Then
                'Only reset the sequence numbers at the reset point outside of the new time that IB disconnects us. (When bvalidconnect=true)
                oConnection.SendSeqNumber = 1
                oConnection.ReadSeqNumber = 1
                oConnection.ClearHistoricalMessages()
            End If

            ' With no password the Logon is sent at once. Otherwise an "Encryption" e-mail starts
            ' the key exchange, and the reset decision waits in mbLogonResetSeq until
            ' ReceivedEncryptionConfirmation sends the Logon.
            If msPassword.Length = 0 Then
                SendLogonMsg(oConnection, "", bValidConnect)
            Else
                mbLogonResetSeq = bValidConnect
                oConnection.SendMsg(New CMessageC_EMail(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, "Encryption", Now.ToString), mbGXisIB)
            End If

            ' The connection is marked connected as soon as the socket is open, before the peer
            ' has answered the Logon.
            oConnection.Connected = True


            Return True

        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Handles the peer's key message. Its Data is "method:base64key", split on the first colons
    ''' into parts 0 and 1. It stores the method and the decoded key on the single connection, then
    ''' replies with an "EncryptionKey" e-mail carrying GetSSLKey. Data with no colon causes an
    ''' IndexOutOfRangeException, and bad Base64 causes a FormatException.
    ''' </summary>
    Public Sub ReceivedEncryption(ByVal oMsgEMail As CMessageC_EMail)
        Dim sNativeTrace As String = String.Empty

        Try

            Dim sPuBlicEncrytionKey As String = oMsgEMail.Data
            Dim RSAEncryptionSubParts() As String = sPuBlicEncrytionKey.Split(":"c) 'used to get the RSAMode that the RSAPublicKey is based on

            Connection.RSAEncryptionMethod = RSAEncryptionSubParts(0)
            Connection.RSAPublicKey = System.Convert.FromBase64String(RSAEncryptionSubParts(1))

            Dim sSSLKey As String = Connection.GetSSLKey
            Connection.SendMsg(New CMessageC_EMail(CMessage.enuSendTo.enuConnection, Connection.ConnectionID, "EncryptionKey", Now.ToString, sSSLKey, CMessage.enuSendTo.enuNotSet, ""), mbGXisIB)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try
    End Sub

    Public Sub ReceivedEncryptionConfirmation(ByVal oMsgEMail As CMessageC_EMail, ByVal sClientComputerName As String)
        Dim sNativeTrace As String = String.Empty

        'As an asychronous response from the client we get the client to confirm the server request,
        'this can be done by checking the server data content if required, no action requried from the server 
        'at this point.

        Try
            'Message Rcvd define protocol (maybe) send connection id for a loggon 
            'May want to seperate the SendMsg from the Response depends on how messages arrive and if we insist on certain orders

            'Change the state to indicate that encryption should be done and then send the next message in clear - this indicates that all
            'remaining messages need to be encrypted.
            Connection.SecureSSL = True
            ' The Logon asks the peer to reset sequence numbers when Connect reset them.
            SendLogonMsg(Connection, sClientComputerName, mbLogonResetSeq)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the Logon from PASSWORD, the login details, the reset flag, the heartbeat interval,
    ''' the product name, an empty date version, the computer name, the revision and the
    ''' connection's RSA public key.
    ''' </summary>
    Private Sub SendLogonMsg(ByVal oConnection As CFixConnection, ByVal sClientComputerName As String, ByVal bResetSequenceNumbers As Boolean)
        Dim nRevision As Integer
        Dim sVersion As String = ""
        Dim sDateVersion As String = ""

        sVersion = My.Application.Info.ProductName
        sDateVersion = ""

        ' Val reads the leading numeric part of REVISION and gives 0 if there is none. CInt then
        ' rounds that value to an Integer.
        nRevision = CInt(Val(goGlobals.REVISION))    'This seems redundant. Generating the revision number using the  function should only be done once , 
        'meaning that for subsequent connects it should be read from the registry. Why are the arguments sDateVersion & sVErsion needed?

        If sClientComputerName = "" Then sClientComputerName = My.Computer.Name
        'SEND LOGON MSG TO SERVER, USE THIS INITIAL LOGON TO SEND INFO TO .NET SERVER WHICH CONNECTIONS USES WHICH CONFIG FILE (GXIS, ZERO)

        oConnection.SendMsg(New CMessageA_Logon(CMessage.enuSendTo.enuConnection, oConnection.ConnectionID, PASSWORD, msUserID, msPassword, bResetSequenceNumbers, HEARTBEATINTERVAL, sVersion, sDateVersion, sClientComputerName, nRevision, oConnection.RSAPublicKey), mbGXisIB)
        oConnection.Connected = True
    End Sub

    Public ReadOnly Property ConfigName As String
        Get
            Dim sNativeTrace As String = String.Empty

            Try
                Return msConfigName
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                        sNativeTrace, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property FIXIPAddress As String
        Get
            Dim sNativeTrace As String = String.Empty

            Try
                Return FIXIP
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                        sNativeTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Steps in order: block new connections, send an optional Logout and disconnect the single
    ''' connection (client and single-listener modes only), wait 250 ms, set mbExit for this
    ''' instance's loops, then shut down the OATS log. moLog is shut down separately, by
    ''' DoMessageLoop after it leaves its loop.
    ''' </summary>
    Public Sub Shutdown(ByVal bSendLogout As Boolean)
        Dim sNativeTrace As String = String.Empty

        Try
            mbAllowConnect = False 'disallows connecting
            If mnDOTYPE = enuDoType.enuTCPConnect Or mnDOTYPE = enuDoType.enuTCPListenSingle Then
                With Connection
                    If bSendLogout = True AndAlso .Connected Then
                        .SendMsg(New CMessage5_Logout(CMessage.enuSendTo.enuConnection, .ConnectionID, "", False), mbGXisIB)
                    End If
                    .Disconnect()
                End With
            End If

            System.Threading.Thread.Sleep(250)
            mbExit = True
            If moOATSLog IsNot Nothing Then
                moOATSLog.Shutdown(False)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try
    End Sub

    Friend ReadOnly Property DoType As enuDoType
        Get
            Return mnDOTYPE
        End Get
    End Property

    Public Shared Function DetermineSecurityType(ByVal sSymbol As String) As String
        Dim sNativeTrace As String = String.Empty

        Try
            ' Any symbol of 21 characters or more is classed as "OPT". Otherwise "FUT" if
            ' CFixFuturesSymbol recognises it, and "CS" for everything else; for example, a
            ' four-letter symbol that is not a future gives "CS".
            If sSymbol.Length >= 21 Then
                Return "OPT"
            ElseIf CFixFuturesSymbol.IsFutureSymbol(sSymbol) = True Then
                Return "FUT"
            Else
                Return "CS"
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try
    End Function

    Public Sub AddMsgToLog(ByVal sAccount As String, ByVal sData As String, ByVal bLogAlsoInMainFile As Boolean)
        Dim sNativeTrace As String = String.Empty

        Try
            ' Forwards to the full overload with no logon flag and an empty user name.
            AddMsgToLog(sAccount, sData, bLogAlsoInMainFile, False, "")
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try
    End Sub

    Public Sub AddMsgToLog(ByVal sAccount As String, ByVal sData As String, ByVal bLogAlsoInMainFile As Boolean, ByVal bLogonMsg As Boolean, ByVal sGXTraderUserID As String)
        Dim sNativeTrace As String = String.Empty

        Try
            moLogLock.EnterWriteLock()
            Try
                ' Only queues the entry, and DoFileLog writes it later. moLogQueue exists only in
                ' file-log mode, so this must be called on a file-log instance.
                moLogQueue.Enqueue(New CFixLogMessage(sAccount, sData, bLogAlsoInMainFile, bLogonMsg, sGXTraderUserID))
            Finally
                moLogLock.ExitWriteLock()
            End Try
            moLogSignal.Set()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try
    End Sub

    Public Sub AddMsgToLog(ByVal oException As Exception, ByVal sOtherDetail As String, ByVal sConfigName As String, ByVal bEMail As Boolean, ByVal bLogAlsoInMainFile As Boolean)
        Static dLastEmail As Date = #1/1/1970#
        Dim sNativeTrace As String = String.Empty

        Try

            moLogLock.EnterWriteLock()
            Try
                ' Line breaks in the exception text become "|", so each exception takes exactly
                ' one line in the log file.
                moLogQueue.Enqueue(New CFixLogMessage("", CMessage.FormatMessage(
                                  CMessage.enuTCPDirection.enuException,
                                  Now, "", "", "", oException.ToString.Replace(vbCrLf, "|")) & _
                                  "|OtherDetails: " & sOtherDetail, bLogAlsoInMainFile, False, ""))
                ' dLastEmail is a Static local, so this instance sends at most one exception
                ' e-mail per minute. For example, errors at 10:00:00, 10:00:30 and 10:01:05 send
                ' e-mails for the first and the third only.
                If bEMail = True AndAlso Now > dLastEmail.AddMinutes(1) Then
                    dLastEmail = Now
                    EMail(sConfigName & " " & "Exception: " & oException.GetType.ToString, oException.ToString & vbCrLf & sOtherDetail, True, "")
                End If
            Finally
                moLogLock.ExitWriteLock()
            End Try
            moLogSignal.Set()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes log entries to disk. After a signal it swaps the two queues under the lock, then
    ''' writes each swapped-out entry into ROOTLOGPATH\yyyy\MM\dd\msLogDir using the layout for
    ''' mnLogType. After mbExit it makes one final forced pass.
    ''' </summary>
    Private Sub DoFileLog()
        Static dLastLogDate As Date
        Dim bJustSignaled As Boolean
        Dim oTemp As Queue(Of CFixLogMessage)
        Dim oMsg As CFixLogMessage
        Dim dTime As Date
        Dim sLogFilePath As String
        Dim bFinalPass As Boolean

        Do
            Try
                If bJustSignaled Then
                    moLogLock.EnterWriteLock()
                    Try
                        mnNumMessagesToLog = moLogQueue.Count
                        If mnNumMessagesToLog > mnNumMessagesToLogMax Then
                            mnNumMessagesToLogMax = mnNumMessagesToLog
                        End If
                        ' After the swap, producers enqueue into the emptied queue while this
                        ' thread writes the full one without holding the lock.
                        oTemp = moLogQueue
                        moLogQueue = moFileLogQueue
                        moFileLogQueue = oTemp
                        moLogSignal.Reset()
                    Finally
                        moLogLock.ExitWriteLock()
                    End Try

                    Do While moFileLogQueue.Count > 0
                        oMsg = moFileLogQueue.Dequeue
                        dTime = Now

                        If (mnLogType = enuLogType.enuOATS) Then
                            ' For example, with a cutoff of 16:00, an entry written at 17:30 goes
                            ' into the next day's folder and next day's file name.
                            If dTime.TimeOfDay >= moOATSCutOff Then
                                dTime = dTime.AddDays(1)
                            End If
                        End If

                        ' Plain string concatenation is used, so ROOTLOGPATH and msLogDir must
                        ' already end with a backslash, as the "OATS_...\" values in Init do.
                        sLogFilePath = ROOTLOGPATH & Format(dTime, "yyyy") & "\" & Format(dTime, "MM") & "\" & Format(dTime, "dd") & "\" & msLogDir
                        ' The folder is checked only when the date differs from the previous
                        ' entry's. dLastLogDate starts at Date.MinValue, so the first entry always
                        ' checks.
                        If dLastLogDate.Date <> dTime.Date Then
                            If IO.Directory.Exists(sLogFilePath) = False Then
                                IO.Directory.CreateDirectory(sLogFilePath)
                            End If
                        End If
                        dLastLogDate = dTime

                        'mnLogType: 0=GXTSERVER, 1=OATS, 2=CLIENT
                        If mnLogType = enuLogType.enuFIXServer Then
                            ' Server layout: entries with an account go to the account's _FULL
                            ' file, and also to the account file when flagged for the main file.
                            ' Every entry goes to GENERAL_FULL, flagged ones also to GENERAL, and
                            ' logon entries to LOGONS, or to LOGONS104 for user "104".
                            If oMsg.Account IsNot Nothing AndAlso oMsg.Account.Length > 0 Then
                                Dim sFileName As String = oMsg.Account
                                If oMsg.LogInMainFile Then
                                    AppendToFile(sLogFilePath, sFileName, oMsg.Message)
                                End If
                                AppendToFile(sLogFilePath, sFileName & "_FULL", oMsg.Message)
                            End If

                            If oMsg.LogInMainFile Then
                                AppendToFile(sLogFilePath, "GENERAL", oMsg.Message)
                            End If
                            AppendToFile(sLogFilePath, "GENERAL_FULL", oMsg.Message)

                            If oMsg.LogonMsg Then
                                If oMsg.GXTraderUserName = "104" Then
                                    AppendToFile(sLogFilePath, "LOGONS104", oMsg.Message)
                                Else
                                    AppendToFile(sLogFilePath, "LOGONS", oMsg.Message)
                                End If
                            End If

                        ElseIf mnLogType = enuLogType.enuOATS Then
                            ' The OATS file name is msLogDir without backslashes, then "_", then
                            ' the yyyyMMdd of dTime; for example "OATS_Client_" followed by that
                            ' date.
                            AppendToFile(sLogFilePath, msLogDir.Replace("\", "") & "_" & Format(dTime, "yyyyMMdd"), oMsg.Message)

                        ElseIf mnLogType = enuLogType.enuClient Then
                            ' Client layout writes only entries that have an account and are
                            ' flagged for the main file, one file per account.
                            If oMsg.Account IsNot Nothing AndAlso oMsg.Account.Length > 0 AndAlso oMsg.LogInMainFile Then
                                AppendToFile(sLogFilePath, oMsg.Account, oMsg.Message)
                            End If
                        End If

                    Loop
                End If

                ' The wait returns True if signalled within 100 ms. The next pass swaps only in
                ' that case.
                bJustSignaled = moLogSignal.WaitOne(100)
            Catch ex As Exception
                If moLog IsNot Nothing Then
                    AddMsgToLog(ex, "", msConfigName, True, False)
                End If
                System.Threading.Thread.Sleep(100)
            End Try
            ' When mbExit is seen, one more pass is forced with bJustSignaled set to True, so
            ' anything still queued is written before the thread ends.
            If bFinalPass Then Exit Do
            If mbExit Then
                bFinalPass = True
                bJustSignaled = True
            End If
        Loop
    End Sub

    Private Sub AppendToFile(ByVal sPath As String, ByVal sFileName As String, ByVal sMessage As String)
        Dim pos As Integer
        Dim dirInfo As IO.FileInfo


        ' Append errors are not caught here. They go up to DoFileLog's handler, which logs them
        ' and waits 100 ms.
        IO.File.AppendAllText(sPath & sFileName & ".log", sMessage & vbCrLf)
        'NEED TO ROTATE LOG
        Try
            dirInfo = New System.IO.FileInfo(sPath & sFileName & ".log")
            ' Once the file grows past 10,000,000 bytes it is renamed to the first unused _N name.
            ' For example, if GENERAL_1.log already exists, GENERAL.log becomes GENERAL_2.log, and
            ' the next append starts a new GENERAL.log.
            If dirInfo.Length > 10000000 Then
                pos = 0
                Do
                    pos += 1
                Loop Until IO.File.Exists(sPath & sFileName & "_" & pos & ".log") = False

                IO.Directory.Move(sPath & sFileName & ".log", sPath & sFileName & "_" & pos & ".log")

            End If
        Catch ex As Exception
            If moLog IsNot Nothing Then
                moLog.AddMsgToLog(ex, "", msConfigName, True, False)
            End If

        End Try
    End Sub

    Friend ReadOnly Property NumMessagesToLogMax As Integer
        Get
            Return mnNumMessagesToLogMax
        End Get
    End Property

    Friend ReadOnly Property NumMessagesToLog As Integer
        Get
            Return mnNumMessagesToLog
        End Get
    End Property

    Public Property LogType As enuLogType
        Get
            Dim sNativeTrace As String = String.Empty

            Try
                Return mnLogType
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                        sNativeTrace, False)
            End Try
        End Get
        Set(value As enuLogType)
            mnLogType = value
        End Set
    End Property

    Public Property LogDirectory As String
        Get
            Dim sNativeTrace As String = String.Empty

            Try
                Return msLogDir
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                        sNativeTrace, False)
            End Try
        End Get
        Set(value As String)
            msLogDir = value
        End Set
    End Property

    Public Sub EMail(ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean, ByVal sSendToGroup As String)

        Dim sNativeTrace As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                    sNativeTrace, False)
        End Try
    End Sub

    Public Property SkipSendingMessage As Boolean
        Get
            Dim sNativeTrace As String = String.Empty

            Try
                Return mbSkipSendingMessage
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                        sNativeTrace, False)
            End Try
        End Get
        Set(value As Boolean)
            mbSkipSendingMessage = value
        End Set
    End Property

End Class 'CFixServer
