Imports ZenveLor
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex.modCommGlobal
Imports SWLiveBase
Imports System.ServiceModel
Imports System.ServiceModel.Channels

#Region "      NAMESPACE"

''' <summary>
''' A WCF duplex client for the broker trade server. It is passed to the channel as the callback
''' instance, so server notifications arrive on the ISWLiveEliteBrokerClient methods and are
''' forwarded to moClient. A keep-alive thread watches the channel, and a connection thread
''' reconnects after drops.
''' </summary>
Public Class CSWLiveEliteBrokerAPI
    Implements ISWLiveEliteBrokerClient, IDisposable

    'This block simply denotes private fields, properties, events,
    'and whatever else that this class will use internally... that is not visible
    'to the API clients... thus this class and any other classes in this module
    'are kinda like a mini-component within itself... something needs to do it's
    'business... this class is that something for this mini-component
#Region "   PRIVATE SCOPE"

    ' VT Utility Assembly Version (This should always match the Native application version)
    ' ***** Note: must duplicate version info since these values are compiled in the elite api... the
    ' elite api does not have the ability to access the native VT application version information *****
    ' *****************************************************
    ' Must match SignalWatch Live trade server value
    Dim SWLIVE_PROTOCOL_VERSION As Version

    'Name of the connection thread
    Private Const THREAD_NAME_CONNECT As String = "Contoso : SignalWatch Live Trade Server Proxy Connection Thread"
    ''' <summary>
    ''' This is the number of seconds between ImAlive calls. It is compared with DateDiff in
    ''' seconds, so 300 means one call every 5 minutes at most.
    ''' </summary>
    Private Const KEEP_ALIVE_INTERVAL As Int16 = 300
    ''' <summary>
    ''' This is the number of seconds the reconnect thread sleeps after a failed Connect.
    ''' </summary>
    Private Const RECONNECT_INTERVAL As Int16 = 60
    ''' <summary>
    ''' Both background loops and StopConnectionThread use this as a WaitOne timeout in
    ''' milliseconds, so each loop checks its stop event about once a second.
    ''' </summary>
    Private Const LOCK_TIMEOUT_CONNECTION As Int16 = 1000

    Private Const BASE_DATE As Date = #1/1/1970#

    'Duplex client proxy
    Private moProxy As CSWLiveEliteBrokerChannel

    'Client
    Private moClient As ISWLiveEliteBrokerAPIClient

    'Timeout delta for server responses
    Private moTimeout As TimeSpan

    'Termination event (shared for everything in the API)
    Private moEventTerminate As System.Threading.ManualResetEvent

    ''' <summary>
    ''' Connect holds this writer lock for a whole connect-and-login attempt, so the reconnect
    ''' thread and a host call cannot connect at the same time.
    ''' </summary>
    Private moConnectionLock As VelnoMex.CNSLock
    'Login credentials
    Private msAddress As String
    Private msDalrizaId As String
    Private msPassword As String

    'Channel state
    Private mbChannelFaulted As Boolean
    Private mbChannelClosed As Boolean

    'Proxy connect
    Private moProxyConnectEvent As System.Threading.AutoResetEvent

    'Are we connected?
    Private mbConnected As Boolean

    'Callbacks for client
    Private mdelConnected As del_Connected
    Private mdelDisconnected As del_Disconnected
    Private mdelError As del_Status
    Private mdelStatus As del_Status
    Private mdelAccountUpdated As del_Account
    Private mdelAccountRemoved As del_Account
    Private mdelPositionUpdated As del_Position
    Private mdelPositonRemoved As del_Position
    Private mdelOrderUpdated As del_Order
    Private mdelAccountsProgress As del_AccountsProgress
    Private mdelOpenPositionsProgress As del_PositionsProgress
    Private mdelHistPositionsProgress As del_PositionsProgress
    Private mdelOpenOrdersProgress As del_OrdersProgress
    Private mdelHistOrdersProgress As del_OrdersProgress

    'Keep alive
    Private moKeepAliveThread As System.Threading.Thread
    Private moKeepAliveThreadEvent As System.Threading.ManualResetEvent

    'Connection thread
    Private moConnectionThread As System.Threading.Thread
    Private moConnectionThreadEvent As System.Threading.ManualResetEvent

    Private mbDebug As Boolean

    'This is only for KeepAliveThread which has a dependency issue
    Private mdelKeepAliveDisconnect As del_Disconnected

    ''' <summary>
    ''' This blocks the calling thread until an asynchronous server call completes, pumping the
    ''' host's messages about every 10 ms so the UI stays responsive. If moTimeout passes first,
    ''' it throws a CSWLiveException. It returns early without an exception when goProcess is
    ''' Nothing or the terminate event is set; the caller's End call then waits on the operation
    ''' itself.
    ''' </summary>
    Private Sub WaitForCompletion(ByVal oResult As IAsyncResult)

        Dim dStart As DateTime = DateTime.Now

        While Not oResult.IsCompleted
            ' The elapsed time is measured with wall-clock DateTime.Now, so a change to the
            ' system clock lengthens or shortens the timeout.
            If Now.Subtract(dStart) > moTimeout Then
                Throw (New CSWLiveException("A timeout has occurred, please try action again later."))
            End If

            'Let other stuff happen...
            If goProcess Is Nothing Then
                Return
            End If
            goProcess.DoEvents(False)

            'Wait for completion, just in case the server terminates itself
            If moEventTerminate.WaitOne(10, True) = True Then
                Return
            End If
        End While

    End Sub

    ''' <summary>
    ''' bKeepAliveDisconnect is True only when this is called from KeepAliveDisconnect, which
    ''' runs on the keep-alive thread itself. In that case the stop block below is skipped,
    ''' because it would otherwise join its own thread, wait the full 5 seconds, and then abort
    ''' itself. bServerDisconnect is True when the server ended the session, so no Disconnect
    ''' call is sent back to it.
    ''' </summary>
    Private Sub DisconnectInternal(ByVal bKeepAliveDisconnect As Boolean, ByVal bServerDisconnect As Boolean)

        Try
            If Not bKeepAliveDisconnect Then
                ' Setting the shared terminate event first releases any WaitForCompletion or
                ' WaitConnect loop running on another thread. Those loops return without an
                ' exception when this event is set.
                moEventTerminate.Set()
                'Stop thread watching for keep alives
                If moKeepAliveThread IsNot Nothing Then
                    If moKeepAliveThread.ThreadState = Threading.ThreadState.Running OrElse moKeepAliveThread.ThreadState = Threading.ThreadState.WaitSleepJoin Then
                        moKeepAliveThreadEvent.Set()
                        ' The join is bounded at 5000 ms; after that the thread is aborted so
                        ' that disconnecting never hangs.
                        If Not moKeepAliveThread.Join(5000) Then
                            Log("CSWLiveEliteBrokerAPI_KeepAliveThread couldn't be terminated gracefully. Aborting it...")
                            moKeepAliveThread.Abort()
                            Log("CSWLiveEliteBrokerAPI_KeepAliveThread aborted.")
                        End If
                        moKeepAliveThread = Nothing
                        moKeepAliveThreadEvent = Nothing
                    End If
                End If
            End If

            'Disconnect proxy
            If moProxy IsNot Nothing Then
                'Disconnect callbacks
                RemoveHandler moProxy.InnerDuplexChannel.Closed, AddressOf InnerDuplexChannel_Closed
                ' The Closed and Faulted handlers are removed before Close below runs.
                ' Otherwise this close would set mbChannelClosed and the keep-alive logic
                ' would read it as a dropped link.
                RemoveHandler moProxy.InnerDuplexChannel.Faulted, AddressOf InnerDuplexChannel_Faulted
                'Tell server to close
                If bKeepAliveDisconnect = False AndAlso bServerDisconnect = False AndAlso moProxy.State = ServiceModel.CommunicationState.Opened Then
                    ' The Disconnect call goes out only when this side ends a live session. On
                    ' the keep-alive path the channel is already gone, and on the server path
                    ' the server started the disconnect itself.
                    moProxy.Server.Disconnect()
                End If

                ' WCF throws when Close is called on a faulted communication object, so a
                ' closed or faulted proxy is aborted instead.
                If moProxy.State <> ServiceModel.CommunicationState.Closed AndAlso moProxy.State <> ServiceModel.CommunicationState.Faulted Then
                    moProxy.Close()
                Else
                    moProxy.Abort()
                End If
                ' The inner channel is disposed after Close or Abort. After this the proxy is
                ' dropped and the next Connect builds a new one.
                moProxy.InnerChannel.Dispose()
                moProxy = Nothing
            End If

        Catch ex As CommunicationException
            Log("Error occurred while disconnecting from Elite trade server:")
            LogException(ex, False)

            If moProxy IsNot Nothing Then
                moProxy.Abort()
                moProxy = Nothing
            End If
        End Try

        ' This line is reached only when the block above finishes or a CommunicationException
        ' is caught. Any other exception leaves mbConnected unchanged. ConnectionThread
        ' reconnects whenever this flag is False, which is why Disconnect stops that thread
        ' before calling here.
        mbConnected = False
    End Sub

    ''' <summary>
    ''' Builds a new proxy from the "SWLiveEliteBrokerTcp" endpoint configuration at msAddress,
    ''' with this object as the callback instance, and opens it within moTimeout.
    ''' </summary>
    Private Sub ConnectInternal()

        'Lets go baby!
        Dim oContext As New InstanceContext(Me)
        ' A proxy that a failed attempt left open (its login failed while the reconnect thread
        ' runs) is aborted before the new one takes its place.
        If moProxy IsNot Nothing Then moProxy.Abort()
        moProxy = New CSWLiveEliteBrokerChannel(oContext, "SWLiveEliteBrokerTcp", msAddress)

        'Set custom timeout
        If mbDebug Then
            ' In debug mode the endpoint binding must be a CustomBinding whose first element
            ' is a ReliableSessionBindingElement; otherwise these casts throw. All of its
            ' timeouts are then set to moTimeout.
            Dim oBinding As CustomBinding = moProxy.Endpoint.Binding
            Dim oRSB As ReliableSessionBindingElement = oBinding.Elements(0)
            oBinding.CloseTimeout = moTimeout
            oBinding.OpenTimeout = moTimeout
            oBinding.ReceiveTimeout = moTimeout
            oBinding.SendTimeout = moTimeout
            oRSB.InactivityTimeout = moTimeout
        End If

        'Initial proxy connect
        moProxyConnectEvent = New System.Threading.AutoResetEvent(False)
        ' Connect runs on its own thread so that WaitConnect can keep pumping messages and
        ' enforce moTimeout. This thread is never joined.
        Dim oThread As New System.Threading.Thread(AddressOf ProxyConnect)
        oThread.Name = THREAD_NAME_CONNECT
        oThread.Start()

        ' WaitConnect returns normally when the connect event or the terminate event is
        ' signalled, and throws "Connect timeout." when moTimeout passes first.
        WaitConnect(moTimeout)

        ' The state is checked again because WaitConnect also returns when termination is
        ' signalled, even if the channel never opened.
        If moProxy.State <> ServiceModel.CommunicationState.Opened Then
            Throw (New CSWLiveException(TL("A connection could not be made to the %1 Server (%2)", "VelmeVik 11.0", moProxy.Endpoint.Address.ToString())))
        End If

        'Channel state flags
        mbChannelFaulted = False
        mbChannelClosed = False

        'Add events
        AddHandler moProxy.InnerDuplexChannel.Closed, AddressOf InnerDuplexChannel_Closed
        ' These handlers only set the flags. The keep-alive thread acts on them within about a
        ' second.
        AddHandler moProxy.InnerDuplexChannel.Faulted, AddressOf InnerDuplexChannel_Faulted
    End Sub

    ''' <summary>
    ''' The ID and password are encrypted with EncryptTripleDES before sending, and the client
    ''' and protocol versions and the OS version go along with them. A failed result becomes a
    ''' CSWLiveException that carries the server's message, which Connect then reports.
    ''' </summary>
    Private Sub LoginInternal()

        'Login
        Dim oLoginResult As CSWLiveResult
        Dim oResult As IAsyncResult
        oResult = moProxy.Server.BeginLogin(EncryptTripleDES(msDalrizaId), EncryptTripleDES(msPassword), "11.3.36.0", SWLIVE_PROTOCOL_VERSION.ToString, System.Environment.OSVersion.ToString, Nothing, Nothing)

        'Wait for completion
        WaitForCompletion(oResult)

        'Complete
        oLoginResult = moProxy.Server.EndLogin(oResult)
        If oLoginResult.Succeeded = False Then
            Throw (New CSWLiveException(oLoginResult.Exception.Message))
        End If

    End Sub

    ''' <summary>
    ''' This runs on the connection thread. The connect event is set only on success. An
    ''' exception is logged and swallowed here, so the waiting thread finds out only by reaching
    ''' its timeout.
    ''' </summary>
    Private Sub ProxyConnect()

        Try
            moProxy.Server.Connect()
            moProxyConnectEvent.Set()
        Catch ex As Exception
            Log("Error occurred while creating proxy for Elite trade server:")
            LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each pass waits up to 10 ms for the connect event and then up to 10 ms for termination,
    ''' so the loop wakes about every 20 ms. The ByRef TimeSpan is only read.
    ''' </summary>
    Private Sub WaitConnect(ByRef nTimeout As TimeSpan)

        Dim dStart As DateTime = DateTime.Now

        While True
            If Now.Subtract(dStart) > nTimeout Then
                Throw (New CSWLiveException(TL("Connect timeout.")))
            End If

            'Let other stuff happen...
            If goProcess IsNot Nothing Then
                goProcess.DoEvents(False)
            End If

            'Wait for connection
            If moProxyConnectEvent.WaitOne(10, True) = True Then
                Return
            End If

            'Wait for termination
            If moEventTerminate.WaitOne(10, True) = True Then
                Return
            End If

        End While

    End Sub

    ''' <summary>
    ''' Runs once per connection and wakes every LOCK_TIMEOUT_CONNECTION ms. It stops when its
    ''' event is set or the proxy is Nothing. A faulted channel is aborted and reported; a
    ''' closed channel is reported. An open channel sends ImAlive once KEEP_ALIVE_INTERVAL
    ''' seconds have passed since the last send. oState is not read.
    ''' </summary>
    Private Sub KeepAliveThread(ByVal oState As Object)

        Dim sDisconnectReason As String
        ' Because the last send starts as the thread's start time, the first ImAlive goes out
        ' 300 seconds after login, not immediately.
        Dim dLastSend As DateTime = Now

        While True
            Try
                ' The wait doubles as the loop's one-second pause. A set event means
                ' Disconnect asked this thread to stop.
                If moKeepAliveThreadEvent.WaitOne(LOCK_TIMEOUT_CONNECTION, True) = True Then Exit While
                If moProxy Is Nothing Then Exit While

                If mbChannelFaulted OrElse moProxy.State = ServiceModel.CommunicationState.Faulted Then
                    moProxy.Abort()
                    sDisconnectReason = "SignalWatch Live Elite Broker Server communication channel faulted."

                ElseIf mbChannelClosed OrElse moProxy.State = ServiceModel.CommunicationState.Closed Then
                    sDisconnectReason = "SignalWatch Live Elite Broker Server communication channel closed."

                ElseIf moProxy.State = ServiceModel.CommunicationState.Opened Then

                    ' The send time is updated before ImAlive is called. A failed send aborts
                    ' the proxy, reports the loss and ends the thread.
                    If DateDiff(DateInterval.Second, dLastSend, Now) >= KEEP_ALIVE_INTERVAL Then
                        dLastSend = Now
                        Try
                            moProxy.Server.ImAlive()
                        Catch ex As Exception
                            Log("Error occurred while sending keep alive to Elite Broker server:")
                            LogException(ex, False)
                            If moProxy IsNot Nothing Then
                                moProxy.Abort()
                            End If
                            KeepAliveDisconnect(TL("The connection has been lost to the Elite Broker server."))
                            Exit While
                        End Try
                    End If
                    ' An open channel skips the disconnect report below. Any state not matched
                    ' above, such as Created, Opening or Closing, falls through to that report
                    ' with the reason left unset.
                    Continue While
                End If 'if the channel is good

                Log("Client disconnected - " & sDisconnectReason)
                ' The field is cleared so that a later Disconnect finds no keep-alive thread
                ' to stop.
                moKeepAliveThread = Nothing
                KeepAliveDisconnect(TL("The connection has been lost to the server."))
                Exit While
            Catch ex1 As Threading.ThreadAbortException
                Log("KeepAliveThread aborted.")
                Continue While
            Catch ex2 As Exception
                Log("Error occurred in keep alive thread:")
                LogException(ex2, False)
                If moProxy IsNot Nothing Then
                    moProxy.Abort()
                End If
                KeepAliveDisconnect(TL("The connection has been lost to the server."))
                Exit While
            End Try
        End While

    End Sub

    ''' <summary>
    ''' This runs on the keep-alive thread. Passing True makes DisconnectInternal skip both
    ''' stopping this thread and sending Disconnect over a channel that is already gone. Once
    ''' mbConnected is False, ConnectionThread starts reconnecting on its next one-second poll.
    ''' </summary>
    Private Sub KeepAliveDisconnect(ByVal sReason As String)

        DisconnectInternal(True, False)

        If moClient IsNot Nothing Then
            moClient.OperationInvoke(mdelDisconnected, sReason)
        End If

        Log("Keep Alive Thread disconnected from SignalWatch Live Trade Server: '{0}'.", sReason)

    End Sub

    ''' <summary>
    ''' This is the reconnect loop. It polls every LOCK_TIMEOUT_CONNECTION ms until its event is
    ''' set and calls the public Connect with the stored address and credentials whenever
    ''' mbConnected is False. Each failed attempt reports an error to the client and then sleeps
    ''' RECONNECT_INTERVAL seconds. The stop event is not observed during that sleep, so
    ''' StopConnectionThread's 5-second Join can run out and abort the thread.
    ''' </summary>
    Private Sub ConnectionThread()
        While Not moConnectionThreadEvent.WaitOne(LOCK_TIMEOUT_CONNECTION, True)
            If mbConnected = False Then
                Try
                    If Connect(msAddress, msDalrizaId, msPassword) = False Then
                        System.Threading.Thread.Sleep(TimeSpan.FromSeconds(RECONNECT_INTERVAL))
                    End If
                Catch ex As Exception
                    LogException(ex, False)
                End Try
            End If
        End While
    End Sub

    ''' <summary>
    ''' The thread is stopped the same way as the keep-alive thread: it is signalled, joined for
    ''' 5000 ms, then aborted. The event field is cleared in every case.
    ''' </summary>
    Private Sub StopConnectionThread()
        'Stop connection thread
        If moConnectionThread IsNot Nothing Then
            If moConnectionThread.ThreadState = Threading.ThreadState.Running OrElse moConnectionThread.ThreadState = Threading.ThreadState.WaitSleepJoin Then
                moConnectionThreadEvent.Set()
                If Not moConnectionThread.Join(5000) Then
                    Log("SWLiveTradeServer_ConnectionThread couldn't be terminated gracefully. Aborting it...")
                    moConnectionThread.Abort()
                    Log("SWLiveTradeServer_ConnectionThread aborted.")
                End If
                moConnectionThread = Nothing
            End If
        End If
        moConnectionThreadEvent = Nothing
    End Sub

    Private Function IsValidEliteSymbolType(ByVal nSymbolType As enuSymbolType) As Boolean
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeStock
                Return True
            Case enuSymbolType.enuSymbolTypeOption
                Return True
            Case Else
                Return False
        End Select
    End Function
#End Region

#Region "   ROUTINES FOR ISWLiveClient INTERFACE"

    ''' <summary>
    ''' The server ended the session. The reconnect thread is stopped first so it does not
    ''' immediately reconnect. Passing True for bServerDisconnect prevents a Disconnect call
    ''' from being sent back to the server.
    ''' </summary>
    Private Sub ISWLiveEliteBrokerClient_Disconnected(ByVal sReason As String) Implements ISWLiveEliteBrokerClient.Disconnected
        'We are disconnected
        StopConnectionThread()

        DisconnectInternal(False, True)

        'Notify client
        If moClient IsNot Nothing Then
            moClient.OperationInvoke(mdelDisconnected, sReason)
        End If
    End Sub
    ''' <summary>
    ''' Server heartbeats are ignored. Liveness is judged only from the channel state flags and
    ''' the outgoing ImAlive calls.
    ''' </summary>
    Private Sub ISWLiveEliteBrokerClient_Heartbeat(ByVal dServerTime As Date) Implements ISWLiveEliteBrokerClient.Heartbeat
    End Sub
    ''' <summary>
    ''' Server callbacks from here down are forwarded unchanged through
    ''' moClient.OperationInvoke. When no client is set, each notification is dropped.
    ''' </summary>
    Private Sub ISWLiveEliteBrokerClient_AccountUpdated(ByVal oAccount As ISWLiveEliteAccount) Implements ISWLiveEliteBrokerClient.AccountUpdated
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelAccountUpdated, oAccount)
    End Sub
    Private Sub ISWLiveEliteBrokerClient_AccountRemoved(ByVal oAccount As ISWLiveEliteAccount) Implements ISWLiveEliteBrokerClient.AccountRemoved
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelAccountRemoved, oAccount)
    End Sub
    Private Sub ISWLiveEliteBrokerClient_PositionUpdated(ByVal oPosition As ISWLiveElitePosition) Implements ISWLiveEliteBrokerClient.PositionUpdated
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelPositionUpdated, oPosition)
    End Sub
    Private Sub ISWLiveEliteBrokerClient_PositionRemoved(ByVal oPosition As ISWLiveElitePosition) Implements ISWLiveEliteBrokerClient.PositionRemoved
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelPositonRemoved, oPosition)
    End Sub
    Private Sub ISWLiveEliteBrokerClient_OrderUpdated(ByVal oOrder As ISWLiveEliteOrder) Implements ISWLiveEliteBrokerClient.OrderUpdated
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelOrderUpdated, oOrder)
    End Sub
    ''' <summary>
    ''' GetAccounts and the other Get functions return only success or failure. The data they
    ''' request reaches the host through these progress callbacks, in chunks with nProgress, and
    ''' bComplete marks the last one.
    ''' </summary>
    Private Sub ISWLiveEliteBrokerClient_GetAccountsProgress(ByVal nProgress As Integer, ByVal aoAccounts() As ISWLiveEliteAccount, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerClient.GetAccountsProgress
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelAccountsProgress, nProgress, aoAccounts, bComplete)
    End Sub
    Private Sub ISWLiveEliteBrokerClient_GetOpenOrdersProgress(ByVal nProgress As Integer, ByVal aoOrders() As ISWLiveEliteOrder, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerClient.GetOpenOrdersProgress
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelOpenOrdersProgress, nProgress, aoOrders, bComplete)
    End Sub
    Private Sub ISWLiveEliteBrokerClient_GetHistoricalOrdersProgress(ByVal nProgress As Integer, ByVal aoOrders() As ISWLiveEliteOrder, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerClient.GetHistoricalOrdersProgress
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelHistOrdersProgress, nProgress, aoOrders, bComplete)
    End Sub
    Private Sub ISWLiveEliteBrokerClient_GetOpenPositionsProgress(ByVal nProgress As Integer, ByVal aoPositions() As ISWLiveElitePosition, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerClient.GetOpenPositionsProgress
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelOpenPositionsProgress, nProgress, aoPositions, bComplete)
    End Sub
    Private Sub ISWLiveEliteBrokerClient_GetHistoricalPositionsProgress(ByVal nProgress As Integer, ByVal aoPositions() As ISWLiveElitePosition, ByVal bComplete As Boolean) Implements ISWLiveEliteBrokerClient.GetHistoricalPositionsProgress
        If moClient Is Nothing Then
            Return
        End If

        moClient.OperationInvoke(mdelHistPositionsProgress, nProgress, aoPositions, bComplete)
    End Sub
#End Region

#Region "   PUBLIC MEMBERS"
    ''' <summary>
    ''' An API for oClient: its notifications go to oClient's members through OperationInvoke, and
    ''' a server call waits at most nTimeoutSeconds for its answer.
    ''' </summary>
    Public Sub New(ByVal oClient As ISWLiveEliteBrokerAPIClient, Optional ByVal nTimeoutSeconds As Integer = 60)
        moClient = oClient
        moTimeout = TimeSpan.FromSeconds(nTimeoutSeconds)
        moEventTerminate = New System.Threading.ManualResetEvent(False)
        moConnectionLock = New VelnoMex.CNSLock("SignalWatch Live", "Elite broker connection", System.Threading.Timeout.Infinite)
        SWLIVE_PROTOCOL_VERSION = New Version(1, 0)

        mdelConnected = AddressOf oClient.Connected
        mdelDisconnected = AddressOf oClient.Disconnected
        mdelError = AddressOf oClient.Status
        mdelStatus = AddressOf oClient.Status
        mdelAccountUpdated = AddressOf oClient.AccountUpdated
        mdelAccountRemoved = AddressOf oClient.AccountRemoved
        mdelPositionUpdated = AddressOf oClient.PositionUpdated
        mdelPositonRemoved = AddressOf oClient.PositionRemoved
        mdelOrderUpdated = AddressOf oClient.OrderUpdated
        mdelAccountsProgress = AddressOf oClient.AccountsProgress
        mdelOpenPositionsProgress = AddressOf oClient.OpenPositionsProgress
        mdelHistPositionsProgress = AddressOf oClient.HistPositionsProgress
        mdelOpenOrdersProgress = AddressOf oClient.OpenOrdersProgress
        mdelHistOrdersProgress = AddressOf oClient.HistOrdersProgress
    End Sub

    ''' <summary>
    ''' Dispose of the class.
    ''' </summary>
    ''' <remarks>used to insure that shared resources are cleaned properly</remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' This only drops references. It does not stop the threads, close the channel or
        ' notify the server, so Disconnect has to be called first for a clean shutdown.
        Dim sNativeException As String = String.Empty
        Try
            'Unhook keep alive disconnect
            mdelKeepAliveDisconnect = Nothing

            'Unhook everything
            mdelConnected = Nothing
            mdelDisconnected = Nothing
            mdelError = Nothing
            mdelStatus = Nothing
            mdelAccountUpdated = Nothing
            mdelAccountRemoved = Nothing
            mdelPositionUpdated = Nothing
            mdelPositonRemoved = Nothing
            mdelOrderUpdated = Nothing
            mdelAccountsProgress = Nothing
            mdelOpenPositionsProgress = Nothing
            mdelHistPositionsProgress = Nothing
            mdelOpenOrdersProgress = Nothing
            mdelHistOrdersProgress = Nothing

            moTimeout = Nothing
            moProxy = Nothing
            moKeepAliveThread = Nothing
            moKeepAliveThreadEvent = Nothing
            moConnectionThread = Nothing
            moConnectionThreadEvent = Nothing
            moProxyConnectEvent = Nothing
            moEventTerminate = Nothing
            moClient = Nothing

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True immediately when already connected, without comparing the new address or
    ''' credentials. The mbConnected check happens outside the lock. The reconnect thread also
    ''' calls this method, with the stored values.
    ''' </summary>
    Public Function Connect(ByVal sAddress As String, ByVal sDalrizaID As String, ByVal sPassword As String) As Boolean
        Dim sNativeException As String = String.Empty
        Try
            If mbConnected = True Then
                Return True
            End If

            'lock to prevent simmultaneous connect from different threads
            moConnectionLock.AcquireWriterLock()
            Try
                'Terminate event
                moEventTerminate.Reset()

                'Set login credentials
                msAddress = sAddress
                ' The address is stored before connecting, and the credentials are stored
                ' before login. The reconnect thread reuses all three.
                ConnectInternal()

                'Set login credentials
                msDalrizaId = sDalrizaID
                msPassword = sPassword
                LoginInternal()

                'Start keep alive thread
                moKeepAliveThreadEvent = New Threading.ManualResetEvent(False)
                moKeepAliveThread = New Threading.Thread(AddressOf KeepAliveThread)
                moKeepAliveThread.Start()

                'We are connected!
                mbConnected = True

                ' Only one reconnect thread is created per connection lifetime. Later
                ' reconnects reuse it.
                If moConnectionThread Is Nothing Then
                    moConnectionThreadEvent = New Threading.ManualResetEvent(False)
                    moConnectionThread = New Threading.Thread(AddressOf ConnectionThread)
                    moConnectionThread.Start()
                End If

                'Notify client
                If mbConnected Then
                    ' moClient must already be set. Neither the connect notification nor the
                    ' error report below checks it for Nothing.
                    moClient.OperationInvoke(mdelConnected)
                End If
                'function result
                Connect = mbConnected

            Catch ex As Exception
                Dim sSource As String, sMessage As String = Nothing

                'Log error
                LogException(ex, False)

                'Report error
                Select Case True
                    ' The order of these cases matters. FaultException derives from
                    ' CommunicationException, so it must be tested first or it would get the
                    ' general text. TimeoutException is not a CommunicationException, so it is
                    ' checked separately.
                    Case TypeOf ex Is FaultException : sSource = "Communication Fault Exception"
                    Case TypeOf ex Is CommunicationException : sSource = "General Communication Exception"
                    Case TypeOf ex Is TimeoutException : sSource = "Communication Timeout"
                    Case Else : sSource = ex.Message
                End Select
                ' The error is reported through both the error delegate and moClient.Error.
                sMessage = TL("The request to connect failed: %1", sSource)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)

                ' This runs only when there is no reconnect thread and the failure is a
                ' CSWLiveException, such as a connect timeout, a channel that did not open, a
                ' rejected login or a response timeout. Disconnect then resets the state so a
                ' manual retry starts clean. When the reconnect thread exists, a failed
                ' attempt is left for it to retry 60 seconds later.
                If moConnectionThread Is Nothing AndAlso TypeOf ex Is CSWLiveException Then
                    'This was a connot connect exception and there's no connection thread
                    'Disconnect so user has chance to try again
                    Disconnect()
                End If
                'function result
                Connect = False

                'cleanup after connection errors
            Finally
                ' The connect event is closed and dropped after every attempt, successful or
                ' not. ConnectInternal creates a new one each time.
                If moProxyConnectEvent IsNot Nothing Then
                    moProxyConnectEvent.Close()
                    moProxyConnectEvent = Nothing
                End If

                'release lock no matter what
                moConnectionLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function
    ''' <summary>
    ''' The reconnect thread is stopped before disconnecting. Otherwise it would see mbConnected
    ''' go False and connect again.
    ''' </summary>
    Public Sub Disconnect()

        Dim sNativeException As String = String.Empty
        Try
            'Terminate connection thread
            StopConnectionThread()

            'Disconnect
            DisconnectInternal(False, False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

    End Sub

    ''' <summary>
    ''' On success the server-assigned ID, CurrentEquity and CurrentBP are written into
    ''' oAccount. On failure oAccount is left unchanged, the error is reported to the client,
    ''' and the result is False. moProxy must exist, so this requires a prior Connect.
    ''' </summary>
    Public Function CreateAccount(ByVal oAccount As ISWLiveEliteAccount) As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oCreateAccountResult As CCreateAccountResult
            Dim sError As String = Nothing

            Try
                'Create account
                oResult = moProxy.Server.BeginCreateAccount(oAccount, Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oCreateAccountResult = moProxy.Server.EndCreateAccount(oResult)
                If oCreateAccountResult.Succeeded = False Then
                    sError = oCreateAccountResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'Successful
                oAccount.ID = oCreateAccountResult.AccountID
                oAccount.CurrentEquity = oCreateAccountResult.CurrentEquity
                oAccount.CurrentBP = oCreateAccountResult.CurrentBP

                'function result
                CreateAccount = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to create an account failed: %1", sError)

                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                CreateAccount = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    Public Function DeleteAccount(ByVal lAccountID As Long) As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oDeleteAccountResult As CSWLiveResult
            Dim sError As String = Nothing

            Try
                'Delete account
                oResult = moProxy.Server.BeginDeleteAccount(lAccountID, Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oDeleteAccountResult = moProxy.Server.EndDeleteAccount(oResult)
                If oDeleteAccountResult.Succeeded = False Then Throw (New CSWLiveException(oDeleteAccountResult.Exception.Message))

                'function result
                DeleteAccount = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to delete an account failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                DeleteAccount = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' sOrderToken is assigned only on success. On failure it keeps the caller's value.
    ''' </summary>
    Public Function GetOrderToken(ByRef sOrderToken As String) As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oGetOrderToken As COrderTokenResult
            Dim sError As String = Nothing
            Try
                'GetOrderToken
                oResult = moProxy.Server.BeginGetOrderToken(Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oGetOrderToken = moProxy.Server.EndGetOrderToken(oResult)
                If oGetOrderToken.Succeeded = False Then
                    sError = oGetOrderToken.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If
                sOrderToken = oGetOrderToken.OrderToken

                'function result
                GetOrderToken = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to obtain an order token failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                GetOrderToken = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function
    ''' <summary>
    ''' On success the server's order ID is written into oOrder.ID.
    ''' </summary>
    Public Function PlaceOrder(ByVal oOrder As ISWLiveEliteOrder) As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oPlaceOrderResult As CPlaceOrderResult
            Dim sError As String = Nothing
            Try
                'PlaceOrder
                oResult = moProxy.Server.BeginPlaceOrder(oOrder, Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oPlaceOrderResult = moProxy.Server.EndPlaceOrder(oResult)
                If oPlaceOrderResult.Succeeded = False Then
                    sError = oPlaceOrderResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If
                oOrder.ID = oPlaceOrderResult.OrderID

                'function result
                PlaceOrder = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to place an order failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                PlaceOrder = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function
    ''' <summary>
    ''' All price fields and the trigger time are sent as given, whether or not
    ''' bOrderTimeTrigger is set.
    ''' </summary>
    Public Function ReplaceOrder(ByVal lOrderID As Long, ByVal dOrderStopPrice As Double, ByVal dOrderLimitPrice As Double, ByVal dOrderTrailOffset As Double, ByVal bOrderTimeTrigger As Boolean, ByVal dOrderTriggerTime As Date) As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oCancelOrderResult As CSWLiveResult
            Dim sError As String = Nothing
            Try
                'ReplaceOrder
                oResult = moProxy.Server.BeginReplaceOrder(lOrderID, dOrderStopPrice, dOrderLimitPrice, dOrderTrailOffset, bOrderTimeTrigger, dOrderTriggerTime, Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oCancelOrderResult = moProxy.Server.EndReplaceOrder(oResult)
                If oCancelOrderResult.Succeeded = False Then
                    sError = oCancelOrderResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'function result
                ReplaceOrder = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to replace an order failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                ReplaceOrder = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function
    Public Function CancelOrder(ByVal lOrderID As Long) As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oCancelOrderResult As CSWLiveResult
            Dim sError As String = Nothing
            Try
                'CancelOrder
                oResult = moProxy.Server.BeginCancelOrder(lOrderID, Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oCancelOrderResult = moProxy.Server.EndCancelOrder(oResult)
                If oCancelOrderResult.Succeeded = False Then
                    sError = oCancelOrderResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'function result
                CancelOrder = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to cancel an order failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                CancelOrder = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function
    ''' <summary>
    ''' Cancels the orders of the one account given by lAccountID.
    ''' </summary>
    Public Function CancelOrders(ByVal lAccountID As Long) As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oCancelOrdersResult As CSWLiveResult
            Dim sError As String = Nothing
            Try
                'CancelOrders
                oResult = moProxy.Server.BeginCancelOrders(lAccountID, Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oCancelOrdersResult = moProxy.Server.EndCancelOrders(oResult)
                If oCancelOrdersResult.Succeeded = False Then
                    sError = oCancelOrdersResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'function result
                CancelOrders = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to cancel orders failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                CancelOrders = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function
    Public Function GetAccounts() As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oGetAccountsResult As CSWLiveResult
            Dim sError As String = Nothing
            Try
                'GetAccounts
                oResult = moProxy.Server.BeginGetAccounts(Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oGetAccountsResult = moProxy.Server.EndGetAccounts(oResult)
                If oGetAccountsResult.Succeeded = False Then
                    sError = oGetAccountsResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'function result
                GetAccounts = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to get accounts failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                GetAccounts = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    Public Function GetOpenPositions() As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oGetOpenPositionsResult As CSWLiveResult
            Dim sError As String = Nothing
            Try
                'GetOpenPositions
                oResult = moProxy.Server.BeginGetOpenPositions(Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oGetOpenPositionsResult = moProxy.Server.EndGetOpenPositions(oResult)
                If oGetOpenPositionsResult.Succeeded = False Then
                    sError = oGetOpenPositionsResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'function result
                GetOpenPositions = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to get open positions failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                GetOpenPositions = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    Public Function GetHistoricalPositions() As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oGetHistoricalPositionsResult As CSWLiveResult
            Dim sError As String = Nothing
            Try
                'GetHistoricalPositions
                oResult = moProxy.Server.BeginGetHistoricalPositions(Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oGetHistoricalPositionsResult = moProxy.Server.EndGetHistoricalPositions(oResult)
                If oGetHistoricalPositionsResult.Succeeded = False Then
                    sError = oGetHistoricalPositionsResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'function result
                GetHistoricalPositions = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to get historical positions failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                GetHistoricalPositions = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    Public Function GetOpenOrders() As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oGetOpenOrdersResult As CSWLiveResult
            Dim sError As String = Nothing
            Try
                'GetOpenOrders
                oResult = moProxy.Server.BeginGetOpenOrders(Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oGetOpenOrdersResult = moProxy.Server.EndGetOpenOrders(oResult)
                If oGetOpenOrdersResult.Succeeded = False Then
                    sError = oGetOpenOrdersResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'function result
                GetOpenOrders = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to get open orders failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                GetOpenOrders = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    Public Function GetHistoricalOrders() As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Dim oResult As IAsyncResult
            Dim oGetHistoricalOrdersResult As CSWLiveResult
            Dim sError As String = Nothing
            Try
                'GetHistoricalOrders
                oResult = moProxy.Server.BeginGetHistoricalOrders(Nothing, Nothing)

                'Wait for completion
                WaitForCompletion(oResult)

                'Complete
                oGetHistoricalOrdersResult = moProxy.Server.EndGetHistoricalOrders(oResult)
                If oGetHistoricalOrdersResult.Succeeded = False Then
                    sError = oGetHistoricalOrdersResult.Exception.Message
                    Throw (New CSWLiveException(sError))
                End If

                'function result
                GetHistoricalOrders = True

                'Handle Exception
            Catch ex As Exception
                Dim sMessage As String
                'Log error
                LogException(ex, False)

                'Fill error message if not already done so by a result condition (in completion)
                If sError Is Nothing OrElse sError.Length = 0 Then
                    'This code can also be executed below if the completion result.Exception had information in it
                    'and that code in completion threw a CollabException with the exception message.  In such cases
                    'sError will already be filled and we can skip this exception handler code to prevent the
                    'result.Exception.Message exception overriding the result.Exception.Message CollabException information
                    'that was already thrown... Unless it is changed by the subtype filter (which makes more friendly error
                    'messages like timeout exception).
                    Select Case True
                        Case TypeOf ex Is FaultException : sError = "Communication Fault Exception"
                        Case TypeOf ex Is CommunicationException : sError = "General Communication Exception"
                        Case TypeOf ex Is TimeoutException : sError = "Communication Timeout"
                        Case Else : sError = ex.Message
                    End Select
                End If

                'Report error
                sMessage = TL("The request to get historical orders failed: %1", sError)
                'Notify client
                moClient.OperationInvoke(mdelError, sMessage)
                moClient.Error(sMessage)
                'function result
                GetHistoricalOrders = False
            End Try
            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' The flag is read without the connection lock, so it can be stale while a connect or
    ''' reconnect is in progress.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Dim sNativeException As String = String.Empty
            Try
                Connected = mbConnected
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' This runs on a WCF thread and only sets the flag. The keep-alive thread does the abort
    ''' and reporting on its next poll.
    ''' </summary>
    Public Sub InnerDuplexChannel_Faulted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeException As String = String.Empty
        Try
            'Channel has faulted
            mbChannelFaulted = True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, True)
        End Try
    End Sub
    Public Sub InnerDuplexChannel_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeException As String = String.Empty
        Try
            'Channel has closed
            mbChannelClosed = True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, True)
        End Try
    End Sub
#End Region

#Region "   CLIENT CALLBACKS"

    ''' <summary>
    ''' These are the signatures that moClient.OperationInvoke is called with for each
    ''' notification. Changing one means changing the matching argument list at its call site.
    ''' </summary>
    Private Delegate Sub del_Account(ByVal oAccount As ISWLiveEliteAccount)
    Private Delegate Sub del_AccountsProgress(ByVal nProgress As Integer, ByVal aoAccounts() As ISWLiveEliteAccount, ByVal bComplete As Boolean)
    Private Delegate Sub del_Connected()
    Private Delegate Sub del_Disconnected(ByVal sReason As String)
    Private Delegate Sub del_Order(ByVal oOrder As ISWLiveEliteOrder)
    Private Delegate Sub del_OrdersProgress(ByVal nProgress As Integer, ByVal aoOrders() As ISWLiveEliteOrder, ByVal bComplete As Boolean)
    Private Delegate Sub del_Position(ByVal oPosition As ISWLiveElitePosition)
    Private Delegate Sub del_PositionsProgress(ByVal nProgress As Integer, ByVal aoPositions() As ISWLiveElitePosition, ByVal bComplete As Boolean)
    Private Delegate Sub del_Status(ByVal sStatus As String)

#End Region

End Class


#End Region
