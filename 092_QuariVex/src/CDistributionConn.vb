' Implements a client for a distribution server reached through a CConnection, covering logon,
' history, optionable history, multi-symbol and single quotes, option chains and bulk download of
' zipped update files. Each request builds a CBinaryData packet with numbered fields, queues and
' flushes it, then waits in GetInput for the next non-Noop packet; a reply of type enuReply
' carries an error code in field 1 and text in field 2. Most request kinds have a synchronous
' wrapper plus a Begin/End pair that runs the same internal routine on a worker thread and reports
' through a CNSAsyncResult subclass. Replies carry no request id and are taken strictly in order,
' so moDataSemaphore lets one history, quote or chain exchange run at a time, and moSyncLock
' guards the wait for input. Connect (or BeginConnect then EndConnect) must succeed before any
' request, because every request writes to moConnection.
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils
Imports VelnoMex.modUtilityMain

Public Class CDistributionConn

    ''' <summary>
    ''' Declared WithEvents so moConnection_FileReceiveProgress fires during file downloads; Connect
    ''' replaces it with a new object and Disconnect sets it to Nothing.
    ''' </summary>
    Dim WithEvents moConnection As CConnection
    ''' <summary>
    ''' Becomes True only in Login after the server accepts the logon; Disconnect, Logout and a
    ''' failed CheckConnection reset it, each inside SyncLock moConnectSemaphore.
    ''' </summary>
    Dim mbConnected As Boolean
    Dim msHost As String = ""
    Dim mnPort As Integer
    ''' <summary>
    ''' Wait limit used both for acquiring moDataSemaphore and for GetInput in history, quote, chain
    ''' and logon exchanges; BeginConnect forces it to 30 seconds.
    ''' </summary>
    Dim mnTimeout As TimeSpan
    ''' <summary>
    ''' Separate limit for the background file download, set by BeginDownloadQuoteFiles and read by
    ''' DownloadQuoteFilesThread.
    ''' </summary>
    Dim mnDownloadTimeout As TimeSpan
    Dim mnEODMode As modCommDataFeed.enuDataMode
    Dim msUser As String
    ''' <summary>
    ''' Server cookie sent in the logon packet (field 12); mnClientCookie is what the server hands
    ''' back and Logout sends again.
    ''' </summary>
    Dim mnSrvCookie As Integer
    Dim mnClientCookie As Integer
    ''' <summary>
    ''' One worker per request kind; starting a new Begin call of a kind stops and replaces the
    ''' previous worker of that kind first.
    ''' </summary>
    Dim moConnectThread As CThread
    Dim moHistThread As CThread
    Dim moOptionableHistThread As CThread
    Dim moQuoteThread As CThread
    ''' <summary>
    ''' Its writer lock is held by GetInput for the whole wait, so two threads never pull packets
    ''' off the connection at once.
    ''' </summary>
    Dim moSyncLock As New VelnoMex.CNSLock("", "Distribution Synchronization", 30000)
    Dim moDownloadThread As CThread
    ''' <summary>
    ''' The download worker is created without a state object, so the pending result is passed to it
    ''' through this field.
    ''' </summary>
    Dim moDownloadResult As CDownloadQuoteFilesResult
    ''' <summary>
    ''' Progress counters: total announced by the server, bytes of files already finished, and bytes
    ''' of the file in flight, which the progress event handler updates.
    ''' </summary>
    Dim mlTotalBytes As Long
    Dim mlTotalBytesReceived As Long
    Dim mlNumBytesReceived As Long
    ''' <summary>
    ''' Time of the last successful logon or connection check.
    ''' </summary>
    Dim mdLastUpdate As Date
    ''' <summary>
    ''' Used here only as the target object of SyncLock, guarding mbConnected and the moConnection
    ''' teardown; its own Wait/Release are not called in this class.
    ''' </summary>
    Dim moConnectSemaphore As New Threading.Semaphore(1, 1)
    ''' <summary>
    ''' Count of one: the synchronous wrappers and the history, quote and chain workers hold it for
    ''' a whole request/reply exchange so replies cannot be matched to the wrong request.
    ''' </summary>
    Dim moDataSemaphore As New Threading.Semaphore(1, 1)

    Public ReadOnly Property Host() As String
        Get
            Return msHost
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            Return mbConnected
        End Get
    End Property

    Public Function Connect(ByVal sHost As String, ByVal nPort As Integer, _
                             ByVal nEODMode As modCommDataFeed.enuDataMode, _
                             ByVal sUser As String, _
                             ByVal nTimeout As TimeSpan, _
                             ByVal nSrvCookie As Integer, _
                             ByVal bAbort As Boolean) As Boolean

        ' Any previous session is closed first so its socket and flags are not left behind when
        ' the fields below are overwritten.
        Disconnect(bAbort)

        Dim oConnInfo As System.Net.IPEndPoint
        Dim oIPAddress As System.Net.IPAddress
        ' A non-empty INI value overrides the caller's host, port and cookie; an empty one leaves
        ' the caller's arguments in effect.
        Dim sConnectInfo As String = modGeneral.LoadStringFromIni(gsOmniDataINI, "OmniData", "DistrSrv", "")

        If sConnectInfo.Length <> 0 Then
            ' The value is split at the first colon, e.g. "srv1:7000" gives host "srv1" and port
            ' 7000.
            msHost = sConnectInfo.Substring(0, sConnectInfo.IndexOf(":"))
            mnPort = Integer.Parse(sConnectInfo.Substring(sConnectInfo.IndexOf(":") + 1))
            ' With the INI override the server cookie is always this fixed constant, whatever the
            ' caller passed.
            mnSrvCookie = &H3ADE68B1
        Else
            msHost = sHost
            mnPort = nPort
            mnSrvCookie = nSrvCookie
        End If

        mnTimeout = nTimeout
        msUser = sUser
        mnEODMode = nEODMode

        ' A host starting with a digit is tried as a literal IP first; an empty host makes
        ' Chars(0) throw here.
        If Char.IsDigit(msHost.Chars(0)) Then
            Try
                oIPAddress = System.Net.IPAddress.Parse(msHost)
            Catch e As Exception
                ' Names that start with a digit but are not IP literals fail Parse and fall back
                ' to DNS; only the first resolved address is used.
                oIPAddress = System.Net.Dns.GetHostEntry(msHost).AddressList(0)
            End Try
        Else
            oIPAddress = System.Net.Dns.GetHostEntry(msHost).AddressList(0)
        End If
        oConnInfo = New System.Net.IPEndPoint(oIPAddress, mnPort)

        ' Disconnect above exits early when mbConnected is False, e.g. after a failed logon, so an
        ' old connection object can still exist here and is closed before being replaced.
        If moConnection IsNot Nothing Then moConnection.Disconnect()
        moConnection = New CConnection("", oConnInfo)
        moConnection.KeepAlive = True
        ' Connection-level timeout set independently of mnTimeout, which only governs the reply
        ' waits.
        moConnection.ConnectTimeout = 60
        moConnection.Connect()

        ' Login throws if the server rejects the logon, so returning True here means the session
        ' is logged on.
        Call Login()

        Return True
    End Function

    Public Sub Disconnect(ByVal bAbort As Boolean)
        Try
            SyncLock moConnectSemaphore
                ' Nothing to tear down when not logged on; Exit Sub inside SyncLock still releases
                ' the lock.
                If Not mbConnected Then Exit Sub
            End SyncLock

            ' When aborting, a running connect worker is stopped instead; only when there was none
            ' is a logout packet sent.
            If bAbort Then
                'NOTE:  AbortConnect() will return prior to the thread exiting
                If Not AbortConnect() Then
                    Call Logout()
                    ' The logout packet is only queued, so a one-second pause gives it time to go
                    ' out before the socket is closed below.
                    Threading.Thread.Sleep(1000)
                End If
            End If

            SyncLock moConnectSemaphore
                ' Runs under the same lock that guards mbConnected so CheckConnection and Logout
                ' never see a half-torn-down state.
                moConnection.Disconnect()
                moConnection = Nothing
                mbConnected = False
            End SyncLock

        Catch e As Exception
            ' Failures are logged but not rethrown, so callers such as Connect and the timeout
            ' path in GetInput continue after a disconnect error.
            modOTError.LogException(e, False)
        End Try

    End Sub

    ''' <summary>
    ''' Async result for BeginConnect; a failed connect is reported through its Exception, set by
    ''' ConnectThread.
    ''' </summary>
    Class CConnectResult
        Inherits CNSAsyncResult

        Public bSuccess As Boolean
        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
            MyBase.New(oState, oCallback)
        End Sub
    End Class

    ''' <summary>
    ''' Starts Connect on a worker; parameters are stored in the fields because ConnectThread reads
    ''' them from there rather than from its state object.
    ''' </summary>
    Public Function BeginConnect(ByVal sHost As String, ByVal nPort As Integer, _
                                 ByVal nEODMode As modCommDataFeed.enuDataMode, _
                                 ByVal sUser As String, _
                                 ByVal nSrvCookie As Integer, _
                                 ByVal oCallback As AsyncCallback, _
                                 ByVal oState As Object) As System.IAsyncResult

        Dim oResult As CConnectResult

        msHost = sHost
        mnPort = nPort
        mnEODMode = nEODMode
        msUser = sUser
        mnSrvCookie = nSrvCookie
        ' Background connects always use a 30-second reply timeout, unlike Connect which takes one
        ' from the caller.
        mnTimeout = TimeSpan.FromSeconds(30)

        ' A connect already in progress is stopped so only one worker uses moConnectThread.
        AbortConnect()

        moConnectThread = New CThread("", "Connect Distribution", AddressOf ConnectThread, True)
        oResult = New CConnectResult(oState, oCallback)
        ' The result object is the worker's state, so ConnectThread can set its Exception and
        ' signal it.
        CThreadPool.AddThread(moConnectThread, oResult)
        Return oResult
    End Function

    ''' <summary>
    ''' Must be called after BeginConnect; it waits for the worker, releases it from the pool and
    ''' surfaces any stored exception.
    ''' </summary>
    Public Sub EndConnect(ByVal oResult As System.IAsyncResult)
        ' The callback runs on the worker thread before completion is signalled, so calling End
        ' from inside the callback would wait on itself forever; the thread check skips the wait
        ' in that case.
        If moConnectThread IsNot Nothing AndAlso moConnectThread.Thread IsNot Threading.Thread.CurrentThread Then
            If Not oResult.IsCompleted Then oResult.AsyncWaitHandle.WaitOne()
            moConnectThread.StopThread()
        End If
        If moConnectThread IsNot Nothing Then
            CThreadPool.RemoveThread(moConnectThread)
            moConnectThread = Nothing
        End If
        ' Called last, so an exception stored by ConnectThread surfaces only after the worker has
        ' been removed from the pool.
        CType(oResult, CNSAsyncResult).CheckForError()
    End Sub

    ''' <summary>
    ''' Returns True when a connect worker was stopped and False (the default) when none was
    ''' running; Disconnect relies on this to decide whether to log out.
    ''' </summary>
    Public Function AbortConnect() As Boolean
        If moConnectThread IsNot Nothing Then
            moConnectThread.StopThread()
            moConnectThread = Nothing
            Return True
        End If
    End Function

    ''' <summary>
    ''' Carries the history request (symbol, dates) in and the parallel daily arrays out; after a
    ''' successful call each array holds nNumRecs entries.
    ''' </summary>
    Class CHistoryResult
        Inherits CNSAsyncResult
        Public sSymbol As String
        Public sCountry As String
        Public sExchange As String
        Public nType As enuSymbolType
        Public dStartDate As Date
        Public dEndDate As Date
        Public bReload As Boolean
        Public nNumRecs As Short
        Public adDate() As Date
        Public afOpen() As Single
        Public afHigh() As Single
        Public afLow() As Single
        Public afClose() As Single
        Public afVolume() As Single

        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date)
            MyBase.New(oState, oCallback)
            Me.sSymbol = sSymbol
            Me.sCountry = sCountry
            Me.sExchange = sExchange
            Me.nType = nType
            Me.dStartDate = dStartDate
            Me.dEndDate = dEndDate

        End Sub
    End Class

    ''' <summary>
    ''' Blocking variant: throws ApplicationException if another exchange holds moDataSemaphore past
    ''' mnTimeout, and returns True only when records came back.
    ''' </summary>
    Public Function GetHistory(ByVal sSymbol As String, _
                               ByVal sCountry As String, _
                               ByVal sExchange As String, _
                               ByVal nType As enuSymbolType, _
                               ByVal dStartDate As Date, _
                               ByVal dEndDate As Date, _
                               ByRef oHistResult As CHistoryResult) As Boolean

        ' The result is allocated after the wait, so on a timeout oHistResult keeps whatever the
        ' caller passed.
        If Not moDataSemaphore.WaitOne(mnTimeout, True) Then Throw New ApplicationException("Failed to update the history: Timeout.")
        oHistResult = New CHistoryResult(Nothing, Nothing, sSymbol, sCountry, sExchange, nType, dStartDate, dEndDate)
        Try
            Return GetHistoryInternal(oHistResult)
        Finally
            ' Released in Finally so a failed exchange does not block later requests.
            moDataSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' Starts GetHistoryInternal on a worker; the returned object must later be passed to
    ''' EndGetHistory.
    ''' </summary>
    Public Function BeginGetHistory(ByVal sSymbol As String, _
                                    ByVal sCountry As String, _
                                    ByVal sExchange As String, _
                                    ByVal nType As enuSymbolType, _
                                    ByVal dStartDate As Date, _
                                    ByVal dEndDate As Date, _
                                    ByVal oCallback As AsyncCallback, _
                                    ByVal oState As Object) As System.IAsyncResult
        Dim oResult As CHistoryResult

        ' A still-running history request is stopped so its reply cannot be consumed for this one.
        AbortGetHistory()
        oResult = New CHistoryResult(oState, oCallback, sSymbol, sCountry, sExchange, nType, dStartDate, dEndDate)

        moHistThread = New CThread("", "Get History", AddressOf HistoryThread, True)
        CThreadPool.AddThread(moHistThread, oResult)
        Return oResult
    End Function

    ''' <summary>
    ''' Waits unless called on the worker itself, surfaces any error, then returns the same object
    ''' cast to CHistoryResult.
    ''' </summary>
    Public Sub EndGetHistory(ByVal oResult As System.IAsyncResult, ByRef oHistResult As CHistoryResult)

        If moHistThread IsNot Nothing AndAlso moHistThread.Thread IsNot Threading.Thread.CurrentThread Then
            If Not oResult.IsCompleted Then oResult.AsyncWaitHandle.WaitOne()
            moHistThread.StopThread()
        End If

        CType(oResult, CNSAsyncResult).CheckForError()
        ' The result is the object Begin returned, so the arrays are those filled by
        ' GetHistoryInternal.
        oHistResult = CType(oResult, CHistoryResult)

        If moHistThread IsNot Nothing Then
            CThreadPool.RemoveThread(moHistThread)
            moHistThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stops the worker without signalling the result, so a caller already waiting in EndGetHistory
    ''' is not released by this call.
    ''' </summary>
    Public Sub AbortGetHistory()
        If moHistThread IsNot Nothing Then
            moHistThread.StopThread()
            moHistThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Holds one TypeOptionableHistoryRecord per day in atHistory plus the server's reload flag.
    ''' </summary>
    Class COptionableHistoryResult
        Inherits CNSAsyncResult
        Public bReload As Boolean
        Public nNumRecs As Integer
        Public atHistory() As TypeOptionableHistoryRecord

        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
            MyBase.New(oState, oCallback)
        End Sub
    End Class

    ''' <summary>
    ''' Blocking variant; returns True only when records came back and throws on a semaphore timeout
    ''' or a server error other than missing data.
    ''' </summary>
    Public Function GetOptionableHistory(ByVal sSymbol As String, _
                                         ByVal sCountry As String, _
                                         ByVal sExchange As String, _
                                         ByVal nType As enuSymbolType, _
                                         ByVal dStartDate As Date, _
                                         ByVal dEndDate As Date, _
                                         ByRef oHistory As COptionableHistoryResult) As Boolean

        ' Allocated before the wait, so the caller receives an empty result object even when the
        ' semaphore times out.
        oHistory = New COptionableHistoryResult(Nothing, Nothing)

        If Not moDataSemaphore.WaitOne(mnTimeout, True) Then Throw New ApplicationException("Failed to update the history: Timeout.")
        Try
            Return GetOptionableHistoryInternal(sSymbol, sCountry, sExchange, nType, dStartDate, dEndDate, oHistory)
        Finally
            moDataSemaphore.Release()
        End Try

    End Function

    ''' <summary>
    ''' Parameters travel to the worker as an Object array whose index 6 is the result;
    ''' OptionableHistoryThread unpacks them by position.
    ''' </summary>
    Public Function BeginGetOptionableHistory(ByVal sSymbol As String, _
                                              ByVal sCountry As String, _
                                              ByVal sExchange As String, _
                                              ByVal nType As enuSymbolType, _
                                              ByVal dStartDate As Date, _
                                              ByVal dEndDate As Date, _
                                              ByVal oCallback As AsyncCallback, _
                                              ByVal oState As Object) As System.IAsyncResult

        Dim oHistResult As New COptionableHistoryResult(oState, oCallback)
        Dim oParams() As Object = New Object() {sSymbol, sCountry, sExchange, nType, dStartDate, dEndDate, oHistResult}
        ' Called after building the parameters but before creating the worker, so the previous
        ' optionable-history worker is stopped first.
        AbortGetOptionableHistory()

        moOptionableHistThread = New CThread("", "Get OptionableHistory", AddressOf OptionableHistoryThread, True)
        CThreadPool.AddThread(moOptionableHistThread, oParams)
        Return oHistResult
    End Function

    ''' <summary>
    ''' Same wait and error-surfacing sequence as EndGetHistory, for the optionable-history worker.
    ''' </summary>
    Public Sub EndGetOptionableHistory(ByVal oResult As System.IAsyncResult, ByRef oHistResult As COptionableHistoryResult)

        If moOptionableHistThread IsNot Nothing AndAlso moOptionableHistThread.Thread IsNot Threading.Thread.CurrentThread Then
            If Not oResult.IsCompleted Then oResult.AsyncWaitHandle.WaitOne()
            moOptionableHistThread.StopThread()
        End If

        CType(oResult, CNSAsyncResult).CheckForError()
        oHistResult = CType(oResult, COptionableHistoryResult)

        If moOptionableHistThread IsNot Nothing Then
            CThreadPool.RemoveThread(moOptionableHistThread)
            moOptionableHistThread = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Stops and forgets the optionable-history worker without completing its result.
    ''' </summary>
    Public Sub AbortGetOptionableHistory()
        If moOptionableHistThread IsNot Nothing Then
            moOptionableHistThread.StopThread()
            moOptionableHistThread = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Parallel arrays indexed by position in the request: element i of every array belongs to
    ''' asSymbol(i).
    ''' </summary>
    Class CMultiQuoteResult
        Inherits CNSAsyncResult
        Public dQuoteDate As Date
        Public nNumSymbols As Integer
        Public asSymbol() As String
        Public asCountry() As String
        Public asExchange() As String
        Public anType() As enuSymbolType
        Public afOpen() As Single
        Public afHigh() As Single
        Public afLow() As Single
        Public afClose() As Single
        Public afVolume() As Single
        Public afBid() As Single
        Public afAsk() As Single
        Public abSuccess() As Boolean

        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback, _
                        ByVal dQuoteDate As Date, ByVal nNumSymbols As Integer, _
                        ByVal asSymbol() As String, ByVal asCountry() As String, _
                        ByVal asExchange() As String, ByVal anType() As enuSymbolType)

            MyBase.New(oState, oCallback)
            Me.dQuoteDate = dQuoteDate
            Me.nNumSymbols = nNumSymbols
            Me.asSymbol = asSymbol
            Me.asCountry = asCountry
            Me.asExchange = asExchange
            Me.anType = anType
            ' Output arrays are pre-sized so the result is usable even if the reply omits fields;
            ' with nNumSymbols 3 they have indexes 0 to 2, and with 0 they are empty.
            ReDim abSuccess(nNumSymbols - 1)
            ReDim afOpen(nNumSymbols - 1)
            ReDim afHigh(nNumSymbols - 1)
            ReDim afLow(nNumSymbols - 1)
            ReDim afClose(nNumSymbols - 1)
            ReDim afBid(nNumSymbols - 1)
            ReDim afAsk(nNumSymbols - 1)
            ReDim afVolume(nNumSymbols - 1)
        End Sub

    End Class

    ''' <summary>
    ''' Filled by GetQuoteDirect; bSuccess is False when the server reports no data for the symbol.
    ''' </summary>
    Class CSingleQuoteResult
        Inherits CNSAsyncResult
        Public bSuccess As Boolean
        Public fOpen As Single
        Public fHigh As Single
        Public fLow As Single
        Public fClose As Single
        Public fVolume As Single
        Public fOpenInt As Single
        Public fBid As Single
        Public fAsk As Single

        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
            MyBase.New(oState, oCallback)
        End Sub
    End Class

    ''' <summary>
    ''' Per-contract parallel arrays of length nNumOptions plus chain-wide call/put volatility
    ''' parameters, underlying price and interest rate.
    ''' </summary>
    Class COptionChainResult
        Inherits CNSAsyncResult
        Public nNumOptions As Integer
        Public dMarketDate As Date
        Public dLastUpdated As Date
        Public asSymbols() As String
        Public anUnits() As Short
        Public afBid() As Single
        Public afAsk() As Single
        Public afOpen() As Single
        Public afHigh() As Single
        Public afLow() As Single
        Public afLast() As Single
        Public afPrevClose() As Single
        Public afVolume() As Single
        Public afPrevVolume() As Single
        Public afOpenInt() As Single
        Public afIV() As Single
        Public afDelta() As Single
        Public afGamma() As Single
        Public afTheta() As Single
        Public afVega() As Single
        Public adPriceDate() As Date
        Public CallParams As TypeIVParamsDouble
        Public PutParams As TypeIVParamsDouble
        Public fUnderlyingPrice As Single
        Public fInterestRate As Single

        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback)
            MyBase.New(oState, oCallback)
        End Sub
    End Class

    ''' <summary>
    ''' Blocking multi-symbol quote; returns True when at least one symbol was quoted successfully.
    ''' </summary>
    Public Function GetQuote(ByVal asSymbol() As String, _
                             ByVal asCountry() As String, _
                             ByVal asExchange() As String, _
                             ByVal anType() As enuSymbolType, _
                             ByVal nNumSymbols As Integer, _
                             ByVal dQuoteDate As Date, _
                             ByRef oQuote As CMultiQuoteResult) As Boolean
        ' The result is allocated before the wait, so oQuote is set even when the semaphore times
        ' out.
        oQuote = New CMultiQuoteResult(Nothing, Nothing, dQuoteDate, nNumSymbols, asSymbol, asCountry, asExchange, anType)


        If Not moDataSemaphore.WaitOne(mnTimeout, True) Then Throw New ApplicationException("Failed to update the history: Timeout.")
        Try
            Return GetQuotesInternal(oQuote)
        Finally
            moDataSemaphore.Release()
        End Try

    End Function

    ''' <summary>
    ''' Starts the quote exchange on a worker; any earlier quote worker is stopped first.
    ''' </summary>
    Public Function BeginGetQuote(ByVal asSymbol() As String, _
                                  ByVal asCountry() As String, _
                                  ByVal asExchange() As String, _
                                  ByVal anType() As enuSymbolType, _
                                  ByVal nNumSymbols As Integer, _
                                  ByVal dQuoteDate As Date, _
                                  ByVal oCallback As System.AsyncCallback, _
                                  ByVal oState As Object) As System.IAsyncResult
        Dim oResult As CMultiQuoteResult

        AbortGetQuote()

        oResult = New CMultiQuoteResult(oState, oCallback, dQuoteDate, nNumSymbols, _
                                        asSymbol, asCountry, asExchange, anType)
        moQuoteThread = New CThread("", "Get Quote", AddressOf QuoteThread, True)
        CThreadPool.AddThread(moQuoteThread, oResult)

        Return oResult

    End Function

    ''' <summary>
    ''' Same wait, error check and cleanup sequence as the other End methods, for the quote worker.
    ''' </summary>
    Public Sub EndGetQuote(ByVal oResult As System.IAsyncResult, ByRef oQuoteResult As CMultiQuoteResult)
        If moQuoteThread IsNot Nothing AndAlso moQuoteThread.Thread IsNot Threading.Thread.CurrentThread Then
            If Not oResult.IsCompleted Then oResult.AsyncWaitHandle.WaitOne()
            moQuoteThread.StopThread()
        End If

        CType(oResult, CNSAsyncResult).CheckForError()
        oQuoteResult = CType(oResult, CMultiQuoteResult)
        If moQuoteThread IsNot Nothing Then
            CThreadPool.RemoveThread(moQuoteThread)
            moQuoteThread = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Stops and forgets the quote worker without completing its result.
    ''' </summary>
    Public Sub AbortGetQuote()
        If moQuoteThread IsNot Nothing Then
            moQuoteThread.StopThread()
            moQuoteThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Get the Option Chain from the distribution server
    ''' </summary>
    ''' <param name="sSymbol">Symbol</param>
    ''' <param name="sCountry">Country</param>
    ''' <param name="sExchange">Exchange</param>
    ''' <param name="nSymbolType">Symbol Type</param>
    ''' <param name="dMarketDate">Market Date</param>
    ''' <param name="dLastUpdated">Last Updated</param>
    Friend Function DownloadOptionChain(ByVal sSymbol As String, _
                                        ByVal sCountry As String, ByVal sExchange As String, _
                                        ByVal nSymbolType As enuSymbolType, _
                                        ByRef dMarketDate As Date, _
                                        ByRef dLastUpdated As Date, _
                                        ByRef tCallParams As TypeIVParamsDouble, _
                                        ByRef tPutParams As TypeIVParamsDouble, _
                                        ByRef fUnderlyingPrice As Single, _
                                        ByRef fInterestRate As Single) As IList(Of IOptionContract)

        ' Option-chain exchanges use the same reply timeout as the other data requests.
        Dim lTimeout As TimeSpan = mnTimeout

        Dim oOptionChainResult As New COptionChainResult(Nothing, Nothing)
        Dim aoOptions As List(Of IOptionContract)
        Dim oContract As COptionContract
        ' The server is asked for the vendor form of the symbol, while the returned contracts are
        ' tagged with the caller's original symbol.
        Dim sSym As String = VendorSymbol(sSymbol, sExchange, nSymbolType)
        If Not moDataSemaphore.WaitOne(lTimeout, True) Then Throw New ApplicationException("Failed to retried the option's chain: Timeout.")
        Try
            ' The ByRef dates go out as request values and are overwritten with the server's
            ' values below.
            GetOptionChain(sSym, sCountry, sExchange, nSymbolType, dMarketDate, dLastUpdated, oOptionChainResult)
        Finally
            moDataSemaphore.Release()
        End Try
        ' No chain (no data, invalid symbol or an empty reply) yields an empty list, and the ByRef
        ' outputs keep their request values.
        If oOptionChainResult.nNumOptions = 0 Then
            Return New List(Of IOptionContract) 'no option chain
        End If

        ' Pre-sized to the option count so adding the contracts does not grow the list.
        aoOptions = New List(Of IOptionContract)(oOptionChainResult.nNumOptions)
        Dim i As Integer
        With oOptionChainResult
            ' Chain-wide values are copied out only on the non-empty path; they are left at
            ' defaults when the reply had no parameter block.
            tCallParams = .CallParams
            tPutParams = .PutParams

            dLastUpdated = .dLastUpdated
            dMarketDate = .dMarketDate
            fInterestRate = .fInterestRate
            fUnderlyingPrice = .fUnderlyingPrice

            'Return contracts information
            For i = 0 To oOptionChainResult.nNumOptions - 1
                ' Each contract gets its own option symbol and the caller's underlying symbol.
                oContract = New COptionContract(.asSymbols(i), sSymbol)

                oContract.SetData(.anUnits(i), .afBid(i), .afAsk(i), .afOpen(i), _
                                  .afHigh(i), .afLow(i), .afLast(i), .afPrevClose(i), _
                                  .afVolume(i), .afPrevVolume(i), _
                                  .afOpenInt(i), .afIV(i), .afDelta(i), .afGamma(i), _
                                  .afTheta(i), .afVega(i), .adPriceDate(i))

                aoOptions.Add(oContract)
            Next i
        End With
        Return aoOptions

    End Function

    ''' <summary>
    ''' Synchronous helper that unwraps GetOptionableHistory into ByRef outputs, which stay
    ''' unchanged when it returns False.
    ''' </summary>
    Friend Function DownloadOptionableHistory(ByVal sSymbol As String, _
                              ByVal sCountry As String, ByVal sExchange As String, _
                              ByVal nSymbolType As enuSymbolType, _
                              ByVal dStartDate As Date, _
                              ByVal dEndDate As Date, _
                              ByRef nNumRecs As Integer, _
                              ByRef atHistory() As TypeOptionableHistoryRecord) As Boolean

        Dim oHistory As COptionableHistoryResult = Nothing

        ' Timeouts and server errors other than missing data propagate as exceptions instead of a
        ' False return.
        If GetOptionableHistory(sSymbol, sCountry, sExchange, nSymbolType, dStartDate, dEndDate, oHistory) = False Then
            Return False
        Else
            With oHistory
                nNumRecs = .nNumRecs
                atHistory = .atHistory
            End With
            Return True
        End If

    End Function

    ''' <summary>
    ''' Queued on the .NET thread pool rather than a CThread, so no handle is kept, nothing can
    ''' abort it, and several chain requests may be queued at once, serializing on moDataSemaphore.
    ''' </summary>
    Public Function BeginGetOptionChain(ByVal sSymbol As String, _
                                        ByVal sCountry As String, ByVal sExchange As String, _
                                         ByVal nType As enuSymbolType, _
                                         ByVal dMarketDate As Date, ByVal dLastUpdated As Date, _
                                         ByVal oCallback As AsyncCallback, _
                                         ByVal oState As Object) As System.IAsyncResult
        Dim oResult As New COptionChainResult(oState, oCallback)

        ' Index 6 holds the result; OptionChainThread reads the parameters back by these
        ' positions.
        Dim oParams() As Object = New Object() {sSymbol, sCountry, sExchange, nType, _
                                                dMarketDate, dLastUpdated, oResult}

        Threading.ThreadPool.QueueUserWorkItem(AddressOf OptionChainThread, oParams)
        Return oResult

    End Function

    Public Sub EndGetOptionChain(ByVal oResult As System.IAsyncResult, ByRef oOptionChainResult As COptionChainResult)

        'NOTE:  No thread to terminate because using thread pool
        If Not oResult.IsCompleted Then oResult.AsyncWaitHandle.WaitOne()
        ' Any exception stored by OptionChainThread surfaces here.
        CType(oResult, CNSAsyncResult).CheckForError()
        oOptionChainResult = CType(oResult, COptionChainResult)

    End Sub

    ''' <summary>
    ''' Blocking download of update files for one symbol type; the country sent is always "US", and
    ''' the exchange runs on the caller's thread without taking moDataSemaphore.
    ''' </summary>
    Public Sub DownloadQuoteFiles(ByVal nSymbolType As enuSymbolType, _
                                 ByVal bData As Boolean, _
                                 ByVal dLastCompleteDate As Date, _
                                 ByVal dLastUpdatedDate As Date, _
                                 ByVal dFundamentalsDate As Date, _
                                 ByVal dFundamentalsLastUpdated As Date, _
                                 ByVal dFundamentalsHistoryLastUpdated As Date, _
                                 ByVal dSplitsDownloadDate As Date, _
                                 ByVal colSubscriptions As CSubscriptionCollection, _
                                 ByVal nNumFilesRequest As Integer, _
                                 ByVal adDateRecorded() As Date, _
                                 ByVal asFileNamesRequest() As String, _
                                 ByVal anFileTypesRequest() As modPrilaVikStorage.enuFileType, _
                                 ByVal asReasonsRequest() As String, _
                                 ByVal sPath As String, _
                                 ByVal sDBVersion As String, _
                                 ByVal sOSVersion As String, _
                                 ByVal dDataCDDate As Date, _
                                 ByVal bOmniDataCDInstalled As Boolean, _
                                 ByVal bOmniDataFeedSelected As Boolean, _
                                 ByVal nTimeout As TimeSpan, _
                                 ByVal bDownloadPremiumSubscriptions As Boolean, _
                                 ByVal bDownloadCurrentFundamentals As Boolean, _
                                 ByVal bDownloadHistoricalFundamentals As Boolean, _
                                 ByVal bDownloadOptionsModelingData As Boolean, _
                                 ByRef oResult As CDownloadQuoteFilesResult)

        oResult = New CDownloadQuoteFilesResult(Nothing, Nothing, "US", nSymbolType, bData, dLastCompleteDate, dLastUpdatedDate, _
                                                dFundamentalsDate, dFundamentalsLastUpdated, _
                                                dFundamentalsHistoryLastUpdated, dSplitsDownloadDate, _
                                                colSubscriptions, nNumFilesRequest, adDateRecorded, _
                                                asFileNamesRequest, anFileTypesRequest, asReasonsRequest, _
                                                sPath, sDBVersion, sOSVersion, dDataCDDate, bOmniDataCDInstalled, _
                                                bOmniDataFeedSelected, bDownloadPremiumSubscriptions, _
                                                bDownloadCurrentFundamentals, bDownloadHistoricalFundamentals, _
                                                bDownloadOptionsModelingData)
        ' The same routine the background download runs; results, updated dates and the
        ' subscription list end up in oResult.
        DownloadQuoteFilesInternal(nTimeout, oResult)
    End Sub

    ''' <summary>
    ''' Background version of DownloadQuoteFiles taking an explicit country; the returned object
    ''' must be passed to EndDownloadQuoteFiles.
    ''' </summary>
    Public Function BeginDownloadQuoteFiles(ByVal sCountry As String, _
                                            ByVal nSymbolType As enuSymbolType, _
                                            ByVal bData As Boolean, _
                                            ByVal dLastCompleteDate As Date, _
                                            ByVal dLastUpdatedDate As Date, _
                                            ByVal dFundamentalsDate As Date, _
                                            ByVal dFundamentalsLastUpdated As Date, _
                                            ByVal dFundamentalsHistoryLastUpdated As Date, _
                                            ByVal dSplitsDownloadDate As Date, _
                                            ByVal colSubscriptions As CSubscriptionCollection, _
                                            ByVal nNumFilesRequest As Integer, _
                                            ByVal adDateRecorded() As Date, _
                                            ByVal asFileNamesRequest() As String, _
                                            ByVal anFileTypesRequest() As modPrilaVikStorage.enuFileType, _
                                            ByVal asReasonsRequest() As String, _
                                            ByVal sPath As String, _
                                            ByVal sDBVersion As String, _
                                            ByVal sOSVersion As String, _
                                            ByVal dDataCDDate As Date, _
                                            ByVal bOmniDataCDInstalled As Boolean, _
                                            ByVal bOmniDataFeedSelected As Boolean, _
                                            ByVal nTimeout As TimeSpan, _
                                            ByVal bDownloadPremiumSubscriptions As Boolean, _
                                            ByVal bDownloadCurrentFundamentals As Boolean, _
                                            ByVal bDownloadHistoricalFundamentals As Boolean, _
                                            ByVal bDownloadOptionsModelingData As Boolean, _
                                            ByVal oCallback As AsyncCallback, _
                                            ByVal oState As Object) As System.IAsyncResult

        ' A running download is stopped and its pending result dropped before the new one is
        ' stored.
        AbortDownloadQuoteFiles()
        mnDownloadTimeout = nTimeout
        moDownloadResult = New CDownloadQuoteFilesResult(oState, oCallback, sCountry, nSymbolType, bData, dLastCompleteDate, dLastUpdatedDate, _
                                                         dFundamentalsDate, dFundamentalsLastUpdated, _
                                                         dFundamentalsHistoryLastUpdated, dSplitsDownloadDate, _
                                                         colSubscriptions, nNumFilesRequest, adDateRecorded, _
                                                         asFileNamesRequest, anFileTypesRequest, asReasonsRequest, _
                                                         sPath, sDBVersion, sOSVersion, dDataCDDate, bOmniDataCDInstalled, _
                                                         bOmniDataFeedSelected, bDownloadPremiumSubscriptions, _
                                                         bDownloadCurrentFundamentals, bDownloadHistoricalFundamentals, _
                                                         bDownloadOptionsModelingData)
        ' The worker is created without a state object and picks up moDownloadResult when it
        ' starts.
        moDownloadThread = New CThread("", "Download Quote Files", AddressOf DownloadQuoteFilesThread, False)
        CThreadPool.AddThread(moDownloadThread)
        Return moDownloadResult
    End Function

    ''' <summary>
    ''' Waits for the download while keeping the UI message loop running, then surfaces any error
    ''' and clears the download state.
    ''' </summary>
    Public Sub EndDownloadQuoteFiles(ByVal oResult As System.IAsyncResult, ByRef oDownloadResult As CDownloadQuoteFilesResult)
        Dim bDone As Boolean

        If moDownloadThread IsNot Nothing AndAlso moDownloadThread.Thread IsNot Threading.Thread.CurrentThread Then
            While Not bDone
                ' A 10 ms wait followed by DoEvents keeps the window responsive during a long
                ' download instead of blocking the UI thread.
                bDone = oResult.AsyncWaitHandle.WaitOne(10, False)
                Windows.Forms.Application.DoEvents()
            End While
        End If

        CType(oResult, CNSAsyncResult).CheckForError()
        oDownloadResult = CType(oResult, CDownloadQuoteFilesResult)
        If moDownloadThread IsNot Nothing Then
            CThreadPool.RemoveThread(moDownloadThread)
            moDownloadThread = Nothing
        End If
        ' Cleared so a later DownloadQuoteFilesThread start cannot reuse a finished result.
        moDownloadResult = Nothing
    End Sub

    ''' <summary>
    ''' Holds the download request and, after a successful download, the server's quote and
    ''' fundamentals dates and subscription list, plus the number of files received.
    ''' </summary>
    Class CDownloadQuoteFilesResult
        Inherits CNSAsyncResult
        Public sCountry As String      '2-letter ISO (e.g. FR, US, UK, etc) string for the particular country
        Public nSymbolType As enuSymbolType
        Public bData As Boolean
        Public dQuotesCompleteDate As Date
        Public dQuotesLastUpdated As Date
        Public dFundamentalsDate As Date
        Public dFundamentalsLastUpdated As Date
        Public dFundamentalsHistoryLastUpdated As Date
        Public dSplitsDownloadDate As Date
        Public colSubscriptions As CSubscriptionCollection
        Public nNumFilesRequest As Integer
        Public adDateRecorded() As Date
        Public asFileNamesRequest() As String
        Public anFileTypesRequest() As modPrilaVikStorage.enuFileType
        Public asReasonsRequest() As String
        Public lFileSize As Long
        Public lBytesTransfered As Long
        Public sPath As String
        Public sDBVersion As String
        Public sOSVersion As String
        Public dDataCDDate As Date
        Public bOmniDataInstalled As Boolean
        Public bOmniDataFeedSelected As Boolean
        Public nNumFiles As Integer
        Public asFileName() As String
        Public bDownloadPremiumSubscriptions As Boolean
        Public bDownloadCurrentFundamentals As Boolean
        Public bDownloadHistoricalFundamentals As Boolean
        Public bDownloadOptionsModelingData As Boolean

        ''' <summary>
        ''' dLastCompletedDate and dLastUpdatedDate are stored as dQuotesCompleteDate and
        ''' dQuotesLastUpdated; lFileSize, lBytesTransfered, nNumFiles and asFileName are not set
        ''' here.
        ''' </summary>
        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bData As Boolean, _
                       ByVal dLastCompletedDate As Date, ByVal dLastUpdatedDate As Date, _
                       ByVal dFundamentalsDate As Date, ByVal dFundamentalsLastUpdated As Date, _
                       ByVal dFundamentalsHistoryLastUpdated As Date, ByVal dSplitsDownloadDate As Date, _
                       ByVal colSubscriptions As CSubscriptionCollection, _
                       ByVal nNumFilesRequest As Integer, _
                       ByVal adDateRecorded() As Date, _
                       ByVal asFileNamesRequest() As String, _
                       ByVal anFileTypesRequest() As modPrilaVikStorage.enuFileType, _
                       ByVal asReasonRequest() As String, _
                       ByVal sPath As String, ByVal sDBVersion As String, ByVal sOSVersion As String, ByVal dDataCDDate As Date, ByVal bOmniDataCDInstalled As Boolean, _
                       ByVal bOmniDataFeedSelected As Boolean, ByVal bDownloadPremiumSubscriptions As Boolean, _
                       ByVal bDownloadCurrentFundamentals As Boolean, ByVal bDownloadHistoricalFundamentals As Boolean, ByVal bDownloadOptionsModelingData As Boolean)
            MyBase.New(oState, oCallback)
            Me.sCountry = sCountry
            Me.nSymbolType = nSymbolType
            Me.bData = bData
            Me.dQuotesCompleteDate = dLastCompletedDate
            Me.dQuotesLastUpdated = dLastUpdatedDate
            Me.dFundamentalsDate = dFundamentalsDate
            Me.dFundamentalsLastUpdated = dFundamentalsLastUpdated
            Me.dFundamentalsHistoryLastUpdated = dFundamentalsHistoryLastUpdated
            ' The caller's collection is stored by reference, so when files are available the
            ' download clears and refills the caller's own collection.
            Me.colSubscriptions = colSubscriptions
            Me.nNumFilesRequest = nNumFilesRequest
            Me.adDateRecorded = adDateRecorded
            Me.asFileNamesRequest = asFileNamesRequest
            Me.anFileTypesRequest = anFileTypesRequest
            Me.asReasonsRequest = asReasonRequest
            Me.sPath = sPath
            Me.sDBVersion = sDBVersion
            Me.sOSVersion = sOSVersion
            Me.dDataCDDate = dDataCDDate
            Me.bOmniDataInstalled = bOmniDataCDInstalled
            Me.bOmniDataFeedSelected = bOmniDataFeedSelected
            Me.dSplitsDownloadDate = dSplitsDownloadDate
            Me.bDownloadPremiumSubscriptions = bDownloadPremiumSubscriptions
            Me.bDownloadCurrentFundamentals = bDownloadCurrentFundamentals
            Me.bDownloadHistoricalFundamentals = bDownloadHistoricalFundamentals
            Me.bDownloadOptionsModelingData = bDownloadOptionsModelingData
        End Sub

    End Class

    ''' <summary>
    ''' Clearing moDownloadResult also makes a download worker that has not yet started exit without
    ''' doing anything.
    ''' </summary>
    Public Sub AbortDownloadQuoteFiles()
        If moDownloadThread IsNot Nothing Then
            moDownloadThread.StopThread()
            moDownloadThread = Nothing
        End If
        moDownloadResult = Nothing
    End Sub

    ''' <summary>
    ''' Confirms the session with a query packet; throws if not logged on, if the socket dropped, or
    ''' if nothing comes back within 10 seconds.
    ''' </summary>
    Public Sub CheckConnection(ByVal nTimeout As Integer)
        Dim oQueryPacket As CBinaryData
        Dim oResult As CBinaryData = Nothing
        Dim lTimeout As TimeSpan = TimeSpan.FromSeconds(nTimeout)

        ' Both flags are checked under the lock; a dropped socket also clears mbConnected so later
        ' callers fail fast.
        SyncLock moConnectSemaphore
            If Not mbConnected Then Throw GetException(New CNSException(enuNSError.enuNotConnected, "Distribution server not connected."))
            If Not moConnection.Connected Then
                mbConnected = False
                Throw GetException(New CNSException(enuNSError.enuInternetError, "Connection to distribution server lost."))
            End If
        End SyncLock

        oQueryPacket = New CBinaryData
        oQueryPacket.Type = modCommDataFeed.enuDataCommand.enuQuery
        ' The query carries the current time in field 1.
        oQueryPacket.SetDate(1, Now)
        Try
            moConnection.QueueOutput(oQueryPacket)
            ' The reply is only peeked, so a packet that is not a Noop stays buffered for the next
            ' GetInput.
            PeekInput(moConnection, TimeSpan.FromSeconds(10), oResult)

            ' Only a Noop answer is consumed here; without this the Noop would stay at the head of
            ' the input buffer.
            If oResult IsNot Nothing AndAlso oResult.Type = modCommDataFeed.enuDataCommand.enuNoop Then moConnection.Consume(oResult.Length)

            mdLastUpdate = Now

        Catch e As Exception

            ' Any failure in the exchange marks the session disconnected before the wrapped
            ' exception is thrown.
            SyncLock moConnectSemaphore
                mbConnected = False
            End SyncLock
            Throw New CNSException("Failed to Communicate with the Distribution Server", e)
        End Try

    End Sub

    ''' <summary>
    ''' Worker body for BeginConnect: runs Connect with the stored fields and records any failure in
    ''' the result.
    ''' </summary>
    Protected Sub ConnectThread(ByVal oState As Object)
        Dim oResult As CConnectResult = CType(oState, CConnectResult)

        Try
            ' Passing False keeps Disconnect from calling AbortConnect, which would stop this very
            ' thread.
            Connect(msHost, mnPort, mnEODMode, msUser, mnTimeout, mnSrvCookie, False)

        Catch e As Threading.ThreadAbortException
            ' ignore it

        Catch e As Exception
            LogException(e, False)
            oResult.Exception = e
        End Try
        ' A ThreadAbortException is re-raised by the runtime at the end of its Catch, so on an
        ' abort these lines are not reached.
        oResult.InvokeCallback()
        oResult.SignalCompletion()
    End Sub

    ''' <summary>
    ''' Sends the logon packet and waits for the server's verdict; on success stores the client
    ''' cookie and sets mbConnected.
    ''' </summary>
    Private Sub Login()
        Dim nError As enuNSError
        Dim oData As New CBinaryData
        Dim oReply As CBinaryData = Nothing

        With oData
            .Type = modCommDataFeed.enuDataCommand.enuLogon
            .SetInt(12, mnSrvCookie)
            ' The user name is passed through EncryptTripleDES and sent as a byte array; product
            ' and version strings identify the client.
            .SetByteArray(1, EncryptTripleDES(msUser))
            .SetString(3, GetProductName)
            .SetString(4, GetEXEVersion)
            .SetString(6, GetAssemblyVersion)
            ' The data mode selects which kind of session the server opens; it also appears in the
            ' log and error text.
            .SetByte(21, mnEODMode)
            .SetString(5, modCommDataFeed.OMNIDATA_PROTOCOL_VERSION.ToString)
        End With

        'Logon
        moConnection.QueueOutput(oData)
        ' Uses the connect worker as the sleeping thread; from a synchronous Connect that field
        ' may be Nothing, in which case GetInput sleeps the current thread.
        GetInput(moConnection, mnTimeout, moConnectThread, oReply)
        ' The logon reply carries its error code in byte field 20, unlike the generic error reply
        ' which uses field 1.
        nError = CType(oReply.GetByte(20), enuNSError)
        If nError = enuNSError.enuNoError Then
            ' Saved for Logout, which must echo it back to the server.
            mnClientCookie = oReply.GetInt(8)
            Log("{0}: Successfully connected to the Distribution server ({1}).", mnEODMode, msHost)
            mdLastUpdate = Now
            SyncLock moConnectSemaphore
                mbConnected = True
            End SyncLock
        Else
            ' The numeric mode and the decoded error text go into the message, wrapped with the
            ' host name by GetException.
            Throw (GetException(New CNSException(nError, String.Format("Logon into Distribution server (Mode={0}) failed: {1}", CInt(mnEODMode), CNSException.ErrorCodeToString(nError)))))
        End If

    End Sub

    ''' <summary>
    ''' Queues the logout packet and clears mbConnected without waiting for any reply.
    ''' </summary>
    Private Sub Logout()
        Dim oData As New CBinaryData

        oData.Type = modCommDataFeed.enuDataCommand.enuLogout
        oData.SetInt(1, mnClientCookie)
        SyncLock moConnectSemaphore
            moConnection.QueueOutput(oData)
            mbConnected = False
        End SyncLock

    End Sub

    ''' <summary>
    ''' Worker body for BeginGetQuote; a semaphore timeout or server error is stored in the result
    ''' rather than thrown.
    ''' </summary>
    Protected Sub QuoteThread(ByVal oState As Object)
        Dim oQuote As CMultiQuoteResult = CType(oState, CMultiQuoteResult)

        Try
            If Not moDataSemaphore.WaitOne(mnTimeout, True) Then Throw New ApplicationException("Failed to get quotes: Timeout.")
            Try
                Call GetQuotesInternal(oQuote)
            Finally
                moDataSemaphore.Release()
            End Try

        Catch e As Threading.ThreadAbortException
            ' ignore it

        Catch e As Exception
            LogException(e, False)
            oQuote.Exception = e
        End Try
        ' The callback runs before completion is signalled, on this worker thread.
        oQuote.InvokeCallback()
        oQuote.SignalCompletion()
    End Sub

    ''' <summary>
    ''' Returns True when any symbol in the batch succeeded, e.g. flags False, True, False give
    ''' True; zero symbols give False.
    ''' </summary>
    Friend Function GetQuotesInternal(ByRef oQuote As CMultiQuoteResult) As Boolean
        Dim i As Integer

        GetMultiQuotes(oQuote)
        For i = 0 To oQuote.nNumSymbols - 1
            ' Accumulates with Or starting from the function's default False.
            GetQuotesInternal = GetQuotesInternal Or oQuote.abSuccess(i)
        Next i
    End Function

    ''' <summary>
    ''' Single-symbol quote sent straight to the server without taking moDataSemaphore, so it must
    ''' not overlap another exchange; oQuote must already exist.
    ''' </summary>
    Public Sub GetQuoteDirect(ByVal sSymbol As String, _
                              ByVal sCountry As String, _
                              ByVal sExchange As String, _
                              ByVal nSymbolType As enuSymbolType, _
                              ByVal dQuoteDate As Date, _
                              ByRef oQuote As CSingleQuoteResult)
        Dim n As Integer
        Dim oOutput As New CBinaryData
        Dim oInput As CBinaryData = Nothing
        Dim nError As enuNSError
        Dim sError As String
        Dim sErrSymbol As String

        oQuote.bSuccess = False
        With oOutput
            .Type = modCommDataFeed.enuDataCommand.enuQuote
            .SetString(1, sSymbol)
            .SetString(2, sCountry)
            .SetString(3, sExchange)
            .SetByte(4, nSymbolType)
            .SetDate(5, dQuoteDate)
        End With
        moConnection.QueueOutput(oOutput)
        ' Flushed so the request goes out immediately rather than waiting in the output queue.
        moConnection.FlushOutput()
        ' Passes the quote worker so GetInput can sleep it; from a direct call this may be
        ' Nothing.
        GetInput(moConnection, mnTimeout, moQuoteThread, oInput)
        If oInput.Type = enuDataCommand.enuReply Then
            nError = oInput.GetByte(1)
            sError = oInput.GetString(2)
            ' Missing data or an unknown symbol is logged and reported through bSuccess; any other
            ' server error is thrown.
            If nError = enuNSError.enuInvalidSymbol Or nError = enuNSError.enuNoDataAvailable Then
                n = sError.IndexOf(":"c)
                If n > 0 Then sErrSymbol = sError.Substring(0, n)
                Log("{0}: No quote available - {1}", sSymbol, sError)
                oQuote.bSuccess = False
            Else
                Throw GetException(New CNSException(nError, sError))
            End If
        Else
            ' A non-error reply is read as a quote: fields 6 to 10 and 12 hold prices, volume and
            ' open interest.
            With oQuote
                .bSuccess = True
                .fOpen = oInput.GetSingle(6)
                .fHigh = oInput.GetSingle(7)
                .fLow = oInput.GetSingle(8)
                .fClose = oInput.GetSingle(9)
                .fVolume = oInput.GetSingle(10)
                .fOpenInt = oInput.GetSingle(12)
                ' Bid and ask are optional in the reply and default to zero when absent.
                If oInput.ContainsSingle(13) Then
                    .fBid = oInput.GetSingle(13)
                Else : .fBid = 0
                End If
                If oInput.ContainsSingle(14) Then
                    .fAsk = oInput.GetSingle(14)
                Else : .fAsk = 0
                End If


            End With
        End If
    End Sub

    ''' <summary>
    ''' Sends one multi-quote request for the whole batch and fills the pre-sized result arrays from
    ''' the reply.
    ''' </summary>
    Private Sub GetMultiQuotes(ByVal oQuote As CMultiQuoteResult)
        Dim abSuccess() As Byte
        Dim anType() As Byte
        Dim i As Integer
        Dim oOutput As New CBinaryData
        Dim oInput As CBinaryData = Nothing
        Dim nError As enuNSError
        Dim sError As String

        ' The symbol types are narrowed to bytes for the wire, and every success flag is reset so
        ' a failed call leaves all False.
        ReDim anType(oQuote.nNumSymbols - 1)
        For i = 0 To oQuote.nNumSymbols - 1
            oQuote.abSuccess(i) = False
            anType(i) = oQuote.anType(i)
        Next i
        With oOutput
            .Type = modCommDataFeed.enuDataCommand.enuMultiQuote
            ' The count and the four parallel arrays must agree; field 1 tells the server how many
            ' entries to read.
            .SetInt(1, oQuote.nNumSymbols)
            .SetStringArray(2, oQuote.asSymbol)
            .SetStringArray(3, oQuote.asCountry)
            .SetStringArray(4, oQuote.asExchange)
            .SetByteArray(5, anType)
            .SetDate(6, oQuote.dQuoteDate)
        End With
        moConnection.QueueOutput(oOutput)
        moConnection.FlushOutput()
        GetInput(moConnection, mnTimeout, moQuoteThread, oInput)
        ' Unlike the single-symbol path, any error reply here, including missing data, is thrown.
        If oInput.Type = enuDataCommand.enuReply Then
            nError = oInput.GetByte(1)
            sError = oInput.GetString(2)


            Throw GetException(New CNSException(nError, sError))
        Else
            ' One byte per symbol, nonzero meaning that symbol was quoted.
            abSuccess = oInput.GetByteArray(7)
            With oQuote
                For i = 0 To oQuote.nNumSymbols - 1
                    .abSuccess(i) = (abSuccess(i) <> 0)
                Next i
                ' These replace the arrays pre-sized in the constructor, so their length is
                ' whatever the server sent.
                .afOpen = oInput.GetSingleArray(8)
                .afHigh = oInput.GetSingleArray(9)
                .afLow = oInput.GetSingleArray(10)
                .afClose = oInput.GetSingleArray(11)
                .afVolume = oInput.GetSingleArray(12)
                ' Bid and ask are optional; when absent the constructor's zero-filled arrays
                ' remain.
                If oInput.ContainsSingleArray(14) Then
                    .afBid = oInput.GetSingleArray(14)
                End If
                If oInput.ContainsSingleArray(15) Then
                    .afAsk = oInput.GetSingleArray(15)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Thread-pool body for BeginGetOptionChain; unpacks the Object array by position and completes
    ''' the result even on failure.
    ''' </summary>
    Protected Sub OptionChainThread(ByVal oParams As Object)
        Dim oResult As COptionChainResult = CType(CType(oParams, Object())(6), COptionChainResult)

        Try
            ' Checked before waiting and again after, so a shutdown that happens while waiting for
            ' the semaphore skips the request.
            If goGlobals.gbExit Then
                Log("Exiting option chain update thread due to application exit...")
            Else
                ' The wait can block a pool thread for up to mnTimeout when another exchange is
                ' running.
                If Not moDataSemaphore.WaitOne(mnTimeout, True) Then Throw New ApplicationException("Failed to retried the option's chain: Timeout.")
                If goGlobals.gbExit Then
                    Log("Exiting option chain update thread due to application exit...")
                Else
                    Try
                        GetOptionChain(CStr(CType(oParams, Object())(0)), CStr(CType(oParams, Object())(1)), CStr(CType(oParams, Object())(2)), _
                                       CType(CType(oParams, Object())(3), enuSymbolType), CDate(CType(oParams, Object())(4)), _
                                       CDate(CType(oParams, Object())(5)), oResult)
                    Finally
                        moDataSemaphore.Release()
                    End Try
                End If
            End If

            ' Reached on the shutdown path too, so callers waiting in EndGetOptionChain are
            ' released with an empty result.
            oResult.InvokeCallback()
            oResult.SignalCompletion()

        Catch e As Threading.ThreadAbortException
            ' ignore it

        Catch e As Exception
            LogException(e, False)
            ' Completion is wrapped so a failing callback is logged instead of escaping from a
            ' pool thread.
            Try
                oResult.Exception = e
                oResult.InvokeCallback()
                oResult.SignalCompletion()
            Catch ex As Exception
                LogException(ex, False)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Sends one option-chain request and fills oOptionChain; missing data leaves it empty
    ''' (nNumOptions 0) rather than throwing.
    ''' </summary>
    Private Sub GetOptionChain(ByVal sSymbol As String,
                               ByVal sCountry As String,
                               ByVal sExchange As String,
                               ByVal nSymbolType As enuSymbolType,
                               ByVal dChainDate As Date,
                               ByVal dLastUpdated As Date,
                               ByRef oOptionChain As COptionChainResult)

        Dim adParams() As Double
        Dim i As Integer
        Dim oOutput As New CBinaryData
        Dim nError As enuNSError
        Dim oReply As CBinaryData = Nothing
        Dim sError As String

        With oOutput
            .Type = modCommDataFeed.enuDataCommand.enuOptionChain
            .SetString(1, sSymbol)
            .SetString(2, sCountry)
            .SetString(3, sExchange)
            .SetByte(4, nSymbolType)
            .SetDate(5, dChainDate)
            ' Both dates go to the server as given; the reply supplies the values that are stored.
            .SetDate(6, dLastUpdated)
        End With
        moConnection.QueueOutput(oOutput)
        moConnection.FlushOutput()
        ' No worker thread is passed, so GetInput sleeps whichever thread runs this.
        GetInput(moConnection, mnTimeout, Nothing, oReply)

        ' GetInput returns with Nothing when the application is exiting, which surfaces here as an
        ' invalid-response error.
        If oReply Is Nothing Then
            Throw New ApplicationException(String.Format("{0}: Failed to download the option chain. " & _
                                                         "The server returned invalid response (null)", sSymbol))
        ElseIf oReply.Type = modCommDataFeed.enuDataCommand.enuReply Then
            nError = oReply.GetByte(1)
            sError = oReply.GetString(2)
            If nError = enuNSError.enuInvalidSymbol Or nError = enuNSError.enuNoDataAvailable Then
                i = sError.IndexOf(":"c)
                ' The log names the symbol from the error text when it has a prefix, e.g. "XYZ:
                ' not found" logs as "XYZ".
                If i > 0 Then sSymbol = sError.Substring(0, i)
                Log("{0}: No OptionChain available - {1}", sSymbol, sError)
            Else
                Throw GetException(New CNSException(nError, sError))
            End If
        ElseIf oReply.Type = modCommDataFeed.enuDataCommand.enuOptionChain Then
            With oOptionChain
                .dLastUpdated = oReply.GetDate(6)
                .dMarketDate = oReply.GetDate(5)
                ' nNumOptions sets how many entries the per-contract arrays are expected to have.
                .nNumOptions = oReply.GetInt(7)
                .asSymbols = oReply.GetStringArray(8)
                .anUnits = oReply.GetShortArray(10)
                .afBid = oReply.GetSingleArray(11)
                .afAsk = oReply.GetSingleArray(12)
                .afOpen = oReply.GetSingleArray(13)
                .afHigh = oReply.GetSingleArray(14)
                .afLow = oReply.GetSingleArray(15)
                .afLast = oReply.GetSingleArray(16)
                .afPrevClose = oReply.GetSingleArray(17)
                .afVolume = oReply.GetSingleArray(18)
                ' Previous-day volume comes from field 27, out of sequence with the other
                ' per-contract fields.
                .afPrevVolume = oReply.GetSingleArray(27)
                .afOpenInt = oReply.GetSingleArray(19)
                .afIV = oReply.GetSingleArray(20)
                .afDelta = oReply.GetSingleArray(21)
                .afGamma = oReply.GetSingleArray(22)
                .afTheta = oReply.GetSingleArray(23)
                .afVega = oReply.GetSingleArray(24)
                .adPriceDate = oReply.GetDateArray(26)
                ' The parameter block is optional; when field 28 is present, fields 29, 30 and 31
                ' are read as well.
                If oReply.ContainsDoubleArray(28) Then

                    adParams = oReply.GetDoubleArray(28)
                    ' Each array holds eight doubles in this order: IVA to IVE at indexes 0 to 4,
                    ' IVAvg at 5, VolSum at 6, OISum at 7.
                    .CallParams.IVA = adParams(0)
                    .CallParams.IVB = adParams(1)
                    .CallParams.IVC = adParams(2)
                    .CallParams.IVD = adParams(3)
                    .CallParams.IVE = adParams(4)
                    .CallParams.IVAvg = adParams(5)
                    .CallParams.VolSum = adParams(6)
                    .CallParams.OISum = adParams(7)

                    adParams = oReply.GetDoubleArray(29)
                    .PutParams.IVA = adParams(0)
                    .PutParams.IVB = adParams(1)
                    .PutParams.IVC = adParams(2)
                    .PutParams.IVD = adParams(3)
                    .PutParams.IVE = adParams(4)
                    .PutParams.IVAvg = adParams(5)
                    .PutParams.VolSum = adParams(6)
                    .PutParams.OISum = adParams(7)

                    ' Underlying price and interest rate are read only with the parameter block,
                    ' otherwise they stay zero.
                    .fUnderlyingPrice = oReply.GetSingle(30)
                    .fInterestRate = oReply.GetSingle(31)

                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Worker body for BeginGetHistory; failures are stored in the result and completion is
    ''' signalled after the Try.
    ''' </summary>
    Protected Sub HistoryThread(ByVal oState As Object)
        Dim oHistory As CHistoryResult = CType(oState, CHistoryResult)
        Try
            If Not moDataSemaphore.WaitOne(mnTimeout, True) Then Throw New ApplicationException("Failed to update the history: Timeout.")
            Try
                GetHistoryInternal(oHistory)
            Finally
                moDataSemaphore.Release()
            End Try

        Catch e As Threading.ThreadAbortException
            ' ignore it

        Catch e As Exception
            LogException(e, False)
            oHistory.Exception = e

        End Try

        ' Reached after both success and ordinary failure, so EndGetHistory always has a completed
        ' result to wait on.
        oHistory.InvokeCallback()
        oHistory.SignalCompletion()

    End Sub

    ''' <summary>
    ''' Sends the history request and fills oHistory; returns False for missing data, zero records
    ''' or an unexpected reply type.
    ''' </summary>
    Private Function GetHistoryInternal(ByRef oHistory As CHistoryResult) As Boolean
        Dim nError As enuNSError
        Dim oOutput As New CBinaryData
        Dim oInput As CBinaryData = Nothing

        With oOutput
            .Type = modCommDataFeed.enuDataCommand.enuHistory
            .SetString(1, oHistory.sSymbol)
            .SetString(2, oHistory.sCountry)
            .SetString(3, oHistory.sExchange)
            ' The symbol type is sent as one byte; the dates occupy fields 6 and 7 of the request.
            .SetByte(4, oHistory.nType)
            .SetDate(6, oHistory.dStartDate)
            .SetDate(7, oHistory.dEndDate)
        End With
        moConnection.QueueOutput(oOutput)
        moConnection.FlushOutput()
        GetInput(moConnection, mnTimeout, moHistThread, oInput)
        ' nNumRecs is reset so callers see zero records on every error reply.
        If oInput.Type = enuDataCommand.enuReply Then
            oHistory.nNumRecs = 0
            nError = oInput.GetByte(1)
            ' Missing data and unknown symbols are treated as an empty history; any other server
            ' code is thrown.
            If nError = enuNSError.enuInvalidSymbol Or nError = enuNSError.enuNoDataAvailable Then
                Log("{0}: No historical data available - {1}", oHistory.sSymbol, oInput.GetString(2))
                Return False
            Else
                Throw GetException(New CNSException(nError, oInput.GetString(2)))
            End If
        ElseIf oInput.Type = enuDataCommand.enuHistory Then
            ' Byte field 5 is nonzero when the server asks the client to reload the history.
            oHistory.bReload = oInput.GetByte(5) <> 0
            With oHistory
                ' A 16-bit count here, while the optionable history reads a 32-bit count.
                .nNumRecs = oInput.GetShort(8)
                ' With zero records the arrays are not read and keep their previous contents.
                If .nNumRecs = 0 Then Return False
                .adDate = oInput.GetDateArray(9)
                .afOpen = oInput.GetSingleArray(10)
                .afHigh = oInput.GetSingleArray(11)
                .afLow = oInput.GetSingleArray(12)
                .afClose = oInput.GetSingleArray(13)
                .afVolume = oInput.GetSingleArray(14)
            End With
            Return True
        End If
    End Function

    ''' <summary>
    ''' Worker body for BeginGetOptionableHistory; unpacks the parameters by position, index 6 being
    ''' the result.
    ''' </summary>
    Protected Sub OptionableHistoryThread(ByVal oParams As Object)

        Dim oHistory As COptionableHistoryResult = CType(CType(oParams, Object())(6), COptionableHistoryResult)

        Try
            ' The semaphore wait sits inside the Try so a timeout is reported through the result
            ' instead of being lost on the worker.
            If Not moDataSemaphore.WaitOne(mnTimeout, True) Then Throw New ApplicationException("Failed to update the optionable history: Timeout.")
            Try
                GetOptionableHistoryInternal(CStr(CType(oParams, Object())(0)), CStr(CType(oParams, Object())(1)), CStr(CType(oParams, Object())(2)), _
                                             DirectCast(CType(oParams, Object())(3), enuSymbolType), CDate(CType(oParams, Object())(4)), _
                                             CDate(CType(oParams, Object())(5)), oHistory)
            Finally
                moDataSemaphore.Release()
            End Try

            ' On success completion is signalled inside the Try; the Catch below repeats it for
            ' failures.
            oHistory.InvokeCallback()
            oHistory.SignalCompletion()

        Catch e As Threading.ThreadAbortException
            ' ignore it

        Catch e As Exception
            LogException(e, False)

            ' Guarded so an exception thrown by the callback itself is only logged.
            Try
                oHistory.Exception = e
                oHistory.InvokeCallback()
                oHistory.SignalCompletion()
            Catch ex As Exception
                LogException(ex, False)
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Sends the optionable-history request and converts the parallel reply arrays into one record
    ''' per day in oHistory.atHistory.
    ''' </summary>
    Private Function GetOptionableHistoryInternal(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                                  ByVal nSymbolType As enuSymbolType, _
                                                  ByVal dStartDate As Date, ByVal dEndDate As Date, _
                                                  ByRef oHistory As COptionableHistoryResult) As Boolean

        Dim adDate() As Date
        Dim afIntrRt() As Single
        Dim afCallsIVA() As Single
        Dim afCallsIVB() As Single
        Dim afCallsIVC() As Single
        Dim afCallsIVD() As Single
        Dim afCallsIVE() As Single
        Dim afCallsIVAvg() As Single
        Dim afPutsIVA() As Single
        Dim afPutsIVB() As Single
        Dim afPutsIVC() As Single
        Dim afPutsIVD() As Single
        Dim afPutsIVE() As Single
        Dim afPutsIVAvg() As Single

        ' These four stay Nothing unless the symbol type is an option, and are read only under
        ' that same condition.
        Dim afCallsOISum() As Single = Nothing
        Dim afCallsVolSum() As Single = Nothing

        Dim afPutsOISum() As Single = Nothing
        Dim afPutsVolSum() As Single = Nothing


        Dim nError As enuNSError
        Dim oOutput As New CBinaryData
        Dim oInput As CBinaryData = Nothing
        Dim i As Integer
        With oOutput
            .Type = modCommDataFeed.enuDataCommand.enuOptionableHistory
            .SetString(1, sSymbol)
            .SetString(2, sCountry)
            .SetString(3, sExchange)
            .SetByte(4, nSymbolType)
            .SetDate(6, dStartDate)
            .SetDate(7, dEndDate)
        End With

        moConnection.QueueOutput(oOutput)
        moConnection.FlushOutput()
        GetInput(moConnection, mnTimeout, moOptionableHistThread, oInput)
        ' An error reply zeroes nNumRecs; missing data returns False, other codes throw.
        If oInput.Type = enuDataCommand.enuReply Then
            oHistory.nNumRecs = 0
            nError = oInput.GetByte(1)
            If nError = enuNSError.enuInvalidSymbol Or nError = enuNSError.enuNoDataAvailable Then
                Log("{0}: No optionable historical data available - {1}", sSymbol, oInput.GetString(2))
                Return False
            Else
                Throw GetException(New CNSException(nError, oInput.GetString(2)))
            End If
        ElseIf oInput.Type = enuDataCommand.enuOptionableHistory Then
            ' Byte field 5 is the server's reload flag.
            oHistory.bReload = oInput.GetByte(5) <> 0
            With oHistory
                .nNumRecs = oInput.GetInt(8)
                ' With zero records atHistory is not reallocated and keeps its previous contents.
                If .nNumRecs = 0 Then Return False
                adDate = oInput.GetDateArray(9)
                afIntrRt = oInput.GetSingleArray(10)
                afCallsIVA = oInput.GetSingleArray(11)
                afCallsIVB = oInput.GetSingleArray(12)
                afCallsIVC = oInput.GetSingleArray(13)
                afCallsIVD = oInput.GetSingleArray(14)
                afCallsIVE = oInput.GetSingleArray(15)
                afCallsIVAvg = oInput.GetSingleArray(16)
                afPutsIVA = oInput.GetSingleArray(17)
                afPutsIVB = oInput.GetSingleArray(18)
                afPutsIVC = oInput.GetSingleArray(19)
                afPutsIVD = oInput.GetSingleArray(20)
                afPutsIVE = oInput.GetSingleArray(21)
                afPutsIVAvg = oInput.GetSingleArray(22)

                ' Volume and open-interest sums exist in the reply only for option symbols.
                If nSymbolType = enuSymbolType.enuSymbolTypeOption Then
                    afCallsVolSum = oInput.GetSingleArray(24)
                    afCallsOISum = oInput.GetSingleArray(26)
                    afPutsVolSum = oInput.GetSingleArray(25)
                    afPutsOISum = oInput.GetSingleArray(27)
                End If

                ' Sized from the count, e.g. nNumRecs 3 gives records 0 to 2, each built from
                ' element i of the reply arrays.
                ReDim .atHistory(.nNumRecs - 1)

                For i = 0 To .nNumRecs - 1

                    .atHistory(i).Date = adDate(i)
                    .atHistory(i).fInterestRate = afIntrRt(i)
                    .atHistory(i).tParamsCalls.IVA = afCallsIVA(i)

                    .atHistory(i).tParamsCalls.IVB = afCallsIVB(i)
                    .atHistory(i).tParamsCalls.IVC = afCallsIVC(i)

                    .atHistory(i).tParamsCalls.IVD = afCallsIVD(i)

                    .atHistory(i).tParamsCalls.IVE = afCallsIVE(i)

                    .atHistory(i).tParamsCalls.IVAvg = afCallsIVAvg(i)

                    .atHistory(i).tParamsPuts.IVA = afPutsIVA(i)
                    .atHistory(i).tParamsPuts.IVB = afPutsIVB(i)
                    .atHistory(i).tParamsPuts.IVC = afPutsIVC(i)
                    .atHistory(i).tParamsPuts.IVD = afPutsIVD(i)
                    .atHistory(i).tParamsPuts.IVE = afPutsIVE(i)
                    .atHistory(i).tParamsPuts.IVAvg = afPutsIVAvg(i)

                    ' For other symbol types VolSum and OISum keep their default of zero.
                    If nSymbolType = enuSymbolType.enuSymbolTypeOption Then
                        .atHistory(i).tParamsCalls.VolSum = afCallsVolSum(i)
                        .atHistory(i).tParamsCalls.OISum = afCallsOISum(i)
                        .atHistory(i).tParamsPuts.VolSum = afPutsVolSum(i)
                        .atHistory(i).tParamsPuts.OISum = afPutsOISum(i)
                    End If
                Next
            End With
            Return True
        End If
    End Function

    ''' <summary>
    ''' Worker body for BeginDownloadQuoteFiles; takes its result from moDownloadResult because it
    ''' receives no state.
    ''' </summary>
    Protected Sub DownloadQuoteFilesThread()
        Dim oResult As CDownloadQuoteFilesResult = moDownloadResult
        ' An abort that cleared the pending result before this thread ran ends here without
        ' signalling anything.
        If oResult Is Nothing Then Return
        Try
            DownloadQuoteFilesInternal(mnDownloadTimeout, oResult)

        Catch e As Threading.ThreadAbortException
            ' An abort is reported as a user abort; completion is signalled at once because the
            ' runtime re-raises the abort at the end of this Catch, so the lines after the Try are
            ' not reached.
            oResult.Exception = New CNSException(enuNSError.enuUserAbort)
            oResult.SignalCompletion()

        Catch e As Exception
            oResult.Exception = e

        End Try

        ' Reached after success or an ordinary failure; the callback runs before waiters are
        ' released.
        oResult.InvokeCallback()
        oResult.SignalCompletion()
    End Sub

    ''' <summary>
    ''' Sends the data-update or subscriptions-update request, then receives, checks, unzips and
    ''' deletes each announced file, updating oResult's dates and subscriptions from the reply.
    ''' </summary>
    Public Sub DownloadQuoteFilesInternal(ByVal nTimeout As TimeSpan, ByRef oResult As CDownloadQuoteFilesResult)
        Dim x As Integer
        Dim anType() As Byte
        Dim bSuccess As Boolean
        Dim oInput As CBinaryData = Nothing
        Dim oOutput As New CBinaryData
        Dim sFileName As String = Nothing
        Dim sName As String
        Dim adDate() As Date
        Dim adDate2() As Date
        Dim asName() As String

        ' Display name of the symbol type, used only in log messages.
        sName = modPrilaVikStorage.SymbolTypeToListEx(oResult.nSymbolType)
        Log(sName & ": Start Downloading Updated Files...")

        Dim n As Integer
        ' The subscription list is flattened into three parallel arrays for the request; an empty
        ' collection gives empty arrays.
        n = oResult.colSubscriptions.Count
        ReDim asName(n - 1)
        ReDim adDate(n - 1)
        ReDim adDate2(n - 1)

        For x = 0 To oResult.colSubscriptions.Count - 1
            asName(x) = oResult.colSubscriptions.Item(x).Name
            adDate(x) = oResult.colSubscriptions.Item(x).MarketDate
            adDate2(x) = oResult.colSubscriptions.Item(x).LastUpdated
        Next

        With oOutput
            ' bData selects a full data update; otherwise only subscriptions are updated.
            .Type = CType(IIf(oResult.bData, enuDataCommand.enuDataUpdate, enuDataCommand.enuSubscriptionsUpdate), enuDataCommand)
            .SetString(0, oResult.sCountry)
            .SetByte(enuDataUpdate.enuSymbolType, oResult.nSymbolType)
            ' For options, a completion date of today or later is sent as the previous day before
            ' 17:15 local time, e.g. at 16:00 today's date goes out as yesterday, so the day's
            ' data is requested again.
            If oResult.nSymbolType = enuSymbolType.enuSymbolTypeOption AndAlso oResult.dQuotesCompleteDate >= Today.Date Then
                If (Now.TimeOfDay < New TimeSpan(17, 15, 0)) Then
                    .SetDate(enuDataUpdate.enuLastCompleteDate, oResult.dQuotesCompleteDate.AddDays(-1))
                Else
                    .SetDate(enuDataUpdate.enuLastCompleteDate, oResult.dQuotesCompleteDate)
                End If
            Else
                .SetDate(enuDataUpdate.enuLastCompleteDate, oResult.dQuotesCompleteDate)
            End If
            .SetDate(enuDataUpdate.enuLastUpdatedDate, oResult.dQuotesLastUpdated)
            .SetDate(enuDataUpdate.enuFundamentalsDate, oResult.dFundamentalsDate)
            .SetDate(enuDataUpdate.enuFundamentalsLastUpdated, oResult.dFundamentalsLastUpdated)
            .SetDate(enuDataUpdate.enuFundamentalsHistoryLastUpdated, oResult.dFundamentalsHistoryLastUpdated)
            ' Field 20 carries the subscription count, and the three lists are sent only when it
            ' is nonzero.
            .SetShort(20, n)
            If n <> 0 Then
                .SetStringArray(enuDataUpdate.enuSubscriptionsList, asName)
                .SetDateArray(enuDataUpdate.enuSubscriptionsDateList, adDate)
                .SetDateArray(enuDataUpdate.enuSubscriptionsLastUpdatedList, adDate2)
            End If
            .SetDate(enuDataUpdate.enuDataCDDate, oResult.dDataCDDate)
            .SetString(enuDataUpdate.enuDatabaseVersion, oResult.sDBVersion)
            .SetString(enuDataUpdate.enuOmniScanDbVersion, oResult.sOSVersion)
            ' Files the client asks for explicitly; their dates, names, reasons and types go only
            ' when the count is positive.
            .SetShort(4, oResult.nNumFilesRequest)
            If oResult.nNumFilesRequest > 0 Then
                .SetDateArray(5, oResult.adDateRecorded)
                .SetStringArray(6, oResult.asFileNamesRequest)
                .SetStringArray(9, oResult.asReasonsRequest)
                ' File types are narrowed to bytes one by one because the enum array cannot be
                ' sent directly.
                ReDim anType(oResult.nNumFilesRequest - 1)
                For x = 0 To oResult.nNumFilesRequest - 1
                    anType(x) = CType(oResult.anFileTypesRequest(x), Byte)
                Next x
                .SetByteArray(8, anType)
            End If
            .SetByte(enuDataUpdate.enuOmniDataCDInstalled, CByte(oResult.bOmniDataInstalled))
            .SetByte(enuDataUpdate.enuOmniDataFeedSelected, CByte(oResult.bOmniDataFeedSelected))
            ' Comparing a Date with Nothing tests for the default value, so an unset splits date
            ' is left out of the request.
            If oResult.dSplitsDownloadDate <> Nothing Then
                .SetDate(enuDataUpdate.enuDownloadSplitsDate, oResult.dSplitsDownloadDate)
            End If
            .SetByte(enuDataUpdate.enuRequestPremiumSubscriptionsUpdate, CByte(oResult.bDownloadPremiumSubscriptions))
            .SetByte(enuDataUpdate.enuRequestFundamentalsCurrentUpdate, CByte(oResult.bDownloadCurrentFundamentals))
            .SetByte(enuDataUpdate.enuRequestFundamentalsHistoryUpdate, CByte(oResult.bDownloadHistoricalFundamentals))
            .SetByte(enuDataUpdate.enuRequestOptionsModelingDataUpdate, CByte(oResult.bDownloadOptionsModelingData))

        End With
        moConnection.QueueOutput(oOutput)
        moConnection.FlushOutput()
        ' The reply may take long, so the caller's download timeout is used instead of mnTimeout.
        GetInput(moConnection, nTimeout, moDownloadThread, oInput)
        ' Any error reply aborts the download with the server's code and message.
        If oInput.Type = enuDataCommand.enuReply Then
            Throw GetException(New CNSException(CType(oInput.GetByte(1), enuNSError), oInput.GetString(2)))
        End If


        ' Zero files ends the download early, leaving the dates and subscription list in oResult
        ' as they were sent.
        oResult.nNumFiles = oInput.GetInt(10)
        If oResult.nNumFiles = 0 Then
            Log("No Updated Files to Download.")
            Exit Sub
        End If
        Log("Downloading {0} Updated Files...", oResult.nNumFiles)

        ' The server's quote dates replace the values that were sent.
        oResult.dQuotesCompleteDate = oInput.GetDate(2)
        oResult.dQuotesLastUpdated = oInput.GetDate(3)
        ' Missing fundamentals dates fall back to a fixed sentinel date, and the last-updated
        ' value to the fundamentals date itself.
        If oInput.FindDate(13) Then
            oResult.dFundamentalsDate = oInput.GetDate(13)
        Else : oResult.dFundamentalsDate = #1/1/1900#
        End If
        If oInput.FindDate(14) Then
            oResult.dFundamentalsLastUpdated = oInput.GetDate(14)
        Else : oResult.dFundamentalsLastUpdated = oResult.dFundamentalsDate
        End If

        If oInput.FindDate(27) Then
            oResult.dFundamentalsHistoryLastUpdated = oInput.GetDate(27)
        Else : oResult.dFundamentalsHistoryLastUpdated = #1/1/1900#
        End If

        ' The caller's collection is cleared and rebuilt from the server's list, so subscriptions
        ' absent from the reply are dropped.
        oResult.colSubscriptions.Clear()
        n = oInput.GetShort(20)
        If n <> 0 Then
            asName = oInput.GetStringArray(21)
            adDate = oInput.GetDateArray(22)
            adDate2 = oInput.GetDateArray(23)
            For x = 0 To n - 1
                oResult.colSubscriptions.Add(New CSubscription(asName(x), adDate(x), adDate2(x)))
            Next x
        End If
        ' Total bytes announced by the server, used as the denominator in TransferProgress.
        mlTotalBytes = oInput.GetInt(11)
        mlTotalBytesReceived = 0
        ' Files arrive one after another on the same connection, in the order the server sends
        ' them.
        For x = 0 To oResult.nNumFiles - 1
            Log("Downloading file {0}...", (x + 1))
            ' ReceiveFile writes into sPath and reports the received name and a success flag;
            ' progress arrives through the FileReceiveProgress event meanwhile.
            moConnection.ReceiveFile(oResult.sPath, nTimeout, sFileName, bSuccess)
            ' mlNumBytesReceived holds the last value reported by the progress handler for this
            ' file.
            Log("File {0} ({1} bytes) successfully downloaded.", sFileName, mlNumBytesReceived)
            mlTotalBytesReceived += mlNumBytesReceived
            If bSuccess Then
                ' The server-chosen name is checked to stay inside the target folder before it is
                ' unzipped.
                CheckFileInFolder(oResult.sPath, sFileName)
                Log("Unzipping file {0}...", sFileName)
                ' Each archive is extracted into the same folder and then deleted.
                CZip.UnZip(oResult.sPath & "\" & sFileName, oResult.sPath)
                System.IO.File.Delete(oResult.sPath & "\" & sFileName)
                Log("File {0} successfully unzipped.", sFileName)
            End If
        Next x

        Log(sName & ": Successfully Downloaded {0} Updated Files.", oResult.nNumFiles)

    End Sub

    ''' <summary>
    ''' Throws unless the full path of sFileName lies strictly inside sFolder after normalization.
    ''' </summary>
    Private Shared Sub CheckFileInFolder(ByVal sFolder As String, ByVal sFileName As String)
        Dim sBase As String = System.IO.Path.GetFullPath(sFolder & "\")
        Dim sFull As String = System.IO.Path.GetFullPath(sFolder & "\" & sFileName)
        ' With folder C:\Data, "a.zip" resolves to C:\Data\a.zip and passes, "..\a.zip" resolves
        ' to C:\a.zip and throws, and an empty name resolves to the folder itself and fails the
        ' length test.
        If sFull.Length <= sBase.Length OrElse Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New ApplicationException(String.Format("Invalid file name received from the Distribution server: {0}", sFileName))
        End If
    End Sub

#Region "Low Level Receive from Server Functions"

    ''' <summary>
    ''' Waits up to nTimeout for the next packet, skipping Noop packets, and returns it in oInput;
    ''' returns Nothing when the application is exiting.
    ''' </summary>
    Private Sub GetInput(ByVal oConn As CConnection, ByVal nTimeout As TimeSpan, _
                         ByVal oThread As CThread, ByRef oInput As CBinaryData)
        Dim dStart As Date = Now

        oInput = Nothing
        ' Held for the whole wait so only one caller at a time takes packets from the connection.
        moSyncLock.AcquireWriterLock()

        Try
            While Not goGlobals.gbExit
                While Not oConn.HasPendingCommData And Not goGlobals.gbExit
                    ' A dropped socket is reported immediately instead of waiting out the timeout.
                    If Not oConn.Connected Then Throw GetException(New CNSException(enuNSError.enuServerDisconnect, "Disconnected from Distribution server."))
                    ' On timeout the session is torn down before throwing, so a late reply cannot
                    ' be taken as the answer to a later request.
                    If TimeSpan.Compare(nTimeout, Date.Now.Subtract(dStart)) < 0 Then Disconnect(False) : Throw GetException(New CNSException(enuNSError.enuTimeout, "Timeout:  No data received from the Distribution server."))
                    ' Pulls pending socket data into the connection's buffer, waiting up to the
                    ' given limit.
                    oConn.AcceptInput(1000)
                    ' Keeps the UI responsive when this runs on the UI thread.
                    Windows.Forms.Application.DoEvents()
                    ' A worker thread sleeps through its CThread wrapper; otherwise the current
                    ' thread sleeps.
                    If oThread IsNot Nothing Then
                        oThread.Sleep(1)
                    Else : Threading.Thread.Sleep(1)
                    End If
                End While
                ' A False return from the connection ends the wait with whatever it placed in
                ' oInput.
                If Not oConn.GetInput(oInput, True) Then Return
                ' Noop packets keep the loop going, so callers never receive one.
                If oInput.Type <> modCommDataFeed.enuDataCommand.enuNoop Then Return
            End While
        Finally
            ' Released in Finally so a timeout or disconnect does not leave the writer lock held.
            moSyncLock.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the next packet and leaves it buffered (the connection's own peek is internal to
    ''' its library).
    ''' </summary>
    Private Shared Sub PeekInput(ByVal oConn As CConnection, ByVal nTimeout As TimeSpan, ByRef oInput As CBinaryData)
        ' Unlike GetInput, this neither skips Noop packets nor takes moSyncLock.
        Dim dStart As Date = Now
        oInput = Nothing
        Do While Not oConn.HasPendingCommData
            If Not oConn.Connected Then Throw New CNSException(enuNSError.enuServerDisconnect, "Disconnected from server.")
            ' Each AcceptInput may wait longer than a second, so the timeout is checked only
            ' between those waits.
            If nTimeout < Now.Subtract(dStart) Then Throw New CNSException(enuNSError.enuTimeout, "Socket read timeout.")
            oConn.AcceptInput(10000)
        Loop
        ' False leaves the packet in the buffer; CheckConnection consumes it only when it is a
        ' Noop.
        oConn.GetInput(oInput, False)
    End Sub

    ''' <summary>
    ''' Prefixes the message with msHost, e.g. host "srv1" and message "Timeout" give "srv1:
    ''' Timeout"; a CNSException is wrapped in a plain Exception and anything else in a
    ''' CNSException.
    ''' </summary>
    Private Function GetException(ByVal e As Exception) As Exception
        If TypeOf e Is CNSException Then
            Return New Exception(msHost + ": " + e.Message, e)
        Else
            Return New CNSException(msHost + ": " + e.Message, e)
        End If
    End Function

    ''' <summary>
    ''' Converts the symbol to the form the server expects, always using country "US".
    ''' </summary>
    Public Function VendorSymbol(ByVal sSymbol As String, ByVal sExchange As String, _
                                 ByVal nSymbolType As enuSymbolType) As String
        Return modGeneral.VendorSymbol(sSymbol, "US", sExchange, nSymbolType)
    End Function

    ''' <summary>
    ''' Raised repeatedly while a file is received; lNumBytesTransfered counts bytes of the current
    ''' file only.
    ''' </summary>
    Private Sub moConnection_FileReceiveProgress(ByVal oSender As Object, ByVal lTotalBytes As Long, ByVal lNumBytesTransfered As Long) Handles moConnection.FileReceiveProgress

        mlNumBytesReceived = lNumBytesTransfered
        ' Reports cumulative progress, e.g. a 400-byte file already done and 150 bytes of the next
        ' give 550 of mlTotalBytes.
        RaiseEvent TransferProgress(Me, mlTotalBytes, mlTotalBytesReceived + lNumBytesTransfered)

    End Sub

    ''' <summary>
    ''' Raised from the connection's progress event with the server-announced total and the bytes
    ''' received so far across all files.
    ''' </summary>
    Public Event TransferProgress(ByVal oSender As Object, ByVal lTotalBytes As Long, ByVal lNumBytesTransfered As Long)

#End Region

End Class
