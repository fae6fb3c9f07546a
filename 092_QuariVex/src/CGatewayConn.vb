' Logs in to a gateway server and keeps the resulting session. Connect runs ConnectInternal on the
' caller's thread. BeginConnect instead saves the login arguments in fields and queues
' ConnectThread on a pool thread; that thread completes a CLoginResult, which EndConnect waits on
' and rethrows errors from. ConnectInternal picks servers at random from an INI list and tries
' each one once until Login succeeds. Login fills the CLoginResult and the distribution-server
' fields from the server's reply. moSyncLock guards moConnectThread across BeginConnect,
' EndConnect and AbortConnect, and Logout sends back the session cookie that Login saved before it
' drops moConnection.
Imports System.Threading
Imports ZenveLor
Imports VelnoMex

Public Class CGatewayConn

    ''' <summary>
    ''' Async result that also carries the login reply: server lists with matching port and cookie
    ''' arrays, the admin message and its display rules, and the entitlement strings that the
    ''' IsEntitledFor methods test.
    ''' </summary>
    Public Class CLoginResult
        Inherits CNSAsyncResult

        ''' <summary>
        ''' Distribution server names, ports and cookies are parallel arrays read from the reply.
        ''' They are Nothing in RT scan mode when the reply has no distribution list.
        ''' </summary>
        Public asDistrServers() As String
        Public anDistrPorts() As Int32
        Public anDistrCookies() As Int32
        ''' <summary>
        ''' Set only when the reply carries an RT scan server list, otherwise Nothing.
        ''' </summary>
        Public asRTScanServers() As String
        Public anRTScanPorts() As Int32
        Public anRTScanCookies() As Int32
        Public nMessageId As Int32
        Public sAdminMsgTitle As String
        Public sAdminMsgText As String
        Public nMessageFrequency As modCommGlobal.enuMessageFrequency
        ''' <summary>
        ''' Comma-split pieces of the reply's entitlements string; modEntitlementsUtils parses each
        ''' one.
        ''' </summary>
        Public asEntitlements() As String
        Public bDisplayAdminMsg As Boolean
        Public nCustomerNumber As Int32

        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
            MyBase.New(oState, oCallback)
        End Sub

        ''' <summary>
        ''' Decides whether the admin message should be shown now. An INI switch of 0 turns messages
        ''' off, and a message the server flags as not for display, or one with empty text, is not
        ''' shown. Otherwise the frequency picks the rule. Always and any other value compare with
        ''' the global gnAdminMessageId, Once compares with the id that SetMessageDisplayed saved,
        ''' and Daily and Weekly compare today with the saved date.
        ''' </summary>
        Public Function MustDisplayMsg() As Boolean
            Dim nLastVersion As Int32, dtLastMessageShow As DateTime

            If modGeneral.LoadIntFromIni(gsDalrizaINI, "Internal", "OmniFeedAdminMsg", 1) = 0 Then
                Return False
            End If

            If bDisplayAdminMsg = False OrElse sAdminMsgText.Length = 0 Then
                Return False
            End If

            Select Case nMessageFrequency
                Case modCommGlobal.enuMessageFrequency.enuAlways
                    Return gnAdminMessageId <> nMessageId

                Case modCommGlobal.enuMessageFrequency.enuOnce
                    ' The default of 0 means a first run shows any message whose id is not 0.
                    nLastVersion = modGeneral.LoadIntFromIni(gsDalrizaINI, "OmniData", "LastAdminMsgId", 0)
                    Return nLastVersion <> nMessageId

                Case modCommGlobal.enuMessageFrequency.enuDaily
                    ' The 1970 default makes the day difference large on a first run, so the
                    ' message shows. Example: a message last shown yesterday gives 1, which is at
                    ' least 1, so it shows again today.
                    dtLastMessageShow = modDBUtils.DateStringToUS(modGeneral.LoadStringFromIni(gsDalrizaINI, _
                                                                   "OmniData", "LastAdminMsgDate", modDBUtils.DateFormatToUS(New Date(1970, 1, 1))))
                    Return DateDiff(DateInterval.Day, dtLastMessageShow, Now.Date) >= 1

                Case modCommGlobal.enuMessageFrequency.enuWeekly
                    dtLastMessageShow = modDBUtils.DateStringToUS(modGeneral.LoadStringFromIni(gsDalrizaINI, _
                                                                    "OmniData", "LastAdminMsgDate", modDBUtils.DateFormatToUS(New Date(1970, 1, 1))))
                    ' Example: a message shown 6 days ago gives 6, which is under 7, so it stays
                    ' hidden until the seventh day.
                    Return DateDiff(DateInterval.Day, dtLastMessageShow, Now.Date) >= 7

                Case Else
                    Return gnAdminMessageId <> nMessageId
            End Select
        End Function

        ''' <summary>
        ''' Saves the id and the date that the Once, Daily and Weekly rules in MustDisplayMsg read
        ''' back. The date is stored without a time so the day differences count whole days.
        ''' </summary>
        Public Sub SetMessageDisplayed()
            modGeneral.SaveStringToIni(gsDalrizaINI, "OmniData", "LastAdminMsgId", nMessageId.ToString())
            modGeneral.SaveStringToIni(gsDalrizaINI, "OmniData", "LastAdminMsgDate", _
                                       modDBUtils.DateFormatToUS(Now.Date))
        End Sub

        ''' <summary>
        ''' These entitlement checks pass the feature name, Nothing as the third argument and a
        ''' final flag of False to IsEntitledForSubscription.
        ''' </summary>
        Public Function IsEntitledForOmniScans(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            Return modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, "OmniScan", Nothing, sCountry, _
                                                                  nSymbolType, False)
        End Function

        Public Function IsEntitledForTradeView(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            Return modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, "TradeView", Nothing, sCountry, _
                                                                nSymbolType, False)
        End Function

        Public Function IsEntitledForStrategyUpload(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            Return modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, "StrategyUpload", Nothing, sCountry, _
                                                                nSymbolType, False)
        End Function

        ''' <summary>
        ''' True when any one of three checks passes: OptionsRT with the final flag False, OptionsRT
        ''' with it True, or OptionsEOD.
        ''' </summary>
        Public Function IsEntitledForOptions(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
            If modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, "OptionsRT", Nothing, sCountry, _
                                                              nSymbolType, False) = False AndAlso _
                modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, "OptionsRT", Nothing, sCountry, _
                                                                nSymbolType, True) = False AndAlso _
                modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, "OptionsEOD", Nothing, sCountry, _
                                                                nSymbolType, False) = False Then
                Return False
            End If

            Return True
        End Function

        Public Function IsEntitledForOmniDataDelayed(ByVal sCountry As String, _
                                                     ByVal nSymbolType As enuSymbolType) As Boolean
            ' A US_Stocks entitlement with the final flag True rules out the delayed OmniData
            ' feed. Only without it is the OmniData entitlement tested.
            If modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, "US_Stocks", Nothing, sCountry, _
                                                               nSymbolType, True) = True Then
                Return False
            End If
            Return modEntitlementsUtils.IsEntitledForSubscription(asEntitlements, _
                                                                  "OmniData", Nothing, sCountry, nSymbolType, False)
        End Function

        Public Function IsEntitledForSymbolType(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
                                                ByVal bRealTime As Boolean) As Boolean
            bRealTime = False ' force to false as we do not check RT servers anymore.
            ' ETN, ADR and REIT symbols are matched against stock entitlements.
            If nSymbolType = enuSymbolType.enuETN OrElse nSymbolType = enuSymbolType.enuADR _
                    OrElse nSymbolType = enuSymbolType.enuREIT Then
                nSymbolType = enuSymbolType.enuSymbolTypeStock
            End If

            Dim oItems() As modEntitlementsUtils.TypeEntitlementItem, nNumItems As Int32
            Dim oItem As New modEntitlementsUtils.TypeEntitlementItem(sCountry, nSymbolType, bRealTime)
            ' Each entitlement string is parsed into items, and the method returns True on the
            ' first string with an item that matches this country, type and real-time flag. No
            ' match, or an empty list, gives False.
            For Each sEntitlement As String In asEntitlements
                Dim sSubscription As String = Nothing, sCodeName As String = Nothing, _
                        bMonthly As Boolean = False, bRTServer As Boolean = False, sOptionHier As String = Nothing
                modEntitlementsUtils.ParseEntitlements(sEntitlement, sSubscription, sCodeName, _
                                                            bMonthly, bRTServer, sOptionHier, oItems, nNumItems)
                If modEntitlementsUtils.EntitlementExists(oItems, nNumItems, oItem) Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class

    ''' <summary>
    ''' These login arguments are saved by BeginConnect for ConnectThread, which receives only the
    ''' result object as its state.
    ''' </summary>
    Dim mnEODMode As modCommDataFeed.enuDataMode
    Dim msHost As String = ""
    Dim msUser As String
    Dim msPassword As String
    Dim mnTimeout As TimeSpan
    ''' <summary>
    ''' Set True only after a successful login reply. AbortConnect, Logout and failed checks in
    ''' CheckConnection clear it.
    ''' </summary>
    Public mbConnected As Boolean
    Dim mnSymbolType As enuSymbolType
    Dim mdLastCompleteDate As DateTime
    Dim moConnection As CConnection
    ''' <summary>
    ''' Session cookie from the login reply, sent back in the LOGOUT message.
    ''' </summary>
    Dim mnCookie As Int32
    Dim moConnectThread As CThread
    ''' <summary>
    ''' Writer lock guarding moConnectThread, created with a timeout of 30000.
    ''' </summary>
    Dim moSyncLock As New CNSLock("", "Gateway Connect Thread Lock", 30000)
    Dim moFileThread As CThread
    Dim mdLastUpdate As Date
    ''' <summary>
    ''' These start as empty arrays, so the distribution properties return empty arrays before any
    ''' login. Login resets them to empty when the reply gives no distribution list.
    ''' </summary>
    Dim masDistrServers() As String = New String() {}
    Dim manDistrPorts() As Int32 = New Int32() {}
    Dim manDistrCookies() As Int32 = New Int32() {}

    Public ReadOnly Property Host() As String
        Get
            Return msHost
        End Get
    End Property

    'Identify the Distribution Servers and their Ports
    Friend ReadOnly Property DistributionServers() As String()
        Get
            Return masDistrServers
        End Get
    End Property

    Friend ReadOnly Property DistributionServersPorts() As Int32()
        Get
            Return manDistrPorts
        End Get
    End Property

    Friend ReadOnly Property DistributionServersCookies() As Int32()
        Get
            Return manDistrCookies
        End Get
    End Property

    ''' <summary>
    ''' Synchronous login on the calling thread. The result has no state or callback, and errors
    ''' propagate directly instead of being stored in the result.
    ''' </summary>
    Public Sub Connect(ByVal nEODMode As modCommDataFeed.enuDataMode, _
                       ByVal sUser As String, _
                       ByVal sPassword As String, _
                       ByVal nTimeout As TimeSpan, _
                       ByVal bReportErrors As Boolean, _
                       ByRef oResult As CLoginResult)

        oResult = New CLoginResult(Nothing, Nothing)
        ConnectInternal(nEODMode, sUser, sPassword, nTimeout, bReportErrors, oResult)
    End Sub

    Public Function BeginConnect(ByVal nEODMode As modCommDataFeed.enuDataMode, _
                                  ByVal sUser As String, _
                                  ByVal sPassword As String, _
                                  ByVal oCallback As AsyncCallback, _
                                  ByVal oState As Object) As IAsyncResult
        ' ConnectThread reads these fields because only the result object is passed to the pool
        ' thread. The asynchronous path always uses a 30 second timeout.
        mnEODMode = nEODMode
        msUser = sUser
        msPassword = sPassword
        mnTimeout = TimeSpan.FromSeconds(30)

        ' Stops any earlier connect thread before a new one is queued, so moConnectThread refers
        ' to at most one attempt.
        AbortConnect()
        Dim oResult As New CLoginResult(oState, oCallback)
        moSyncLock.AcquireWriterLock()
        Try
            moConnectThread = New CThread("", "Login Gateway", AddressOf ConnectThread, True)
            ' The result is passed as the thread's state, so ConnectThread completes the same
            ' object that is returned to the caller.
            CThreadPool.AddThread(moConnectThread, oResult)
        Finally
            moSyncLock.ReleaseWriterLock()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Finishes an asynchronous connect. It blocks until the result completes, stops and removes
    ''' the connect thread, then rethrows any stored exception or hands back the result as a
    ''' CLoginResult.
    ''' </summary>
    Public Sub EndConnect(ByVal oResult As IAsyncResult, ByRef oLoginRes As CLoginResult)
        moSyncLock.AcquireWriterLock()
        Try
            If moConnectThread IsNot Nothing Then
                ' When this is called on the connect thread itself, as from the callback that
                ' ConnectThread invokes, it skips the wait and the stop and only removes the
                ' thread from the pool.
                If moConnectThread.Thread IsNot Thread.CurrentThread Then
                    If oResult.IsCompleted = False Then
                        oResult.AsyncWaitHandle.WaitOne()
                    End If

                    moConnectThread.StopThread()
                End If
                CThreadPool.RemoveThread(moConnectThread)
                moConnectThread = Nothing
            End If

            ' This runs even when moConnectThread is already Nothing, so an error stored by the
            ' thread still reaches the caller.
            DirectCast(oResult, CNSAsyncResult).CheckForError()
            oLoginRes = DirectCast(oResult, CLoginResult)
        Finally
            moSyncLock.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Stops a pending connect attempt and clears mbConnected but leaves moConnection open.
    ''' Disconnect follows it with Logout to close the session.
    ''' </summary>
    Public Sub AbortConnect()
        moSyncLock.AcquireWriterLock()
        Try
            If moConnectThread IsNot Nothing Then
                moConnectThread.StopThread()
                moConnectThread = Nothing
            End If
            mbConnected = False
        Finally
            moSyncLock.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub Disconnect()
        AbortConnect()
        Logout()
    End Sub

    ''' <summary>
    ''' Probes a live session by sending GREETING stamped with the current time and requiring
    ''' GREETING_REPLY within a fixed 10 seconds.
    ''' </summary>
    Public Sub CheckConnection(ByVal nTimeout As Int32)
        Dim oInput As CBinaryData, nTO As TimeSpan
        Dim oOutput As CBinaryData

        nTO = TimeSpan.FromSeconds(nTimeout)
        If mbConnected = False Then
            Throw GetException(New CNSException(enuNSError.enuNotConnected, "Gateway server not connected."))
        End If

        ' A dropped socket clears mbConnected before the throw, so later calls fail at once with
        ' the not-connected error.
        If moConnection.Connected = False Then
            mbConnected = False
            Throw GetException(New CNSException(enuNSError.enuInternetError, "Connection to Gateway server lost."))
        Else
            oOutput = New CBinaryData()
            oOutput.Type = modPrilaVikMain.NSMessages.GREETING
            oOutput.SetDate(1, (Now))
            Try
                moConnection.QueueOutput(oOutput)

                moConnection.ReadInput(TimeSpan.FromSeconds(10), oInput)
                If oInput.Type <> modPrilaVikMain.NSMessages.GREETING_REPLY Then
                    Throw New ApplicationException(String.Format("Unexpected notification ({0}).", oInput.Type))
                End If
                mdLastUpdate = Now()
            Catch e As Exception
                mbConnected = False
                Throw New CNSException("Failed to Communicate with the Gateway Server", e)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pool-thread body for BeginConnect. A ThreadAbortException from StopThread is swallowed
    ''' without being stored. Any other error is logged and stored on the result for EndConnect to
    ''' rethrow.
    ''' </summary>
    Protected Sub ConnectThread(ByVal oState As Object)
        Dim oLoginRes As CLoginResult
        oLoginRes = DirectCast(oState, CLoginResult)

        Try
            ConnectInternal(mnEODMode, msUser, msPassword, mnTimeout, False, oLoginRes)
        Catch e As ThreadAbortException
        Catch e As Exception
            modOTError.LogException(e, False)
            oLoginRes.Exception = e
        End Try
        ' Completion is signaled before the callback runs, so a callback that calls EndConnect
        ' finds IsCompleted already True.
        oLoginRes.SignalCompletion()
        oLoginRes.InvokeCallback()
    End Sub

    ''' <summary>
    ''' Tries configured servers until a login succeeds. On each pass, ReadServerInfoFromINI returns
    ''' a server not yet tried, oExceptList grows by that server, and the code connects and logs in.
    ''' A config error ends the loop at once; other errors are remembered and the next server is
    ''' tried. Example: with two servers that both fail, the third pass finds 2 servers and 2 tried,
    ''' gets False, and throws the last error prefixed with the host.
    ''' </summary>
    Public Sub ConnectInternal(ByVal nEODMode As modCommDataFeed.enuDataMode, _
                           ByVal sUser As String, _
                           ByVal sPassword As String, _
                           ByVal nTimeout As TimeSpan, _
                           ByVal bReportErrors As Boolean, _
                           ByRef oResult As CLoginResult)
        Dim oExceptList() As String
        Dim oError As Exception, nPort As Int32, oIP As System.Net.IPEndPoint
        Dim oIPAddress As System.Net.IPAddress

        Do
            ' This also sets msHost, so GetException prefixes messages with the server being
            ' tried.
            If ReadServerInfoFromINI(nEODMode, oExceptList, msHost, nPort) = False Then
                If oError Is Nothing Then
                    Throw GetException(New CNSException(enuNSError.enuConfigError, _
                                       "Gateway server not available in the configuration file."))
                Else
                    Throw GetException(oError)
                End If
            End If

            Try
                ' A host starting with a digit is first parsed as an IP address, falling back to
                ' DNS if it does not parse. Other hosts go straight to DNS, and the first address
                ' it returns is used.
                If Char.IsDigit(msHost(0)) Then
                    Try
                        oIPAddress = System.Net.IPAddress.Parse(msHost)
                    Catch ex As Exception
                        oIPAddress = System.Net.Dns.GetHostEntry(msHost).AddressList(0)
                    End Try
                Else
                    oIPAddress = System.Net.Dns.GetHostEntry(msHost).AddressList(0)
                End If

                oIP = New System.Net.IPEndPoint(oIPAddress, nPort)
                moConnection = New CConnection("", oIP)
                moConnection.KeepAlive = True
                ' The connect timeout is given in whole seconds.
                moConnection.ConnectTimeout = nTimeout.TotalSeconds
                moConnection.Connect()

                ' Exit Do is reached only when Login returns without throwing; otherwise the loop
                ' ends by an exception.
                Login(nEODMode, sUser, sPassword, nTimeout, oResult)
                Exit Do
            Catch e As CNSException
                LogException(e, bReportErrors)
                If e.ErrorCode = enuNSError.enuConfigError Then
                    Throw
                Else
                    oError = e
                End If
            Catch e As Exception
                LogException(e, bReportErrors)
                oError = e
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Sends the LOGIN message and turns the reply into session state. The user name and password
    ''' travel TripleDES-encrypted, product, versions, OS and computer id go as strings, and the
    ''' data mode goes as a byte. A zero error code fills oResult and the class fields and sets
    ''' mbConnected. Any failure is logged, Logout drops the connection, and the error is rethrown.
    ''' </summary>
    Private Sub Login(ByVal nEODMode As modCommDataFeed.enuDataMode, _
                        ByVal sUser As String, ByVal sPassword As String, _
                      ByVal nTimeout As TimeSpan, ByRef oResult As CLoginResult)
        Dim oLogin As New CBinaryData()
        Dim oLoginReply As CBinaryData, sError As String, e As Exception
        Dim nErrorCode As enuNSError
        With oLogin
            .Type = modPrilaVikMain.NSMessages.LOGIN
            .SetByteArray(modCommDataFeed.enuCredentials.UserName, modCommGlobal.EncryptTripleDES(sUser))
            .SetByteArray(modCommDataFeed.enuCredentials.Password, modCommGlobal.EncryptTripleDES(sPassword))
            .SetShort(modCommDataFeed.enuCredentials.DistributionType, 1)
            .SetString(modCommDataFeed.enuCredentials.ProductName, modAppUtils.GetProductName())
            .SetString(modCommDataFeed.enuCredentials.EXEVersion, modAppUtils.GetEXEVersion())
            .SetString(modCommDataFeed.enuCredentials.UtilVersion, modAppUtils.GetAssemblyVersion())
            .SetByte(modCommDataFeed.enuCredentials.EODTickMode, nEODMode)
            .SetString(modCommDataFeed.enuCredentials.ProtocolVersion, modCommDataFeed.OMNIDATA_PROTOCOL_VERSION.ToString())
            .SetString(modCommDataFeed.enuCredentials.OSVersion, System.Environment.OSVersion.ToString())
            .SetString(modCommDataFeed.enuCredentials.ComputerId, gsComputerId)
        End With
        moConnection.QueueOutput(oLogin)
        ' Flushing puts the request on the wire before the wait for the reply starts.
        moConnection.FlushOutput()

        'Wait for Login Reply
        Try
            ' Waits up to nTimeout for the first message that is not a greeting reply, and takes
            ' it as the login reply.
            GetInput(moConnection, nTimeout, moConnectThread, oLoginReply)
            nErrorCode = oLoginReply.GetByte(modCommDataFeed.enuCredentials.ErrorCode)
            If nErrorCode = enuNSError.enuNoError Then
                ' Cookie saved for Logout.
                mnCookie = oLoginReply.GetInt(modCommDataFeed.enuCredentials.dataCookie)
                With oResult
                    ' Distribution servers are read in every mode except RT scans, where they are
                    ' read only if the reply includes them. Otherwise the result gets Nothing and
                    ' the fields get empty arrays.
                    If nEODMode <> modCommDataFeed.enuDataMode.enuRTScans OrElse oLoginReply.ContainsStringArray(modCommDataFeed.enuCredentials.DistrServers) = True Then
                        .asDistrServers = oLoginReply.GetStringArray(modCommDataFeed.enuCredentials.DistrServers)
                        .anDistrPorts = oLoginReply.GetIntArray(modCommDataFeed.enuCredentials.DistrPorts)
                        .anDistrCookies = oLoginReply.GetIntArray(modCommDataFeed.enuCredentials.DistrCookies)
                        masDistrServers = .asDistrServers
                        manDistrPorts = .anDistrPorts
                        manDistrCookies = .anDistrCookies
                    Else
                        .asDistrServers = Nothing
                        .anDistrPorts = Nothing
                        .anDistrCookies = Nothing
                        masDistrServers = New String() {}
                        manDistrPorts = New Int32() {}
                        manDistrCookies = New Int32() {}
                    End If

                    If oLoginReply.ContainsStringArray(modCommDataFeed.enuCredentials.RTScanServers) Then
                        .asRTScanServers = oLoginReply.GetStringArray(modCommDataFeed.enuCredentials.RTScanServers)
                        .anRTScanPorts = oLoginReply.GetIntArray(modCommDataFeed.enuCredentials.RTScanPorts)
                        .anRTScanCookies = oLoginReply.GetIntArray(modCommDataFeed.enuCredentials.RTScanCookies)
                    Else
                        .asRTScanServers = Nothing
                        .anRTScanPorts = Nothing
                        .anRTScanCookies = Nothing
                    End If

                    .nMessageId = oLoginReply.GetInt(modCommDataFeed.enuCredentials.AdminMsgId)
                    .sAdminMsgTitle = oLoginReply.GetString(modCommDataFeed.enuCredentials.AdminMsgTitle)
                    .sAdminMsgText = oLoginReply.GetString(modCommDataFeed.enuCredentials.AdminMsgText)
                    .bDisplayAdminMsg = (oLoginReply.GetByte(modCommDataFeed.enuCredentials.DisplayAdminMsg) <> 0)
                    .nMessageFrequency = oLoginReply.GetByte(modCommDataFeed.enuCredentials.AdminMsgFrequency)
                    sError = oLoginReply.GetString(modCommDataFeed.enuCredentials.EntitlementsString)
                    ' The string is split on commas into the list that the IsEntitledFor methods
                    ' read.
                    .asEntitlements = Split(sError, ",")
                    ' The customer number is optional in the reply and defaults to 0.
                    If oLoginReply.ContainsInteger(modCommDataFeed.enuCredentials.CustomerNumber) = True Then
                        .nCustomerNumber = oLoginReply.GetInt(modCommDataFeed.enuCredentials.CustomerNumber)
                    Else
                        .nCustomerNumber = 0
                    End If

                    ' Global feature flags are derived from the entitlements for US symbols.
                    goGlobals.EntitledForOptions = .IsEntitledForOptions("US", enuSymbolType.enuSymbolTypeOption)
                    goGlobals.EntitledForOmniDataDelayed = .IsEntitledForOmniDataDelayed("US", enuSymbolType.enuSymbolTypeStock)

                    goGlobals.TradeViewFeature = .IsEntitledForTradeView("US", enuSymbolType.enuSymbolTypeStock)
                    goGlobals.EntitledForStrategyUpload = .IsEntitledForStrategyUpload("US", enuSymbolType.enuSymbolTypeStock)
                End With
                modOTError.Log("{0}: Successfully connected to the Gateway server ({1}). Entitled for Options={2}, OmniData Delayed={3}", _
                               nEODMode, moConnection.RemoteHost, goGlobals.EntitledForOptions, goGlobals.EntitledForOmniDataDelayed)
                mdLastUpdate = Now()
                mbConnected = True

            Else
                modOTError.Log("{0}: Logon into Gateway server ({1}) failed: {2}", nEODMode, moConnection.RemoteHost, CNSException.ErrorCodeToString(nErrorCode))
                ' A nonzero error code becomes a CNSException carrying that code, which the catch
                ' below logs before logging out.
                Throw GetException(New CNSException(nErrorCode, CNSException.ErrorCodeToString(nErrorCode)))
            End If

        Catch e
            modOTError.Log("{0}: Logon into Gateway server ({1}) failed: {2}", nEODMode, moConnection.RemoteHost, e.ToString())
            ' Logout runs before the rethrow so a failed login leaves no connection behind and
            ' mbConnected False.
            Logout()
            Throw e
        End Try
    End Sub

    ''' <summary>
    ''' Sends LOGOUT with the session cookie, then disconnects. Returns at once when there is no
    ''' connection.
    ''' </summary>
    Private Sub Logout()
        Dim oLogout As New CBinaryData()

        If moConnection Is Nothing Then
            Exit Sub
        End If

        Try
            With oLogout
                .Reset()

                .Type = modPrilaVikMain.NSMessages.LOGOUT
                .SetInt(1, mnCookie)
            End With

            moConnection.QueueOutput(oLogout)
            moConnection.FlushOutput()
            ' The short pause gives the flushed message time to leave before the socket closes.
            Thread.Sleep(250)

            If moConnection IsNot Nothing Then
                moConnection.Disconnect()
            End If
        Finally
            ' The Finally clears the connection and the flag even when sending fails, so the error
            ' still propagates but the object is ready for a new connect.
            moConnection = Nothing
            mbConnected = False
        End Try
    End Sub

    ''' <summary>
    ''' Picks a random server not yet in asExceptList and splits it into host and port. The data
    ''' mode chooses the list key. The file is the OmniData INI when its Testing switch is nonzero,
    ''' otherwise VTWeb.INI under the application path. An empty list throws a config error, and
    ''' False means every listed server has been tried.
    ''' </summary>
    Private Function ReadServerInfoFromINI(ByVal nEODMode As modCommDataFeed.enuDataMode, _
                  ByRef asExceptList() As String, ByRef sHost As String, ByRef nPort As Int32) As Boolean
        Dim sServerAndPort As String = Nothing
        Dim asServerList() As String, nItem As Int32

        If nEODMode = modCommDataFeed.enuDataMode.enuEODSymbol Then
            If modGeneral.LoadIntFromIni(gsOmniDataINI, "Internal", "Testing", 0) <> 0 Then
                asServerList = GetStringList(gsOmniDataINI, "OmniData", "EODSymbol")
            Else
                asServerList = GetStringList(modAppUtils.AppPath & "\Database\VTWeb.INI", "OmniData", "EODSymbol")
            End If
        ElseIf nEODMode = modCommDataFeed.enuDataMode.enuEODBatch Then
            If modGeneral.LoadIntFromIni(gsOmniDataINI, "Internal", "Testing", 0) <> 0 Then
                asServerList = GetStringList(gsOmniDataINI, "OmniData", "EODBatch")
            Else
                asServerList = GetStringList(modAppUtils.AppPath & "\Database\VTWeb.INI", "OmniData", "EODBatch")
            End If
        Else
            If modGeneral.LoadIntFromIni(gsOmniDataINI, "Internal", "Testing", 0) <> 0 Then
                asServerList = GetStringList(gsOmniDataINI, "OmniData", "Gateway")
            Else
                asServerList = GetStringList(modAppUtils.AppPath & "\Database\VTWeb.INI", "OmniData", "Gateway")
            End If
        End If
        If asServerList.Length = 0 Then
            Throw New CNSException(enuNSError.enuConfigError, "Configuration error: No server's list found or corrupted configuration file.")
        End If

        If asExceptList Is Nothing Then
            ' The first call starts with an empty exception list.
            ReDim asExceptList(-1)
        Else
            ' Example: 3 servers with 3 already tried returns False, which ConnectInternal turns
            ' into its final error.
            If asServerList.Length <= asExceptList.Length Then
                Return False
            End If
        End If

        Do
            ' Rnd gives a value from 0 up to but not including 1, so the index runs from 0 to
            ' Length-1; for example, 3 servers and 0.7 give index 2. Draws repeat until an untried
            ' entry comes up.
            nItem = Int(asServerList.Length * Rnd())
            If Array.IndexOf(asExceptList, asServerList(nItem)) < 0 Then
                sServerAndPort = asServerList(nItem)
                Exit Do
            End If
        Loop

        ' The chosen server is appended so the next call skips it.
        ReDim Preserve asExceptList(asExceptList.Length)
        asExceptList(asExceptList.Length - 1) = sServerAndPort
        ' Entries are host:port, split at the first colon. For example, gw1:5000 gives host gw1
        ' and port 5000. An entry without a colon makes Substring throw.
        sHost = sServerAndPort.Substring(0, sServerAndPort.IndexOf(":"))
        nPort = Int32.Parse(sServerAndPort.Substring(sServerAndPort.IndexOf(":") + 1))

        Return True
    End Function

    ''' <summary>
    ''' Reads numbered keys sItemMask1, sItemMask2 and so on until the first missing or empty one.
    ''' Example: with Gateway1 and Gateway2 set and Gateway3 absent, it returns two entries; a gap
    ''' at Gateway2 would hide Gateway3.
    ''' </summary>
    Private Function GetStringList(ByVal sFile As String, ByVal sSection As String, _
                            ByVal sItemMask As String) As String()
        Dim sResult(-1) As String
        Dim nCount As Int32, sAddr As String

        Do
            sAddr = LoadStringFromIni(sFile, sSection, sItemMask & (nCount + 1).ToString(), "")
            If sAddr.Length > 0 Then
                ReDim Preserve sResult(nCount)
                sResult(nCount) = sAddr
                nCount = nCount + 1
            End If
        Loop While sAddr.Length > 0
        Return sResult
    End Function

    ''' <summary>
    ''' Polls the connection until a message arrives, skipping GREETING_REPLY messages. Each wait
    ''' lasts up to 1000 ms. Between waits it fails on disconnect, or once nTimeout has passed since
    ''' the start; that count includes time spent on skipped greetings.
    ''' </summary>
    Private Sub GetInput(ByVal oConn As CConnection, ByVal nTimeout As TimeSpan, _
                         ByVal oThread As CThread, ByRef oInput As CBinaryData)
        Dim dtStart As DateTime = Now()

        oInput = Nothing
        Do
            While Not oConn.HasPendingCommData
                oConn.AcceptInput(1000)
                If Not oConn.Connected Then
                    Throw GetException(New CNSException(enuNSError.enuServerDisconnect, "Disconnected from Gateway server."))
                ElseIf nTimeout < Now.Subtract(dtStart) Then
                    Throw GetException(New CNSException(enuNSError.enuTimeout, _
                                      String.Format("Timeout ({0}):  No data received from the Gateway server.", nTimeout)))
                End If

                ' Processes pending Windows messages so a caller on the UI thread stays
                ' responsive; when a CThread is given, it also sleeps 1 ms.
                System.Windows.Forms.Application.DoEvents()
                If oThread IsNot Nothing Then oThread.Sleep(1)
            End While

            oConn.GetInput(oInput, True)
            '//greeting message, ignore.
        Loop While oInput.Type = modPrilaVikMain.NSMessages.GREETING_REPLY
    End Sub

    ''' <summary>
    ''' Adds the current host to an error message unless it is already there, and rebuilds the
    ''' exception with the original as the inner exception. A CNSException keeps its class,
    ''' category, source and error code. Example: host gw1 and message Timeout give gw1: Timeout.
    ''' </summary>
    Private Function GetException(ByVal e As Exception) As Exception
        Dim oNSE As CNSException, sMessage As String
        If e.Message.Contains(msHost) Then
            sMessage = e.Message
        Else
            sMessage = msHost & ": " & e.Message
        End If
        If TypeOf e Is CNSException Then
            oNSE = DirectCast(e, CNSException)
            Return New CNSException(oNSE.ExceptionClass, oNSE.Category, oNSE.Source, _
                             oNSE.ErrorCode, sMessage, e)
        Else
            Return New Exception(sMessage, e)
        End If
    End Function
End Class
