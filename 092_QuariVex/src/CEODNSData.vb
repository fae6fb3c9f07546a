' Logs in to a vendor gateway and then to a distribution server, and downloads end-of-day history,
' quotes, optionable history and option chains through COM-visible download interfaces. Initialize
' stores the credentials, timeout and retry counts, and can start a background entitlement check.
' Each download method then checks the connection, reconnects through ConnectEx when needed,
' resets the process state and converts the symbol with VendorSymbol. It then retries an Internal
' helper that issues a Begin request, polls it with WaitResult and collects it with the matching
' End call. The shared flags mbConnected, mbProcessPending, mbCanceled, msStatusMessage and
' moProcessResult tie these calls to the IOTProcessV2 members, so Cancel and StatusMessage work
' while a download runs. Initialize must come first; until then, connecting or downloading throws
' enuNotInitialized.
Option Explicit On

Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modOTError
Imports System.Threading
Imports ZenveLor.modLocalize

<ComClass("90E8E7F5-38F8-49C2-859D-6949159EF146", "C00FC1FB-C152-4DF8-9EF9-493F28AC798E", "CA510A4A-151B-4E0E-AAE2-09618FAADCB4")>
Partial Public Class CEODNSData
    Implements IOTDownload
    Implements IOTProcessV2
    Implements IOmniDataDownload

    'Data access properties
    Public ReadOnly Property Busy() As Boolean Implements IOmniDataDownload.Busy
        Get
            ' The guarded members in this class share one pattern. The Catch filter
            ' FilterNativeException fills sNativeStack, and LogError records both the managed and
            ' the native stack. When the filter returns False, the exception passes to the caller.
            ' When the Catch runs, the getter falls through and returns the type's default value.
            Dim sNativeStack As String = String.Empty
            Try
                ' ResetProcessStatus sets mbProcessPending to True, and the Finally blocks of the
                ' download methods set it back to False.
                Return mbProcessPending
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property Connected() As Boolean Implements IOTDownload.Connected, IOmniDataDownload.Connected
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return mbConnected
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property GatewayAddress() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Reads the host from the gateway connection object. If moGateConn is Nothing,
                ' this raises a NullReferenceException, which reaches the caller unless the filter
                ' above accepts it.
                GatewayAddress = moGateConn.Host
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property DistributionAddress() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Same as GatewayAddress, but reads the host of the distribution connection used
                ' for every data request.
                DistributionAddress = moDistrConn.Host
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property VendorName() As String Implements ZenveLor.IOmniDataDownload.VendorName, IOTDownload.VendorName
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Both interfaces get the same constant vendor name.
                VendorName = "OmniData"
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    Friend ReadOnly Property LoginResult() As CGatewayConn.CLoginResult
        Get
            ' Returns whatever the last EndConnect call in ConnectInternal wrote into
            ' moLoginResult, including the admin message fields and the distribution server lists.
            LoginResult = moLoginResult
        End Get
    End Property
    Public Property GenerateRunTimeErrors() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                GenerateRunTimeErrors = mbGenerateRunTimeErrors
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' When True, ConnectEx throws instead of showing a message box, and
            ' CheckAbortException rethrows every failure, so the retry loops stop at the first
            ' error.
            mbGenerateRunTimeErrors = Value
        End Set
    End Property
    Friend ReadOnly Property NumDistributionServers() As Integer
        Get
            ' CheckEntitlementsThread fills masDistrServers from its own gateway login.
            ' goCheckEntitlementsFinished is signalled when that thread ends, whether it succeeded
            ' or failed.
            Return masDistrServers.Length
        End Get
    End Property
    ''' <summary>
    ''' The three arrays are parallel and are assigned together from one gateway connection. nIndex
    ''' must lie in 0 to NumDistributionServers - 1, or the array access throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Friend Sub GetDistributionServer(ByVal nIndex As Integer, ByRef sServerAddress As String, ByRef nPort As Integer, ByRef nCookie As Integer)
        sServerAddress = masDistrServers(nIndex)
        nPort = manDistrPorts(nIndex)
        nCookie = manDistrCookies(nIndex)
    End Sub
    Public ReadOnly Property QuotesSeperate() As Boolean Implements IOTDownload.QuotesSeperate, IOmniDataDownload.QuotesSeperate
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Always reports that quotes are fetched separately from history.
                Return True
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Stores the settings and clears the state of any earlier operation. Retry counts are clamped
    ''' to at least 1, so the retry loops always run once: for example, nRetries 0 or -3 becomes 1.
    ''' mbInitialized is set last, so the other entry points reject calls until every field is in
    ''' place.
    ''' </summary>
    Friend Sub InitializeInternal(ByVal sUser As String, ByVal sPassword As String, ByVal nTimeout As Short, ByVal nRetries As Short, ByVal nLoginRetries As Short, ByVal bCheckEntitlements As Boolean)
        msUser = sUser
        msPassword = sPassword
        ' The timeout arrives in seconds. For example, 30 becomes a 30-second TimeSpan, which the
        ' Timeout property converts back with CShort.
        mnTimeout = TimeSpan.FromSeconds(nTimeout)
        mnNumRetries = nRetries
        If mnNumRetries <= 0 Then mnNumRetries = 1
        mnNumLoginRetries = nLoginRetries
        If mnNumLoginRetries <= 0 Then mnNumLoginRetries = 1
        moProcessResult = False
        mbCanceled = False
        msStatusMessage = ""
        If bCheckEntitlements Then
            ' The event is reset before the work item is queued. In the reverse order, a fast
            ' thread could Set the event before the Reset and leave it unsignalled after the check
            ' had finished.
            modUtilityMain.goCheckEntitlementsFinished.Reset()
            ThreadPool.QueueUserWorkItem(AddressOf CheckEntitlementsThread)
        End If
        mbInitialized = True
    End Sub
    ''' <summary>
    ''' Entry point to initialize components
    ''' </summary>
    ''' <param name="sUser">user name for login</param>
    ''' <param name="sPassword">password for login</param>
    ''' <param name="nTimeout">communication timeout</param>
    ''' <param name="nRetries">Number of retries</param>
    ''' <param name="nLoginRetries">Number of login retries</param>
    ''' <remarks>Used when to initialize the component</remarks>
    Public Sub Initialize(ByVal sUser As String, ByVal sPassword As String, ByVal nTimeout As Short, ByVal nRetries As Short, ByVal nLoginRetries As Short) Implements IOmniDataDownload.Initialize, IOTDownload.Initialize
        Dim sNativeStack As String = String.Empty
        Try
            ' The public entry point always requests the background entitlement check.
            InitializeInternal(sUser, sPassword, nTimeout, nRetries, nLoginRetries, True)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Entry point to connect to the vendor
    ''' </summary>
    ''' <returns>
    ''' True - Connected; False - Connection has failed
    ''' </returns>
    ''' <remarks>Used when to connect to the vendor</remarks>
    Public Function Connect() As Boolean Implements IOTDownload.Connect, IOmniDataDownload.Connect
        Dim sNativeStack As String = String.Empty
        Try
            ' Connect never shows errors to the user; only ConnectEx(True) does.
            Connect = ConnectEx(False)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Drops any current connection, checks the user name, then makes up to mnNumLoginRetries login
    ''' attempts through ConnectInternal. On success it shows any pending admin message and sets
    ''' mbConnected and moProcessResult. It returns False when every attempt fails, or when the user
    ''' name is blank and runtime errors are off.
    ''' </summary>
    Public Function ConnectEx(ByVal bDisplayError As Boolean) As Boolean
        Dim sMessage As String
        Dim oForm As frmAdminMessage
        Dim nTimeout As TimeSpan = mnTimeout
        Dim bDisplayMsg As Boolean
        Dim nFrequency As enuMessageFrequency
        Dim i As Integer

        ' This check sits outside the Try, so an uninitialized call always throws to the caller.
        If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized)

        ' Disconnect returns at once when not connected, so this only tears down an existing
        ' session before a new login.
        Disconnect()
        ' Trim rejects user names made only of spaces. A Nothing msUser raises
        ' NullReferenceException here, outside the Try.
        If msUser.Trim.Length = 0 Then
            sMessage = TL("User Id not set. Please set the User Id properly and try again.")
            If mbGenerateRunTimeErrors Then
                Throw New CException(sMessage)
            Else
                MsgBox(sMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "OmniData Settings Error")
                ' Exit Function returns the default False.
                Exit Function
            End If
        Else
            InitializeGlobals(False, False, False)
            ' Marks the process as pending. The Finally below clears the flag on every exit path,
            ' including the successful Return.
            ResetProcessStatus()
            Try
                ' For example, with mnNumLoginRetries = 3, i runs from 0 to 2 and the first True
                ' result returns at once. ConnectInternal handles its own errors and returns False
                ' unless CheckException rethrows, which sends control to the Catch below.
                For i = 0 To mnNumLoginRetries - 1
                    If ConnectInternal(nTimeout, bDisplayError, bDisplayMsg, nFrequency) Then
                        ' ConnectInternal sets bDisplayMsg by reference and stores the title and
                        ' text in the global admin message fields read here.
                        If bDisplayMsg Then
                            oForm = New frmAdminMessage
                            oForm.DisplayMessage(gsAdminMessageTitle, gsAdminMessageText)
                            oForm.Dispose()
                        End If
                        mbConnected = True
                        moProcessResult = True
                        Return True
                    End If
                Next i
            Catch e As Exception
                ' Reached only when ConnectInternal lets an exception out. CheckException then
                ' shows the error or rethrows it, depending on the two flags.
                modOTError.LogException(e, True)
                SetStatusMsg(e.Message)
                mbConnected = False
                moProcessResult = False
                CheckException(e, bDisplayError, mbGenerateRunTimeErrors, TL("OmniData Connect Error"))
            Finally
                mbProcessPending = False
            End Try
            ' Every login attempt returned False.
            Return False
        End If
    End Function
    ''' <summary>
    ''' Runs two phases: a gateway login that returns the login result, then a distribution login to
    ''' the first server listed in that result. Each phase has its own Try that aborts only that
    ''' connection, records the message, passes the error to CheckException and returns False. A
    ''' gateway failure therefore skips the distribution phase.
    ''' </summary>
    Private Function ConnectInternal(ByVal nTimeout As TimeSpan, ByVal bDisplayError As Boolean, ByRef bDisplayMsg As Boolean, ByRef nFrequency As enuMessageFrequency) As Boolean
        Dim oResult As IAsyncResult

        Try
            ' nTimeout is passed by value and never reduced here, so this rejects only a negative
            ' configured timeout, such as Initialize called with -5 seconds.
            If nTimeout.CompareTo(TimeSpan.FromSeconds(0)) < 0 Then Throw New CNSException(enuNSError.enuTimeout)
            ' Passes Me as the caller object. WaitResult then polls the returned IAsyncResult, so
            ' this call still blocks up to nTimeout.
            oResult = moGateConn.BeginConnect(enuDataMode.enuEODSymbol, msUser, msPassword, Nothing, Me)
            WaitResult(oResult, nTimeout)
            ' EndConnect writes moLoginResult by reference. Both the distribution phase and the
            ' LoginResult property read it.
            moGateConn.EndConnect(oResult, moLoginResult)
            bDisplayMsg = moLoginResult.MustDisplayMsg
            nFrequency = moLoginResult.nMessageFrequency
            ' The admin message is copied into globals for ConnectEx to show, and it is marked as
            ' displayed before ConnectEx actually shows it.
            If bDisplayMsg Then
                gsAdminMessageTitle = moLoginResult.sAdminMsgTitle
                gsAdminMessageText = moLoginResult.sAdminMsgText
                gnAdminMessageId = moLoginResult.nMessageId
                moLoginResult.SetMessageDisplayed()
            End If
            SetStatusMsg("Login to the gateway server succeeded.")
        Catch e As Exception
            modOTError.LogException(e, True)
            moGateConn.AbortConnect()
            SetStatusMsg(e.Message)
            CheckException(e, bDisplayError, mbGenerateRunTimeErrors, TL("OmniData Connect Error"))
            ConnectInternal = False
            Exit Function
        End Try
        Try
            If nTimeout.CompareTo(TimeSpan.FromSeconds(0)) < 0 Then Throw New CNSException(enuNSError.enuTimeout)
            ' Always uses entry 0 of the login result's server, port and cookie arrays. An empty
            ' list raises IndexOutOfRangeException, which the Catch below handles like any other
            ' connect failure.
            oResult = moDistrConn.BeginConnect(moLoginResult.asDistrServers(0), moLoginResult.anDistrPorts(0), enuDataMode.enuEODSymbol, msUser, moLoginResult.anDistrCookies(0), Nothing, Me)
            WaitResult(oResult, nTimeout)
            moDistrConn.EndConnect(oResult)

            SetStatusMsg("Login to the distribution server succeeded.")
        Catch e As Exception
            modOTError.LogException(e, True)
            ' Only the distribution request is aborted. The gateway session from the first phase
            ' is left as it is.
            moDistrConn.AbortConnect()
            SetStatusMsg(e.Message)
            CheckException(e, bDisplayError, mbGenerateRunTimeErrors, TL("OmniData Connect Error"))
            ConnectInternal = False
            Exit Function
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Entry point to disconnect
    ''' </summary>
    ''' <remarks>Used to disconnect from the vendor</remarks>
    Public Sub Disconnect() Implements IOTDownload.Disconnect, IOmniDataDownload.Disconnect
        ' A Disconnect without a live connection does nothing and leaves mbCanceled and the status
        ' message untouched.
        If Not mbConnected Then Exit Sub
        Try
            ' The distribution connection is closed before the gateway connection.
            moDistrConn.Disconnect(True)
            moGateConn.Disconnect()
            ' A clean disconnect also clears the cancel flag and the status message, so the next
            ' operation starts fresh.
            mbConnected = False
            mbCanceled = False
            msStatusMessage = ""
            Exit Sub
        Catch e As Exception
            Dim Ex As Exception = e
            SetStatusMsg(Ex.Message)
            ' mbConnected is forced to False even when closing fails, so the next download always
            ' performs a full ConnectEx. The status message keeps the error text.
            mbConnected = False
            CheckException(Ex, False, mbGenerateRunTimeErrors, TL("OmniData Disconnect Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Entry point to get history
    ''' </summary>
    ''' <param name="sSymbol">symbol</param>
    ''' <param name="sExchange">exchange</param>
    ''' <param name="nType">symbol type</param>
    ''' <param name="dStartDate">start date</param>
    ''' <param name="dEndDate">end date</param>
    ''' <param name="nNumRecs">number of records returned</param>
    ''' <param name="adDate">date array</param>
    ''' <param name="afOpen">open array</param>
    ''' <param name="afHigh">high array</param>
    ''' <param name="afLow">lowo array</param>
    ''' <param name="afClose">close array</param>
    ''' <param name="afVolume">volume array</param>
    ''' <param name="afOpenInt">open interest array</param>
    ''' <returns>True on success, false on failure</returns>
    ''' <remarks>Used to retrieve historic data</remarks>
    Public Function GetHistory(ByVal sSymbol As String, ByVal sExchange As String, ByVal nType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef nNumRecs As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single) As Boolean Implements IOTDownload.GetHistory
        ' The legacy interface has no country argument, so the wrapper supplies "US".
        Return GetHistoryEx(sSymbol, "US", sExchange, nType, dStartDate, dEndDate, nNumRecs, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
    End Function
    ''' <summary>
    ''' Sets mbProcessPending, probes the connection, reconnects if needed, converts the symbol,
    ''' then makes up to mnNumRetries attempts through GetHistoryInternal. If every attempt returns
    ''' False, the loop ends and the function returns the default False. An escaping exception is
    ''' logged and disconnects the session, so the next call starts with a fresh login, and is then
    ''' passed to CheckException.
    ''' </summary>
    Public Function GetHistoryEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef nNumRecs As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single) As Boolean Implements IOmniDataDownload.DownloaHistory
        Dim sTempSymbol As String
        Dim nTimeout As TimeSpan = mnTimeout
        Dim nTry As Integer

        If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized)
        mbProcessPending = True
        Try
            ' CheckConnection disconnects when the probe fails. The mbConnected test on the next
            ' line then triggers a new login.
            CheckConnection(10)
            If Not mbConnected Then
                ' ConnectEx clears mbProcessPending in its Finally, and ResetProcessStatus on the
                ' next line sets it again.
                If Not ConnectEx(True) Then Return False
            End If
            ResetProcessStatus()
            sTempSymbol = VendorSymbol(sSymbol, sExchange, nType)
            ' For example, mnNumRetries = 2 gives at most two requests. GetHistoryInternal returns
            ' False for a swallowed error and throws for a user abort, or for any error when
            ' runtime errors are on.
            For nTry = 0 To mnNumRetries - 1
                If GetHistoryInternal(sTempSymbol, "US", sExchange, nType, dStartDate, dEndDate, nNumRecs, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nTimeout) Then
                    moProcessResult = True
                    Return True
                End If
            Next nTry
        Catch e As Exception
            modOTError.LogException(e, True)
            SetStatusMsg(e.Message)
            moProcessResult = False
            ' The disconnect comes before CheckException, so the connection state is already reset
            ' if CheckException rethrows.
            Disconnect()
            modGeneral.CheckException(e, True, mbGenerateRunTimeErrors, TL("OmniData History Error"))
        Finally
            mbProcessPending = False
        End Try
    End Function
    Private Sub SetStatusMsg(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        ' With arguments, sFormat is a composite format string. Text containing braces must have them
        ' doubled, or String.Format throws FormatException. Without arguments it is used as is.
        If aoArg Is Nothing OrElse aoArg.Length = 0 Then
            msStatusMessage = sFormat
        Else
            msStatusMessage = String.Format(sFormat, aoArg)
        End If
    End Sub
    ''' <summary>
    ''' Blocks the calling thread by polling every millisecond until the request completes, the user
    ''' cancels, the timeout passes, or goGlobals.gbExit becomes True. In the gbExit case it returns
    ''' without completion, and a gbExit already True skips the wait entirely. The timeout counts
    ''' from entry: with 30 seconds, it throws enuTimeout once more than 30 seconds have elapsed,
    ''' and an exact tie does not throw. The completion test comes before the cancel and timeout
    ''' tests, so a finished request is never reported as cancelled.
    ''' </summary>
    Private Sub WaitResult(ByVal oResult As IAsyncResult, ByVal nTimeout As TimeSpan)
        Dim dStartTime As Date = Date.Now

        While Not goGlobals.gbExit
            If oResult.IsCompleted Then Exit Sub
            ' The cast requires the CNSAsyncResult type returned by the connection classes; any
            ' other IAsyncResult raises InvalidCastException.
            CType(oResult, CNSAsyncResult).CheckForError()
            If mbCanceled Then Throw New CNSException(enuNSError.enuUserAbort)
            If TimeSpan.Compare(nTimeout, Date.Now.Subtract(dStartTime)) < 0 Then
                Throw New CNSException(enuNSError.enuTimeout)
            End If
            Thread.Sleep(1)
            ' DoEvents keeps the message loop running on this thread, which lets a UI-triggered
            ' Cancel set mbCanceled so the next iteration can see it.
            System.Windows.Forms.Application.DoEvents()
        End While
    End Sub
    ''' <summary>
    ''' Called at the start of each operation. It clears the result, cancel flag and status, and
    ''' marks the work as pending for Busy and ProcessIsPending.
    ''' </summary>
    Private Sub ResetProcessStatus()
        moProcessResult = False
        mbProcessPending = True
        mbCanceled = False
        msStatusMessage = ""
    End Sub
    ''' <summary>
    ''' Decides whether a failure ends the retry loop. With runtime errors on, every exception is
    ''' rethrown. Otherwise only a CNSException with enuUserAbort is rethrown, so a cancel stops
    ''' further retries, and the caller swallows other errors as a False result.
    ''' </summary>
    Private Sub CheckAbortException(ByVal e As Exception)
        If mbGenerateRunTimeErrors Then
            Throw (e)
        Else
            If TypeOf e Is CNSException AndAlso CType(e, CNSException).ErrorCode = enuNSError.enuUserAbort Then
                Throw (e)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does nothing while disconnected. It probes only the distribution connection, with the given
    ''' timeout, and on failure logs the error and disconnects. Reconnecting is left to the calling
    ''' download method.
    ''' </summary>
    Public Sub CheckConnection(ByVal nTimeout As Integer)
        Dim sNativeStack As String = String.Empty
        Try
            If Not mbConnected Then Exit Sub
            Try
                moDistrConn.CheckConnection(nTimeout)
                Exit Sub
            Catch e As Exception
                Log("OmniData connection lost: " + e.ToString)
                Disconnect()
            End Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#Region "GetHistoryInternal function"
    ''' <summary>
    ''' Makes one history request. It copies the result arrays to the caller and replaces afOpenInt
    ''' with a zero-filled array of nNumRecs entries. For example, 250 records give afOpenInt(0 to
    ''' 249), all 0, and 0 records give an empty array because ReDim to -1 is allowed. A bReload
    ''' result puts "RELOAD:" plus the symbol into StatusMessage.
    ''' </summary>
    Public Function GetHistoryInternal(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef nNumRecs As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nTimeout As TimeSpan) As Boolean
        Dim oResult As IAsyncResult
        Dim oHistoryResult As CDistributionConn.CHistoryResult
        Dim sNativeStack As String = String.Empty

        Try
            Try
                oResult = moDistrConn.BeginGetHistory(sSymbol, "US", sExchange, nType, dStartDate, dEndDate, Nothing, Me)
                WaitResult(oResult, nTimeout)
                moDistrConn.EndGetHistory(oResult, oHistoryResult)
                With oHistoryResult
                    nNumRecs = .nNumRecs
                    adDate = .adDate
                    afOpen = .afOpen
                    afHigh = .afHigh
                    afLow = .afLow
                    afClose = .afClose
                    afVolume = .afVolume
                    If .bReload Then
                        SetStatusMsg("RELOAD:" & sSymbol)
                    Else
                        SetStatusMsg("")
                    End If
                End With
                ReDim afOpenInt(nNumRecs - 1)
                Return True
            Catch e As Exception
                ' The pending request is aborted before CheckAbortException, so it is cancelled
                ' even when the exception is rethrown.
                moDistrConn.AbortGetHistory()
                SetStatusMsg(e.Message)
                CheckAbortException(e)
                Return False
            End Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Fills a country array with "US" for each requested symbol and forwards to GetQuotesEx. The
    ''' bid and ask arguments are literals, so any arrays returned for them are discarded.
    ''' nNumSymbols = 0 gives an empty country array.
    ''' </summary>
    Public Function GetQuotesV1(ByVal nNumSymbols As Short, ByRef asSymbols() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByVal dQuoteDate As Date, ByRef abSuccess() As Boolean, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single) As Boolean Implements IOTDownload.GetQuote
        Dim asCountry(nNumSymbols - 1) As String
        Dim i As Integer

        For i = 0 To nNumSymbols - 1
            asCountry(i) = "US"
        Next i

        Return GetQuotesEx(nNumSymbols, asSymbols, asCountry, asExchange, anSymbolType, dQuoteDate, abSuccess, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' The initialization and connection checks run outside the Try, so their exceptions reach the
    ''' caller directly. The temporary symbol array takes its size from asSymbols.Length, while the
    ''' loop runs to nNumSymbols - 1, so every input array must hold at least nNumSymbols entries.
    ''' The caller's asCountry is replaced by a new array whose first nNumSymbols entries are "US".
    ''' </summary>
    Public Function GetQuotesEx(ByVal nNumSymbols As Short, ByRef asSymbols() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByVal dQuoteDate As Date, ByRef abSuccess() As Boolean, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef afBid() As Single, ByRef afAsk() As Single) As Boolean Implements IOmniDataDownload.DownloadQuotes
        Dim nTimeout As TimeSpan = mnTimeout
        Dim asTempSymbols() As String
        Dim i As Integer

        If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized)
        CheckConnection(10)
        If Not mbConnected Then
            If Not ConnectEx(True) Then Return False
        End If
        Try
            ResetProcessStatus()
            ReDim asTempSymbols(asSymbols.Length - 1)
            ReDim asCountry(asSymbols.Length - 1)
            For i = 0 To nNumSymbols - 1
                asCountry(i) = "US"
                ' GetValue returns Object, which is converted implicitly to the String and
                ' enuSymbolType parameters of VendorSymbol.
                asTempSymbols(i) = VendorSymbol(asSymbols.GetValue(i), asExchange.GetValue(i), anSymbolType.GetValue(i))
            Next i

            ' The retries resend the whole symbol list. A False result from GetQuotes means an
            ' error was swallowed; the per-symbol outcome comes back in abSuccess.
            For i = 0 To mnNumRetries - 1
                If GetQuotes(nNumSymbols, asTempSymbols, asCountry, asExchange, anSymbolType, dQuoteDate, abSuccess, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, afBid, afAsk, nTimeout) Then
                    moProcessResult = True
                    Return True
                End If
            Next i
        Catch e As Exception
            modOTError.LogException(e, True)
            SetStatusMsg(e.Message)
            moProcessResult = False
            Disconnect()
            modGeneral.CheckException(e, True, mbGenerateRunTimeErrors, TL("OmniData Quote Error"))
        Finally
            mbProcessPending = False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same check, reconnect and retry steps as GetQuotesEx for one symbol. It goes
    ''' through GetSingleQuoteDirect, which does not use WaitResult. If every attempt returns False,
    ''' the ByRef outputs are left unchanged and the function returns the default False.
    ''' </summary>
    Public Function GetQuote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dQuoteDate As Date, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fClose As Single, ByRef fVolume As Single, ByRef fOpenInt As Single, ByRef fBid As Single, ByRef fAsk As Single) As Boolean Implements IOmniDataDownload.DownloadQuote
        Dim sTempSymbol As String
        Dim nTry As Integer

        If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized)
        CheckConnection(10)

        If Not mbConnected Then
            If Not ConnectEx(True) Then Return False
        End If
        Try
            ResetProcessStatus()
            sTempSymbol = VendorSymbol(sSymbol, sExchange, nSymbolType)
            For nTry = 0 To mnNumRetries - 1
                If GetSingleQuoteDirect(sTempSymbol, sCountry, sExchange, nSymbolType, dQuoteDate, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt, fBid, fAsk) Then
                    moProcessResult = True
                    Return True
                End If
            Next nTry
        Catch e As Exception
            modOTError.LogException(e, True)
            SetStatusMsg(e.Message)
            moProcessResult = False
            Disconnect()
            modGeneral.CheckException(e, True, mbGenerateRunTimeErrors, TL("OmniData Quote Error"))
        Finally
            mbProcessPending = False
        End Try
    End Function
