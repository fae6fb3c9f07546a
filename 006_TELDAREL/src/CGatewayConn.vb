' Connects to a gateway server picked at random from an INI list, logs in, and keeps the reply's
' server lists and entitlements for the rest of the program. Connect runs the attempt on the
' caller's thread. BeginConnect hands it to a pooled thread through ConnectThread, and EndConnect
' waits for that thread and rethrows its error. Both paths meet in ConnectInternal, which tries
' servers until Login succeeds. A semaphore lets only one ConnectInternal run at a time, and a
' reader/writer lock guards the connect thread field. Login fills a CLoginResult, sets global
' feature flags from it and stores it for the DistributionServers properties; Logout and
' Disconnect end the session.
Option Strict Off
Option Explicit On

Imports VelnoMex
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports ZenveLor
Imports ZenveLor.modOTError
Public Class CGatewayConn
    Implements IDisposable

#Region " ResultLogin class "
    ''' <summary>
    ''' Login reply: for each server group, three arrays read side by side from separate reply
    ''' fields (names, ports, cookies), plus the admin message settings, the entitlement strings and
    ''' a customer number; its base class also carries completion of an asynchronous connect.
    ''' </summary>
    Public Class CLoginResult
        Inherits CNSAsyncResult

        ' Distributor servers
        Public asDistrServers() As String
        Public anDistrPorts() As Integer
        Public anDistrCookies() As Integer

        ' RTScan servers
        Public asRTScanServers() As String
        Public anRTScanPorts() As Integer
        Public anRTScanCookies() As Integer

        ' OmniVest servers
        Public asOmniVestServers() As String
        Public anOmniVestPorts() As Integer
        Public anOmniVestCookies() As Integer

        Public asSignalsServers() As String
        Public anSignalsPorts() As Integer
        Public anSignalsCookies() As Integer

        Public asOmniVestPublisherServers() As String
        Public anOmniVestPublisherPorts() As Integer
        Public anOmniVestPublisherCookies() As Integer

        Public asAnalyticsServers() As String
        Public anAnalyticsPorts() As Integer
        Public anAnalyticsCookies() As Integer

        ''' <summary>
        ''' Admin message fields come from the login reply; MustDisplayMsg and SetMessageDisplayed
        ''' use them together with the values saved in the INI file.
        ''' </summary>
        Public nMessageId As Integer
        Public sAdminMsgTitle As String
        Public sAdminMsgText As String
        Public nMessageFrequency As modCommGlobal.enuMessageFrequency
        ''' <summary>
        ''' The reply's comma-separated entitlement string, split into items; the IsEntitledFor
        ''' methods search it.
        ''' </summary>
        Public asEntitlements() As String
        Public bDisplayAdminMsg As Boolean
        Public nCustomerNumber As Integer

        Public Sub New(ByVal oState As Object, ByVal oCallback As System.AsyncCallback)
            MyBase.New(oState, oCallback)
        End Sub

        ''' <summary>
        ''' Returns False, the Boolean default left by Exit Function, when the INI switch is 0 or
        ''' there is no message to show; otherwise the frequency decides, comparing against the id
        ''' or date that SetMessageDisplayed saved.
        ''' </summary>
        Public Function MustDisplayMsg() As Boolean
            Dim nLastAdminMsg As Integer
            Dim dLastAdminMsgDate As Date

            If (LoadIntFromIni(gsDalrizaINI, "Internal", "OmniFeedAdminMsg", 1) = 0) Then
                Exit Function
            End If

            If Not (bDisplayAdminMsg AndAlso (sAdminMsgText.Length > 0)) Then
                Exit Function
            End If

            Select Case nMessageFrequency
                Case modCommGlobal.enuMessageFrequency.enuAlways
                    ' Shown unless the global admin message id already equals this message's id.
                    Return (gnAdminMessageId <> nMessageId)

                Case modCommGlobal.enuMessageFrequency.enuOnce
                    ' Message must be displayed just one (if it was viewed already then no)
                    nLastAdminMsg = LoadIntFromIni(gsDalrizaINI, "OmniData", "LastAdminMsgId", 0)
                    Return (nLastAdminMsg <> nMessageId)

                Case modCommGlobal.enuMessageFrequency.enuDaily
                    ' Message must be displayed if 24 hours has passed since it last was displayed
                    dLastAdminMsgDate = DateStringToUS(LoadStringFromIni(gsDalrizaINI, "OmniData", "LastAdminMsgDate", _
                                                    DateFormatToUS(#1/1/1970#)))
                    ' DateDiff counts calendar-day boundaries: a message last shown yesterday
                    ' gives 1 and is shown again, while one shown earlier today gives 0; the 1970
                    ' default means a never-saved date always qualifies.
                    Return (DateDiff(DateInterval.Day, dLastAdminMsgDate, Now.Date) >= 1)

                Case modCommGlobal.enuMessageFrequency.enuWeekly
                    ' Message must be displayed if 7 days has passed since it last was displayed
                    dLastAdminMsgDate = DateStringToUS(LoadStringFromIni(gsDalrizaINI, "OmniData", "LastAdminMsgDate", _
                                                    DateFormatToUS(#1/1/1970#)))
                    ' Same day count with a threshold of 7: last shown 6 days ago gives 6 and the
                    ' message stays hidden.
                    Return (DateDiff(DateInterval.Day, dLastAdminMsgDate, Now.Date) >= 7)

                Case Else
                    ' By default, always show the message
                    Return (gnAdminMessageId <> nMessageId)

            End Select
        End Function

        ''' <summary>
        ''' Records the id and today's date that MustDisplayMsg reads back for the once, daily and
        ''' weekly frequencies.
        ''' </summary>
        Public Sub SetMessageDisplayed()
            SaveStringToIni(gsDalrizaINI, "OmniData", "LastAdminMsgId", nMessageId.ToString())
            SaveStringToIni(gsDalrizaINI, "OmniData", "LastAdminMsgDate", DateFormatToUS(Now.Date))
        End Sub

        Public Function IsEntitledForOmniScans(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            Return False
        End Function

        Public Function IsEntitledForTradeView(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            Return IsEntitledForSubscription(asEntitlements, "TradeView", Nothing, sCountry, nSymbolType, False)
        End Function

        Public Function IsEntitledForStrategyUpload(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            Return IsEntitledForSubscription(asEntitlements, "StrategyUpload", Nothing, sCountry, nSymbolType, False)
        End Function

        ''' <summary>
        ''' Real-time options (either flag) or end-of-day options.
        ''' </summary>
        Public Function IsEntitledForOptions(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            ' True if any of the three checks passes: the real-time name with the final flag off,
            ' then on, then the end-of-day name; OrElse stops at the first True.
            Return IsEntitledForSubscription(asEntitlements, "OptionsRT", Nothing, sCountry, nSymbolType, False) OrElse _
                   IsEntitledForSubscription(asEntitlements, "OptionsRT", Nothing, sCountry, nSymbolType, True) OrElse _
                   IsEntitledForSubscription(asEntitlements, "OptionsEOD", Nothing, sCountry, nSymbolType, False)
        End Function

        ''' <summary>
        ''' The delayed OmniData feed, unless real-time US stocks are granted.
        ''' </summary>
        Public Function IsEntitledForOmniDataDelayed(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            ' A real-time stock grant wins: this returns False even when the delayed entitlement
            ' is also present.
            If IsEntitledForSubscription(asEntitlements, "US_Stocks", Nothing, sCountry, nSymbolType, True) Then Return False
            Return IsEntitledForSubscription(asEntitlements, "OmniData", Nothing, sCountry, nSymbolType, False)
        End Function
        
        ''' <summary>
        ''' Builds one target entitlement from the country and the possibly remapped symbol type,
        ''' then parses each entitlement string in turn and returns True at the first whose parsed
        ''' items contain the target; no match gives False.
        ''' </summary>
        Public Function IsEntitledForSymbolType(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
                                                ByVal bRealTime As Boolean) As Boolean
            bRealTime = False
            If ((nSymbolType = enuSymbolType.enuRTScan) OrElse (nSymbolType = enuSymbolType.enuOmniScan) _
            OrElse (nSymbolType = enuSymbolType.enuOmniVest)) Then
                ' Gateway doesn't disturbute symbols with these types, but when we request entitlements for Analytics,
                '  we are requesting the markets and Snapshot/Real-time only (Analytics are all Snapshot)
                nSymbolType = enuSymbolType.enuSnapshot
            End If
            Dim oEntitlementArray() As TypeEntitlementItem = Nothing
            Dim nEntitlementCount As Integer
            Dim oEntitlement As New TypeEntitlementItem(sCountry, nSymbolType, bRealTime)

            ' asEntitlements must be set, as Login does; the same parse output array and count are
            ' passed to every ParseEntitlements call.
            For nIndex As Integer = 0 To asEntitlements.Length - 1
                Dim sEntitlement As String = asEntitlements(nIndex)
                Dim sDataFeed As String = Nothing
                Dim sRegion As String = Nothing
                Dim bMarketData As Boolean = False
                Dim bExchData As Boolean = False
                Dim sExch As String = Nothing

                ParseEntitlements(sEntitlement, sDataFeed, sRegion, bMarketData, bExchData, sExch, oEntitlementArray, nEntitlementCount)

                If EntitlementExists(oEntitlementArray, nEntitlementCount, oEntitlement) Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Class
#End Region

#Region " Local variables "
    ''' <summary>
    ''' BeginConnect stores its arguments here so ConnectThread, which only receives the result
    ''' object, can pass them to ConnectInternal.
    ''' </summary>
    Private mnEODMode As modCommDataFeed.enuDataMode
    ''' <summary>
    ''' Host of the server last picked by ReadServerInfoFromINI; GetException prefixes error
    ''' messages with it.
    ''' </summary>
    Private msHost As String = ""
    Private msUser As String
    Private msPassword As String
    Private mnTimeout As TimeSpan
    ''' <summary>
    ''' Set only at the end of a successful Login; cleared by AbortConnect, Logout and failed
    ''' CheckConnection calls.
    ''' </summary>
    Public mbConnected As Boolean
    Private mnSymbolType As enuSymbolType
    Private mdLastCompleteDate As Date
    ''' <summary>
    ''' Connection to the current server, replaced on each connect attempt and set to Nothing by
    ''' Logout.
    ''' </summary>
    Private moConnection As CConnection
    ''' <summary>
    ''' Session cookie from the login reply, sent back in the logout message.
    ''' </summary>
    Private mnCookie As Integer
    ''' <summary>
    ''' Pending asynchronous connect thread; BeginConnect, EndConnect and AbortConnect touch it only
    ''' under moSyncLock.
    ''' </summary>
    Private moConnectThread As CThread
    Private moSyncLock As VelnoMex.CNSLock = New VelnoMex.CNSLock("", "Gateway Connect Thread Lock", 30000)
    ' allows only one connect operation
    Private moConnectSemaphore As New System.Threading.Semaphore(1, 1)

    Private moFileThread As CThread
    Private mdLastUpdate As Date
    ''' <summary>
    ''' Result of the last successful Login, read by the DistributionServers properties.
    ''' </summary>
    Private moLastLogin As CLoginResult
    ' Whether a failed server's error is reported to the user as well as logged.
    Private mbReportErrors As Boolean = True
#End Region

#Region " IDisposable Members "

    ''' <summary>
    ''' Only closes the connect semaphore; the server connection is not closed here, so a session is
    ''' ended through Disconnect.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        If (moConnectSemaphore IsNot Nothing) Then
            moConnectSemaphore.Close()
            moConnectSemaphore = Nothing
        End If

    End Sub

#End Region

#Region " Public functions "

    Public ReadOnly Property Host() As String
        Get
            Return msHost
        End Get
    End Property

    Public Sub Connect(ByVal nEODMode As modCommDataFeed.enuDataMode, ByVal sUser As String, _
                        ByVal sPassword As String, ByVal nTimeout As TimeSpan, ByRef oResult As CLoginResult)
        ' Synchronous connect on the caller's thread: the fresh result has no state or callback,
        ' and errors from ConnectInternal propagate directly instead of being stored on the
        ' result.
        oResult = New CLoginResult(Nothing, Nothing)
        ConnectInternal(nEODMode, sUser, sPassword, nTimeout, oResult)
    End Sub

    Public Sub Connect(ByVal nEODMode As modCommDataFeed.enuDataMode, ByVal sUser As String, _
                        ByVal sPassword As String, ByVal nTimeout As TimeSpan, ByVal bReportErrors As Boolean, ByRef oResult As CLoginResult)
        ' The flag stays set for later connects on this instance, including ones through the other
        ' overloads.
        mbReportErrors = bReportErrors
        Connect(nEODMode, sUser, sPassword, nTimeout, oResult)
    End Sub

    ''' <summary>
    ''' The distribution servers, their ports and cookies that the last login named (empty before).
    ''' </summary>
    Public ReadOnly Property DistributionServers() As String()
        Get
            ' Before any login, or when an RTScans-mode reply lacked the distributor group, this
            ' returns an empty array; otherwise it returns the array held by the last login result
            ' itself.
            If moLastLogin Is Nothing OrElse moLastLogin.asDistrServers Is Nothing Then Return New String() {}
            Return moLastLogin.asDistrServers
        End Get
    End Property

    Public ReadOnly Property DistributionServersPorts() As Integer()
        Get
            If moLastLogin Is Nothing OrElse moLastLogin.anDistrPorts Is Nothing Then Return New Integer() {}
            Return moLastLogin.anDistrPorts
        End Get
    End Property

    Public ReadOnly Property DistributionServersCookies() As Integer()
        Get
            If moLastLogin Is Nothing OrElse moLastLogin.anDistrCookies Is Nothing Then Return New Integer() {}
            Return moLastLogin.anDistrCookies
        End Get
    End Property

    Public Function BeginConnect(ByVal nEODMode As modCommDataFeed.enuDataMode, ByVal sUser As String, ByVal sPassword As String, ByVal oCallback As AsyncCallback, _
                                 ByVal oState As Object) As IAsyncResult

        ' Stored for ConnectThread; the asynchronous path always uses a 30-second timeout.
        Me.mnEODMode = nEODMode
        Me.msUser = sUser
        Me.msPassword = sPassword
        Me.mnTimeout = TimeSpan.FromSeconds(30)

        ' Stops any connect thread still running from an earlier BeginConnect before a new one
        ' replaces it; this clears mbConnected but does not log out an open session.
        Me.AbortConnect()

        Dim oResult As CLoginResult
        oResult = New CLoginResult(oState, oCallback)

        ' The writer lock pairs this assignment with the reads of the thread field in EndConnect
        ' and AbortConnect.
        Me.moSyncLock.AcquireWriterLock()
        Try
            Me.moConnectThread = New CThread("", "Login Gateway", AddressOf Me.ConnectThread, _
                           True)
            ' start async connect
            CThreadPool.AddThread(Me.moConnectThread, oResult)
        Finally
            Me.moSyncLock.ReleaseWriterLock()
        End Try

        ' Callers wait on this result or receive it in the callback, then pass it to EndConnect.
        Return oResult
    End Function

    ''' <summary>
    ''' The writer lock is held for the whole wait, so AbortConnect and a new BeginConnect block
    ''' until the connect thread finishes.
    ''' </summary>
    Public Sub EndConnect(ByVal oResult As IAsyncResult, ByRef oLoginRes As CLoginResult)
        Me.moSyncLock.AcquireWriterLock()
        Try
            ' wait until connect async thread will initiate the connection
            If Not (Me.moConnectThread Is Nothing) Then
                ' When EndConnect runs on the connect thread itself, for example from the callback
                ' ConnectThread invokes after signaling completion, it skips the wait and does not
                ' stop its own thread.
                If Not (Me.moConnectThread.Thread Is System.Threading.Thread.CurrentThread()) Then
                    If Not (oResult.IsCompleted) Then
                        oResult.AsyncWaitHandle.WaitOne()
                    End If
                    Me.moConnectThread.StopThread()
                End If
                CThreadPool.RemoveThread(Me.moConnectThread)
                Me.moConnectThread = Nothing
            End If

            ' Rethrows any exception ConnectThread stored on the result, so a failed login
            ' surfaces here on the caller's thread.
            CType(oResult, CNSAsyncResult).CheckForError()
            oLoginRes = CType(oResult, CLoginResult)

        Finally
            Me.moSyncLock.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' With no pending thread this only clears mbConnected.
    ''' </summary>
    Public Sub AbortConnect()
        Me.moSyncLock.AcquireWriterLock()
        Try
            If Not (Me.moConnectThread Is Nothing) Then
                Me.moConnectThread.StopThread()
                Me.moConnectThread = Nothing
            End If

            Me.mbConnected = False
        Finally
            Me.moSyncLock.ReleaseWriterLock()
        End Try
    End Sub


    ''' <summary>
    ''' Stops any pending connect first, then sends the logout message and closes the connection.
    ''' </summary>
    Public Sub Disconnect()
        AbortConnect()
        Me.Logout()
    End Sub

    ''' <summary>
    ''' Liveness probe: sends a notifications request stamped with the current time and expects a
    ''' notifications reply; any failure in the exchange clears mbConnected and is rethrown wrapped.
    ''' </summary>
    Public Sub CheckConnection(ByVal nTimeout As Integer)
        Dim oOutput As CBinaryData
        Dim oInput As CBinaryData = Nothing
        Dim oTimeout As New TimeSpan(0, 0, nTimeout)

        If Not (mbConnected) Then
            Throw GetException(New CNSException(enuNSError.enuNotConnected, "Gateway server not connected."))
        End If

        ' The connection can drop while mbConnected is still True, so the connection's own state
        ' is checked too.
        If Not (moConnection.Connected) Then
            mbConnected = False
            Throw GetException(New CNSException(enuNSError.enuInternetError, "Connection to Gateway server lost."))
        End If

        oOutput = New CBinaryData()
        oOutput.Type = enuPType.enuGetNotifications
        oOutput.SetDate(1, Now)

        Try
            moConnection.QueueOutput(oOutput)
            ' The reply wait is 10 seconds, and a reply of any other type counts as a failure.
            moConnection.ReadInput(TimeSpan.FromSeconds(10), oInput)
            If (oInput.Type <> enuPType.enuNotifications) Then
                Throw New ApplicationException(String.Format("Unexpected notification ({0}).", oInput.Type))
            End If
            ' Only a matching reply refreshes the last-update time.
            mdLastUpdate = Now
        Catch oEx As Exception
            mbConnected = False
            Throw New CNSException("Failed to Communicate with the Gateway Server", oEx)
        End Try
    End Sub

#End Region

#Region " Private functions "

    ''' <summary>
    ''' Entry point of the pooled thread; oState is the CLoginResult that BeginConnect passed to the
    ''' pool.
    ''' </summary>
    Protected Sub ConnectThread(ByVal oState As Object)
        Dim oLoginRes As CLoginResult = DirectCast(oState, CLoginResult)

        Try
            Me.ConnectInternal(Me.mnEODMode, Me.msUser, Me.msPassword, Me.mnTimeout, oLoginRes)
        Catch oEx As Threading.ThreadAbortException
            ' do nothing
        Catch oEx As Exception
            ' Errors are stored rather than thrown so EndConnect can rethrow them on the caller's
            ' thread.
            oLoginRes.Exception = oEx
        End Try
        ' Completion is signaled before the callback runs, so a callback that calls EndConnect
        ' finds the result already complete.
        oLoginRes.SignalCompletion()

        ' invoke callback if it's defined
        oLoginRes.InvokeCallback()

    End Sub

    ''' <summary>
    ''' Tries configured servers one at a time in random order until Login succeeds. A configuration
    ''' error ends the attempt at once; other failures move on to the next server, and once all have
    ''' been tried the last stored error is thrown. Example: with servers A and B both refusing, A's
    ''' error is stored, then B's, then the list runs out and B's error is thrown prefixed with B's
    ''' host.
    ''' </summary>
    Public Sub ConnectInternal(ByVal nEODMode As modCommDataFeed.enuDataMode, ByVal sUser As String, _
                    ByVal sPassword As String, ByVal nTimeout As TimeSpan, ByRef oResult As CLoginResult)
        ' Servers already tried in this call; ReadServerInfoFromINI adds each pick so none is
        ' tried twice.
        Dim oServersList As New System.Collections.Specialized.StringCollection
        Dim oException As Exception = Nothing
        Dim nPort As Integer
        Dim bCheck As Boolean

        ' wait for only one concurring connect call to proceed 
        If Not (moConnectSemaphore.WaitOne(nTimeout)) Then
            Throw New TimeoutException("Gateway connect semaphore wait timeout")
        End If

        Try
            ' try to login in loop until succeeded or all hosts were checked
            Do While Not (bCheck)
                ' Calculate server to use
                If Not (ReadServerInfoFromINI(nEODMode, oServersList, msHost, nPort)) Then
                    ' all servers were checked, Error 
                    bCheck = True
                    If (oException Is Nothing) Then
                        Throw GetException(New CNSException(enuNSError.enuConfigError, "Gateway server " & _
                                          "not available in the configuration file."))
                    Else
                        Throw GetException(oException)
                    End If
                End If

                ' Attempt to connect to the server
                Try
                    Dim oServer As Net.IPEndPoint
                    Dim oAddr As Net.IPAddress
                    ' A host starting with a digit is first parsed as an IP address, and DNS is
                    ' used if that fails; only the first resolved address is tried.
                    If Char.IsDigit(msHost.Chars(0)) Then
                        Try
                            oAddr = Net.IPAddress.Parse(msHost)
                        Catch
                            oAddr = Net.Dns.GetHostEntry(msHost).AddressList(0)
                        End Try
                    Else
                        oAddr = Net.Dns.GetHostEntry(msHost).AddressList(0)
                    End If
                    oServer = New Net.IPEndPoint(oAddr, nPort)

                    ' Each attempt builds a new connection whose connect timeout is the login
                    ' timeout in whole seconds.
                    moConnection = New CConnection("", oServer)
                    moConnection.KeepAlive = True
                    moConnection.ConnectTimeout = CInt(nTimeout.TotalSeconds)
                    moConnection.Connect()

                    ' Logon to the server
                    Login(nEODMode, sUser, sPassword, nTimeout, oResult)

                    ' Login succeeded - no error occured 
                    Return

                Catch oEx As TimeoutException
                    LogException(oEx, mbReportErrors)

                Catch oEx As CNSException
                    LogException(oEx, mbReportErrors)
                    ' Configuration errors are rethrown at once, leaving the remaining servers
                    ' untried.
                    If (oEx.ErrorCode = enuNSError.enuConfigError) Then
                        Throw
                    Else
                        ' try next server
                        oException = oEx
                    End If

                Catch oEx As Exception
                    LogException(oEx, mbReportErrors)
                    oException = oEx ' try next server
                End Try


            Loop
        Finally
            moConnectSemaphore.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the login request and waits for the reply. On success it fills oResult, sets the
    ''' global feature flags, stores the result in moLastLogin and sets mbConnected. Any failure,
    ''' including a non-zero result code, passes through the Catch, which logs out and rethrows.
    ''' </summary>
    Private Sub Login(ByVal nEODMode As modCommDataFeed.enuDataMode, ByVal sUser As String, _
                    ByVal sPassword As String, ByVal nTimeout As TimeSpan, ByRef oResult As CLoginResult)
        Dim oOutput As CBinaryData = Nothing
        Dim nResCode As enuNSError
        Dim sEntitlements As String
        Dim oSendData As New CBinaryData
        Dim oEx As Exception

        ' Send login info
        With oSendData
            .Type = enuPType.enuLogin
            ' User name and password pass through EncryptTripleDES before going into the request;
            ' the other fields carry product, versions, data mode, protocol, OS and computer id.
            .SetByteArray(1, EncryptTripleDES(sUser))
            .SetByteArray(2, EncryptTripleDES(sPassword))
            .SetShort(7, 1)
            .SetString(3, modAppUtils.GetProductName())
            .SetString(4, modAppUtils.GetEXEVersion())
            .SetString(6, modAppUtils.GetAssemblyVersion())
            .SetByte(21, CByte(nEODMode))
            .SetString(5, OMNIDATA_PROTOCOL_VERSION.ToString())
            .SetString(22, Environment.OSVersion.ToString())
            .SetString(23, gsComputerId)
        End With
        ' Flushing right after queueing sends the request before the reply wait starts.
        moConnection.QueueOutput(oSendData)
        moConnection.FlushOutput()

        ' Read input
        Try
            ' Waits up to the login timeout and skips notifications; moConnectThread is Nothing on
            ' the synchronous path, so GetInput does no thread sleep there.
            GetInput(moConnection, nTimeout, Me.moConnectThread, oOutput)
            nResCode = CType(oOutput.GetByte(20), enuNSError)

            If (nResCode = enuNSError.enuNoError) Then
                ' Cookie kept for the logout message.
                mnCookie = oOutput.GetInt(8)

                ' New server-info list
                With oResult
                    ' Distributor servers (to be deprecated soon)
                    If (nEODMode <> modCommDataFeed.enuDataMode.enuRTScans) OrElse _
                        (oOutput.ContainsStringArray(9)) Then
                        ' we expect element 9 in RTScan files for stock split and dividends processing
                        ' In the future, maybe we will not need these files in VTWeb, it is expected
                        ' that odDataFeed will have everything that is needed
                        .asDistrServers = oOutput.GetStringArray(9)
                        .anDistrPorts = oOutput.GetIntArray(11)
                        .anDistrCookies = oOutput.GetIntArray(10)
                    Else
                        ' Reached only in RTScans mode when the reply lacks the distributor group;
                        ' the DistributionServers properties turn Nothing into empty arrays.
                        .asDistrServers = Nothing
                        .anDistrPorts = Nothing
                        .anDistrCookies = Nothing
                    End If

                    ' RTScan servers
                    If (oOutput.ContainsStringArray(26)) Then
                        ' Each optional group is read only when its names field is present;
                        ' otherwise all three of its arrays are Nothing, so readers of these
                        ' groups must check for Nothing.
                        .asRTScanServers = oOutput.GetStringArray(26)
                        .anRTScanPorts = oOutput.GetIntArray(28)
                        .anRTScanCookies = oOutput.GetIntArray(27)
                    Else
                        .asRTScanServers = Nothing
                        .anRTScanPorts = Nothing
                        .anRTScanCookies = Nothing
                    End If

                    ' OmniVest servers
                    If (oOutput.ContainsStringArray(30)) Then
                        .asOmniVestServers = oOutput.GetStringArray(30)
                        .anOmniVestPorts = oOutput.GetIntArray(32)
                        .anOmniVestCookies = oOutput.GetIntArray(31)
                    Else
                        .asOmniVestServers = Nothing
                        .anOmniVestPorts = Nothing
                        .anOmniVestCookies = Nothing
                    End If

                    ' OmniVest Publisher servers
                    If (oOutput.ContainsStringArray(39)) Then
                        .asOmniVestPublisherServers = oOutput.GetStringArray(39)
                        .anOmniVestPublisherPorts = oOutput.GetIntArray(41)
                        .anOmniVestPublisherCookies = oOutput.GetIntArray(40)
                    Else
                        .asOmniVestPublisherServers = Nothing
                        .anOmniVestPublisherPorts = Nothing
                        .anOmniVestPublisherCookies = Nothing
                    End If

                    ' Signals servers
                    If (oOutput.ContainsStringArray(36)) Then
                        .asSignalsServers = oOutput.GetStringArray(36)
                        .anSignalsPorts = oOutput.GetIntArray(38)
                        .anSignalsCookies = oOutput.GetIntArray(37)
                    Else
                        .asSignalsServers = Nothing
                        .anSignalsPorts = Nothing
                        .anSignalsCookies = Nothing
                    End If

                    ' Analytics servers
                    If (oOutput.ContainsStringArray(33)) Then
                        .asAnalyticsServers = oOutput.GetStringArray(33)
                        .anAnalyticsPorts = oOutput.GetIntArray(35)
                        .anAnalyticsCookies = oOutput.GetIntArray(34)
                    Else
                        ' Unlike the other groups, a missing analytics group becomes empty arrays,
                        ' so its Length can be read without a Nothing check.
                        .asAnalyticsServers = New String() {}
                        .anAnalyticsPorts = New Integer() {}
                        .anAnalyticsCookies = New Integer() {}
                    End If
                    ' Administrative Message
                    .nMessageId = oOutput.GetInt(16)
                    .sAdminMsgTitle = oOutput.GetString(15)
                    .sAdminMsgText = oOutput.GetString(17)
                    ' Any non-zero byte means display.
                    .bDisplayAdminMsg = (oOutput.GetByte(18) <> 0)
                    .nMessageFrequency = CType(oOutput.GetByte(19), modCommGlobal.enuMessageFrequency)

                    ' Entitlements
                    sEntitlements = oOutput.GetString(24)
                    ' Split on commas with no trimming, so spaces around items stay part of them.
                    .asEntitlements = Split(sEntitlements, ",")

                    If oOutput.ContainsInteger(29) Then
                        .nCustomerNumber = oOutput.GetInt(29)
                    Else
                        ' 0 when the reply has no customer number.
                        .nCustomerNumber = 0
                    End If

                    ' The features the login grants, for the program as a whole (always for the US).
                    goGlobals.EntitledForOptions = .IsEntitledForOptions("US", enuSymbolType.enuSymbolTypeOption)
                    goGlobals.EntitledForOmniDataDelayed = .IsEntitledForOmniDataDelayed("US", enuSymbolType.enuSymbolTypeStock)
                    goGlobals.TradeViewFeature = .IsEntitledForTradeView("US", enuSymbolType.enuSymbolTypeStock)
                    goGlobals.EntitledForStrategyUpload = .IsEntitledForStrategyUpload("US", enuSymbolType.enuSymbolTypeStock)
                End With
                ' Stored only after every field is filled, so the DistributionServers properties
                ' read a complete result.
                moLastLogin = oResult

                Log("{0}: Successfully connected to the Gateway server ({1}).", nEODMode, moConnection.RemoteHost)
                mdLastUpdate = Now
                mbConnected = True
                Return
            Else
                ' Error occured
                Log("{0}: Logon into Gateway server ({1}) failed: {2}", nEODMode, moConnection.RemoteHost, _
                    CNSException.ErrorCodeToString(nResCode))
                ' Thrown inside the Try, so the Catch below also logs this failure and logs out.
                Throw GetException(New CNSException(nResCode, CNSException.ErrorCodeToString(nResCode)))
            End If
        Catch oEx
            Log("{0}: Logon into Gateway server ({1}) failed: {2}", nEODMode, moConnection.RemoteHost, _
                    oEx.ToString())
            ' Logout sends the cookie, disconnects and clears moConnection and mbConnected before
            ' the error propagates to ConnectInternal.
            Logout()
            Throw oEx
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing without a connection; otherwise sends the logout message with the session
    ''' cookie, waits 250 ms after flushing, then disconnects.
    ''' </summary>
    Private Sub Logout()
        Dim oOutput As New CBinaryData()

        If (moConnection Is Nothing) Then Return

        Try
            With oOutput
                .Reset()
                .Type = enuPType.enuLogout
                .SetInt(1, Me.mnCookie)
            End With
            moConnection.QueueOutput(oOutput)
            moConnection.FlushOutput()
            Threading.Thread.Sleep(250)
            If (Me.moConnection IsNot Nothing) Then
                moConnection.Disconnect()
            End If
        Finally
            ' Runs even when sending fails, so the connection is dropped and the flag cleared
            ' while the exception still propagates.
            moConnection = Nothing
            mbConnected = False
        End Try

    End Sub

    ''' <summary>
    ''' Picks a random configured server not yet in listServersTried, adds it there and splits it
    ''' into host and port. Returns False once random draws in this call have covered every entry
    ''' and all of them were already tried.
    ''' </summary>
    Private Function ReadServerInfoFromINI(ByVal nEODMode As modCommDataFeed.enuDataMode, _
     ByRef listServersTried As System.Collections.Specialized.StringCollection, _
     ByRef sHost As String, ByRef nPort As Integer) As Boolean
        Dim sServer As String = Nothing ' random server
        Dim asServers() As String
        Dim bAllCheck As Boolean
        Dim oServersDict As New System.Collections.Specialized.StringCollection
        Dim nIndex As Integer

        ' Load random server
        ' Get server-list
        If (nEODMode = modCommDataFeed.enuDataMode.enuEODSymbol) Then
            ' A nonzero Testing value reads the list from the data INI; otherwise a fixed INI
            ' under the application's Database folder is used, with the key prefix chosen by the
            ' data mode.
            If (LoadIntFromIni(gsOmniDataINI, "Internal", "Testing", 0) <> 0) Then
                asServers = GetStringList(gsOmniDataINI, "OmniData", "EODSymbol")
            Else
                asServers = GetStringList(modAppUtils.AppPath & "\Database\VTWeb.INI", "OmniData", "EODSymbol")
            End If
        ElseIf (nEODMode = modCommDataFeed.enuDataMode.enuEODBatch) Then
            If (LoadIntFromIni(gsOmniDataINI, "Internal", "Testing", 0) <> 0) Then
                asServers = GetStringList(gsOmniDataINI, "OmniData", "EODBatch")
            Else
                asServers = GetStringList(modAppUtils.AppPath & "\Database\VTWeb.INI", "OmniData", "EODBatch")
            End If
        Else
            If (LoadIntFromIni(gsOmniDataINI, "Internal", "Testing", 0) <> 0) Then
                asServers = GetStringList(gsOmniDataINI, "OmniData", "Gateway")
            Else
                asServers = GetStringList(modAppUtils.AppPath & "\Database\VTWeb.INI", "OmniData", "Gateway")
            End If
        End If
        ' An empty list is a configuration error, which ConnectInternal rethrows without trying
        ' further.
        If (asServers.Length = 0) Then
            Throw New CNSException(enuNSError.enuConfigError, "Configuration error: No server's list found or corrupted configuration file.")
        End If

        ' Choose random server
        Do
            ' Rnd returns a value in [0, 1), so the index lies in 0 to Length - 1; with three
            ' servers and Rnd = 0.7, Int(2.1) gives index 2.
            nIndex = CInt(Int(asServers.Length * Rnd()))
            ' oServersDict tracks entries drawn in this call; a repeated draw triggers the check
            ' of whether every entry has now been drawn.
            If Not (oServersDict.Contains(asServers(nIndex))) Then
                oServersDict.Add(asServers(nIndex))
            Else
                ' this server was already checked for this gateway file
                bAllCheck = True
                For nCheck As Integer = 0 To asServers.Length - 1
                    If Not (oServersDict.Contains(asServers(nCheck))) Then
                        bAllCheck = False
                        Exit For
                    End If
                Next
                If (bAllCheck) Then Return False
            End If

            ' An entry already tried in earlier calls is skipped and another draw is made.
            If Not (listServersTried.Contains(asServers(nIndex))) Then
                sServer = asServers(nIndex)
                Exit Do
            End If
        Loop
        listServersTried.Add(sServer)

        ' Each entry must be host:port: for srv1:8100 the host is srv1 and the port 8100, and an
        ' entry without a colon makes Substring throw.
        sHost = sServer.Substring(0, sServer.IndexOf(":"))
        nPort = Integer.Parse(sServer.Substring(sServer.IndexOf(":") + 1))
        Return True
    End Function

    ''' <summary>
    ''' Reads numbered keys prefix1, prefix2 and so on until the first missing or empty one. With
    ''' Gateway1 and Gateway2 set and Gateway3 empty it returns two items; if Gateway1 is empty the
    ''' result is empty even when Gateway2 is set.
    ''' </summary>
    Public Overloads Shared Function GetStringList(ByVal sFile As String, ByVal sSection As String, _
                                        ByVal sItemMask As String) As String()
        Dim asList() As String = New String() {}
        Dim nIndex As Integer
        Dim sItem As String

        Do
            sItem = LoadStringFromIni(sFile, sSection, sItemMask & (nIndex + 1).ToString(), "")
            If (sItem.Length > 0) Then
                ' The array grows by one per item, keeping earlier values.
                ReDim Preserve asList(nIndex)
                asList(nIndex) = sItem
                nIndex += 1
            End If
        Loop While (sItem.Length > 0)

        Return asList
    End Function

    ''' <summary>
    ''' Polls until a non-notification message arrives, throwing on disconnect or when the time
    ''' since the call started exceeds nTimeout; the clock is not reset when a notification is
    ''' skipped.
    ''' </summary>
    Private Sub GetInput(ByVal oConn As CConnection, ByVal nTimeout As TimeSpan, ByVal oThread As CThread, ByRef oInput As CBinaryData)
        Dim dStartTime As Date = Now

        oInput = Nothing

        Do
            While Not (oConn.HasPendingCommData)
                ' Read input
                oConn.AcceptInput(1000)

                ' Connection state is checked after each accept call, so a dropped server fails
                ' without waiting out the timeout.
                If Not (oConn.Connected) Then
                    Throw GetException(New CNSException(enuNSError.enuServerDisconnect, "Disconnected from Gateway server."))
                End If

                If (nTimeout < Now.Subtract(dStartTime)) Then
                    Throw GetException(New CNSException(enuNSError.enuTimeout, String.Format("Timeout ({0}): " & _
                                        " No data received from the Gateway server.", nTimeout)))
                End If

                ' DoEvents keeps the Windows Forms message loop running while a caller on the UI
                ' thread waits.
                System.Windows.Forms.Application.DoEvents()
                If (oThread IsNot Nothing) Then
                    oThread.Sleep(1)
                End If
            End While

            ' Reads one message; notifications are discarded by the loop condition and waiting
            ' resumes.
            oConn.GetInput(oInput, True)

            ' Ignore server notifications
        Loop While (oInput.Type = enuPType.enuNotifications)
    End Sub

    ''' <summary>
    ''' Prefixes the message with the current host unless it already contains it, so Timeout becomes
    ''' srv1: Timeout. A CNSException keeps its class, category, source and error code, so callers
    ''' can still test ErrorCode; anything else becomes a plain Exception. The original is kept as
    ''' the inner exception.
    ''' </summary>
    Private Function GetException(ByVal e As Exception) As Exception
        Dim oTELDARELEx As CNSException
        Dim sMsg As String

        If (e.Message.Contains(msHost)) Then
            sMsg = e.Message
        Else
            sMsg = msHost & ": " & e.Message
        End If

        If (TypeOf e Is CNSException) Then
            oTELDARELEx = CType(e, CNSException)
            Return New CNSException(oTELDARELEx.ExceptionClass, oTELDARELEx.Category, oTELDARELEx.Source, _
                                    oTELDARELEx.ErrorCode, sMsg, e)
        Else
            Return New Exception(sMsg, e)
        End If
    End Function

#End Region

End Class
