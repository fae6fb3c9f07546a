' Keeps a client-side registry of symbols, scan lists and transform settings, copies it to a
' distribution server over one connection, and raises geometry and symbol-clock events from what
' the server sends back. Public calls change the registry under locks. Symbol changes made while
' connected are queued and sent in batches by DoEvents, while list and transform changes are sent
' at once. A login is queued as soon as the connection opens; a successful reply stores the
' session cookie, and OnLogon then replays the settings, lists and every symbol. Incoming server
' ids are turned back into client ids through a map kept beside the registry.
Imports MelvaVik
Imports ObviRia
Imports System.Threading.Thread


' =======================================================
' Geometry Update protocol implementation. 
' NOTE: DO NOT USE MULTITHREAD MODE!!!
' =======================================================

<System.Runtime.InteropServices.ComVisible(False)> Friend Class CGeometryUpdate
    Inherits CConnectionHandler

    ''' <summary>
    ''' Source of the connect timeout and of the cookie that SendLogin sends to the server.
    ''' </summary>
    Private moLogin As CLogin ' login information

    ''' <summary>
    ''' Pending registrations keyed by client id, so registering the same id twice before a flush
    ''' queues it only once.
    ''' </summary>
    Private moListRegister As SortedList ' list of symbols scheduled for registration
    ''' <summary>
    ''' Refreshed on every RegisterSymbols call, so a steady stream of calls keeps pushing back the
    ''' time-based flush in DoEvents.
    ''' </summary>
    Private mdRegisterTime As Date ' time of registration
    ''' <summary>
    ''' Holds server ids, which SendUnregister copies straight into the outgoing message.
    ''' </summary>
    Private moListUnregister As ArrayList ' list of symbol Ids scheduled for unregistration
    Private mdUnregisterTime As Date

    ''' <summary>
    ''' Last settings passed to SetTransform; SendTransformSettings reads them both on change and
    ''' after each login.
    ''' </summary>
    Private mtSettings As tTransformSettings

    ''' <summary>
    ''' Registry of every symbol keyed by client id. Its instance also serves as the lock for the
    ''' pending queues, the id map and incoming data processing.
    ''' </summary>
    Private moListSymbol As SortedList
    ''' <summary>
    ''' Maps server id to client id. The server key leaves out the exchange, so symbols that differ
    ''' only by exchange share one entry and it holds the last client id written.
    ''' </summary>
    Private moMapIdSrvToClient As SortedList

    Private moListLists As ArrayList

    ''' <summary>
    ''' Periodicity/compression pairs that OnLogon replays; mtyActivePC is sent as the active pair
    ''' after them.
    ''' </summary>
    Private moListPC As SortedList
    Private mtyActivePC As tPC

    ''' <summary>
    ''' Watchdog time checked by DoEvents. It is refreshed when a login is sent, when a login
    ''' succeeds, and on each type 9 message.
    ''' </summary>
    Private mdLastTimeUpdate As Date
    Private mbLoggedOn As Boolean
    Private mbLoggingOn As Boolean
    ''' <summary>
    ''' Session cookie from the login reply. Every message sent after login carries it.
    ''' </summary>
    Private mnCookie As Integer

    ' =========================================================================
    Public Sub New(ByVal oCommManager As CCommManager, ByVal oAPI As CServerScanAPI, ByVal oLogin As CLogin)

        ' The name passed here is the only thing that tells this handler apart within the base
        ' connection handler.
        MyBase.New(oCommManager, oAPI, "DistributionAPI")

        moLogin = oLogin

        ' The capacities are only initial sizes; the lists grow as needed.
        moListSymbol = New SortedList(50)
        moMapIdSrvToClient = New SortedList(50)
        moListLists = New ArrayList(12)
        moListPC = New SortedList(6)

        moListRegister = New SortedList(50)
        moListUnregister = New ArrayList(50)

    End Sub

    ' =========================================================================
    Public Overloads Sub Initialize(ByVal sHost As String, ByVal nPort As Integer)

        MyBase.Initialize(sHost, nPort, 250)

        ' Clears any earlier login state so that no message is treated as part of a session until
        ' a new login reply arrives.
        mbLoggedOn = False

    End Sub

    ' =========================================================================
    Public Overrides Sub Terminate()

        If Not mbInitialized Then Exit Sub

        ' Logs out only when a session exists. SendLogout also clears mbConnected, so later
        ' DoEvents and ProcessClientData calls return at once.
        If mbConnected And mbLoggedOn Then
            SendLogout()
            ' Waits 250 ms between queueing the logout and tearing the handler down.
            Sleep(250)
        End If

        ' Pending queues are emptied before the registry, so nothing queued survives termination.
        Reset()

        moListSymbol.Clear()
        moMapIdSrvToClient.Clear()
        moListLists.Clear()
        moListPC.Clear()

        MyBase.Terminate()

    End Sub

    ' ==================================================================
    Public Overrides Sub Connect()

        MyBase.Connect()

        ' The timeout is applied to the connection object right after the base connect.
        moConnection.ConnectTimeout = moLogin.ConnectTimeout

    End Sub

    ' ==================================================================
    ''' <summary>
    ''' alId returns the client ids, ObviRia.tSymbol's FullKey (exchange included). The server id is
    ''' its Key of symbol, country and type, which the server computes from the registration it is
    ''' sent. While connected the new symbols are batched for DoEvents; OnLogon sends them all after
    ''' each login.
    ''' </summary>
    Public Sub RegisterSymbols(ByRef asSymbols() As String, ByRef asCountry() As String, ByRef asExchange() As String, _
        ByRef anSymbolType() As ZenveLor.enuSymbolType, ByVal nCount As Integer, ByRef alId() As Integer)

        Dim nIndex As Integer
        Dim tSymbol As tSymbol

        Try
            ' The output array is sized to nCount, so duplicates still get a slot with their id.
            ' With nCount of 0 it becomes an empty array.
            ReDim alId(nCount - 1)
            SyncLock moListSymbol
                For nIndex = 0 To nCount - 1
                    tSymbol.Symbol = asSymbols(nIndex)
                    tSymbol.Country = asCountry(nIndex)
                    tSymbol.Exchange = asExchange(nIndex)
                    tSymbol.Type = CByte(anSymbolType(nIndex))
                    ' The client id includes the exchange, while the server id computed next does
                    ' not, so two exchanges for one symbol give two client ids but one server id.
                    tSymbol.Id = ObviRia.tSymbol.FullKey(tSymbol.Symbol, tSymbol.Country, tSymbol.Exchange, tSymbol.Type)
                    tSymbol.SrvId = ObviRia.tSymbol.Key(tSymbol.Symbol, tSymbol.Country, tSymbol.Type)
                    alId(nIndex) = tSymbol.Id

                    ' Symbols already present are skipped, which leaves their existing registry
                    ' entry, map entry and any pending registration unchanged.
                    If Not moListSymbol.Contains(tSymbol.Id) Then
                        moListSymbol.Add(tSymbol.Id, tSymbol)
                        moMapIdSrvToClient(tSymbol.SrvId) = tSymbol.Id
                        'schedule for registration
                        If mbConnected Then moListRegister(tSymbol.Id) = tSymbol
                    End If
                Next
                mdRegisterTime = Now()
            End SyncLock

        Catch Exc As Exception
            ' An exception stops the loop part way. Entries added before it stay registered, and
            ' the error is only logged.
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ==================================================================
    Public Sub UnregisterSymbols(ByRef alId() As Integer, ByVal nCount As Integer)

        Dim nIndex As Integer
        Dim tSymbol As tSymbol

        Try
            SyncLock moListSymbol
                For nIndex = 0 To nCount - 1
                    ' Ids not in the registry are ignored, so repeated or unknown ids do nothing.
                    If moListSymbol.Contains(alId(nIndex)) Then
                        tSymbol = moListSymbol(alId(nIndex))

                        moListSymbol.Remove(alId(nIndex))
                        ' Removing the map entry by server id also removes it for any other client
                        ' id that shares that server id.
                        moMapIdSrvToClient.Remove(tSymbol.SrvId)

                        If mbConnected Then
                            'schedule for unregistration
                            If Not moListUnregister.Contains(alId(nIndex)) Then
                                moListUnregister.Add(tSymbol.SrvId)
                            End If
                        End If
                    End If
                Next
                ' Stamped on every call, even when nothing was queued, which delays the time-based
                ' flush in DoEvents.
                mdUnregisterTime = Now()
            End SyncLock

        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ==================================================================
    Public Sub RegisterList(ByVal nList As enuScanList)

        SyncLock moListLists

            ' A list already present is ignored, so no duplicate add is ever sent.
            If moListLists.Contains(CByte(nList)) Then
                Exit Sub
            Else
                moListLists.Add(CByte(nList))
            End If

        End SyncLock

        ' The send happens outside the lock. When not connected, the list is sent later by
        ' OnLogon.
        If mbConnected Then
            SendAddList(CByte(nList))
        End If

    End Sub

    ' ==================================================================
    Public Sub UnregisterList(ByVal nList As enuScanList)

        SyncLock moListLists

            ' Removing a list that was never added is a no-op and sends nothing.
            If Not moListLists.Contains(CByte(nList)) Then
                Exit Sub
            Else
                moListLists.Remove(CByte(nList))
            End If

        End SyncLock

        If mbConnected Then
            SendRemoveList(CByte(nList))
        End If

    End Sub

    ' ==================================================================
    Public Sub SetTransform(ByRef tSettings As tTransformSettings)

        ' Stored even while disconnected, so the next OnLogon sends these settings.
        mtSettings = tSettings

        If mbConnected Then
            SendTransformSettings()
        End If

    End Sub

    ' ==================================================================
    Public Overrides Sub Disconnect()

        MyBase.Disconnect()

        ' Pending queues are dropped because OnLogon resends the full registry after the next
        ' login.
        Reset()

    End Sub

    ' ==================================================================
    Public Overrides Sub ProcessClientData(ByVal oConnection As CConnection)

        Dim oData As CBinaryData
        Dim oGeometryData As CGeometryData
        Dim oSymbolClockData As CSymbolClockData
        Dim aSymbolIds() As Integer
        Dim aGeometry() As tGeometry
        Dim aSymbolClock() As tSymbolClock
        Dim nSymbolCount As Short
        Dim nTimeFrame As Byte
        Dim nPeriodicity As Byte
        Dim nError As enuNSError
        Dim aClockLeading() As Single
        Dim aClockTrend() As Single
        Dim aGeometrySub() As Byte
        Dim nIndex As Integer

        ' Holding the registry lock keeps the id map stable while server ids are translated, and
        ' makes these messages wait behind register and unregister calls.
        SyncLock moListSymbol

            If Not mbConnected Then
                Exit Sub
            End If

            Try

                ' Drains every message already received in one call before releasing the lock.
                While oConnection.GetInput(oData, True)

                    Select Case oData.Type

                        Case 2
                            ProcessLoginResponse(oData)

                        Case 27
                            ' Server symbol ids, one per symbol, matching the count in the next
                            ' field.
                            aSymbolIds = oData.GetIntArray(6)
                            nSymbolCount = oData.GetShort(7)
                            aGeometrySub = oData.GetByteArray(11)
                            nPeriodicity = oData.GetByte(8)
                            nTimeFrame = oData.GetByte(9)

                            ' A count of 0 yields an empty array, and the event is still raised.
                            ReDim aGeometry(nSymbolCount - 1)

                            For nIndex = 0 To nSymbolCount - 1
                                ' find the client id of symbol
                                aGeometry(nIndex).lSymbolId = CInt(moMapIdSrvToClient.Item(aSymbolIds(nIndex)))
                                ' Each symbol takes 4 bytes of the packed buffer; for example,
                                ' symbol 3 is unpacked from byte offset 12.
                                tGeometry.Unpack(aGeometrySub, nIndex * 4, aGeometry(nIndex))
                            Next

                            oGeometryData = New CGeometryData(aGeometry, nSymbolCount)

                            ' Raise event
                            moAPI.RaiseGeometryChange(CType(nPeriodicity, ZenveLor.enuPeriodicity), nTimeFrame, oGeometryData)

                        Case 28
                            aSymbolIds = oData.GetIntArray(2)
                            nSymbolCount = oData.GetShort(3)
                            nPeriodicity = oData.GetByte(4)
                            nTimeFrame = oData.GetByte(5)
                            ' Leading and trend values are parallel arrays indexed like the symbol
                            ' ids.
                            aClockLeading = oData.GetSingleArray(9)
                            aClockTrend = oData.GetSingleArray(10)

                            ReDim aSymbolClock(nSymbolCount - 1)

                            For nIndex = 0 To nSymbolCount - 1
                                ' find the client id of symbol
                                aSymbolClock(nIndex).lSymbolId = CInt(moMapIdSrvToClient.Item(aSymbolIds(nIndex)))
                                aSymbolClock(nIndex).fClockLeading = aClockLeading(nIndex)
                                aSymbolClock(nIndex).fClockTrend = aClockTrend(nIndex)
                            Next

                            oSymbolClockData = New CSymbolClockData(aSymbolClock, nSymbolCount)

                            ' Raise event
                            moAPI.RaiseSymbolClockChange(CType(nPeriodicity, ZenveLor.enuPeriodicity), nTimeFrame, oSymbolClockData)

                        Case 9
                            ' Only this message, besides login, resets the 30-second watchdog in
                            ' DoEvents.
                            mdLastTimeUpdate = Now

                        Case 1
                            ' Reads the same error field as a login reply and reports it with a
                            ' login-failure text.
                            nError = CType(oData.GetByte(20), enuNSError)
                            moAPI.RaiseError(nError, "Login failed.")

                    End Select

                End While

            Catch Exc As Exception
                CFileLog.LogException(Exc)
            End Try

        End SyncLock

    End Sub

    ' =================================================================
    Public Overrides Sub DoEvents(ByVal oThread As ObviRia.CThread)

        'Exit if not connected
        If Not mbConnected Then Exit Sub

        'Check for timeout
        If DateDiff(DateInterval.Second, mdLastTimeUpdate, Now()) > 30 Then
            If mbConnected Then
                Disconnect()
                moAPI.OnConnectionDisconnected(Me, enuNSError.enuTimeout) ' logon timeout
                Exit Sub
            End If
        Else

            Try
                SyncLock moListSymbol
                    'Check to see if we have unregister pending
                    If moListUnregister.Count > 0 Then
                        ' Because DateDiff yields a whole number, the test passes once at least
                        ' one second is counted, or as soon as more than 10 ids are waiting. For
                        ' example, 11 ids queued in the same instant are sent at once.
                        If DateDiff(DateInterval.Second, mdUnregisterTime, Now()) >= 0.5 Or moListUnregister.Count > 10 Then
                            ' Unregistrations are sent before registrations in the same pass.
                            SendUnregister()
                            moListUnregister.Clear()
                        End If
                    End If

                    'Check to see if we have register pending
                    If moListRegister.Count > 0 Then
                        ' Same rule as the unregister queue, using the time of the last
                        ' RegisterSymbols call.
                        If DateDiff(DateInterval.Second, mdRegisterTime, Now()) >= 0.5 Or moListRegister.Count > 10 Then
                            SendRegister(moListRegister)
                            ' The queue is cleared even if sending failed part way, because
                            ' SendRegister logs its own exceptions.
                            moListRegister.Clear()
                        End If
                    End If
                End SyncLock

            Catch Exc As Exception
                CFileLog.LogException(Exc)
            End Try

        End If

    End Sub

    ' ==================================================================
    Public Sub GetRegisteredSymbols(ByRef alId() As Integer, ByRef nCount As Integer)

        Dim nIndex As Integer
        Dim tSymbol As tSymbol

        SyncLock moListSymbol

            ' An empty registry gives nCount 0 and an empty array.
            nCount = moListSymbol.Count
            ReDim alId(nCount - 1)

            For nIndex = 0 To nCount - 1
                ' Walks the registry in client-id order but returns server ids.
                tSymbol = moListSymbol.GetByIndex(nIndex)
                alId(nIndex) = tSymbol.SrvId
            Next

        End SyncLock

    End Sub

    ' ==================================================================
    Public Sub FixSymbolsList(ByRef alId() As Integer, ByRef nCount As Integer)

        Dim nIndex As Integer
        Dim nIndexResp As Integer
        Dim tSymbol As tSymbol

        SyncLock moListSymbol
            ' Compacts the array in place. Each known client id is replaced by its server id at
            ' the next write slot, and unknown ids are dropped. For example, [5, 9, 7] with 9
            ' unknown becomes [srv(5), srv(7)] with nCount 2.
            nIndexResp = 0
            For nIndex = 0 To nCount - 1
                If moListSymbol.Contains(alId(nIndex)) Then
                    tSymbol = moListSymbol(alId(nIndex))
                    alId(nIndexResp) = tSymbol.SrvId
                    nIndexResp += 1
                End If
            Next
        End SyncLock

        ' The array is trimmed only when something was dropped. If nothing matched, it becomes
        ' empty.
        If nCount <> nIndexResp Then
            nCount = nIndexResp
            ReDim Preserve alId(nCount - 1)
        End If

    End Sub

    ' ==================================================================
    Public Function SymbolIdSrvToClient(ByVal nClientId As Integer) As Integer

        SyncLock moListSymbol
            ' The argument is looked up as a key of the server-to-client map. A missing key gives
            ' Nothing, which CInt turns into 0.
            Return CInt(moMapIdSrvToClient.Item(nClientId))
        End SyncLock

    End Function

    ' ======================================================================================================
    Private Sub SendRegister(ByVal oListSymbols As SortedList)

        Dim oData As New CBinaryData
        Dim atSymbol As tSymbol
        Dim anCount As Integer
        Dim nIndex As Integer
        ' The bound 128 gives 129 slots, so a batch never exceeds 129 symbols. For example, 300
        ' pending symbols go out as 129, 129 and 42.
        Dim aSymbols(128) As String
        Dim aCountries(128) As String
        Dim aExchanges(128) As String
        Dim ayType(128) As Byte

        Try
            For nIndex = 0 To oListSymbols.Count - 1
                atSymbol = oListSymbols.GetByIndex(nIndex)
                aSymbols(anCount) = atSymbol.Symbol
                aCountries(anCount) = atSymbol.Country
                aExchanges(anCount) = atSymbol.Exchange
                ayType(anCount) = atSymbol.Type
                anCount += 1

                'If list is full then send
                If anCount >= aSymbols.Length Or nIndex = oListSymbols.Count - 1 Then

                    ' trim array length
                    If anCount <> aSymbols.Length Then
                        ' Trimming happens only for the final partial batch, so no later batch
                        ' reads shortened arrays.
                        ReDim Preserve aSymbols(anCount - 1)
                        ReDim Preserve aCountries(anCount - 1)
                        ReDim Preserve aExchanges(anCount - 1)
                        ReDim Preserve ayType(anCount - 1)
                    End If

                    With oData
                        ' The one message object is reused, so it is cleared before each batch.
                        .Reset()
                        .Type = 13
                        .SetShort(6, CShort(anCount))
                        .SetStringArray(1, aSymbols)
                        .SetStringArray(2, aCountries)
                        .SetStringArray(3, aExchanges)
                        .SetByteArray(4, ayType)
                        .SetInt(12, mnCookie)
                        moConnection.QueueOutput(oData)
                    End With

                    ' Restarts filling from slot 0 for the next batch.
                    anCount = 0
                End If
            Next
        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ======================================================================================================
    Private Sub SendUnregister()

        Dim oData As New CBinaryData
        ' 1025 slots, so unregistrations go out in batches of up to 1025 ids.
        Dim aList(1024) As Integer
        Dim nCount As Integer
        Dim nIndex As Integer

        Try
            'create message from list of symbols (ids) to unregister
            For nIndex = 0 To moListUnregister.Count - 1

                ' Values are server ids, taken from the queue as they are.
                aList(nCount) = CInt(moListUnregister(nIndex))
                nCount += 1

                'check if list of symbol ids is ready to be sent
                If nCount >= aList.Length Or nIndex = moListUnregister.Count - 1 Then

                    'trim list if necessary
                    If nCount <> aList.Length Then
                        ReDim Preserve aList(nCount - 1)
                    End If

                    'send message
                    With oData
                        .Reset()
                        .Type = 14
                        .SetShort(6, CShort(nCount))
                        .SetIntArray(5, aList)
                        .SetInt(12, mnCookie)
                    End With
                    ' Queued per batch; the caller clears the queue afterwards.
                    moConnection.QueueOutput(oData)

                    'reset counter
                    nCount = 0

                End If

            Next

        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ======================================================================================================
    Private Sub SendAddPC(ByVal byPeriodicity As Byte, ByVal byCompression As Byte)

        Dim oData As New ObviRia.CBinaryData

        Try
            With oData
                .Type = 17
                .SetByte(1, byPeriodicity)
                .SetByte(2, byCompression)
                .SetInt(3, mnCookie)
            End With

            moConnection.QueueOutput(oData)
            ' Unlike the list and transform messages, periodicity messages are flushed at once
            ' instead of left in the output queue.
            moConnection.FlushOutput()
        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ======================================================================================================
    Private Sub SendRemovePC(ByVal byPeriodicity As Byte, ByVal byCompression As Byte)

        Dim oData As New ObviRia.CBinaryData

        Try
            With oData
                .Type = 18
                .SetByte(1, byPeriodicity)
                .SetByte(2, byCompression)
                .SetInt(3, mnCookie)
            End With

            moConnection.QueueOutput(oData)
            moConnection.FlushOutput()
        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ======================================================================================================
    Private Sub SendSetActivePC(ByVal byPeriodicity As Byte, ByVal byCompression As Byte)

        Dim oData As New ObviRia.CBinaryData

        Try
            With oData
                .Type = 19
                .SetByte(1, byPeriodicity)
                .SetByte(2, byCompression)
                .SetInt(3, mnCookie)
            End With

            moConnection.QueueOutput(oData)
            moConnection.FlushOutput()
        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ======================================================================================================
    Private Sub SendAddList(ByVal byList As Byte)

        Dim oData As New ObviRia.CBinaryData

        Try
            With oData
                .Type = 20
                .SetByte(1, byList)
                .SetInt(2, mnCookie)
            End With

            ' Only queued; the connection sends it later.
            moConnection.QueueOutput(oData)
        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ======================================================================================================
    Private Sub SendRemoveList(ByVal byList As Byte)

        Dim oData As New ObviRia.CBinaryData

        Try
            With oData
                .Type = 21
                .SetByte(1, byList)
                .SetInt(2, mnCookie)
            End With

            moConnection.QueueOutput(oData)
        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ======================================================================================================
    Private Sub SendTransformSettings()

        Dim oData As CBinaryData

        Try
            oData = New CBinaryData()
            With oData
                .Type = 24
                .SetByte(1, mtSettings.byHeight)
                .SetByte(2, mtSettings.byRadius)
                .SetByte(3, mtSettings.byBodyColor)
                .SetByte(4, mtSettings.byRoofColor)
                .SetByte(5, mtSettings.byClockLeading)
                .SetByte(6, mtSettings.byClockTrend)
                ' The cookie is zero until a login reply sets it.
                .SetInt(7, mnCookie)
            End With

            moConnection.QueueOutput(oData)
        Catch Exc As Exception
            CFileLog.LogException(Exc)
        End Try

    End Sub

    ' ======================================================================================================
    Private Sub Reset()

        ' Each queue is locked on its own instance, unlike DoEvents, which guards them with the
        ' registry lock.
        SyncLock moListRegister
            moListRegister.Clear()
        End SyncLock

        SyncLock moListUnregister
            moListUnregister.Clear()
        End SyncLock

    End Sub

    ' ======================================================================================================
    Private Sub SendLogin()

        Dim oData As New CBinaryData

        ' Marks a login in progress until ProcessLoginResponse handles the reply.
        mbLoggedOn = False
        mbLoggingOn = True

        With oData
            .Type = 2
            ' The login carries the cookie from the login settings, not mnCookie, since no session
            ' exists yet.
            .SetInt(10, moLogin.UpdServerCookie)
            .SetString(3, "VELMEVIK")
            .SetInt(6, 20030101)
        End With

        moConnection.QueueOutput(oData)

        ' Starts the 30-second watchdog, so a missing login reply ends in a timeout disconnect.
        mdLastTimeUpdate = Now

    End Sub

    ' ======================================================================================================
    Private Sub SendLogout()

        Dim oData As New CBinaryData

        oData.Type = 4
        oData.SetInt(1, mnCookie)

        moConnection.QueueOutput(oData)

        mbLoggingOn = False
        mbLoggedOn = False

        ' Clears the connected flag so DoEvents and ProcessClientData stop at once.
        mbConnected = False

    End Sub

    ' ======================================================================================================
    Private Sub ProcessLoginResponse(ByVal oData As CBinaryData)

        Dim nError As enuNSError

        ' Zero errors lead to a stored cookie and a full replay; any other code is reported as a
        ' disconnect with that code.
        nError = CType(oData.GetByte(20), enuNSError)

        If nError = enuNSError.enuNoError Then

            mbLoggedOn = True
            ' Must be stored before OnLogon, because every replayed message carries this cookie.
            mnCookie = oData.GetInt(8)
            mdLastTimeUpdate = Now
            moAPI.OnConnectionConnected(Me)

            ' Runs on the thread that is processing input, while it already holds the registry
            ' lock.
            OnLogon()

        Else

            moAPI.OnConnectionDisconnected(Me, nError)

        End If

        ' Cleared whether the login succeeded or failed.
        mbLoggingOn = False

    End Sub

    ' ======================================================================================================
    Private Sub OnLogon()

        Dim oPC As tPC
        Dim nIndex As Integer

        '1. Send transform settings
        SendTransformSettings()

        '2. Send all added periodicity / compression pair
        SyncLock moListPC
            For nIndex = 0 To moListPC.Count - 1
                oPC = moListPC.GetByIndex(nIndex)
                SendAddPC(oPC.Periodicity, oPC.Compression)
            Next
        End SyncLock

        '3. Set active PC
        SendSetActivePC(mtyActivePC.Periodicity, mtyActivePC.Compression)

        '4. Send all added lists
        SyncLock moListLists
            For nIndex = 0 To moListLists.Count - 1
                SendAddList(CType(moListLists(nIndex), Byte))
            Next
        End SyncLock

        '5. Send all registration on startup
        If moListSymbol.Count > 0 Then
            ' Sends every registered symbol in batches, which replaces anything dropped from the
            ' pending queue by Reset.
            SyncLock moListSymbol
                SendRegister(moListSymbol)
            End SyncLock
        End If

    End Sub

    ' ==================================================================
    Public Overrides Sub OnClientConnectionConnected(ByVal oConnection As CConnection)

        ' The base handler runs first; the login is queued after it, and the reply is handled as
        ' type 2 in ProcessClientData.
        MyBase.OnClientConnectionConnected(oConnection)

        SendLogin()

        CFileLog.LogInfo("MWAPI", "Connection to Distribution server succeeded.")

    End Sub

    ''' <summary>
    ''' Registry entry that keeps both ids with the fields sent in a registration message.
    ''' </summary>
    Private Structure tSymbol
        Public Id As Integer
        Public SrvId As Integer
        Public Symbol As String
        Public Country As String
        Public Exchange As String
        Public Type As Byte
    End Structure

End Class