#Region "GetQuotes function"
    ''' <summary>
    ''' Sends one asynchronous request covering all symbols, waits with WaitResult, and hands the
    ''' result arrays to the caller. afOpenInt becomes nNumSymbols zeros. nTimeout is passed by
    ''' reference but only read.
    ''' </summary>
    Public Function GetQuotes(ByVal nNumSymbols As Short, ByVal asSymbols() As String, ByVal asCountry() As String, ByVal asExchange() As String, ByVal anSymbolType() As enuSymbolType, ByVal dQuoteDate As Date, ByRef abSuccess() As Boolean, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef afBid() As Single, ByRef afAsk() As Single, ByRef nTimeout As TimeSpan) As Boolean
        Dim oResult As IAsyncResult
        Dim oQuoteResult As CDistributionConn.CMultiQuoteResult
        Dim sNativeStack As String = String.Empty

        Try
            Try
                oResult = moDistrConn.BeginGetQuote(asSymbols, asCountry, asExchange, anSymbolType, nNumSymbols, dQuoteDate, Nothing, Me)
                WaitResult(oResult, nTimeout)
                moDistrConn.EndGetQuote(oResult, oQuoteResult)
                With oQuoteResult
                    abSuccess = .abSuccess
                    afOpen = .afOpen
                    afHigh = .afHigh
                    afLow = .afLow
                    afClose = .afClose
                    afVolume = .afVolume
                    afBid = .afBid
                    afAsk = .afAsk
                End With
                ReDim afOpenInt(nNumSymbols - 1)
                Return True
            Catch e As Exception
                SetStatusMsg(e.Message)
                CheckAbortException(e)
                Return False
            End Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region
#Region "GetSingleQuoteDirect function"
    Private Function GetSingleQuoteDirect(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dQuoteDate As Date, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fClose As Single, ByRef fVolume As Single, ByRef fOpenInt As Single, ByRef fBid As Single, ByRef fAsk As Single) As Boolean
        ' The result object is created up front and filled by GetQuoteDirect. When bSuccess is
        ' False, the function returns without touching the outputs, and the caller's loop retries.
        Dim oResult As CDistributionConn.CSingleQuoteResult = New CDistributionConn.CSingleQuoteResult(Me, Nothing)

        Try
            moDistrConn.GetQuoteDirect(sSymbol, sCountry, sExchange, nSymbolType, dQuoteDate, oResult)
            If Not oResult.bSuccess Then Return False
            With oResult
                fOpen = .fOpen
                fHigh = .fHigh
                fLow = .fLow
                fClose = .fClose
                fVolume = .fVolume
                fOpenInt = .fOpenInt
                fBid = .fBid
                fAsk = .fAsk
            End With
            Return True
        Catch e As Exception
            SetStatusMsg(e.Message)
            CheckAbortException(e)
            Return False
        End Try
    End Function
#End Region

#Region "GetMultiQuotesDirect function"
    ''' <summary>
    ''' Builds the multi-quote request object itself, with Nothing for the country argument, and
    ''' runs it through GetQuotesInternal without WaitResult. A False result leaves the outputs
    ''' untouched. On success, afOpenInt is rebuilt as nNumSymbols zeros.
    ''' </summary>
    Public Function GetMultiQuotesDirect(ByVal nNumSymbols As Short, ByRef asSymbols() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByVal dQuoteDate As Date, ByRef abSuccess() As Boolean, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef afBid() As Single, ByRef afAsk() As Single, ByRef nTimeout As TimeSpan) As Boolean
        Dim oResult As CDistributionConn.CMultiQuoteResult
        Dim sNativeStack As String = String.Empty

        Try
            Try
                oResult = New CDistributionConn.CMultiQuoteResult(Nothing, Nothing, dQuoteDate, nNumSymbols, asSymbols, Nothing, asExchange, anSymbolType)
                If Not moDistrConn.GetQuotesInternal(oResult) Then Return False
                With oResult
                    abSuccess = .abSuccess
                    afOpen = .afOpen
                    afHigh = .afHigh
                    afLow = .afLow
                    afClose = .afClose
                    afVolume = .afVolume
                    afBid = .afBid
                    afAsk = .afAsk
                End With
                ReDim afOpenInt(nNumSymbols - 1)
                Return True
            Catch e As Exception
                SetStatusMsg(e.Message)
                CheckAbortException(e)
                Return False
            End Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Makes one option-chain request, with no retry loop. dMarketDate and dLastUpdated are sent
    ''' with the request and overwritten from the result. An empty chain returns an empty list and
    ''' leaves the other ByRef outputs unchanged. A handled failure returns Nothing, so callers can
    ''' tell "no options" from "error".
    ''' </summary>
    Public Function DownloadOptionChain(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef dMarketDate As Date, ByRef dLastUpdated As Date, ByRef tCallParams As TypeIVParamsDouble, ByRef tPutParams As TypeIVParamsDouble, ByRef fUnderlyingPrice As Single, ByRef fInterestRate As Single) As System.Collections.Generic.IList(Of IOptionContract) Implements IOmniDataDownload.DownloadOptionChain
        Dim nTimeout As TimeSpan = mnTimeout
        Dim nOpt As Integer
        Dim oOption As COptionContract
        Dim oResult As CDistributionConn.COptionChainResult
        Dim sTempSymbol As String
        Dim oList As System.Collections.Generic.List(Of IOptionContract)
        Dim sNativeStack As String = String.Empty

        Try
            If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized)
            ' This flag is set before the connection check, and the inner Finally clears it on
            ' every path.
            mbProcessPending = True
            Try
                CheckConnection(10)
                ' AndAlso makes ConnectEx run only when the connection is down.
                If Not mbConnected AndAlso Not ConnectEx(True) Then Return Nothing
                ResetProcessStatus()
                sTempSymbol = VendorSymbol(sSymbol, sExchange, nSymbolType)

                Dim oCookie As IAsyncResult = moDistrConn.BeginGetOptionChain(sTempSymbol, sCountry, sExchange, nSymbolType, dMarketDate, dLastUpdated, Nothing, Me)
                WaitResult(oCookie, nTimeout)
                moDistrConn.EndGetOptionChain(oCookie, oResult)
                ' For an empty chain, the call and put parameters, prices and dates are not copied
                ' back.
                If oResult.nNumOptions = 0 Then Return New System.Collections.Generic.List(Of IOptionContract)()
                ' The list is given its capacity up front, because the result arrays are indexed
                ' by option number from 0 to nNumOptions - 1.
                oList = New System.Collections.Generic.List(Of IOptionContract)(oResult.nNumOptions)
                With oResult
                    tCallParams = oResult.CallParams
                    tPutParams = oResult.PutParams
                    dLastUpdated = .dLastUpdated
                    dMarketDate = .dMarketDate
                    fInterestRate = .fInterestRate
                    fUnderlyingPrice = .fUnderlyingPrice

                    For nOpt = 0 To oResult.nNumOptions - 1
                        ' Each contract gets the caller's original symbol as its underlying, not
                        ' the converted vendor symbol sent in the request.
                        oOption = New COptionContract(.asSymbols(nOpt), sSymbol)
                        oOption.SetData(.anUnits(nOpt), .afBid(nOpt), .afAsk(nOpt), .afOpen(nOpt), .afHigh(nOpt), .afLow(nOpt), .afLast(nOpt), .afPrevClose(nOpt), .afVolume(nOpt), .afPrevVolume(nOpt), .afOpenInt(nOpt), .afIV(nOpt), .afDelta(nOpt), .afGamma(nOpt), .afTheta(nOpt), .afVega(nOpt), .adPriceDate(nOpt))
                        oList.Add(oOption)
                    Next nOpt
                End With
                Return oList
            Catch e As Exception
                SetStatusMsg(e.Message)
                CheckException(e, True, mbGenerateRunTimeErrors, TL("Update Option Chain Error"))
                Return Nothing
            Finally
                mbProcessPending = False
            End Try
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Entry point to convert symbols to the vendor format
    ''' </summary>
    ''' <param name="sSymbol">original symbol</param>
    ''' <param name="sExchange">exchange</param>
    ''' <param name="nSymbolType">symbol type</param>
    Public Function VendorSymbol(ByVal sSymbol As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String Implements IOTDownload.VendorSymbol, IOmniDataDownload.VendorSymbol
        Dim sNativeStack As String = String.Empty
        Try
            ' Converts the symbol through the shared routine with a fixed "US" country. The
            ' country arguments of the download methods are not used here.
            VendorSymbol = modGeneral.VendorSymbol(sSymbol, "US", sExchange, nSymbolType)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' This overload makes synchronous calls and takes its own trial count. With nNumTrials = 2,
    ''' nTry runs 0, 1 and 2, giving three attempts; a negative count skips the loop and returns
    ''' False. When GetHistory returns False, nNumRecs is set to 0 and the function returns False
    ''' without retrying. An exception disconnects the session, so the next trial logs in again.
    ''' Only the final trial reports the error through CheckException.
    ''' </summary>
    Public Function GetHistoryEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nNumTrials As Integer, ByRef nNumRecs As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef bReload As Boolean) As Boolean
        Dim nTry As Integer
        Dim oHistoryResult As CDistributionConn.CHistoryResult

        If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized, "OmniData Download Component Not Initialized")
        CheckConnection(10)

        For nTry = 0 To nNumTrials
            ' The reconnect test sits inside the loop so that a trial following a Disconnect in
            ' the Catch starts with a new login.
            If Not mbConnected AndAlso Not ConnectEx(True) Then Return False
            Try
                ResetProcessStatus()

                If Not moDistrConn.GetHistory(sSymbol, sCountry, sExchange, nType, dStartDate, dEndDate, oHistoryResult) Then
                    nNumRecs = 0
                    Return False
                End If
                With oHistoryResult
                    nNumRecs = .nNumRecs
                    adDate = .adDate
                    afOpen = .afOpen
                    afHigh = .afHigh
                    afLow = .afLow
                    afClose = .afClose
                    afVolume = .afVolume
                    ' bReload is returned by reference as well as written into StatusMessage.
                    bReload = .bReload
                    If .bReload Then
                        SetStatusMsg("RELOAD:" & sSymbol)
                    Else
                        SetStatusMsg("")
                    End If
                End With
                ReDim afOpenInt(nNumRecs - 1)
                Return True
            Catch e As Exception
                modOTError.LogException(e, False)
                Disconnect()
                If nTry = nNumTrials Then
                    SetStatusMsg(e.Message)
                    modGeneral.CheckException(e, True, mbGenerateRunTimeErrors, TL("OmniData History Error"))
                    Return False
                End If
            Finally
                ' The pending flag is cleared after every trial, and ResetProcessStatus sets it
                ' again at the start of the next one.
                mbProcessPending = False
            End Try
        Next nTry
    End Function
#Region "DownloadOptionableHistory function"
    ''' <summary>
    ''' Follows the same steps as GetHistoryEx: initialization check, connection probe, reconnect,
    ''' symbol conversion, and up to mnNumRetries attempts. Here each attempt goes through
    ''' DownloadOptionableHistoryInternal and returns an array of records instead of parallel price
    ''' arrays.
    ''' </summary>
    Public Function DownloadOptionableHistory(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef nNumRecs As Integer, ByRef atHistory() As TypeOptionableHistoryRecord) As Boolean Implements IOmniDataDownload.DownloadOptionableHistory
        Dim nTimeout As TimeSpan = mnTimeout
        Dim nTry As Integer

        If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized)
        mbProcessPending = True
        Try

            CheckConnection(10)
            If Not mbConnected AndAlso Not ConnectEx(True) Then Return False

            ResetProcessStatus()
            Dim sTempSymbol As String = VendorSymbol(sSymbol, sExchange, nType)
            For nTry = 0 To mnNumRetries - 1

                If DownloadOptionableHistoryInternal(sTempSymbol, sCountry, sExchange, nType, dStartDate, dEndDate, nNumRecs, atHistory, nTimeout) Then
                    moProcessResult = True
                    Return True
                End If
            Next nTry
        Catch e As Exception
            modOTError.LogException(e, True)
            SetStatusMsg(e.Message)
            moProcessResult = False
            Disconnect()
            modGeneral.CheckException(e, True, mbGenerateRunTimeErrors, TL("OmniData Optionable History Error"))
        Finally
            mbProcessPending = False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Makes one asynchronous optionable-history request and copies the record count and array to
    ''' the caller. On failure it aborts through AbortGetHistory, the same abort used for plain
    ''' history, and then applies CheckAbortException.
    ''' </summary>
    Friend Function DownloadOptionableHistoryInternal(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef nNumRecs As Integer, ByRef atHistory() As TypeOptionableHistoryRecord, ByRef nTimeout As TimeSpan) As Boolean
        Dim oResult As IAsyncResult
        Dim oHistoryResult As CDistributionConn.COptionableHistoryResult
        Try
            oResult = moDistrConn.BeginGetOptionableHistory(sSymbol, sCountry, sExchange, nType, dStartDate, dEndDate, Nothing, Me)
            WaitResult(oResult, nTimeout)
            moDistrConn.EndGetOptionableHistory(oResult, oHistoryResult)
            With oHistoryResult
                nNumRecs = .nNumRecs
                atHistory = .atHistory
                If .bReload Then
                    SetStatusMsg("RELOAD:" & sSymbol)
                Else
                    SetStatusMsg("")
                End If
            End With
            Return True
        Catch e As Exception
            moDistrConn.AbortGetHistory()
            SetStatusMsg(e.Message)
            CheckAbortException(e)
            Return False
        End Try
    End Function

    '========================================================================
    '   Small Subroutines
    '========================================================================
    Public ReadOnly Property ProcessResult() As Object Implements IOTProcessV2.ProcessResult
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' moProcessResult is returned as Object and holds True only after a successful
                ' operation. ResetProcessStatus sets it back to False when the next operation
                ' starts.
                ProcessResult = moProcessResult
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property StatusMessage() As String Implements IOTProcessV2.StatusMessage
        Get
            Dim sNativeStack As String = String.Empty
            Try
                StatusMessage = msStatusMessage
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property PercentDone() As Short Implements IOTProcessV2.PercentDone
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The value is fixed at 100 and does not track the progress of a running request.
                PercentDone = 100
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property
    Public Sub Cancel() Implements IOTProcessV2.Cancel
        Dim sNativeStack As String = String.Empty
        Try
            ' Cancel only raises the flag. WaitResult sees it on its next poll and throws
            ' enuUserAbort, which CheckAbortException passes out of the retry loops.
            ' ResetProcessStatus, or a clean Disconnect, clears it again.
            mbCanceled = True
            Exit Sub
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    Public Function ProcessIsPending() As Boolean Implements IOTProcessV2.ProcessIsPending
        Dim sNativeStack As String = String.Empty
        Try
            ' Reports the same flag as Busy.
            ProcessIsPending = mbProcessPending
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Friend ReadOnly Property User() As String
        Get
            Return msUser
        End Get
    End Property
    Friend ReadOnly Property Password() As String
        Get
            Return msPassword
        End Get
    End Property
    Friend ReadOnly Property Timeout() As Short
        Get
            ' Converts the stored TimeSpan back to whole seconds; for example, a 30-second timeout
            ' returns 30.
            Return CShort(mnTimeout.TotalSeconds)
        End Get
    End Property
    Friend ReadOnly Property Retries() As Integer
        Get
            Return mnNumRetries
        End Get
    End Property
    Friend ReadOnly Property LoginRetries() As Integer
        Get
            Return mnNumLoginRetries
        End Get
    End Property

    ''' <summary>
    ''' Runs on a thread-pool thread queued by InitializeInternal. It makes its own gateway login
    ''' with a fixed 30-second timeout and copies the distribution server names, ports and cookies
    ''' into the three parallel arrays while holding the write lock. Any failure is only logged, and
    ''' the outer Finally always signals goCheckEntitlementsFinished, so waiters are released even
    ''' after an error.
    ''' </summary>
    Private Sub CheckEntitlementsThread(ByVal oParams As Object)
        Dim oConn As CGatewayConn
        Dim oLoginResult As CGatewayConn.CLoginResult

        Try
            ' EnterWriteLock sits outside the inner Try, so ExitWriteLock runs only when the lock
            ' was actually taken.
            goCheckEntitlementsLock.EnterWriteLock()
            Try
                oConn = New CGatewayConn
                oConn.Connect(enuDataMode.enuEODSymbol, msUser, msPassword, TimeSpan.FromSeconds(30), False, oLoginResult)
                masDistrServers = oConn.DistributionServers
                manDistrPorts = oConn.DistributionServersPorts
                manDistrCookies = oConn.DistributionServersCookies
            Finally
                goCheckEntitlementsLock.ExitWriteLock()
            End Try
        Catch e As Exception
            Log("Check user entitlements faield: " + e.Message)
        Finally
            goCheckEntitlementsFinished.Set()
        End Try
    End Sub
End Class
