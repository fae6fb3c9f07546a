' Keeps the application's broker interface connected to a FIX-style trading server, and keeps
' local collections of accounts, routes, orders and positions in step with it. Connect probes
' configured gateways, opens the real session, then blocks in WaitSignal while pumping UI events
' until the account snapshot and the easy-to-borrow reply mark the session logged in. A background
' thread swaps the server's received-message queue for its own and posts each message through
' moThreadSynch, so the Message* handlers run on the UI thread rather than the reader thread.
' Order, cancel and replace calls queue messages on moFixServer.Connection and key local orders by
' order number and token; server replies then move orders between the open and history collections
' and raise notifications. A server logout starts a timer that reconnects for as long as
' credentials stay stored.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTBrokerageUI110
Imports SyvaNo
Imports VTTradePlanEngine110
Imports VelnoMex

Public Class CTranscendClient
    Implements ZenveLor.IBrokerClient
#Region " Member Variables "

    ''' <summary>
    ''' Section and key under which the default account name is read in Connect and written in
    ''' moNSManager_OnAccountChanged, both in the INI table of the brokerage database.
    ''' </summary>
    Private Const INI_SECTION As String = "Transcend"
    Private Const INI_ITEM_DEFAULT_ACCOUNT As String = "DefaultAccount"

    ''' <summary>
    ''' Given to the message-processing thread so it can be told apart from other threads in a
    ''' debugger or a log.
    ''' </summary>
    Private Const THREAD_NAME_MESSAGES As String = "Contoso Labs : FIX Message Processing Thread"

    ''' <summary>
    ''' Current server session. Connect replaces it once for each gateway probe and once more for
    ''' the real logon. DisconnectInternal shuts it down and sets it to Nothing, which WaitSignal,
    ''' MessageRoutes, MessageAccounts and MessageProcessingThread treat as having no session.
    ''' </summary>
    Private moFixServer As CFixServer
    Private moBrokerageDB As dao.Database

    Private moOTUtility As ZenveLor.IOTUtility
    Private moNotifyManager As CNotificationManager
    Private moPositionData As CPositionDatabase

    ''' <summary>
    ''' Connect sets this to True before it opens any session. It selects the '-IB' INI section, is
    ''' passed into every server and order message, hides the future routes and order types in
    ''' OrderSupport, enables multi-leg orders and adds an extra acknowledgement in
    ''' MessageOrderExecutionReport. It is False only before the first Connect.
    ''' </summary>
    Private mbFIXIB As Boolean

    Private moDataManager As ZenveLor.IDataManager
    Private mnCurrentMode As ZenveLor.enuMode
    Private moAnalyzeManager As ZenveLor.IAnalyzeManager
    Private moSWLiveTradeServer As CSWLiveTradeServerAPI
    Private moTradePlanManager As ZenveLor.ITradePlanManager

    'Trade manager reference.
    Private WithEvents moNSManager As frmBrokerManager

    'Thread for managing incoming messages
    Private moThreadSynch As frmThreadSynch
    ''' <summary>
    ''' Reader thread, created in each Connect and stopped in DisconnectInternal: that method sets
    ''' moEventTerminate and then joins the thread for up to five seconds.
    ''' </summary>
    Private moMessageThread As System.Threading.Thread
    Private moEventTerminate As System.Threading.ManualResetEvent
    ''' <summary>
    ''' Local half of a double buffer. MessageProcessingThread swaps it with moFixServer.RcvdQueue
    ''' while holding RcvdLock, then drains it without the lock while the server fills the other
    ''' queue.
    ''' </summary>
    Private mqueMessagesToProcess As Queue(Of CMessage)

    ''' <summary>
    ''' Local mirrors of the server state. Each Connect rebuilds them as new empty objects and
    ''' DisconnectInternal sets them to Nothing, so code reached while disconnected may find Nothing
    ''' here. Open orders are keyed by order number, and several lookups also use the token, which
    ''' is the text before the first hyphen.
    ''' </summary>
    Private mcolAccounts As ZenveLor.IAccountCollection
    Private mcolOpenPositions As ZenveLor.IPositionCollection
    Private mcolHistPositions As ZenveLor.IPositionHistCollection
    Private mcolOpenOrders As ZenveLor.IOrderCollection
    Private mcolHistOrders As ZenveLor.IOrderCollection
    ''' <summary>
    ''' Route tables for each asset class. MessageRoutes fills them from the server's US-CS, US-OPT
    ''' and US-FUT lists. OrderSupport, PlaceOrder and ReplaceOrder read them to turn a route name
    ''' into a route object.
    ''' </summary>
    Private mcolStockRoutes As ZenveLor.IRouteCollection
    Private mcolOptionRoutes As ZenveLor.IRouteCollection
    Private mcolFutureRoutes As ZenveLor.IRouteCollection
    ''' <summary>
    ''' Symbols from the server's easy-to-borrow reply. UpdateEasyToBorrowList replaces the whole
    ''' list, and OrderSupport passes it on for stock orders.
    ''' </summary>
    Private mlistEasyToBorrow As List(Of String)

    'Timer for monitoring connection to server, to force reconnection automatically on timeout if needed
    Private moTimerMonitor As System.Threading.Timer
    ''' <summary>
    ''' Delegate that MonitorConnection posts to the UI thread. MonitorConnection returns without
    ''' acting while this is Nothing, and Dispose clears it.
    ''' </summary>
    Private mdelMonitorReconnect As del_MonitorReconnect

    'Advise handles.
    Private msAccountHandle As String
    ''' <summary>
    ''' Handles returned when Connect subscribes moNSManager to account, order and position events.
    ''' DisconnectInternal passes them back to unsubscribe.
    ''' </summary>
    Private msOrderHandle As String
    Private msPositionHandle As String

    ''' <summary>
    ''' Typed delegates to the Message* handlers. Connect creates them and MessageProcessingThread
    ''' passes them to BeginInvoke, so each handler runs on moThreadSynch's UI thread with the
    ''' message as its only argument.
    ''' </summary>
    Private mdelMessageLogon As del_MessageLogon
    Private mdelMessageLogout As del_MessageLogout
    Private mdelMessageReject As del_MessageReject
    Private mdelMessageRoutes As del_MessageRoutes
    Private mdelMessageAccounts As del_MessageAccounts
    Private mdelMessageAccountUpdate As del_MessageAccountUpdate
    Private mdelMessagePositionUpdate As del_MessagePositionUpdate
    Private mdelMessageOrder As del_MessageOrder
    Private mdelMessageOrderExecutionReport As del_MessageOrderExecutionReport
    Private mdelMessageOrderCancelReject As del_MessageOrderCancelReject
    Private mdelMessageEMail As del_MessageEMail

    ''' <summary>
    ''' Also returned by the Name property, so notifications and log lines carry the account name
    ''' that was passed to Connect.
    ''' </summary>
    Private msAccountName As String
    ''' <summary>
    ''' Kept after a successful logon so MonitorReconnect can log in again. A failed Connect or an
    ''' explicit Disconnect clears them, and that also makes MonitorConnection dispose its timer.
    ''' When they are empty, Connect shows the login dialog.
    ''' </summary>
    Private msUserID As String
    Private msPassword As String
    ''' <summary>
    ''' Timeout in seconds, read through the Timeout property. It is used for the first gateway
    ''' probe, for the logon wait and for each wait in CancelOrder.
    ''' </summary>
    Private mnTimeout As Integer
    ''' <summary>
    ''' Stored from Connect and returned by the MaxLeverage property. OrderSupport sets a fixed
    ''' leverage of its own instead.
    ''' </summary>
    Private mfMaxLeverage As Single

    ''' <summary>
    ''' Becomes True only at the end of the logon exchange. UpdateEasyToBorrowList sets it when the
    ''' easy-to-borrow reply arrives; MessageAccounts sets it at once when no accounts arrive. Most
    ''' operations refuse to run while it is False, and DisconnectInternal clears it first.
    ''' </summary>
    Private mbLoggedIn As Boolean
    ''' <summary>
    ''' Last rejection text recorded by MessageReject. Connect clears it before a new session. While
    ''' it is non-empty WaitSignal stops waiting, and Connect returns the text as its error; text
    ''' starting with 'Invalid trader login' marks the failure as unrecoverable.
    ''' </summary>
    Private msServerError As String

    ''' <summary>
    ''' Filled by MessageLogon from a gateway reply. Connect clears the received flag before each
    ''' probe and waits on it. The address and port are then used to open the real logon session.
    ''' </summary>
    Private mbGatewayResponse_Received As Boolean
    Private mbgatewayResponse_Available As Boolean
    Private msGatewayResponse_Msg As String
    Private msGatewayResponse_IPAddress As String
    Private mnGatewayResponse_Port As Integer

#End Region 'Member Variables

#Region " IDisposable Implementation "

    ''' <summary>
    ''' Runs a full disconnect, including disposal of the reconnect timer, then drops the references
    ''' to the services that were passed in, so this object no longer holds them. All cleanup
    ''' happens here, so finalization is suppressed.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        DisconnectInternal(True)

        moBrokerageDB = Nothing
        moOTUtility = Nothing
        moNotifyManager = Nothing
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moThreadSynch = Nothing
        mdelMonitorReconnect = Nothing

        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " IBrokerClient Implementation "

    ''' <summary>
    ''' Runs the whole logon in order: get credentials, reset state, rebuild the collections and the
    ''' reader thread, choose a gateway, open the real session, then block in WaitSignal until
    ''' logged in. Returns True only when logged in with at least one account. Besides user
    ''' interaction, MonitorReconnect calls it again after a server logout.
    ''' </summary>
    Private Function Connect(ByVal sUserID As String, ByVal sPassword As String, ByVal sAccountName As String, ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, ByVal sToken As String, ByVal sTokenSecret As String, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, ByVal sForexSpotCode As String, ByVal sForexContributor As String, ByVal sPrimaryExchange As String, ByVal sDefaultCurrency As String, ByRef bUnrecoverableError As Boolean, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.Connect
        ' A Static local keeps its value between calls. Because WaitSignal pumps UI events, a
        ' posted MonitorReconnect or a UI action could reach Connect again while it waits; this
        ' flag turns such a nested call into an immediate False, and the Finally block clears it
        ' on every exit path.
        Static lCanReenter As Boolean

        If lCanReenter = True Then Return False
        lCanReenter = True

        Try

            'If we don't have a user ID and/or password stored, need to prompt the user for them.
            If msUserID Is Nothing OrElse msUserID.Length <= 0 OrElse msPassword Is Nothing OrElse msPassword.Length <= 0 Then
                ' The dialog appears only when a stored credential is missing. After a successful
                ' logon both stay set, so reconnects run without a prompt. If the dialog is
                ' cancelled, the method returns False and leaves sError untouched.
                Dim oWinInfo As ZenveLor.IWindowInfo = Nothing
                moOTUtility.MainWindowDetails(oWinInfo)

                Dim frmLogin As New frmWELRITECLogin

                'Track the current window for parenting
                frmLogin.Initialize(oWinInfo.Handle)

                Dim oResult As System.Windows.Forms.DialogResult = frmLogin.ShowDialog()
                If oResult = Windows.Forms.DialogResult.OK Then
                    frmLogin.GetValues(msUserID, msPassword)
                Else
                    Return False
                End If
            End If

            ' Cleared before the new session so that a rejection left over from an earlier attempt
            ' does not end WaitSignal at once.
            msServerError = ""
            'Disconnect/reset data structures
            DisconnectInternal(False)

            ' DisconnectInternal(False) just above sets the collections, delegates, queue and
            ' trade plan manager to Nothing, so everything from here on is built after it; in the
            ' other order the new objects would be wiped. The reconnect timer is kept, so a failed
            ' attempt does not stop further retries.
            msAccountName = sAccountName
            mnTimeout = nTimeout
            mfMaxLeverage = fMaxLeverage

            ' Built again on every Connect because DisconnectInternal sets them to Nothing. The
            ' reader thread needs them before the first server message is posted.
            mdelMessageLogout = New del_MessageLogout(AddressOf MessageLogout)
            mdelMessageLogon = New del_MessageLogon(AddressOf MessageLogon)
            mdelMessageReject = New del_MessageReject(AddressOf MessageReject)
            mdelMessageRoutes = New del_MessageRoutes(AddressOf MessageRoutes)
            mdelMessageAccounts = New del_MessageAccounts(AddressOf MessageAccounts)
            mdelMessageAccountUpdate = New del_MessageAccountUpdate(AddressOf MessageAccountUpdate)
            mdelMessagePositionUpdate = New del_MessagePositionUpdate(AddressOf MessagePositionUpdate)
            mdelMessageOrder = New del_MessageOrder(AddressOf MessageOrder)
            mdelMessageOrderExecutionReport = New del_MessageOrderExecutionReport(AddressOf MessageOrderExecutionReport)
            mdelMessageOrderCancelReject = New del_MessageOrderCancelReject(AddressOf MessageOrderCancelReject)
            mdelMessageEMail = New del_MessageEMail(AddressOf MessageEMail)

            mlistEasyToBorrow = New List(Of String)

            mcolStockRoutes = New CRouteCollection
            mcolOptionRoutes = New CRouteCollection
            mcolFutureRoutes = New CRouteCollection
            mcolAccounts = New CAccountCollection
            mcolOpenOrders = New COrderCollection
            mcolHistOrders = New COrderCollection
            mcolOpenPositions = New CPositionCollection
            mcolHistPositions = New CPositionHistCollection

            ' A new queue and an unsignalled terminate event for the new reader thread. The thread
            ' starts before any CFixServer exists and just waits in 10 ms steps until moFixServer
            ' is set.
            mqueMessagesToProcess = New Queue(Of CMessage)
            moEventTerminate = New System.Threading.ManualResetEvent(False)

            moMessageThread = New System.Threading.Thread(AddressOf MessageProcessingThread)
            moMessageThread.Name = THREAD_NAME_MESSAGES
            moMessageThread.Start()
            modOTError.Log(String.Format("{0} connecting.", Name))

            mbFIXIB = True

            Dim oIni As VelnoMex.CIni
            ' Because mbFIXIB was set just above, the section becomes 'FIXServer-IB'. The same
            ' section name is used for the debug keys and for the gateway list.
            Dim sIniSection As String = "FIXServer"
            If mbFIXIB Then sIniSection &= "-IB"

            ' Reads an optional debug endpoint from the INI table of the main database. The
            ' gateway search is skipped only when both a non-empty address and a positive port are
            ' present.
            oIni = New VelnoMex.CIni(VelnoMex.CDBUtils.OTDBPath, VelnoMex.CDBUtils.INITableName)
            Dim sDebugIP As String = oIni.LoadData(sIniSection, "DebugAddress", "")
            Dim nDebugPort As Integer = oIni.LoadData(sIniSection, "DebugPort", 0)

            'Load logon session files from our normal path.
            Dim sServerDir As String = VelnoMex.modAppUtils.AppPath & "\Brokerage\Transcend\"

            'If we have a debug connection specified, then immediately see if we can connect to the specified debug server.
            'If so, use it. Otherwise, go through our default fail-over gateways.
            If sDebugIP.Length > 0 AndAlso nDebugPort > 0 Then
                ' The debug endpoint goes straight into the gateway fields, which the real logon
                ' below reads.
                msGatewayResponse_IPAddress = sDebugIP
                mnGatewayResponse_Port = nDebugPort
            Else
                ' Default port from the web INI file; a gateway reply in MessageLogon overwrites
                ' it. With Option Strict Off the string result is converted to Integer implicitly,
                ' so a value that is not numeric throws here.
                mnGatewayResponse_Port = VelnoMex.CIni.LoadStringFromIni(VelnoMex.modAppUtils.AppPath & VelnoMex.CDBUtils.WebINIPath, sIniSection, "Port", "0")

                ' Probes GatewayAddress_0, GatewayAddress_1 and so on, in order. Each probe waits
                ' for MessageLogon to record a gateway reply: the full Timeout for the first
                ' entry, five seconds for each later one. The loop stops at the first reply or at
                ' the first index whose address is empty or whose port is zero. Example: if
                ' entries 0 and 1 exist and neither answers, the search takes Timeout + 5 seconds
                ' and ends when index 2 is missing.
                Dim nLogonAttempt As Integer = 0
                Dim sGatewayAddress As String = ""
                Dim nGatewayPort As Integer = 0
                Do
                    mbGatewayResponse_Received = False

                    sGatewayAddress = VelnoMex.CIni.LoadStringFromIni(VelnoMex.modAppUtils.AppPath & VelnoMex.CDBUtils.WebINIPath, sIniSection, "GatewayAddress_" & nLogonAttempt, "").Trim()
                    nGatewayPort = VelnoMex.CIni.LoadStringFromIni(VelnoMex.modAppUtils.AppPath & VelnoMex.CDBUtils.WebINIPath, sIniSection, "GatewayPort_" & nLogonAttempt, "0")
                    If sGatewayAddress.Length > 0 AndAlso nGatewayPort <> 0 Then
                        ' Each probe replaces moFixServer. The probe session gets the user ID with
                        ' an empty password, and MessageLogon reads its reply through IsGateway.
                        moFixServer = New CFixServer("NIRVMULTI", sServerDir, sServerDir, "", True, sGatewayAddress, nGatewayPort, mbFIXIB, msUserID, "", False)

                        ' TIIf picks Timeout seconds for attempt 0 and five seconds for every
                        ' later attempt. A timeout is only logged, and the loop goes on to the
                        ' next index.
                        If WaitSignal(TimeSpan.FromSeconds(modUtility.TIIf(nLogonAttempt = 0, Timeout, 5)), mbGatewayResponse_Received) = False Then
                            modOTError.Log(String.Format("Gateway {0}:{1} not available.", sGatewayAddress, nGatewayPort))
                        End If
                    End If
                    nLogonAttempt += 1

                Loop Until mbGatewayResponse_Received OrElse (sGatewayAddress.Length <= 0 OrElse nGatewayPort = 0)
            End If
            ' Only the first INI object needs disposing here; the gateway entries were read
            ' through the static LoadStringFromIni helper.
            oIni.Dispose()

            ' The trade plan manager has to exist before the real session starts, because
            ' MessageAccounts calls SetGroupings on it and hands it to frmBrokerManager. It is
            ' created again on each attempt because DisconnectInternal disposes it.
            moTradePlanManager = New VTTradePlanEngine110.CTradePlanManager(Me, moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moThreadSynch, moBrokerageDB, False) With {.NotifyManager = moNotifyManager}

            'If we return GatewayResponse_Received then this is the gateway to connect to.
            moFixServer = New CFixServer("NIRVMULTI", sServerDir, sServerDir, "", True, msGatewayResponse_IPAddress, mnGatewayResponse_Port, mbFIXIB, msUserID, msPassword, False)

            'Wait a maximum of timeout seconds for a logon, as soon as we logon, server will 
            '   send back our info.
            If WaitSignal(TimeSpan.FromSeconds(Timeout), mbLoggedIn) AndAlso mcolAccounts IsNot Nothing AndAlso mcolAccounts.NumAccounts > 0 Then
                'kill timer to prevent reconnection associated with this method
                If moTimerMonitor IsNot Nothing Then
                    ' A successful logon disposes the reconnect timer that MessageLogout may have
                    ' started; otherwise MonitorConnection would keep firing every five seconds.
                    moTimerMonitor.Dispose()
                    moTimerMonitor = Nothing
                End If

                'Success
                moNotifyManager.NotifyBrokerEvent(Broker, Name, CNotificationManager.enuBrokerEvent.enuConnect, True, True)
                ' Connect and logon events are raised only after the account check has passed, so
                ' listeners never see a logon without accounts.
                moNotifyManager.NotifyBrokerEvent(Broker, Name, CNotificationManager.enuBrokerEvent.enuLogon, True, True)

                'Advise order place notify.
                moNotifyManager.AdviseAccountEvents(Broker, moNSManager, msAccountHandle)
                ' Subscribes moNSManager, which MessageAccounts created during the wait, to
                ' account, order and position events. The handles are kept so DisconnectInternal
                ' can unsubscribe later.
                moNotifyManager.AdviseOrderEvents(Broker, moNSManager, msOrderHandle)
                moNotifyManager.AdvisePositionEvents(Broker, moNSManager, msPositionHandle)
                moOTUtility.RelayBrokerConnection(True)

                'Try and load the default account from the ini.
                oIni = New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)
                ' Prefers the name saved by moNSManager_OnAccountChanged and otherwise takes the
                ' first account. If the saved name no longer exists, SetDefaultAccount returns
                ' False and no account is made the default.
                Dim sDefaultAccount As String
                Try
                    sDefaultAccount = oIni.LoadData(INI_SECTION, INI_ITEM_DEFAULT_ACCOUNT, "")
                Finally
                    oIni.Dispose()
                End Try
                If sDefaultAccount.Length > 0 Then
                    SetDefaultAccount(sDefaultAccount)
                ElseIf mcolAccounts.Accounts.Count > 0 Then
                    SetDefaultAccount(mcolAccounts.Accounts.Item(0).AccountName)
                End If

                ' Trade plans are initialised last, once accounts, positions, groupings and the
                ' default account are in place.
                moTradePlanManager.InitTradeplans()

                'Update status screen.
                If goProcess IsNot Nothing Then goProcess.ProcessMajor = "Connected to " & Name

                Return True
            End If

            'Time out
            If mbLoggedIn = False Then
                'Release the trade plan manager.
                If moTradePlanManager IsNot Nothing Then moTradePlanManager.Dispose()
                ' The wait ended before logon completed, so the trade plan manager built for this
                ' attempt is released. When logon did complete but no account arrived, the other
                ' message is used instead.
                moTradePlanManager = Nothing
                sError = TL("We could not login to the server.")
            Else
                sError = TL("There are no enabled accounts for the given login.")
            End If

            'Don't store this information if we're not logged in.
            msUserID = ""
            ' Clearing the credentials makes the next Connect prompt again. It also makes
            ' MonitorConnection dispose its timer on its next tick, so a failed logon is not
            ' retried forever.
            msPassword = ""

            ' A server rejection takes precedence over the generic text. Example: a rejection
            ' starting 'Invalid trader login' replaces sError and sets bUnrecoverableError to
            ' True; any other rejection sets the flag to False.
            If msServerError.Length > 0 Then
                sError = msServerError
                bUnrecoverableError = msServerError.StartsWith("Invalid trader login")
            End If
            ' Tears down the partial session but keeps the timer, as the reset at the start of
            ' Connect does.
            DisconnectInternal(False)
            Return False
        Finally
            lCanReenter = False
        End Try

    End Function

    ''' <summary>
    ''' Clears the credentials first, so a running reconnect timer stops on its next tick. It then
    ''' disconnects with the timer disposed and raises a disconnect event. The result is True in
    ''' every case.
    ''' </summary>
    Private Function IBrokerClient_Disconnect() As Boolean Implements ZenveLor.IBrokerClient.Disconnect
        'Log out of the server and drop FIX connection

        msUserID = ""
        msPassword = ""

        DisconnectInternal(True)
        moNotifyManager.NotifyBrokerEvent(Broker, Name, CNotificationManager.enuBrokerEvent.enuDisconnect, True, True)
        Return True
    End Function

    ''' <summary>
    ''' Only hides the manager window; the window is shut down and released in DisconnectInternal.
    ''' </summary>
    Private Sub IBrokerClient_CloseManagers() Implements ZenveLor.IBrokerClient.CloseManagers
        If moNSManager IsNot Nothing Then moNSManager.Hide()
    End Sub

    ''' <summary>
    ''' Each Show* method below does nothing until logon has completed, since moNSManager exists
    ''' only after MessageAccounts has run. When logged in, it restores the window, selects a page
    ''' and brings the window to the front.
    ''' </summary>
    Private Sub IBrokerClient_ShowAccountInfo() Implements IBrokerClient.ShowAccountInfo
        If mbLoggedIn = False Then Exit Sub

        moNSManager.WindowState = Windows.Forms.FormWindowState.Normal
        moNSManager.ShowAccountInfo()
        moNSManager.BringToFront()
    End Sub

    Private Sub IBrokerClient_ShowPositionInfo() Implements ZenveLor.IBrokerClient.ShowPositionInfo
        If mbLoggedIn = False Then Exit Sub

        moNSManager.WindowState = Windows.Forms.FormWindowState.Normal
        moNSManager.ShowPositionInfo()
        moNSManager.BringToFront()
    End Sub

    Private Sub IBrokerClient_ShowOrderInfo() Implements ZenveLor.IBrokerClient.ShowOrderInfo
        If mbLoggedIn = False Then Exit Sub

        moNSManager.WindowState = Windows.Forms.FormWindowState.Normal
        moNSManager.ShowOrderInfo()
        moNSManager.BringToFront()
    End Sub

    Private Sub IBrokerClient_ShowNotifications() Implements ZenveLor.IBrokerClient.ShowNotifications
        If mbLoggedIn = False Then Exit Sub

        moNSManager.WindowState = Windows.Forms.FormWindowState.Normal
        moNSManager.ShowOrderInfo()
        moNSManager.BringToFront()
    End Sub

    Private Function IBrokerClient_EditSettings() As Boolean Implements ZenveLor.IBrokerClient.EditSettings
        Return False
    End Function

    ''' <summary>
    ''' Builds a new description of what this broker accepts on every call: per-account figures, the
    ''' easy-to-borrow list and, for each symbol type and order type, the allowed actions, routes
    ''' and time-in-force values. moNSManager_OnPlaceOrder passes it to frmOrderSetup. Stock and
    ''' fund entries use the stock routes and option entries use the option routes; future entries
    ''' are added only while mbFIXIB is False.
    ''' </summary>
    Private Function OrderSupport() As ZenveLor.IOrderSupport Implements ZenveLor.IBrokerClient.OrderSupport
        Dim oBOSupport As ZenveLor.IOrderSupport
        Dim dTotalPositionsValue As Double
        Dim oAccount As ZenveLor.IAccount

        Dim lstLongRoutes As New List(Of String)
        Dim lstShortRoutes As New List(Of String)
        Dim lstFutureRoutes As New List(Of String)
        Dim lstAllRoutes As New List(Of String)

        oBOSupport = New VelnoMex.COrderSupport(Broker)

        'Populate account information.
        If mcolAccounts IsNot Nothing Then
            ' Each account contributes its name, margin, equity, buying power and total position
            ' value. When disconnected, mcolAccounts is Nothing and the result has no accounts.
            For Each oAccount In mcolAccounts.Accounts
                dTotalPositionsValue = oAccount.TotalPositionsValue
                oBOSupport.AddAccountSupport(oAccount.AccountName, oAccount.Margin, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.CurrentEquity, dTotalPositionsValue)
            Next
        End If

        ' Leverage is fixed at 400 here, whatever value was passed to Connect.
        oBOSupport.MaxLeverage = 400
        oBOSupport.AddToEasyToBorrowList(mlistEasyToBorrow, ZenveLor.enuSymbolType.enuSymbolTypeStock)

        ' Stock route list: the default route appears under the shared DefaultRoute name, and the
        ' other names follow in sorted order. Example: routes B, SMART (the default) and A give
        ' DefaultRoute, A, B. lstAllRoutes is cleared and reused for each asset class.
        If mcolStockRoutes IsNot Nothing Then
            lstAllRoutes.Clear()
            For Each oRoute As IRoute In mcolStockRoutes.Routes
                If oRoute.DefaultRoute = True Then
                    lstLongRoutes.Add(VelnoMex.COrderUtils.DefaultRoute)
                Else
                    lstAllRoutes.Add(oRoute.Name)
                End If
            Next
            lstAllRoutes.Sort()
            lstLongRoutes.AddRange(lstAllRoutes)
        End If

        ' Option routes go into the list named for short routes, which every option entry below
        ' uses.
        If mcolOptionRoutes IsNot Nothing Then
            lstAllRoutes.Clear()
            For Each oRoute As IRoute In mcolOptionRoutes.Routes
                If oRoute.DefaultRoute = True Then
                    lstShortRoutes.Add(VelnoMex.COrderUtils.DefaultRoute)
                Else
                    lstAllRoutes.Add(oRoute.Name)
                End If
            Next
            lstAllRoutes.Sort()
            lstShortRoutes.AddRange(lstAllRoutes)
        End If

        ' Future routes are collected only while mbFIXIB is False.
        If mbFIXIB = False AndAlso mcolFutureRoutes IsNot Nothing Then
            lstAllRoutes.Clear()
            For Each oRoute As IRoute In mcolFutureRoutes.Routes
                If oRoute.DefaultRoute = True Then
                    lstFutureRoutes.Add(VelnoMex.COrderUtils.DefaultRoute)
                Else
                    lstAllRoutes.Add(oRoute.Name)
                End If
            Next
            lstAllRoutes.Sort()
            lstFutureRoutes.AddRange(lstAllRoutes)
        End If

        Dim asLongRoutes() As String = lstLongRoutes.ToArray()
        Dim asShortRoutes() As String = lstShortRoutes.ToArray()
        ' Stays Nothing when the future entries are skipped; every use of it is inside the same
        ' mbFIXIB check.
        Dim asFutureRoutes() As String = Nothing
        If mbFIXIB = False Then asFutureRoutes = lstFutureRoutes.ToArray()

        ' Order forms preselect this name; PlaceOrder maps it to the default route of the symbol's
        ' asset class.
        oBOSupport.DefaultRoute = VelnoMex.COrderUtils.DefaultRoute

        'Setup order type support information.
        Dim enmLongActions() As ZenveLor.IOrder.enuOrderAction = {ZenveLor.IOrder.enuOrderAction.enuBuy, ZenveLor.IOrder.enuOrderAction.enuSell, ZenveLor.IOrder.enuOrderAction.enuSellShort, ZenveLor.IOrder.enuOrderAction.enuCover}
        ' All order types allow the same four actions. Most also allow Day, OPG and IOC, but
        ' market-on-open allows only OPG, stop and trailing stop only GTC, and stop-limit only
        ' Day.
        Dim enmTIF() As ZenveLor.IOrder.enuTimeInForce = {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuOPG, ZenveLor.IOrder.enuTimeInForce.enuIOC}

        'Market open order support.
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuMarketOpen, enmLongActions, asLongRoutes, {ZenveLor.IOrder.enuTimeInForce.enuOPG}, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFund, ZenveLor.IOrder.enuOrderType.enuMarketOpen, enmLongActions, asLongRoutes, {ZenveLor.IOrder.enuTimeInForce.enuOPG}, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuMarketOpen, enmLongActions, asShortRoutes, {ZenveLor.IOrder.enuTimeInForce.enuOPG}, False)

        'Limit order support.
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuLimit, enmLongActions, asLongRoutes, enmTIF, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuLimit, enmLongActions, asShortRoutes, enmTIF, False)
        If mbFIXIB = False Then
            oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuLimit, enmLongActions, asFutureRoutes, enmTIF, False)
        End If

        'Stop order support.
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuStopMarket, enmLongActions, asLongRoutes, {ZenveLor.IOrder.enuTimeInForce.enuGTC}, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuStopMarket, enmLongActions, asShortRoutes, {ZenveLor.IOrder.enuTimeInForce.enuGTC}, False)

        'Market order support.
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFund, ZenveLor.IOrder.enuOrderType.enuMarket, enmLongActions, asLongRoutes, enmTIF, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuMarket, enmLongActions, asLongRoutes, enmTIF, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFund, ZenveLor.IOrder.enuOrderType.enuMarket, enmLongActions, asLongRoutes, enmTIF, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuMarket, enmLongActions, asShortRoutes, enmTIF, False)
        If mbFIXIB = False Then
            oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuMarket, enmLongActions, asFutureRoutes, enmTIF, False)
            oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFutureSpread, ZenveLor.IOrder.enuOrderType.enuMarket, enmLongActions, asFutureRoutes, enmTIF, False)
        End If

        'Trailing stop order support.
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuTrailingStop, enmLongActions, asLongRoutes, {ZenveLor.IOrder.enuTimeInForce.enuGTC}, False)

        'Stop-Limit order support.
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuStopLimit, enmLongActions, asLongRoutes, {ZenveLor.IOrder.enuTimeInForce.enuDay}, False)

        'Scale order support.
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuReserve, enmLongActions, asLongRoutes, enmTIF, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuReserve, enmLongActions, asShortRoutes, enmTIF, False)
        If mbFIXIB = False Then
            oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuReserve, enmLongActions, asFutureRoutes, enmTIF, False)
        End If
        ' The partial entries mirror the reserve entries: stocks and options always, futures only
        ' while mbFIXIB is False.
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuPartial, enmLongActions, asLongRoutes, enmTIF, False)
        oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuPartial, enmLongActions, asShortRoutes, enmTIF, False)
        If mbFIXIB = False Then
            oBOSupport.AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuPartial, enmLongActions, asFutureRoutes, enmTIF, False)
        End If

        'Other support flags.
        oBOSupport.AllorNone = True

        Return oBOSupport
    End Function

    ''' <summary>
    ''' Cancels by sending a cancel request under a new client order number, then blocks until the
    ''' order has left the open list. A Boolean function that returns Nothing yields False. Only
    ''' orders in mcolOpenOrders can be cancelled; a number that is only in history gives an error.
    ''' </summary>
    Private Function CancelOrder(ByVal sOrderNumber As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrder
        'Cancels order with given order number, if possible

        If mbLoggedIn = False Then
            sError = TL("Broker '%1' is not connected.", Broker)
            Return Nothing
        End If

        Dim oOrder As IOrder

        'Get order object from order number. Order must be in the open order list
        If mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            ' The message is built from this clone, so the order's details are still at hand after
            ' its entry is removed below.
            oOrder = mcolOpenOrders.Order(sOrderNumber).Clone
        Else
            sError = TL("The given order number does not exist to cancel: '%1'", sOrderNumber)
            Return False
        End If

        CLogUtils.LogIt(String.Format("{0}, {1}: {2} cancelling order (Order Number: {3}).", oOrder.Symbol, oOrder.Exchange, Broker, sOrderNumber), CLogUtils.enuLogFrequency.enuHigh)

        'Assign new order number and set order event to pending change. We'll catch the server response in a different thread
        Dim sNewOrderNumber As String = oOrder.Token & "-" & System.Guid.NewGuid().ToString()

        ' The new number keeps the order's token and adds a fresh GUID, "<token>-<guid>".
        ' OrderWELRITECToNS reads the token back as the text before the first hyphen.
        Dim infoNew As ZenveLor.IOrder = oOrder.Clone()
        infoNew.OrderNumber = sNewOrderNumber
        infoNew.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderPendingCancel
        ' The open list is re-keyed to the new number before sending, so the server's reply for
        ' that number finds the order. From here on, the old number is no longer in the list.
        mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)
        mcolOpenOrders.AddOrder(sNewOrderNumber, infoNew)

        'create and send message
        Dim msgCancel As CMessageF_OrderCancel
        Dim sSymbolType As String
        Dim sSymbol As String

        With oOrder
            ' Multi-leg orders are cancelled by their full leg description with security type
            ' MLEG, the form OrderWELRITECToNS reads from the server.
            If .MultiLeg Then
                sSymbolType = "MLEG"
                sSymbol = .MultiLegDescription
            Else
                sSymbolType = CTranscendUtils.SymbolTypeToString(.SymbolType)
                sSymbol = .Symbol
            End If
            msgCancel = New CMessageF_OrderCancel(CMessage.enuSendTo.enuConnection, _
                                                        moFixServer.Connection.ConnectionID, _
                                                        .AccountName, _
                                                        sNewOrderNumber, _
                                                        .OrderNumber, _
                                                        sSymbol, _
                                                        .Country, _
                                                        .Exchange, _
                                                        sSymbolType, _
                                                        CTranscendUtils.OrderActionToString(.OrderAction), _
                                                        CInt(.Quantity), _
                                                        Now.ToUniversalTime())
        End With

        ' Queued on the connection; the call does not wait for the send to happen.
        moFixServer.Connection.AddMsgToSend(msgCancel)

        'Wait for a response
        Dim bSuccess As Boolean
        ' The wait succeeds once neither number is in the open list. The old number was removed
        ' above, so in practice the wait ends when MessageOrderExecutionReport (canceled) or
        ' MessageOrderCancelReject removes the new-numbered entry. On a timeout the pending-cancel
        ' entry stays in the list.
        bSuccess = WaitForOrderCancellation(oOrder.OrderNumber, sNewOrderNumber, TimeSpan.FromSeconds(Timeout))

        If bSuccess Then
            CLogUtils.LogIt(String.Format("{0}, {1}: {2} order cancelled (Order Number: {3}).", sSymbol, oOrder.Exchange, Broker, sOrderNumber), CLogUtils.enuLogFrequency.enuHigh)
        Else
            sError = TL("Attempting to cancel order#: '%1' has timed out.  Please try again later.", sOrderNumber)
            CLogUtils.LogIt(String.Format("{0}, {1}: {2} order cancellation failed (Order Number: {3}, Reason: {4})!", sSymbol, oOrder.Exchange, Broker, sOrderNumber, sError), CLogUtils.enuLogFrequency.enuHigh)
        End If
        Return bSuccess

    End Function

    ''' <summary>
    ''' Cancels only orders that are acknowledged or live; submitted and pending orders are skipped
    ''' and do not affect the result. Each cancel blocks in CancelOrder's wait. The first failure
    ''' stops the loop and leaves its message in sError. If no order matches, the result is True.
    ''' </summary>
    Private Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrders
        'Cancels all outstanding orders for the given symbol

        If mbLoggedIn = False Then
            sError = TL("Broker '%1' is not connected.", Broker)
            Return Nothing
        End If

        Dim bSuccess As Boolean = True
        Dim oOrder As IOrder

        'Must go through and loop orders until all are cancelled for the given symbol
        For Each oOrder In mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)

            If oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged _
                    OrElse oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then

                bSuccess = bSuccess And CancelOrder(oOrder.OrderNumber, sError)
                If bSuccess = False Then Exit For
            End If
        Next

        Return bSuccess

    End Function

    ''' <summary>
    ''' Same rule as the overload above, but it matches orders by account, symbol and country only.
    ''' </summary>
    Private Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrders
        'Cancels all outstanding orders for the given symbol

        If mbLoggedIn = False Then
            sError = TL("Broker '%1' is not connected.", Broker)
            Return Nothing
        End If

        Dim bSuccess As Boolean = True
        Dim oOrder As IOrder

        'Must go through and loop orders until all are cancelled for the given symbol
        For Each oOrder In mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry)

            If oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged _
                    OrElse oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then

                bSuccess = bSuccess And CancelOrder(oOrder.OrderNumber, sError)
                If bSuccess = False Then Exit For
            End If
        Next

        Return bSuccess

    End Function

    ''' <summary>
    ''' Same rule again, but orders are selected through OrdersByUnderlyer. CloseEntirePosition
    ''' calls this with the position's underlyer.
    ''' </summary>
    Private Function CancelOrdersByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrdersByUnderlyer
        'Cancels all outstanding orders for the given underlyer

        If mbLoggedIn = False Then
            sError = TL("Broker '%1' is not connected.", Broker)
            Return Nothing
        End If

        Dim bSuccess As Boolean = True
        Dim oOrder As IOrder

        'Must go through and loop orders until all are cancelled for the given symbol
        For Each oOrder In mcolOpenOrders.OrdersByUnderlyer(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)

            If oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged _
                    OrElse oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then

                bSuccess = bSuccess And CancelOrder(oOrder.OrderNumber, sError)
                If bSuccess = False Then Exit For
            End If
        Next

        Return bSuccess

    End Function

    ''' <summary>
    ''' Unlike CancelOrders, this tries every open order in the account whatever its state. It
    ''' reports an error when the account is unknown or has no open orders. bSuccess starts as False
    ''' and takes the result of each cancel, so the value returned is that of the last cancel
    ''' attempted.
    ''' </summary>
    Private Function CancelAllOrdersInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelAllOrdersInAccount
        'Cancels all outstanding orders within the given account

        If mbLoggedIn = False Then
            sError = TL("Broker '%1' is not connected.", Broker)
            Return Nothing
        End If

        Dim bSuccess As Boolean
        Dim oOrder As IOrder

        'Account exists?
        If mcolAccounts.ContainsAccount(sAccountName) Then

            'Account contains open orders?
            If mcolOpenOrders.OrdersByAccount(sAccountName).Count > 0 Then

                For Each oOrder In mcolOpenOrders.OrdersByAccount(sAccountName)
                    bSuccess = CancelOrder(oOrder.OrderNumber, sError)
                    If bSuccess = False Then Exit For
                Next

            Else
                sError = TL("The given account does not contain any open orders: '%1'.", sAccountName)
                Return False
            End If

        Else
            sError = TL("The given account to cancel orders under does not exist: '%1'.", sAccountName)
            Return False
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Steps in order: unapply the active trade plan (a failure aborts), cancel the working orders
    ''' on the underlyer (a failure is only logged), then close each subposition with a market
    ''' order. A manager with no subpositions left is removed instead. AndAlso stops calling
    ''' CloseSubPosition after the first failure.
    ''' </summary>
    Private Function CloseEntirePosition(ByVal sAccountName As String, ByVal sUnderlyer As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bConfirmValues As Boolean, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseEntirePosition
        'Close out all subpositions of underlyer specified that meets the given criteria

        If mbLoggedIn = False Then
            sError = TL("Broker '%1' is not connected.", Broker)
            Return Nothing
        End If

        Dim bSuccess As Boolean = True

        'When closing a position, cancel and outstanding orders first
        If moTradePlanManager IsNot Nothing Then
            If moTradePlanManager.UnapplyTradePlan(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sError) = False Then
                Return False
            End If
        End If

        Dim sCancelError As String
        ' A failure to cancel does not stop the close; the market orders are still sent.
        If CancelOrdersByUnderlyer(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sCancelError) = False Then
            'Only log failures..
            CLogUtils.LogIt(String.Format("{0}: Failed to cancel orders for symbol during position closure. Error: {1}", sUnderlyer, sCancelError), CLogUtils.enuLogFrequency.enuHigh)
        End If


        Dim oPosition As IPositionManager
        Dim oSubPosition As IPosition

        ' Looks up the manager by account and underlyer. If no manager is found, there is nothing
        ' to close and the result is True.
        oPosition = mcolOpenPositions.Position(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType)

        If oPosition IsNot Nothing Then
            If oPosition.NumPositions > 0 Then
                For Each oSubPosition In oPosition.Positions
                    bSuccess = bSuccess AndAlso CloseSubPosition(oSubPosition, sError)
                    If bSuccess = False Then Exit For
                Next
            Else
                mcolOpenPositions.RemovePosition(oPosition)
            End If
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Closes one subposition. It cancels the subposition's working orders and unapplies the trade
    ''' plan on its underlyer. It then either removes a subposition that is already flat, or sends a
    ''' Day market order for the closeable quantity through the default route. True means the order
    ''' was queued, not that it was filled.
    ''' </summary>
    Public Function CloseSubPosition(ByVal oSubPosition As ZenveLor.IPosition, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseSubPosition
        'close subposition specified
        Dim sStackTrace As String = String.Empty
        Try
            Dim oOrderDetails As New ZenveLor.CTypePlaceOrderDetails
            Dim oPosition As IPositionManager
            Dim sOrderToken As String

            'Cancel any outstanding orders if needed
            With oSubPosition

                ' The result of the cancel is ignored, so sError may hold its message even when
                ' the close goes ahead.
                CancelOrders(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, sError)
                If moTradePlanManager IsNot Nothing Then
                    If moTradePlanManager.UnapplyTradePlan(.AccountName, .UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType, sError) = False Then
                        Return False
                    End If
                End If

                oPosition = mcolOpenPositions.Position(.AccountName, .UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType)

            End With

            If oPosition IsNot Nothing Then
                ' A closeable quantity of zero counts as already closed: the subposition is
                ' dropped locally and a removal event is raised. The manager is removed too once
                ' it has no subpositions left.
                If oSubPosition.CloseableQuantity = 0 Then
                    'Nothing left to close, remove the sub position.
                    oPosition.RemovePosition(oSubPosition)
                    moNotifyManager.NotifyPositionEvent(Name, CNotificationManager.enuPositionEvent.enuPositionRemoved, oSubPosition)
                    If oPosition.NumPositions = 0 Then mcolOpenPositions.RemovePosition(oPosition)
                Else
                    'Send a market order for the closeable quantity.
                    oOrderDetails.sAccountName = oSubPosition.AccountName
                    oOrderDetails.sSymbol = oSubPosition.UnderlyerSymbol
                    oOrderDetails.OptionContract = oSubPosition.OptionContract
                    oOrderDetails.nPeriodicity = oSubPosition.Periodicity
                    oOrderDetails.nCompression = oSubPosition.Compression
                    ' The sign chooses the side and Abs gives the size. Example: a
                    ' CloseableQuantity of 300 sends Sell 300, and -200 sends Cover 200.
                    If oSubPosition.CloseableQuantity > 0 Then
                        oOrderDetails.nOrderAction = ZenveLor.IOrder.enuOrderAction.enuSell
                    Else
                        oOrderDetails.nOrderAction = ZenveLor.IOrder.enuOrderAction.enuCover
                    End If
                    oOrderDetails.nOrderType = ZenveLor.IOrder.enuOrderType.enuMarket
                    oOrderDetails.nOrderTIF = ZenveLor.IOrder.enuTimeInForce.enuDay
                    oOrderDetails.sOrderRoute = VelnoMex.COrderUtils.DefaultRoute
                    oOrderDetails.fQuantity = Math.Abs(oSubPosition.CloseableQuantity)
                    ' PlaceOrder writes its error text into the token argument, so that text is
                    ' what goes into sError on failure.
                    If PlaceOrder(oOrderDetails, sOrderToken, Nothing) = False Then
                        sError = sOrderToken
                        Return False
                    End If
                End If
            End If

            Return True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Closes every subposition of every manager in the account. Exit For leaves only the inner
    ''' loop and And does not short-circuit, so after a failure the later managers are still closed
    ''' while the result stays False.
    ''' </summary>
    Private Function CloseAllPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseAllPositionsInAccount
        'Close all open sub positions in the given account
        Dim oPositions As List(Of IPositionManager)
        Dim oPosition As IPositionManager
        Dim oSubPosition As IPosition

        If mcolAccounts.ContainsAccount(sAccountName) Then
            oPositions = mcolOpenPositions.PositionsByAccount(sAccountName)

            'Loop through position collection, sending notifications of all that closed.
            Dim bSuccess As Boolean = True
            For Each oPosition In oPositions
                For Each oSubPosition In oPosition.Positions
                    bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                    If bSuccess = False Then Exit For
                Next
            Next

            Return bSuccess
        Else
            sError = TL("The account does not exist: '%1'", sAccountName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same walk as CloseAllPositionsInAccount, limited to subpositions whose AggregateQuantity is
    ''' positive. Short subpositions are left alone.
    ''' </summary>
    Private Function IBrokerClient_CloseLongPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseLongPositionsInAccount
        'Close all long subposition in the given account
        Dim oPositions As List(Of ZenveLor.IPositionManager)
        Dim oPosition As ZenveLor.IPositionManager
        Dim oSubPosition As ZenveLor.IPosition

        If mcolAccounts.ContainsAccount(sAccountName) Then
            oPositions = mcolOpenPositions.PositionsByAccount(sAccountName)

            'Loop through position collection, sending notifications of all that closed.
            Dim bSuccess As Boolean = True
            For Each oPosition In oPositions
                For Each oSubPosition In oPosition.Positions
                    With oSubPosition
                        If .AggregateQuantity > 0 Then
                            bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                            If bSuccess = False Then Exit For
                        End If
                    End With
                Next
            Next
            Return bSuccess
        Else
            sError = TL("The account does not exist: '%1'", sAccountName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same walk again, limited to subpositions whose AggregateQuantity is negative.
    ''' </summary>
    Private Function IBrokerClient_CloseShortPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseShortPositionsInAccount
        'Close all short subposition in the given account
        Dim oPositions As List(Of ZenveLor.IPositionManager)
        Dim oPosition As ZenveLor.IPositionManager
        Dim oSubPosition As ZenveLor.IPosition

        If mcolAccounts.ContainsAccount(sAccountName) Then
            oPositions = mcolOpenPositions.PositionsByAccount(sAccountName)

            'Loop through position collection, sending notifications of all that closed.
            Dim bSuccess As Boolean = True
            For Each oPosition In oPositions
                For Each oSubPosition In oPosition.Positions
                    With oSubPosition
                        If .AggregateQuantity < 0 Then
                            bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                            If bSuccess = False Then Exit For
                        End If
                    End With
                Next
            Next

            Return bSuccess
        Else
            sError = TL("The account does not exist: '%1'", sAccountName)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same walk over all managers in every account.
    ''' </summary>
    Private Function IBrokerClient_CloseAllPositions(ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseAllPositions
        'Close all open subpositions
        Dim oPosition As IPositionManager
        Dim oSubPosition As IPosition

        Dim bSuccess As Boolean = True
        For Each oPosition In mcolOpenPositions.Positions
            For Each oSubPosition In oPosition.Positions
                bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                If bSuccess = False Then Exit For
            Next
        Next

        Return bSuccess

    End Function

    ''' <summary>
    ''' Accounts cannot be created, reset or deleted through this broker. These calls only report
    ''' that in sError and return False.
    ''' </summary>
    Private Function IBrokerClient_AddAccount(ByVal sAccountName As String, ByVal sAccountNumber As String, ByVal dCash As Double, ByRef oCommissions As ZenveLor.ICommissions, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, ByVal dDate As Date, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.AddAccount
        sError = TL("Account creation is not supported in Transcend.")
        Return False
    End Function

    Private Function IBrokerClient_ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ResetAccount
        sError = TL("Account reset is not supported in Transcend.")
        Return False
    End Function

    Private Function IBrokerClient_DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.DeleteAccount
        sError = TL("Account deletion is not supported in Transcend.")
        Return False
    End Function

    Public Function DeleteAllAccounts(ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.DeleteAllAccounts
        Dim sStackTrace As String = String.Empty
        Try

            sError = TL("Account deletion is not supported in Transcend.")
            Return False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Works only once mbLoggedIn is True; Connect calls it after the logon wait. An unknown name
    ''' returns False and changes nothing. Unlike moNSManager_OnAccountChanged, it does not save the
    ''' choice to the INI table.
    ''' </summary>
    Private Function SetDefaultAccount(ByVal sAccountName As String) As Boolean Implements ZenveLor.IBrokerClient.SetDefaultAccount
        'Makes the given account the default account(cannot remove default status from adefault account)

        If mbLoggedIn = False Then Return Nothing

        If mcolAccounts.ContainsAccount(sAccountName) Then
            'Set the requested account as the default
            mcolAccounts.SetDefaultAccount(sAccountName)
            moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountDefaultChanged, mcolAccounts.Account(sAccountName))
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Checks the account, symbol, symbol type and route, then builds a local COrder, adds it to
    ''' the open orders (except percent-change orders) and queues a new-order message. True means
    ''' queued; acknowledgement, fills and rejections arrive later through MessageOrder and
    ''' MessageOrderExecutionReport. sOrderToken returns the error text on failure and the new token
    ''' on success.
    ''' </summary>
    Private Function PlaceOrder(ByVal oOrderDetails As ZenveLor.CTypePlaceOrderDetails, ByRef sOrderToken As String, ByRef aoOrdersToSubmit As System.Collections.Generic.List(Of ZenveLor.ITradePlanOrder)) As Boolean Implements ZenveLor.IBrokerClient.PlaceOrder
        'Submits a new order to the given account for the given symbol and default route
        If mbLoggedIn = False Then
            sOrderToken = TL("Broker '%1' is not connected.", Broker)
            Return Nothing
        End If

        If mcolAccounts.ContainsAccount(oOrderDetails.sAccountName) = False Then
            sOrderToken = TL("The given account to place the order under does not exist: '%1'.", oOrderDetails.sAccountName)
            Return False
        End If

        Dim oSymbolInfo As ZenveLor.INSSymbol = Nothing
        ' Symbols are looked up in the market given by Country, which is fixed at US.
        If moOTUtility.GetSymbolInfo(oOrderDetails.sSymbol, Me.Country, oSymbolInfo) = False Then
            sOrderToken = TL("The given symbol does not exist: '%1'.", oOrderDetails.sSymbol)
            Return False
        End If

        ' Only stock, option and future symbols get past this check.
        If oSymbolInfo.SymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeStock AndAlso _
               oSymbolInfo.SymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeOption AndAlso _
               oSymbolInfo.SymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeFuture Then
            sOrderToken = TL("Symbol type is not supported with %1!", Broker)
            Return False
        End If

        ' Market orders carry no stop price, whatever the caller passed.
        If VelnoMex.COrderUtils.IsMarketOrder(oOrderDetails.nOrderType) Then
            oOrderDetails.dStopPrice = 0
        End If

        'Get the route.
        Dim oRoute As ZenveLor.IRoute = Nothing
        ' The shared default-route name, compared case-insensitively, maps to the default route of
        ' the symbol's asset class. Any other name must exist in that class's table. A missing
        ' route ends with an error, and so does a default route when the server's list never named
        ' one SMART.
        If StrComp(oOrderDetails.sOrderRoute, VelnoMex.COrderUtils.DefaultRoute, CompareMethod.Text) = 0 Then
            If oSymbolInfo.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                oRoute = mcolOptionRoutes.DefaultRoute
            ElseIf oSymbolInfo.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture Then
                oRoute = mcolFutureRoutes.DefaultRoute
            Else
                oRoute = mcolStockRoutes.DefaultRoute
            End If
        Else
            If oSymbolInfo.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock AndAlso mcolStockRoutes.ContainsRoute(oOrderDetails.sOrderRoute) Then
                oRoute = mcolStockRoutes.Route(oOrderDetails.sOrderRoute)
            ElseIf oSymbolInfo.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption AndAlso mcolOptionRoutes.ContainsRoute(oOrderDetails.sOrderRoute) Then
                oRoute = mcolOptionRoutes.Route(oOrderDetails.sOrderRoute)
            ElseIf oSymbolInfo.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture AndAlso mcolFutureRoutes.ContainsRoute(oOrderDetails.sOrderRoute) Then
                oRoute = mcolFutureRoutes.Route(oOrderDetails.sOrderRoute)
            End If
        End If
        If oRoute Is Nothing Then
            sOrderToken = TL("The order route could not be found or is not supported!")
            Return False
        End If

        'Generate a new order token.
        sOrderToken = System.Guid.NewGuid().ToString().Split("-"c)(4)

        'Create a new core order object.
        Dim oOrder As ZenveLor.IOrder
        ' The token above is the fifth, hyphen-free group of a new GUID. The order number adds a
        ' hyphen and a second GUID, so the token is the text before the first hyphen.
        ' OrderWELRITECToNS and OrderByToken rely on that to link server orders back to this one
        ' across replaces and cancels.
        oOrder = New SyvaNo.COrder

        With oOrder
            .OrderNumber = sOrderToken & "-" & System.Guid.NewGuid().ToString()
            .OrderDate = Now
            .Token = sOrderToken

            'Set the core side of the order object.
            .OrderAction = oOrderDetails.nOrderAction
            .OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderSubmitted
            .OrderType = oOrderDetails.nOrderType
            .Route = oRoute.Name
            .TimeInForce = oOrderDetails.nOrderTIF
            .AccountName = oOrderDetails.sAccountName
            ' An option contract makes this an option order on the contract's symbol. The
            ' underlyer fields below are set from the looked-up symbol in every case.
            If oOrderDetails.OptionContract IsNot Nothing Then
                .Symbol = oOrderDetails.OptionContract.Symbol
                .Country = oSymbolInfo.Country
                .Exchange = oSymbolInfo.Exchange
                .SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption
                .OptionContract = oOrderDetails.OptionContract
            Else
                .Symbol = oSymbolInfo.Symbol
                .Country = oSymbolInfo.Country
                .Exchange = oSymbolInfo.Exchange
                .SymbolType = oSymbolInfo.SymbolType
            End If
            .UnderlyerSymbol = oSymbolInfo.Symbol
            .UnderlyerCountry = oSymbolInfo.Country
            .UnderlyerExchange = oSymbolInfo.Exchange
            .UnderlyerSymbolType = oSymbolInfo.SymbolType
            .PriceFactor = oSymbolInfo.PriceFactor
            .Margin = oSymbolInfo.Margin
            .Periodicity = oOrderDetails.nPeriodicity
            .Compression = oOrderDetails.nCompression
            .Quantity = oOrderDetails.fQuantity
            .QuantityRemaining = .Quantity
            .StopPrice = oOrderDetails.dStopPrice
            .LimitPrice = oOrderDetails.dLimitPrice


            If oOrderDetails.bTimeTrigger Then
                .OrderAtTime = oOrderDetails.dTriggerTime
            End If

            ' All-or-none is sent as the flag "G", and as an empty string otherwise; ReplaceOrder
            ' uses the same encoding.
            Dim sAON As String
            If oOrderDetails.bAllOrNone Then
                sAON = "G"
            Else
                sAON = ""
            End If

            .MultiLeg = oOrderDetails.bMultiLeg

            ' Percent-change orders are not stored locally here. They appear in the open list only
            ' when the server's order message arrives in MessageOrder.
            If oOrderDetails.bPctChange = False Then
                'Add new order to the open order collection.
                mcolOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)
            End If

            'create and send message
            Dim msgOrder As CMessageD_OrderSingle
            With oOrder
                ' CInt rounds the quantity to the nearest integer, with ties going to the even
                ' number, before it is put on the wire.
                Dim nQuantity As Integer = CInt(.Quantity)
                Dim sSide As String = CTranscendUtils.OrderActionToString(.OrderAction)
                Dim cOrdType As Char = CTranscendUtils.OrderTypeToChar(.OrderType)
                Dim cTIF As Char = CTranscendUtils.OrderTIFToChar(.TimeInForce)
                Dim sSymbolType As String = CTranscendUtils.SymbolTypeToString(.SymbolType)
                ' Assigning Nothing gives these Date, Boolean and Double locals their default
                ' values, and those defaults are what is sent for orders that are not options.
                Dim nMonthCode As Date = Nothing
                Dim bCall As Boolean = Nothing
                Dim dStrikePrice As Double = Nothing
                If .OptionContract IsNot Nothing Then
                    nMonthCode = .OptionContract.ExpirationDate
                    bCall = .OptionContract.Call
                    dStrikePrice = .OptionContract.StrikePrice
                End If
                ' A multi-leg order sends parallel per-leg arrays sized by nNumLegs. A leg without
                ' an option contract keeps default values in every array. Each entry of the
                ' caller's asMultiLegSymbols is overwritten with the looked-up symbol, so all legs
                ' share one underlyer.
                If oOrderDetails.bMultiLeg Then
                    Dim dtExpirationDates() As Date
                    Dim abCalls() As Boolean
                    Dim adbStrikePrices() As Double
                    Dim asSides() As String
                    Dim asSymbolTypes() As String
                    Dim anQuantities() As Integer
                    ReDim dtExpirationDates(oOrderDetails.nNumLegs - 1)
                    ReDim abCalls(oOrderDetails.nNumLegs - 1)
                    ReDim adbStrikePrices(oOrderDetails.nNumLegs - 1)
                    ReDim asSides(oOrderDetails.nNumLegs - 1)
                    ReDim asSymbolTypes(oOrderDetails.nNumLegs - 1)
                    ReDim anQuantities(oOrderDetails.nNumLegs - 1)
                    For iLoop As Integer = 0 To oOrderDetails.nNumLegs - 1
                        If oOrderDetails.aoMultiLegOptionContracts(iLoop) IsNot Nothing Then
                            dtExpirationDates(iLoop) = oOrderDetails.aoMultiLegOptionContracts(iLoop).ExpirationDate
                            abCalls(iLoop) = oOrderDetails.aoMultiLegOptionContracts(iLoop).Call
                            adbStrikePrices(iLoop) = oOrderDetails.aoMultiLegOptionContracts(iLoop).StrikePrice
                            asSides(iLoop) = CTranscendUtils.OrderActionToString(oOrderDetails.anMultiLegOrderActions(iLoop))
                            asSymbolTypes(iLoop) = CTranscendUtils.SymbolTypeToString(oOrderDetails.anMutliLegSymbolTypes(iLoop))
                            anQuantities(iLoop) = CInt(oOrderDetails.afMultiLegQuantities(iLoop))
                        End If
                        oOrderDetails.asMultiLegSymbols(iLoop) = oSymbolInfo.Symbol
                    Next iLoop

                    ' The top-level side is always Buy and the top-level quantity is 1; the real
                    ' sides and quantities are carried in asSides and anQuantities.
                    msgOrder = New CMessageD_OrderSingle(CMessage.enuSendTo.enuConnection, _
                                                        moFixServer.Connection.ConnectionID, _
                                                        .AccountName, _
                                                        .OrderNumber, _
                                                        CTranscendUtils.OrderActionToString(IOrder.enuOrderAction.enuBuy), _
                                                        oOrderDetails.asMultiLegSymbols, _
                                                        .Country, _
                                                        asSymbolTypes, _
                                                        dtExpirationDates, _
                                                        abCalls, _
                                                        adbStrikePrices, _
                                                        1, _
                                                        anQuantities, _
                                                        asSides, _
                                                        cOrdType, _
                                                        cTIF, _
                                                        Now.AddDays(2), _
                                                        .LimitPrice, _
                                                        .StopPrice, _
                                                        .Route, _
                                                        sAON, _
                                                        False, _
                                                        "", _
                                                        Now().ToUniversalTime, _
                                                        mbFIXIB)
                Else
                    msgOrder = New CMessageD_OrderSingle(CMessage.enuSendTo.enuConnection, _
                                                     moFixServer.Connection.ConnectionID, _
                                                     .AccountName, _
                                                     .OrderNumber, _
                                                     .UnderlyerSymbol, _
                                                     .Country, _
                                                     .Exchange, _
                                                     sSymbolType, _
                                                     nMonthCode, _
                                                     bCall, _
                                                     dStrikePrice, _
                                                     nQuantity, _
                                                     sSide, _
                                                     cOrdType, _
                                                     cTIF, _
                                                     Now.AddDays(2), _
                                                     .LimitPrice, _
                                                     .StopPrice, _
                                                     .Route, _
                                                     sAON, _
                                                     False, _
                                                     "", _
                                                     Now().ToUniversalTime, _
                                                     mbFIXIB)
                End If
            End With

            ' Only queued here; the server's acknowledgement arrives later through the reader
            ' thread.
            moFixServer.Connection.AddMsgToSend(msgOrder)
        End With

        Return True
    End Function

    ''' <summary>
    ''' Sends a cancel/replace that keeps the original's quantity, action, order type and time in
    ''' force; only the prices, route and all-or-none flag come from oOrderDetails. Before sending,
    ''' the order is re-keyed under a new number with the same token. True only means the message
    ''' was queued.
    ''' </summary>
    Private Function IBrokerClient_ReplaceOrder(ByVal sOrderNumber As String, ByVal oOrderDetails As ZenveLor.CTypePlaceOrderDetails, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ReplaceOrder
        'Replace existing order.
        Dim oOriginalOrder As IOrder = mcolOpenOrders.Order(sOrderNumber)

        'Check for nothing reference.
        If oOriginalOrder Is Nothing Then
            sError = "The order does not exist or client has no knowledge of the order."
            Return False
        End If

        'Validate the order status, select order does not have to exist. In the case of a fill and cancel
        'the order could have shifted status to canceling and as such is not available to be replaced.
        If VelnoMex.COrderUtils.IsOrderReplaceable(oOriginalOrder.OrderEvent) = False Then
            sError = "The order is not in a replaceable state, please try again later."
            Return False
        End If

        'Get the route.
        Dim oRoute As ZenveLor.IRoute = Nothing
        If StrComp(oOrderDetails.sOrderRoute, VelnoMex.COrderUtils.DefaultRoute, CompareMethod.Text) = 0 Then
            If oOriginalOrder.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                oRoute = mcolOptionRoutes.DefaultRoute
            ElseIf oOriginalOrder.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture Then
                oRoute = mcolFutureRoutes.DefaultRoute
            Else
                oRoute = mcolStockRoutes.DefaultRoute
            End If
        Else
            If oOriginalOrder.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock AndAlso mcolStockRoutes.ContainsRoute(oOrderDetails.sOrderRoute) Then
                oRoute = mcolStockRoutes.Route(oOrderDetails.sOrderRoute)
            ElseIf oOriginalOrder.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption AndAlso mcolOptionRoutes.ContainsRoute(oOrderDetails.sOrderRoute) Then
                oRoute = mcolOptionRoutes.Route(oOrderDetails.sOrderRoute)
            ElseIf oOriginalOrder.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture AndAlso mcolFutureRoutes.ContainsRoute(oOrderDetails.sOrderRoute) Then
                oRoute = mcolFutureRoutes.Route(oOrderDetails.sOrderRoute)
            End If
        End If

        If oRoute Is Nothing Then
            sError = TL("The order route could not be found or is not supported!")
            Return False
        End If

        'Get the new priority and set the replacing order number.
        Dim sAccountName, sSymbol, sCountry, sExchange As String
        Dim sSymbolType As String
        Dim sOriginalOrderNumber, sNewOrderNumber As String
        Dim oExpirationDate As DateTime
        Dim bCall As Boolean
        Dim dStrikePrice As Double
        Dim nQuantity As Integer
        Dim sAction As String
        Dim dLimitPrice, dStopPrice As Double
        Dim sAON As String
        Dim sRoute As String
        Dim cTIF As Char
        Dim cOrderType As Char
        Dim oOrder As ZenveLor.IOrder

        sOriginalOrderNumber = oOriginalOrder.OrderNumber
        ' The new number keeps the token, so MessageOrder and MessageOrderExecutionReport can
        ' match the server's replies to this order.
        sNewOrderNumber = oOriginalOrder.Token & "-" & System.Guid.NewGuid().ToString()

        sAccountName = oOriginalOrder.AccountName
        sSymbol = oOriginalOrder.UnderlyerSymbol
        sCountry = oOriginalOrder.Country
        sExchange = oOriginalOrder.Exchange
        sSymbolType = CTranscendUtils.SymbolTypeToString(oOriginalOrder.SymbolType)
        If oOriginalOrder.OptionContract IsNot Nothing Then
            oExpirationDate = oOriginalOrder.OptionContract.ExpirationDate
            bCall = oOriginalOrder.OptionContract.Call
            dStrikePrice = oOriginalOrder.OptionContract.StrikePrice
        End If
        nQuantity = CInt(oOriginalOrder.Quantity)
        sAction = CTranscendUtils.OrderActionToString(oOriginalOrder.OrderAction)
        cOrderType = CTranscendUtils.OrderTypeToChar(oOriginalOrder.OrderType)
        cTIF = CTranscendUtils.OrderTIFToChar(oOriginalOrder.TimeInForce)
        sRoute = oRoute.Name
        dLimitPrice = oOrderDetails.dLimitPrice
        dStopPrice = oOrderDetails.dStopPrice

        'Temp update of order price.
        If VelnoMex.COrderUtils.IsStopOrder(oOriginalOrder.OrderType) Then
            oOriginalOrder.StopPrice = dStopPrice
        End If
        If VelnoMex.COrderUtils.IsLimitOrder(oOriginalOrder.OrderType) Then
            oOriginalOrder.LimitPrice = dLimitPrice
        End If

        If oOrderDetails.bAllOrNone = True Then
            sAON = "G"
        Else
            sAON = ""
        End If

        ' The original leaves the open list under its old number, and the clone takes its place
        ' under the new number in the replace-placed state.
        oOrder = oOriginalOrder.Clone
        oOrder.OrderNumber = sNewOrderNumber
        oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderReplacePlaced
        mcolOpenOrders.RemoveOrder(oOriginalOrder.OrderNumber)
        mcolOpenOrders.AddOrder(sNewOrderNumber, oOrder)

        'Drop this raw order into the messaging engine.
        Dim oMessage As CMessageG_OrderCancelReplace
        oMessage = New CMessageG_OrderCancelReplace(CMessage.enuSendTo.enuConnection, _
                                                        moFixServer.Connection.ConnectionID, _
                                                         sAccountName, _
                                                         sNewOrderNumber, _
                                                         sOriginalOrderNumber, _
                                                         sSymbol, _
                                                         sCountry, _
                                                         sExchange, _
                                                         sSymbolType, _
                                                         oExpirationDate, _
                                                         bCall, _
                                                         dStrikePrice, _
                                                         nQuantity, _
                                                         sAction, _
                                                         cOrderType, _
                                                         cTIF, _
                                                         Now.AddDays(2), _
                                                         dLimitPrice, _
                                                         dStopPrice, _
                                                         sRoute, _
                                                         sAON, _
                                                         False, _
                                                         Now().ToUniversalTime, _
                                                         mbFIXIB)
        moFixServer.Connection.AddMsgToSend(oMessage)
        Return True
    End Function

    ''' <summary>
    ''' All subscription calls are forwarded to the shared notification manager, keyed by the Broker
    ''' label.
    ''' </summary>
    Private Sub IBrokerClient_AdviseBrokerEvents(ByVal oNotify As ZenveLor.IBrokerEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdviseBrokerEvents
        moNotifyManager.AdviseBrokerEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub IBrokerClient_UnadviseBrokerEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadviseBrokerEvents
        moNotifyManager.UnadviseBrokerEvents(Broker, sHandle)
    End Sub

    Private Sub IBrokerClient_AdviseAccountEvents(ByVal oNotify As ZenveLor.IAccountEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdviseAccountEvents
        moNotifyManager.AdviseAccountEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub IBrokerClient_UnadviseAccountEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadviseAccountEvents
        moNotifyManager.UnadviseAccountEvents(Broker, sHandle)
    End Sub

    Private Sub IBrokerClient_AdviseOrderEvents(ByVal oNotify As ZenveLor.IOrderEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdviseOrderEvents
        moNotifyManager.AdviseOrderEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub IBrokerClient_UnadviseOrderEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadviseOrderEvents
        moNotifyManager.UnadviseOrderEvents(Broker, sHandle)
    End Sub

    Private Sub IBrokerClient_AdviseOrderNotificationEvents(ByVal oNotify As ZenveLor.IOrderNotificationEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdviseOrderNotificationEvents
        moNotifyManager.AdviseOrderNotificationEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub IBrokerClient_UnadviseOrderNotificationEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadviseOrderNotificationEvents
        moNotifyManager.UnadviseOrderNotificationEvents(Broker, sHandle)
    End Sub

    Private Sub IBrokerClient_AdvisePositionEvents(ByVal oNotify As ZenveLor.IPositionEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdvisePositionEvents
        moNotifyManager.AdvisePositionEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub IBrokerClient_UnadvisePositionEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadvisePositionEvents
        moNotifyManager.UnadvisePositionEvents(Broker, sHandle)
    End Sub

    ''' <summary>
    ''' Portfolio import is refused by throwing, not by returning a status.
    ''' </summary>
    Private Sub IBrokerClient_ImportPortfolio(ByVal sDBPath As String) Implements ZenveLor.IBrokerClient.ImportPortfolio
        Throw New ApplicationException("Feature is not supported for Contoso Trading!")
    End Sub

    Private Function IBrokerClient_SupportedMode(ByVal nMode As ZenveLor.enuMode) As Boolean Implements ZenveLor.IBrokerClient.SupportedMode
        Return nMode = ZenveLor.enuMode.REAL_MODE Or nMode = ZenveLor.enuMode.AUTO_MODE Or nMode = ZenveLor.enuMode.REAL_MODE
    End Function

    Private Sub IBrokerClient_AddOpenNotification(ByVal oNotification As ZenveLor.IOrderNotification) Implements ZenveLor.IBrokerClient.AddOpenNotification
    End Sub

    Private Sub IBrokerClient_ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Implements ZenveLor.IBrokerClient.ClearOpenNotifications
    End Sub

    ''' <summary>
    ''' Only future-spread plans are refused; every other symbol type passes.
    ''' </summary>
    Private Function IBrokerClient_ValidateTradePlan(ByVal oTradePlan As ZenveLor.ITradePlan, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ValidateTradePlan
        'Returns false if there's an incompatibility with the broker and SymbolType represented by the given
        'Tradeplan object
        If oTradePlan.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFutureSpread Then
            sError = TL("Future Spreads are not supported with '%1'.", Broker)
            Return False
        End If

        Return True

    End Function

    Private Sub IBrokerClient_ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements ZenveLor.IBrokerClient.ProcessSymbolPortfolio
    End Sub

    Public Sub ProcessEntirePortfolio(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements ZenveLor.IBrokerClient.ProcessEntirePortfolio
        Dim sStackTrace As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, False)
        End Try
    End Sub

    Private Function IBrokerClient_SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.SafeToClosePosition
        'Possibly implement this later if necessary(it specifies if okay for tradenote to close a position
        'after a predefined period after a fill before a closing decision must be made)
        Return True

    End Function

    Private Function IBrokerClient_GetBrokerSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As String Implements ZenveLor.IBrokerClient.GetBrokerSymbol
        Return sSymbol
    End Function

    Public Sub UpdateEquityCurve(ByVal sAccountName As String) Implements IBrokerClient.UpdateEquityCurve

    End Sub

    ''' <summary>
    ''' Name is the account name given to Connect, while Broker is a fixed label; notifications use
    ''' both as keys.
    ''' </summary>
    Private ReadOnly Property Name() As String Implements ZenveLor.IBrokerClient.Name
        Get
            Return msAccountName
        End Get
    End Property

    Private ReadOnly Property Broker() As String Implements ZenveLor.IBrokerClient.Broker
        Get
            Return "GXTrader"
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_PaperBased() As Boolean Implements ZenveLor.IBrokerClient.PaperBased
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reports completed logon, as tracked by mbLoggedIn, rather than an open connection.
    ''' </summary>
    Private ReadOnly Property IBrokerClient_Connected() As Boolean Implements ZenveLor.IBrokerClient.Connected
        Get
            Return mbLoggedIn
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_AllowNaked() As Boolean Implements ZenveLor.IBrokerClient.AllowNaked
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Multi-leg orders are allowed exactly when mbFIXIB is set, the same flag that PlaceOrder
    ''' passes with each message.
    ''' </summary>
    Private ReadOnly Property IBrokerClient_AllowMultiLegOrders() As Boolean Implements ZenveLor.IBrokerClient.AllowMultiLegOrders
        Get
            Return mbFIXIB
        End Get
    End Property

    ''' <summary>
    ''' Nothing while disconnected, because the account collection has been released.
    ''' </summary>
    Private ReadOnly Property IBrokerClient_DefaultAccount() As ZenveLor.IAccount Implements ZenveLor.IBrokerClient.DefaultAccount
        Get
            If mcolAccounts IsNot Nothing Then Return mcolAccounts.DefaultAccount
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_AccountCollection() As ZenveLor.IAccountCollection Implements ZenveLor.IBrokerClient.AccountCollection
        Get
            Return mcolAccounts
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_OpenConfirmationCollection() As ZenveLor.IOrderCollection Implements ZenveLor.IBrokerClient.OpenConfirmationCollection
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_OpenOrderCollection() As ZenveLor.IOrderCollection Implements ZenveLor.IBrokerClient.OpenOrderCollection
        Get
            Return mcolOpenOrders
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_HistConfirmationCollection() As ZenveLor.IOrderCollection Implements ZenveLor.IBrokerClient.HistConfirmationCollection
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_HistOrderCollection() As ZenveLor.IOrderCollection Implements ZenveLor.IBrokerClient.HistOrderCollection
        Get
            Return mcolHistOrders
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_OpenPositionCollection() As ZenveLor.IPositionCollection Implements ZenveLor.IBrokerClient.OpenPositionCollection
        Get
            Return mcolOpenPositions
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_HistPositionCollection() As ZenveLor.IPositionHistCollection Implements ZenveLor.IBrokerClient.HistPositionCollection
        Get
            Return mcolHistPositions
        End Get
    End Property

    Private ReadOnly Property ZenveLor_IBrokerClient_TradePlanManager() As ZenveLor.ITradePlanManager Implements ZenveLor.IBrokerClient.TradePlanManager
        Get
            Return moTradePlanManager
        End Get
    End Property

    ''' <summary>
    ''' Fixed market used for every symbol lookup in this class.
    ''' </summary>
    Private ReadOnly Property Country() As String Implements ZenveLor.IBrokerClient.Country
        Get
            Return "US"
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_UserID() As String Implements ZenveLor.IBrokerClient.UserID
        Get
            Return msUserID
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_Password() As String Implements ZenveLor.IBrokerClient.Password
        Get
            Return msPassword
        End Get
    End Property

    ''' <summary>
    ''' Value in seconds, used with TimeSpan.FromSeconds by every wait in this class.
    ''' </summary>
    Private ReadOnly Property Timeout() As Integer Implements ZenveLor.IBrokerClient.Timeout
        Get
            Return mnTimeout
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_Host() As String Implements ZenveLor.IBrokerClient.Host
        Get
            Return ""
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_Port() As Integer Implements ZenveLor.IBrokerClient.Port
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_ClientID() As Integer Implements ZenveLor.IBrokerClient.ClientID
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_UsesSeperateHost() As Boolean Implements ZenveLor.IBrokerClient.UsesSeperateHost
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_UsesForexTranslation() As Boolean Implements ZenveLor.IBrokerClient.UsesForexTranslation
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_MaxLeverage() As Single Implements ZenveLor.IBrokerClient.MaxLeverage
        Get
            Return mfMaxLeverage
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_ForexSpotCode() As String Implements ZenveLor.IBrokerClient.ForexSpotCode
        Get
            Return "Default"
        End Get
    End Property

    Private ReadOnly Property IBrokerClient_ForexContributor() As String Implements ZenveLor.IBrokerClient.ForexContributor
        Get
            Return "Default"
        End Get
    End Property

#End Region 'IBrokerClient Implementation

#Region " Trademanager event handlers "

    ''' <summary>
    ''' Marks the account whose name matches, case-insensitively, as the default and clears the flag
    ''' on all others. The choice is saved to the INI table only while logged in, so a later Connect
    ''' can restore it. If no name matches, every account ends up with the flag cleared and no event
    ''' is raised.
    ''' </summary>
    Private Sub moNSManager_OnAccountChanged(ByVal sAccountName As String) Handles moNSManager.OnAccountChanged
        'Default account was changed. Reflect the change in the collection and notify other objects
        Dim sStackTrace As String = String.Empty
        Try

            Dim oAccount As IAccount
            For Each oAccount In mcolAccounts.Accounts
                If StrComp(oAccount.AccountName, sAccountName, CompareMethod.Text) = 0 Then

                    'Save the default account to the ini(if we're connected).
                    If mbLoggedIn Then
                        Dim oIni As New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)
                        Try
                            oIni.SaveData(INI_SECTION, INI_ITEM_DEFAULT_ACCOUNT, oAccount.AccountName)
                        Finally
                            oIni.Dispose()
                        End Try
                    End If

                    'Notify other clients if needed
                    oAccount.DefaultAccount = True
                    moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountDefaultChanged, oAccount)
                Else
                    oAccount.DefaultAccount = False
                End If
            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' This handler and the ones after it run a broker operation and, when it fails, show its
    ''' sError text in the manager window if that window still exists.
    ''' </summary>
    Private Sub moNSManager_OnCancelOrder(ByVal sOrderNumber As String) Handles moNSManager.OnCancelOrder
        'Cancel single order.
        Dim sStackTrace As String = String.Empty
        Try

            Dim sError As String
            If CancelOrder(sOrderNumber, sError) = False Then
                If Not moNSManager Is Nothing Then
                    moNSManager.ShowError(sError)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    Private Sub moNSManager_OnCancelAllOrdersByAcct(ByVal sAccountName As String) Handles moNSManager.OnCancelAllOrdersByAcct
        'Cancel all open orders under account.
        Dim sStackTrace As String = String.Empty
        Try

            Dim sError As String
            If CancelAllOrdersInAccount(sAccountName, sError) = False Then
                If Not moNSManager Is Nothing Then
                    moNSManager.ShowError(sError)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the manager by its ID and the subposition by symbol and type. bSuccess stays False
    ''' when either lookup fails, so the error text set in that branch is shown.
    ''' </summary>
    Private Sub moNSManager_OnClosePosition(ByVal sAccountName As String, ByVal sManagerID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Handles moNSManager.OnClosePosition
        'Close out the sub position of the given symbol
        Dim sStackTrace As String = String.Empty
        Try

            Dim bSuccess As Boolean
            Dim oPosition As ZenveLor.IPositionManager
            Dim oSubPosition As ZenveLor.IPosition

            Dim sError As String

            oPosition = mcolOpenPositions.Position(sManagerID)
            If oPosition IsNot Nothing Then
                oSubPosition = oPosition.Position(sSymbol, nSymbolType)
                If oSubPosition IsNot Nothing Then
                    bSuccess = CloseSubPosition(oSubPosition, sError)
                Else
                    sError = TL("The position for symbol '%1' under account '%2' could not be found.", sSymbol, sAccountName)
                End If
            Else
                sError = TL("The position manager for symbol '%1' under account '%2' could not be found.", sSymbol, sAccountName)
            End If

            If bSuccess = False AndAlso moNSManager IsNot Nothing Then moNSManager.ShowError(sError)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closes each manager with CloseEntirePosition. The loop stops at the first failure only when
    ''' a manager window exists to show the error.
    ''' </summary>
    Private Sub moNSManager_OnCloseAllPositions() Handles moNSManager.OnCloseAllPositions
        'Close all open positions.
        Dim sStackTrace As String = String.Empty
        Try

            Dim oPosition As IPositionManager
            Dim sError As String

            For Each oPosition In mcolOpenPositions.Positions
                With oPosition
                    If CloseEntirePosition(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, False, sError) = False Then
                        If Not moNSManager Is Nothing Then
                            moNSManager.ShowError(sError)
                            Exit For
                        End If
                    End If
                End With
            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    Private Sub moNSManager_OnCloseAllPositionsByAcct(ByVal sAccountName As String) Handles moNSManager.OnCloseAllPositionsByAcct
        'Close all open positions by account.
        Dim sStackTrace As String = String.Empty
        Try

            Dim sError As String
            If CloseAllPositionsInAccount(sAccountName, sError) = False Then
                If Not moNSManager Is Nothing Then
                    moNSManager.ShowError(sError)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows frmOrderSetup with the current OrderSupport, then turns the dialog's order into
    ''' place-order details tagged with the current chart's periodicity and compression. For an
    ''' option, the symbol must parse and the contract must be found in the loaded chain. The
    ''' quantity entered is in underlying units: it must be a multiple of the contract unit and is
    ''' divided by it. Example: unit 100 and quantity 300 send 3 contracts, while 250 is refused.
    ''' </summary>
    Private Sub moNSManager_OnPlaceOrder(ByVal sAccountName As String) Handles moNSManager.OnPlaceOrder
        'Place an order within the account selected.
        Dim sStackTrace As String = String.Empty
        Try

            Dim bOptionSymbol As Boolean
            Dim dtExpirationDate As DateTime
            Dim nStrikePrice As Single
            Dim sOrderToken As String
            Dim nPeriodicity As ZenveLor.enuPeriodicity
            Dim nCompression As Short

            Dim oOrderSetup As frmOrderSetup
            Dim oResult As Windows.Forms.DialogResult

            Dim oOptionable As ZenveLor.IOptionable
            Dim oOption As ZenveLor.IOptionContract
            Dim sOptionDesc As String
            Dim oSymbolInfo As ZenveLor.INSSymbol
            Dim oUnderlyingInfo As ZenveLor.INSSymbol

            Dim oPlaceOrderDetails As CTypePlaceOrderDetails
            Dim oOrder As ZenveLor.IOrder

            oPlaceOrderDetails = New CTypePlaceOrderDetails

            oOrderSetup = New frmOrderSetup

            'Invoke the order setup window. Once done, switch over the values and create
            'the order.
            oOrder = New COrder
            oOrder.AccountName = sAccountName

            'Initialize and display.
            oOrderSetup.Initialize(oOrder, OrderSupport(), False, False, True)
            ' Modal, with the manager window as owner; only OK continues.
            oResult = oOrderSetup.ShowDialog(moNSManager)

            If oResult = Windows.Forms.DialogResult.OK Then

                'Load the values.
                oOrderSetup.GetValues(oOrder)

                'Got default symbol specifics.
                moOTUtility.GetSymbolInfo(oOrder.Symbol, Me.Country, oSymbolInfo)

                If oSymbolInfo IsNot Nothing Then

                    'Get the current chart's periodicity and compression.
                    moOTUtility.GetCurrentPC(nPeriodicity, nCompression)

                    'Precache the common items we don't when they get loaded.
                    oOrder.Country = oSymbolInfo.Country
                    oOrder.Exchange = oSymbolInfo.Exchange
                    oOrder.SymbolType = oSymbolInfo.SymbolType
                    oOrder.Periodicity = nPeriodicity
                    oOrder.Compression = nCompression
                    oOrder.Token = ""

                    If oSymbolInfo.SymbolType = enuSymbolType.enuSymbolTypeOption Then

                        'Attempt to parse the option symbol.
                        If VelnoMex.modOptionsUtils.ParseOptionSymbol(oSymbolInfo.Symbol, bOptionSymbol, sOptionDesc, dtExpirationDate, nStrikePrice) Then

                            ' The parsed underlying symbol is looked up first.
                            ' BuildOptionSymbolOSI then rebuilds the full option symbol, which is
                            ' used to fetch the contract from the underlyer's chain.
                            moOTUtility.GetSymbolInfo(sOptionDesc, Me.Country, oUnderlyingInfo)
                            If oUnderlyingInfo IsNot Nothing Then
                                oOptionable = VelnoMex.modUtilityMain.goGlobals.goOptionsDataManager.LoadOptionable(oUnderlyingInfo.Symbol, oUnderlyingInfo.Country, _
                                                oUnderlyingInfo.Exchange, oUnderlyingInfo.SymbolType)

                                'Check for valid opt symbol.
                                If oOptionable IsNot Nothing Then
                                    'Load the option contract and attempt to get the details.
                                    sOptionDesc = VelnoMex.modOptionsUtils.BuildOptionSymbolOSI(bOptionSymbol, sOptionDesc, dtExpirationDate, nStrikePrice)
                                    oOption = oOptionable.GetOptionContract(sOptionDesc)
                                    If oOption IsNot Nothing Then
                                        oPlaceOrderDetails.OptionContract = oOption.Contract
                                    End If
                                End If
                            End If
                        End If

                        'Make sure we found an option object.
                        If oPlaceOrderDetails.OptionContract Is Nothing Then
                            If Not moNSManager Is Nothing Then
                                moNSManager.ShowError(TL("Information for option symbol '%1' could not be found, ensure option is in chain.", oOrder.Symbol))
                            End If
                            Exit Sub
                        End If

                        'Check the lot equivalency.
                        If oOrder.Quantity Mod oPlaceOrderDetails.OptionContract.Unit <> 0 Then
                            If Not moNSManager Is Nothing Then
                                moNSManager.ShowError(TL("You must trade in lot sizes of (%1) to trade options.", oPlaceOrderDetails.OptionContract.Unit))
                            End If
                            Exit Sub
                        End If

                        oPlaceOrderDetails.sSymbol = oUnderlyingInfo.Symbol
                        oPlaceOrderDetails.fQuantity = (oOrder.Quantity / oPlaceOrderDetails.OptionContract.Unit)
                    Else
                        oPlaceOrderDetails.sSymbol = oOrder.Symbol
                        oPlaceOrderDetails.fQuantity = (oOrder.Quantity)
                    End If

                    oPlaceOrderDetails.sAccountName = oOrder.AccountName
                    oPlaceOrderDetails.nPeriodicity = oOrder.Periodicity
                    oPlaceOrderDetails.nCompression = oOrder.Compression
                    oPlaceOrderDetails.nOrderAction = oOrder.OrderAction
                    oPlaceOrderDetails.nOrderType = oOrder.OrderType
                    oPlaceOrderDetails.nOrderTIF = oOrder.TimeInForce
                    oPlaceOrderDetails.sOrderRoute = oOrder.Route
                    oPlaceOrderDetails.dStopPrice = oOrder.StopPrice
                    oPlaceOrderDetails.dLimitPrice = oOrder.LimitPrice
                    If PlaceOrder(oPlaceOrderDetails, sOrderToken, Nothing) = False Then
                        If Not moNSManager Is Nothing Then
                            moNSManager.ShowError(TL("Order could not be place for the following reason: '%1'", sOrderToken))
                        End If
                    End If
                Else
                    'Enter a valid symbol.
                    If Not moNSManager Is Nothing Then
                        moNSManager.ShowError(TL("The entered symbol '%1' could not be found.", oOrder.Symbol))
                    End If
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Charts the symbol with the periodicity and compression of its active trade plan, or with the
    ''' current chart's values when there is no plan. Nothing happens when there is no trade plan
    ''' manager.
    ''' </summary>
    Private Sub moNSManager_OnChartSymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Handles moNSManager.OnChartSymbol
        'Chart entirely new symbol not yet charted(may happen if we're connecting to a scheduled session with a symbol not yet charted).
        Dim sStackTrace As String = String.Empty
        Try

            Dim oTradePlan As ZenveLor.ITradePlan
            Dim nPeriodicity As ZenveLor.enuPeriodicity
            Dim nCompression As Short

            If moTradePlanManager IsNot Nothing Then
                oTradePlan = moTradePlanManager.ActiveTradePlan(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
                If oTradePlan IsNot Nothing Then
                    nPeriodicity = oTradePlan.Periodicity
                    nCompression = oTradePlan.Compression
                    'Default to last viewed chart
                ElseIf moOTUtility IsNot Nothing Then
                    moOTUtility.GetCurrentPC(nPeriodicity, nCompression)
                End If
                If moOTUtility IsNot Nothing Then
                    moOTUtility.ReplaceChart(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, False)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

#End Region 'Trademanager event handlers

#Region " Fix server message event handlers "

    ''' <summary>
    ''' Handles a logout from the server side. It tears the session down but keeps any timer, tells
    ''' the host the connection is gone, and starts a 5-second monitor whose first tick is
    ''' immediate. MonitorConnection then reconnects for as long as credentials stay stored.
    ''' </summary>
    Private Sub MessageLogout(ByVal oMessage As CMessage5_Logout)

        'During operations, we got logged out from the server.
        Dim sStackTrace As String = String.Empty
        Try
            DisconnectInternal(False)
            moOTUtility.RelayBrokerConnection(False)

            'Start a timer to monitor reconnections to the server.
            ' Since we get logged out frequently during non-market hours
            'Make sure we only start one monitoring time.
            If moTimerMonitor Is Nothing Then
                ' A due time of 0 and a period of 5000 ms mean the first check happens at once and
                ' later checks every five seconds.
                moTimerMonitor = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf MonitorConnection), Nothing, 0, 5000)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only gateway replies are used. They set the endpoint fields and the flag that ends Connect's
    ''' probe wait; other logon replies are ignored, since completed logon is tracked through
    ''' mbLoggedIn.
    ''' </summary>
    Private Sub MessageLogon(ByVal oMessage As CMessageA_Logon)
        'Interpret server logon response and update interface accordingly
        'Determine of we're a gateway.
        Dim sStackTrace As String = String.Empty
        Try
            'If gateway response, store the relevant information.
            If oMessage.IsGateway() = True Then
                msGatewayResponse_IPAddress = oMessage.GateWayResponse_IPAddress()
                mnGatewayResponse_Port = oMessage.GateWayResponse_Port()
                mbgatewayResponse_Available = oMessage.GateWayResponse_Available()
                msGatewayResponse_Msg = oMessage.GateWayResponse_Msg()
                mbGatewayResponse_Received = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Recording the text makes WaitSignal stop early, and Connect then returns it as its error;
    ''' outside Connect the text is only logged.
    ''' </summary>
    Private Sub MessageReject(ByVal oMessage As CMessage3_Reject)
        'Update server rejection events
        Dim sStackTrace As String = String.Empty
        Try
            CLogUtils.LogIt(String.Format("Server Rejection: '{0}'.", oMessage.Details), CLogUtils.enuLogFrequency.enuHigh)
            msServerError = oMessage.Details

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Each dictionary entry maps an asset-class key, compared in upper case, to a comma-separated
    ''' list of routes; unknown keys are skipped. New names become routes that allow every order
    ''' type and time in force. Only a route named SMART, in any case, is marked as the default.
    ''' Names already present are kept, so a repeated message adds no duplicates. Example: key
    ''' us-opt with A,SMART adds A and a default SMART to the option routes.
    ''' </summary>
    Private Sub MessageRoutes(ByVal oMessage As CMessageXa_Routes)

        'Table of routes sent from server to populate the list of possible ROUTES for each asset class
        Dim oCollection As ZenveLor.IRouteCollection
        Dim oRoute As ZenveLor.IRoute
        Dim sRoute As String
        Dim sRoutes As String
        Dim sKey As String

        Dim sStackTrace As String = String.Empty
        Try
            ' Messages that arrive after DisconnectInternal are dropped, because the route
            ' collections are Nothing by then.
            If moFixServer Is Nothing Then Exit Sub

            For Each sKey In oMessage.GetRoutes.Keys
                sRoutes = oMessage.GetRoutes.Item(sKey)

                Select Case sKey.ToUpper()
                    Case "US-CS" : oCollection = mcolStockRoutes
                    Case "US-OPT" : oCollection = mcolOptionRoutes
                    Case "US-FUT" : oCollection = mcolFutureRoutes
                    Case Else : oCollection = Nothing
                End Select

                If oCollection IsNot Nothing Then
                    For Each sRoute In sRoutes.Split(CChar(",")) 'Add collection of types for each route
                        If Not oCollection.ContainsRoute(sRoute) Then
                            oRoute = New CTranscendRoute
                            oRoute.Name = sRoute
                            oRoute.DefaultRoute = (StrComp(sRoute, "SMART", CompareMethod.Text) = 0)
                            oRoute.AllowStop = True
                            oRoute.AllowStopLimit = True
                            oRoute.AllowGTC = True
                            oRoute.AllowDay = True
                            oRoute.AllowIOC = True
                            oRoute.AllowMarket = True
                            oCollection.AddRoute(oRoute.Name, oRoute)
                        End If
                    Next
                End If
            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Initial snapshot after logon. For each account it adds the account, its open positions (one
    ''' manager per underlyer, one subposition per symbol), its closed positions to history keyed by
    ''' ManagerID, and its orders to the open or history list. It then creates and fills the manager
    ''' window and asks for the easy-to-borrow list. mbLoggedIn is set when that reply arrives, or
    ''' here at once when there are no accounts, which lets Connect fail with its no-accounts
    ''' message.
    ''' </summary>
    Private Sub MessageAccounts(ByVal oMessage As CMessageXb_Accounts)
        'Update interface with entire list of accounts, positions and orders when the user logs in

        Dim sStackTrace As String = String.Empty
        Try
            Dim oWELRITECPositionsClosed As Dictionary(Of String, CGXTPosition)
            Dim oWELRITECPositionsOpen As Dictionary(Of String, CGXTPosition)
            Dim oWELRITECOrder As CGXTOrder
            Dim oWELRITECPosition As CGXTPosition

            If moFixServer Is Nothing Then Exit Sub

            ' Open positions shown by the host are reset first, because the snapshot below adds
            ' them all again.
            moOTUtility.ResetOpenPositions()

            ' Any earlier position database is disposed before a new one is bound to this account
            ' name and the brokerage database.
            If moPositionData IsNot Nothing Then moPositionData.Dispose()

            'Initialize a new position database with the VT file name and broker name
            moPositionData = New CPositionDatabase(Name, moBrokerageDB)

            For Each oWELRITECAccount As CGXTAccount In oMessage.Accounts.Values
                Dim oAccount As ZenveLor.IAccount
                Dim oPositionManager As ZenveLor.IPositionManager
                Dim nLoop As Integer

                oAccount = AccountWELRITECToNS(oWELRITECAccount)

                'Add the account to the collection
                If mcolAccounts.ContainsAccount(oAccount.AccountName) = False Then mcolAccounts.AddAccount(oAccount.AccountName, oAccount)

                'Add the positions, after checking for duplicates
                Dim oPosition As ZenveLor.IPosition
                oWELRITECAccount.GetOpenClosedPositions(oWELRITECPositionsClosed, oWELRITECPositionsOpen)
                For Each oWELRITECPosition In oWELRITECPositionsOpen.Values
                    oPosition = PositionWELRITECToNS(oWELRITECPosition)
                    If oPosition IsNot Nothing Then
                        'Check for a position manager.
                        oPositionManager = mcolOpenPositions.Position(oPosition.AccountName, oPosition.UnderlyerSymbol, _
                                                                      oPosition.UnderlyerCountry, oPosition.UnderlyerExchange, _
                                                                      oPosition.UnderlyerSymbolType)
                        If oPositionManager Is Nothing Then
                            ' A new manager loads its saved grouping before it is added to the
                            ' collection.
                            oPositionManager = CBrokerUtils.CreatePosition(oPosition)

                            'Load the grouping.
                            moPositionData.LoadGrouping(oPositionManager)

                            'Add to collection.
                            mcolOpenPositions.AddPosition(oPositionManager)
                        End If

                        ' Subpositions already present are skipped, so a repeated snapshot does
                        ' not add them twice.
                        If oPositionManager.ContainsPosition(oPosition.Symbol, oPosition.SymbolType) = False Then
                            oPositionManager.AddPosition(oPosition)
                        End If

                        'Set the FL value if needed.
                        moOTUtility.SetFLPositionValue(oPosition)
                    End If
                Next
                For Each oWELRITECPosition In oWELRITECPositionsClosed.Values
                    oPosition = PositionWELRITECToNS(oWELRITECPosition)
                    If oPosition IsNot Nothing Then
                        If mcolHistPositions.ContainsPosition(oPosition.ManagerID) = False Then
                            oPositionManager = CBrokerUtils.CreatePosition(oPosition, oPosition.ManagerID)
                            oPositionManager.AddPosition(oPosition)
                            mcolHistPositions.AddPosition(oPositionManager)
                        End If
                    End If
                Next

                'Create order objects
                For Each oWELRITECPosition In oWELRITECAccount.Positions.Values
                    For Each oWELRITECOrder In oWELRITECPosition.Orders.Values
                        Dim oOrder As ZenveLor.IOrder = OrderWELRITECToNS(oWELRITECOrder)
                        Dim oExistingOrder As ZenveLor.IOrder

                        If oOrder IsNot Nothing Then

                            'load into open order collection if appropriate
                            If VelnoMex.COrderUtils.IsOrderLive(oOrder.OrderEvent) Then

                                ' Among live orders that share a token, only the one with the
                                ' latest OrderDate is kept. Example: token T arrives as T-x dated
                                ' 10:00 and T-y dated 10:05; in whichever order they arrive, T-y
                                ' ends up in the open list.
                                If mcolOpenOrders.ContainsOrder(oOrder.OrderNumber) = False Then
                                    'Keep only the most recent order for the same token.
                                    oExistingOrder = mcolOpenOrders.OrderByToken(oOrder.Token)
                                    If oExistingOrder Is Nothing OrElse oExistingOrder.OrderDate < oOrder.OrderDate Then
                                        If oExistingOrder IsNot Nothing Then
                                            mcolOpenOrders.RemoveOrder(oExistingOrder.OrderNumber)
                                        End If
                                        mcolOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)
                                    End If
                                End If

                            Else 'Onto closed orders if not
                                ' A history order whose number is already stored gets -1, -2 and
                                ' so on appended until the number is free. Example: with N and N-1
                                ' stored, a third N is stored as N-2.
                                If mcolHistOrders.ContainsOrder(oOrder.OrderNumber) = True Then
                                    Dim sOriginalOrderNumber As String = oOrder.OrderNumber
                                    nLoop = 0
                                    Do While mcolHistOrders.ContainsOrder(oOrder.OrderNumber) = True
                                        nLoop += 1
                                        oOrder.OrderNumber = sOriginalOrderNumber & "-" & nLoop.ToString
                                    Loop
                                End If
                                mcolHistOrders.AddOrder(oOrder.OrderNumber, oOrder)
                            End If
                        End If
                    Next
                Next
            Next
            ' Groupings are set once all accounts and positions have been loaded.
            moTradePlanManager.SetGroupings(Broker, mcolOpenPositions)
            If mcolAccounts.NumAccounts > 0 Then
                Dim oWinInfo As ZenveLor.IWindowInfo = Nothing
                moOTUtility.MainWindowDetails(oWinInfo)

                'Initialize the BrokerManager
                moNSManager = New frmBrokerManager
                ' Assigning the WithEvents field connects the moNSManager_* handlers to this new
                ' window.
                moNSManager.Initialize(True, True, mbFIXIB, False, Me, moTradePlanManager, moOTUtility, oWinInfo.Handle)

                'Add collection of data to the screen
                moNSManager.AccountsAdded(mcolAccounts)
                moNSManager.OpenOrdersAdded(mcolOpenOrders)
                moNSManager.HistOrdersAdded(mcolHistOrders)
                moNSManager.OpenPositionsAdded(mcolOpenPositions)
                moNSManager.HistPositionsAdded(mcolHistPositions)

                'send an e-mail requesting the easy to borrow list. Once received, we will set logged
                '   In to true. Done here so go get the informationas soon as possible

                Dim sMessage As String = "WELRITEC-" & Now.ToString
                ' MessageEMail expects the reply under this subject with 'Re: ' in front, compared
                ' case-insensitively. UpdateEasyToBorrowList then completes the logon.
                moFixServer.Connection.SendMsg(New CMessageC_EMail(CMessage.enuSendTo.enuConnection, _
                                                                       moFixServer.Connection.ConnectionID, _
                                                                       "WELRITEC easy to borrow list", _
                                                                       sMessage), _
                                               mbFIXIB)
            Else
                ' With no accounts, logon is marked complete at once. Connect's wait ends, and its
                ' account check then fails.
                mbLoggedIn = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try

    End Sub

    ''' <summary>
    ''' Applies one real-time position update. An active subposition is either added, with a new
    ''' grouped manager created when needed, or replaces the stored one for the same symbol and
    ''' type. An inactive one is removed, and an empty manager goes with it. If it has transactions
    ''' and its ManagerID is not yet in history, its realized P/L is added to the account and it is
    ''' stored in history.
    ''' </summary>
    Private Sub MessagePositionUpdate(ByVal oMessage As CMessageXc_PositionUpdate)
        'Update interface when any position information changes, sent in real time
        Dim sStackTrace As String = String.Empty
        Try

            ' Updates can still arrive while disconnected, when these are Nothing; they are
            ' dropped.
            If mcolOpenPositions Is Nothing Then Exit Sub
            If moNotifyManager Is Nothing Then Exit Sub
            If oMessage.Position Is Nothing Then Exit Sub

            'Convert the incoming WELRITEC position object to a core position object
            Dim oPosition As ZenveLor.IPosition = PositionWELRITECToNS(oMessage.Position)

            ' Multi-leg positions convert to Nothing and are ignored here; their legs arrive as
            ' single positions.
            If oPosition Is Nothing Then Exit Sub

            Dim oPositionManager As ZenveLor.IPositionManager

            ' This branch also runs for a new underlyer, which gets a manager, a saved grouping
            ' and an added event; a known underlyer only has its subposition replaced or added.
            If CBrokerUtils.IsSubPositionActive(oPosition) Then
                If mcolOpenPositions.ContainsPosition(oPosition.AccountName, oPosition.UnderlyerSymbol, oPosition.UnderlyerCountry, oPosition.UnderlyerExchange, oPosition.UnderlyerSymbolType) = False Then
                    'Create new position in positionobject
                    oPositionManager = CBrokerUtils.CreatePosition(oPosition)
                    oPositionManager.AddPosition(oPosition)
                    mcolOpenPositions.AddPosition(oPositionManager)

                    'Notify grouping data.
                    moPositionData.SetAndSaveGrouping(Broker, moTradePlanManager, oPositionManager, oPosition)

                    moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionAdded, oPosition)

                Else
                    'Add or update existing position with object
                    oPositionManager = mcolOpenPositions.Position(oPosition.AccountName, oPosition.UnderlyerSymbol, _
                                                                  oPosition.UnderlyerCountry, oPosition.UnderlyerExchange, _
                                                                  oPosition.UnderlyerSymbolType)
                    If oPositionManager.ContainsPosition(oPosition.Symbol, oPosition.SymbolType) = True Then
                        oPositionManager.Position(oPosition.Symbol, oPosition.SymbolType) = oPosition
                        moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionUpdated, oPosition)
                    Else
                        oPositionManager.AddPosition(oPosition)
                        moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionAdded, oPosition)
                    End If
                End If
            Else
                'Remove from open position collection if no longer open
                If mcolOpenPositions.ContainsPosition(oPosition.AccountName, oPosition.UnderlyerSymbol, oPosition.UnderlyerCountry, oPosition.UnderlyerExchange, oPosition.UnderlyerSymbolType) = True Then
                    'Remove position from position object
                    oPositionManager = mcolOpenPositions.Position(oPosition.AccountName, oPosition.UnderlyerSymbol, _
                                                                  oPosition.UnderlyerCountry, oPosition.UnderlyerExchange, _
                                                                  oPosition.UnderlyerSymbolType)

                    oPositionManager.RemovePosition(oPosition)
                    If oPositionManager.NumPositions = 0 Then mcolOpenPositions.RemovePosition(oPositionManager)
                    moNotifyManager.NotifyPositionEvent(Name, CNotificationManager.enuPositionEvent.enuPositionRemoved, oPosition)
                End If
                'Find if instrument is in completed trade
                If oPosition.NumTransactions > 0 Then
                    'Add completed position to history collection
                    If mcolHistPositions.ContainsPosition(oPosition.ManagerID) = False Then

                        'Add realized p/L to account object
                        If mcolAccounts.ContainsAccount(oMessage.Account) = True Then
                            ' The history check above ensures the realized P/L is added only once
                            ' for each ManagerID.
                            mcolAccounts.Account(oMessage.Account).RealizedPL += oPosition.RealizedPL
                        End If

                        oPositionManager = CBrokerUtils.CreatePosition(oPosition, oPosition.ManagerID)
                        oPositionManager.AddPosition(oPosition)
                        mcolHistPositions.AddPosition(oPositionManager)
                        moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionHistoryAdded, oPosition)
                    End If
                End If
            End If

            moOTUtility.SetFLPositionValue(oPosition)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new account object from the message and stores it under its name, or adds it when
    ''' the name is unknown. The event says which of the two happened.
    ''' </summary>
    Private Sub MessageAccountUpdate(ByVal oMessage As CMessageXd_AccountUpdate)
        'Update interface if any account information is updated
        Dim sStackTrace As String = String.Empty
        Try
            'Get the account object.
            Dim oAccount As ZenveLor.IAccount = AccountWELRITECToNS(oMessage.AccountObject)

            If mcolAccounts.ContainsAccount(oAccount.AccountName) = True Then
                mcolAccounts.Account(oAccount.AccountName) = oAccount
                moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountUpdated, oAccount)
            Else
                mcolAccounts.AddAccount(oAccount.AccountName, oAccount)
                moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountAdded, oAccount)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles server order messages whose number is not yet in the open list; known numbers are
    ''' ignored. If another open order shares the token, the new number takes its place and a
    ''' replace event is raised. Otherwise it is treated as a new order and acknowledged to the
    ''' manager window directly.
    ''' </summary>
    Private Sub MessageOrder(ByVal oMessage As CMessageXe_Order)
        'Add order to order collection if not already there

        Dim sStackTrace As String = String.Empty
        Try
            Dim oExistingOrder As ZenveLor.IOrder
            Dim oOrder As ZenveLor.IOrder = OrderWELRITECToNS(oMessage.Order)

            If oOrder IsNot Nothing Then
                If mcolOpenOrders.ContainsOrder(oOrder.OrderNumber) = False Then

                    oExistingOrder = mcolOpenOrders.OrderByToken(oOrder.Token)

                    If oExistingOrder IsNot Nothing Then
                        'A replaced order had time to process and update the token, update the order number.
                        mcolOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)
                        mcolOpenOrders.RemoveOrder(oExistingOrder.OrderNumber)

                        moNotifyManager.NotifyOrderEvent(Name, CNotificationManager.enuOrderEvent.enuOrderReplacePlaced, oOrder)
                    Else
                        'Add to the manager and reporting objects.
                        mcolOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)
                        Dim oNotify As ZenveLor.IOrderEventsNotify = moNSManager
                        If oNotify IsNot Nothing Then oNotify.OrderAcknowledged(oOrder)
                    End If
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the order by its client number, or else by the number being replaced, sets its state
    ''' from the report and acts on that state. Reports for orders that are not in the open list are
    ''' dropped.
    ''' </summary>
    Private Sub MessageOrderExecutionReport(ByVal oMessage As CMessage8_ExecutionReport)
        'Update order status and if necessary, position objects (fills, cancels, replaces, etc)
        Dim sStackTrace As String = String.Empty
        Try
            Dim nQuantityFilledLast As Single
            Dim oOrder As ZenveLor.IOrder = mcolOpenOrders.Order(oMessage.OrderIDClient)

            If oOrder Is Nothing Then
                oOrder = mcolOpenOrders.Order(oMessage.OrderIDClientBeingReplaced)
            End If

            If oOrder Is Nothing Then Return

            oOrder.OrderEvent = CTranscendUtils.OrderEventFromString(oMessage.OrderStatus)

            ' Fills take their quantities from the report's totals, and the last fill is the
            ' increase in filled quantity. Example: 100 filled before and 250 reported now give a
            ' QuantityFilledLast of 150.
            If oMessage.QuantityFilled > 0 Then
                nQuantityFilledLast = oOrder.QuantityFilled
                oOrder.QuantityRemaining = oMessage.QuantityRemaining
                oOrder.QuantityFilled = oMessage.QuantityFilled
                oOrder.QuantityFilledLast = oOrder.QuantityFilled - nQuantityFilledLast
                oOrder.ExecutionPrice = oMessage.FillPrice
                oOrder.LastPrice = oOrder.ExecutionPrice
            End If

            ' A submitted state only raises an acknowledgement; the order stays in the open list.
            If oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderSubmitted Then
                'Used for creating a tentative position.
                moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderAcknowledged, oOrder)

            ElseIf oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderLive _
                    OrElse oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged Then
                ' Live and acknowledged orders raise a replace-placed event, and also an
                ' acknowledgement while mbFIXIB is set.
                If mbFIXIB Then
                    'NOTE: If we're replaced, we'll have already processed an OrderChanged event, do not
                    'double up for other brokers...
                    moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderAcknowledged, oOrder)
                End If
                moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderReplacePlaced, oOrder)

            ElseIf oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuting Then
                'Notify position information.
                moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderExecuting, oOrder)

            ElseIf oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted Then
                ' A full fill parses the transaction time as UTC in the yyyyMMdd-HH:mm:ss form. If
                ' parsing fails, TryParseExact writes DateTime.MinValue, which VB copies back into
                ' ExecutionDate. A partial fill raises only an executing event.
                If oOrder.QuantityRemaining = 0 Then
                    'Setup execution date
                    Date.TryParseExact(oMessage.TransactionTimeUTC, "yyyyMMdd-HH:mm:ss", modConstants.goUSCulture, Globalization.DateTimeStyles.AssumeUniversal, oOrder.ExecutionDate)

                    'Moved to history
                    mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)

                    'Set the status change and moved to historical order.
                    moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderExecuted, oOrder)
                    moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderRemoved, oOrder)

                    ' Only execution status "1" or "2" adds the filled order to history; with any
                    ' other status it is dropped after the removal event.
                    If oMessage.ExecutionStatus = "1" OrElse oMessage.ExecutionStatus = "2" Then
                        mcolHistOrders.AddOrder(oOrder.OrderNumber, oOrder)
                        moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderHistoryAdded, oOrder)
                    End If
                Else
                    moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderExecuting, oOrder)
                End If

            ElseIf oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled _
                    Or oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderRejected Then
                'Remove order, and set the message to go with it

                oOrder.Message = oMessage.OrderMessage


                'Moved to history
                mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)

                ' Canceled and rejected orders move to history with the server's message attached;
                ' this removal is what ends CancelOrder's wait.
                moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderRemoved, oOrder)
                mcolHistOrders.AddOrder(oOrder.OrderNumber, oOrder)
                moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderHistoryAdded, oOrder)

            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' RejectType 0 or 1 marks the order as canceled and 2 as rejected; any other type leaves it
    ''' untouched. In each handled case the order moves from the open list to history, which also
    ''' ends CancelOrder's wait.
    ''' </summary>
    Private Sub MessageOrderCancelReject(ByVal oMessage As CMessage9_OrderCancelReject)
        'Server indicates cancel/replace request from client has been rejected
        Dim sStackTrace As String = String.Empty
        Try

            Dim nOrderPrev As ZenveLor.IOrder.enuOrderEvent
            Dim oOrder As ZenveLor.IOrder = mcolOpenOrders.Order(oMessage.OrderIDClient)

            If oOrder Is Nothing Then Return


            'Set the order status from the reject type
            Select Case oMessage.RejectType
                Case 0 : nOrderPrev = ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled

                Case 1
                    nOrderPrev = ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled

                Case 2
                    nOrderPrev = ZenveLor.IOrder.enuOrderEvent.enuOrderRejected

                Case Else
                    Exit Sub
            End Select
            oOrder.OrderEvent = nOrderPrev
            oOrder.Message = oMessage.Details

            mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)

            'Notify the change and moved to historical.
            moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderRemoved, oOrder)
            mcolHistOrders.AddOrder(oOrder.OrderNumber, oOrder)
            moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderHistoryAdded, oOrder)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches on the subject, compared case-insensitively; the first matching case wins and
    ''' unknown subjects are ignored. Encryption replies go to moFixServer, while the others update
    ''' local data from XML or text bodies.
    ''' </summary>
    Private Sub MessageEMail(ByVal oMessage As CMessageC_EMail)
        'Parse different types of related to orders/accounts/positions sent by server
        Dim sStackTrace As String = String.Empty
        Try

            'Getting information back from the server in an e-mail response.
            Select Case True
                ' Both encryption steps are handled by the session object; the second also passes
                ' this machine's name.
                Case StrComp(oMessage.Subject, "Re: Encryption", CompareMethod.Text) = 0 : moFixServer.ReceivedEncryption(oMessage)
                Case StrComp(oMessage.Subject, "Re: EncryptionKey", CompareMethod.Text) = 0 : moFixServer.ReceivedEncryptionConfirmation(oMessage, My.Computer.Name)
                Case StrComp(oMessage.Subject, "WELRITEC Account Update", CompareMethod.Text) = 0 : UpdateAccountData(oMessage)
                Case StrComp(oMessage.Subject, "WELRITEC Orders Update", CompareMethod.Text) = 0 : UpdateOrderData(oMessage)
                Case StrComp(oMessage.Subject, "WELRITEC Positions Update", CompareMethod.Text) = 0 : UpdatePositionData(oMessage)
                Case StrComp(oMessage.Subject, "re: welritec easy to borrow list", CompareMethod.Text) = 0 : UpdateEasyToBorrowList(oMessage)
                Case StrComp(oMessage.Subject, "WELRITEC Welcome", CompareMethod.Text) = 0 : ShowWelcomeMessage(oMessage.Data)
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Parses an Account XML body with en-US number formatting and overwrites the buying power,
    ''' cash, equity, position values and unrealized P/L of the matching account, then tells the
    ''' manager window directly. Unknown accounts are ignored. A missing child element throws, and
    ''' the exception goes to MessageEMail's handler.
    ''' </summary>
    Private Sub UpdateAccountData(ByVal oMessage As CMessageC_EMail)
        'Update account object with information about total BP

        Dim oAccount As ZenveLor.IAccount
        Dim oIntlCulture As System.Globalization.CultureInfo
        oIntlCulture = System.Globalization.CultureInfo.GetCultureInfo("en-US")

        'Dived the account information sent by the server to an XML document
        Dim oXMLDoc As New Xml.XmlDocument
        Dim oChildNode As Xml.XmlNode

        ' With no resolver, LoadXml does not fetch external DTDs or entities that the body refers
        ' to.
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.LoadXml(oMessage.Data)

        oChildNode = oXMLDoc.SelectSingleNode("Account")

        If oChildNode IsNot Nothing Then

            'Update the appropriate account and notify
            Dim sAccountName As String = oChildNode.SelectSingleNode("AccountID").InnerText
            If mcolAccounts IsNot Nothing Then oAccount = mcolAccounts.Account(sAccountName)

            If oAccount IsNot Nothing Then
                oAccount.MorningBP = Double.Parse(oChildNode.SelectSingleNode("BuyingPowerDayTradingBeginning").InnerText, oIntlCulture)
                oAccount.CurrentBP = Double.Parse(oChildNode.SelectSingleNode("BuyingPowerDayTradingCurrent").InnerText, oIntlCulture)
                oAccount.CurrentCash = Double.Parse(oChildNode.SelectSingleNode("CurrentCash").InnerText, oIntlCulture)
                oAccount.CurrentEquity = Double.Parse(oChildNode.SelectSingleNode("TotalEquity").InnerText, oIntlCulture)
                oAccount.TotalPositionsValue = Double.Parse(oChildNode.SelectSingleNode("TotalPositionValue").InnerText, oIntlCulture)
                oAccount.LongPositionsValue = Double.Parse(oChildNode.SelectSingleNode("TotalLongPositionValue").InnerText, oIntlCulture)
                oAccount.ShortPositionsValue = Double.Parse(oChildNode.SelectSingleNode("TotalShortPositionValue").InnerText, oIntlCulture)
                oAccount.UnrealizedPL = Double.Parse(oChildNode.SelectSingleNode("UnrealizedProfitLoss").InnerText, oIntlCulture)

                Dim oNotify As ZenveLor.IAccountEventsNotify = moNSManager
                If oNotify IsNot Nothing Then oNotify.AccountUpdated(oAccount)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads an Orders body. For each Order child whose OrderID is open, only LastPrice is updated,
    ''' and the manager window is told through OrderSubmitted. If the account is unknown, the whole
    ''' body is skipped.
    ''' </summary>
    Private Sub UpdateOrderData(ByVal oMessage As CMessageC_EMail)
        Dim oOrder As ZenveLor.IOrder
        Dim oChildNode As Xml.XmlNode
        Dim oParentNode As Xml.XmlNode
        Dim oXMLDoc As Xml.XmlDocument
        Dim oIntlCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")

        oXMLDoc = New Xml.XmlDocument
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.LoadXml(oMessage.Data)

        oParentNode = oXMLDoc.SelectSingleNode("Orders")

        'Get the account name and make sure the account is present.
        Dim sAccountName As String = oParentNode.SelectSingleNode("AccountID").InnerText

        If mcolAccounts IsNot Nothing AndAlso mcolAccounts.ContainsAccount(sAccountName) Then

            For Each oChildNode In oParentNode.ChildNodes
                If StrComp(oChildNode.Name, "Order", CompareMethod.Text) = 0 Then
                    Dim sOrderNumber As String = oChildNode.SelectSingleNode("OrderID").InnerText

                    If mcolOpenOrders IsNot Nothing Then
                        oOrder = mcolOpenOrders.Order(sOrderNumber)
                        If oOrder IsNot Nothing Then
                            oOrder.LastPrice = Double.Parse(oChildNode.SelectSingleNode("LastPrice").InnerText, oIntlCulture)

                            Dim oNotify As ZenveLor.IOrderEventsNotify = moNSManager
                            If oNotify IsNot Nothing Then oNotify.OrderSubmitted(oOrder)
                        End If
                    End If
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Reads a Positions body and updates LastPrice and CurrentPL on existing subpositions only.
    ''' The symbol is parsed as an option where possible to find its underlyer, because the manager
    ''' key built here must match the one used when the position was created.
    ''' </summary>
    Private Sub UpdatePositionData(ByVal oMessage As CMessageC_EMail)

        Dim oPositionManager As ZenveLor.IPositionManager
        Dim oPosition As ZenveLor.IPosition
        Dim oChildNode As Xml.XmlNode
        Dim oParentNode As Xml.XmlNode
        Dim oXMLDoc As Xml.XmlDocument
        Dim oIntlCulture As System.Globalization.CultureInfo
        oIntlCulture = System.Globalization.CultureInfo.GetCultureInfo("en-US")

        oXMLDoc = New Xml.XmlDocument
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.LoadXml(oMessage.Data)

        oParentNode = oXMLDoc.SelectSingleNode("Positions")

        'Get the account name and make sure the account is present.
        Dim sAccountName As String = oParentNode.SelectSingleNode("AccountID").InnerText
        If mcolAccounts IsNot Nothing AndAlso mcolAccounts.ContainsAccount(sAccountName) Then
            For Each oChildNode In oParentNode.ChildNodes
                If StrComp(oChildNode.Name, "Position", CompareMethod.Text) = 0 Then
                    Dim sUnderlyer As String
                    Dim sSymbol As String = oChildNode.SelectSingleNode("Symbol").InnerText
                    Dim oSymbolType As ZenveLor.enuSymbolType
                    Dim oUnderlyerSymbolType As ZenveLor.enuSymbolType
                    Dim bCall As Boolean
                    Dim dtExpirationDate As DateTime
                    Dim dStrikePrice As Single
                    Dim oSymbolInfo As ZenveLor.INSSymbol
                    Dim sCountry As String
                    Dim sExchange As String

                    ' A symbol that parses as an option yields its underlyer; any other symbol is
                    ' treated as a stock that is its own underlyer.
                    If VelnoMex.modOptionsUtils.ParseOptionSymbol(sSymbol, bCall, sUnderlyer, dtExpirationDate, dStrikePrice) = True Then
                        oSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption
                    Else
                        sUnderlyer = sSymbol
                        oSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock
                    End If
                    moOTUtility.GetSymbolInfo(sUnderlyer, Me.Country, oSymbolInfo)

                    ' Same fallback as PositionWELRITECToNS (US, NASDAQ, stock), so positions created
                    ' with it are still found.
                    If oSymbolInfo Is Nothing Then
                        sCountry = "US"
                        sExchange = "NASDAQ"
                        oUnderlyerSymbolType = enuSymbolType.enuSymbolTypeStock
                        CLogUtils.LogIt(String.Format("{1},{0}: Symbol object could not be loaded.", "UpdatePositionData", sSymbol), CLogUtils.enuLogFrequency.enuHigh)
                    Else
                        sCountry = oSymbolInfo.Country
                        sExchange = oSymbolInfo.Exchange
                        oUnderlyerSymbolType = oSymbolInfo.SymbolType
                    End If

                    If mcolOpenPositions IsNot Nothing Then
                        oPositionManager = mcolOpenPositions.Position(sAccountName, sUnderlyer, sCountry, sExchange, oUnderlyerSymbolType)

                        'Update the last price and notify others.
                        If oPositionManager IsNot Nothing Then
                            oPosition = oPositionManager.Position(sSymbol, oSymbolType)

                            If oPosition IsNot Nothing Then
                                oPosition.LastPrice = Double.Parse(oChildNode.SelectSingleNode("LastPrice").InnerText, oIntlCulture)
                                oPosition.CurrentPL = Double.Parse(oChildNode.SelectSingleNode("UnrealizedProfitLoss").InnerText, oIntlCulture)
                                moNotifyManager.NotifyPositionEvent(Name, CNotificationManager.enuPositionEvent.enuPositionUpdated, oPosition)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces the list with the comma-separated body; an empty body leaves it empty. Setting
    ''' mbLoggedIn here is the final logon step that Connect waits for.
    ''' </summary>
    Private Sub UpdateEasyToBorrowList(ByVal oMessage As CMessageC_EMail)

        If mlistEasyToBorrow Is Nothing Then Exit Sub

        'Reset the collection.
        mlistEasyToBorrow.Clear()

        'Populate the new collection.
        If oMessage.Data.Length > 0 Then
            mlistEasyToBorrow.AddRange(Split(oMessage.Data, ","))
        End If

        'We're logged in after we receive the easy to borrow list.
        mbLoggedIn = True

    End Sub

    Private Sub ShowWelcomeMessage(ByVal sMessage As String)
        If sMessage Is Nothing OrElse sMessage.Length <= 0 Then Exit Sub

        Dim oAlert As frmAlert = New frmAlert

        oAlert.ShowMessage(TL("GXTrader Welcome Message"), sMessage)
    End Sub
#End Region 'Fix server message event handlers

#Region " Conversion functions "

    ''' <summary>
    ''' Both the account name and the account number come from the server's account number. Position
    ''' values and P/L figures are rounded to two decimals.
    ''' </summary>
    Private Function AccountWELRITECToNS(ByVal oWELRITECAccount As CGXTAccount) As ZenveLor.IAccount
        'Create and return a core account object with data from the provided WELRITEC account object
        Dim oReturn As ZenveLor.IAccount

        oReturn = New CAccount
        oReturn.AccountName = oWELRITECAccount.AccountNumber
        oReturn.AccountNumber = oWELRITECAccount.AccountNumber
        oReturn.TaxType = ZenveLor.IAccount.enuTaxType.enuTaxable
        ' Margin is the inverse of the day-trade multiplier; for example, a multiplier of 4 gives
        ' 0.25.
        oReturn.Margin = 1 / oWELRITECAccount.DayTradeMultiplier
        oReturn.CurrentEquity = oWELRITECAccount.TotalEquity
        oReturn.MorningBP = oWELRITECAccount.BuyingPowerDayTradingBeginning
        oReturn.CurrentBP = oWELRITECAccount.BuyingPowerDayTradingCurrent
        oReturn.CurrentCash = oWELRITECAccount.CurrentCash
        oReturn.LongPositionsValue = Math.Round(oWELRITECAccount.TotalLongPositionValue(True), 2)
        oReturn.ShortPositionsValue = Math.Round(oWELRITECAccount.TotalShortPositionValue(True), 2)
        oReturn.RealizedPL = Math.Round(oWELRITECAccount.RealizedProfitLossCalculated, 2)
        oReturn.UnrealizedPL = Math.Round(oWELRITECAccount.UnrealizedProfitLossCalculated(True), 2)
        Return oReturn
    End Function

    ''' <summary>
    ''' Converts one server position: it looks up the underlyer, with a fixed fallback, and rebuilds
    ''' the transaction list from executed orders. Multi-leg positions return Nothing, so only their
    ''' single legs are tracked.
    ''' </summary>
    Private Function PositionWELRITECToNS(ByVal oWELRITECPosition As CGXTPosition) As ZenveLor.IPosition
        'Create and return a core position object from the provided WELRITEC position object

        Dim oReturn As ZenveLor.IPosition
        Dim oUnderlyer As ZenveLor.INSSymbol
        Dim oOrder As CGXTOrder
        Dim dtExecutionTime As Date
        Dim nPrice As Double
        Dim nValue As Double
        Dim nQuantity As Single
        Dim nCommissions As Double
        Dim nFees As Double
        Dim nLoop As Integer
        Dim sSymbol As String
        Dim sUnderlyer As String
        Dim eSymbolType As ZenveLor.enuSymbolType
        Dim oOption As ZenveLor.IOption = Nothing
        oReturn = New CPosition


        'If position is an arbitrage position, return nil object and let symbol be handled from single legs
        If StrComp(oWELRITECPosition.SecurityType, "MLEG", CompareMethod.Text) = 0 Then Return Nothing

        eSymbolType = CTranscendUtils.SymbolTypeFromString(oWELRITECPosition.SecurityType)
        'Create an option container if we're trading an option.
        If eSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
            oOption = New COption
            oOption.Symbol = oWELRITECPosition.Symbol
            ' The option unit comes from the position's own multiplier, while OrderWELRITECToNS
            ' uses a fixed unit of 100.
            oOption.Unit = CInt(oWELRITECPosition.Multiplier(False))
            VelnoMex.modOptionsUtils.ParseOptionSymbol(oWELRITECPosition.Symbol, oOption.Call, oOption.UnderlyingSymbol, oOption.ExpirationDate, oOption.StrikePrice)
            sSymbol = oOption.Symbol
            sUnderlyer = oOption.UnderlyingSymbol

        Else
            'Assign symbol and underlyer to the same value for non-option transactions
            sSymbol = oWELRITECPosition.Symbol
            sUnderlyer = oWELRITECPosition.Symbol
        End If
        If moOTUtility IsNot Nothing Then moOTUtility.GetSymbolInfo(sUnderlyer, Me.Country, oUnderlyer)

        ' Fallback when the underlyer is unknown: US, NASDAQ, stock, margin 0, price factor 1.
        ' OrderWELRITECToNS and UpdatePositionData use the same values, so the keys match.
        If oUnderlyer Is Nothing Then
            oReturn.Country = "US"
            oReturn.Exchange = "NASDAQ"
            oReturn.Margin = 0
            oReturn.PriceFactor = 1
            oReturn.UnderlyerSymbol = sUnderlyer
            oReturn.UnderlyerCountry = oReturn.Country
            oReturn.UnderlyerExchange = oReturn.Exchange
            oReturn.UnderlyerSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock
            CLogUtils.LogIt(String.Format("{1},{0}: Symbol object could not be loaded.", "PositionWELRITECToNS", oWELRITECPosition.Symbol), CLogUtils.enuLogFrequency.enuHigh)
        Else
            oReturn.Country = oUnderlyer.Country
            oReturn.Exchange = oUnderlyer.Exchange
            oReturn.Margin = oUnderlyer.Margin
            oReturn.PriceFactor = oUnderlyer.PriceFactor
            oReturn.UnderlyerSymbol = oUnderlyer.Symbol
            oReturn.UnderlyerCountry = oUnderlyer.Country
            oReturn.UnderlyerExchange = oUnderlyer.Exchange
            oReturn.UnderlyerSymbolType = oUnderlyer.SymbolType
        End If


        oReturn.AccountName = oWELRITECPosition.Account
        oReturn.Symbol = sSymbol
        oReturn.SymbolType = eSymbolType
        oReturn.OptionContract = oOption
        oReturn.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily
        oReturn.Compression = 1
        ' Both the aggregate and the closeable quantity come from the signed server quantity:
        ' positive means long and negative means short. The close methods rely on that sign.
        oReturn.AggregateQuantity = CSng(oWELRITECPosition.Quantity)
        oReturn.CloseableQuantity = CSng(oWELRITECPosition.Quantity)
        oReturn.CurrentPL = oWELRITECPosition.UnrealizedProfitLoss(True)
        oReturn.EntryDate = oWELRITECPosition.EntryDate
        oReturn.EntryPrice = oWELRITECPosition.EntryPrice
        oReturn.ExitDate = oWELRITECPosition.ExitDate
        oReturn.ExitPrice = oWELRITECPosition.ExitPrice
        oReturn.PendingBuyQuantity = CSng(oWELRITECPosition.PendingBuyQuantity)
        oReturn.PendingSellQuantity = CSng(oWELRITECPosition.PendingSellQuantity)
        oReturn.RealizedPL = oWELRITECPosition.RealizedPL(True)
        oReturn.LastPrice = oWELRITECPosition.LastPriceRT()
        ' The historical ID becomes the ManagerID that keys the history collection and matches
        ' this position's orders below.
        oReturn.ManagerID = oWELRITECPosition.HistoricalID()


        'Add orders with at least one successful fill to the sub position object
        If oReturn.CloseableQuantity <> 0 OrElse (oReturn.PendingBuyQuantity = 0 AndAlso oReturn.PendingSellQuantity = 0) Then
            ' Transactions are built when the position still has quantity or has no pending buys
            ' or sells. Only executed orders whose position ID matches this position are used,
            ' with one transaction per execution report.
            For Each oOrder In oWELRITECPosition.Orders.Values

                Dim oRawOrder As ZenveLor.IOrder = OrderWELRITECToNS(oOrder)
                If oRawOrder IsNot Nothing AndAlso StrComp(oOrder.PositionHistoricalID, oWELRITECPosition.HistoricalID, CompareMethod.Text) = 0 Then

                    If oRawOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted Then
                        For nLoop = 0 To oOrder.NumExecutionReports - 1

                            dtExecutionTime = oOrder.ExecutionReportDateUTC(nLoop)
                            nPrice = oOrder.ExecutionReportPrice(nLoop)
                            nQuantity = oOrder.ExecutionReportQuantity(nLoop)
                            nCommissions = oOrder.ExecutionReportCommissions(nLoop)
                            nFees = oOrder.ExecutionReportFees(nLoop)

                            ' The value is the cash flow: buys (positive quantity) are negative
                            ' and sells are positive, scaled by the multiplier. Example: 100 at 10
                            ' with multiplier 1 gives -1000; -100 at 10 gives +1000; 2 option
                            ' contracts at 1.5 with multiplier 100 give -300.
                            If nQuantity > 0 Then
                                nValue = -nQuantity * nPrice * oWELRITECPosition.Multiplier(True)
                            Else
                                nValue = Math.Abs(nQuantity) * nPrice * oWELRITECPosition.Multiplier(True)
                            End If

                            'Add to transaction object
                            With oRawOrder
                                oReturn.AddTransaction(.OrderNumber, dtExecutionTime, .OrderAction, .OrderType, .MultiLeg, nQuantity, nPrice, nCommissions, nFees, nValue)
                            End With
                        Next

                    End If
                End If
            Next
        End If
        Return oReturn

    End Function

    ''' <summary>
    ''' Converts a server order. A multi-leg order carries its legs in the symbol, separated by '|',
    ''' each as a signed quantity followed by a symbol; a plain order gets its type from
    ''' SecurityType. The token is the text of the order ID before the first hyphen.
    ''' </summary>
    Private Function OrderWELRITECToNS(ByVal oWELRITECOrder As CGXTOrder) As ZenveLor.IOrder
        'Create and return a core order object from the provided WELRITEC order object

        Dim oReturn As ZenveLor.IOrder
        Dim asSymbols() As String
        Dim asSymbolParts() As String
        Dim nOrderAction As Integer
        Dim nLoop As Integer
        Dim oMultiLeg As ZenveLor.IMultiLeg
        Dim eSymbolType As ZenveLor.enuSymbolType
        Dim oOption As ZenveLor.IOption = Nothing

        oReturn = New COrder
        Dim oSymbolInfo As ZenveLor.INSSymbol = Nothing

        Dim sSymbol As String
        Dim sUnderlyer As String


        ' For multi-leg orders eSymbolType is never assigned, so the order's SymbolType keeps the
        ' enum's default value.
        If StrComp(oWELRITECOrder.SecurityType, "MLEG", CompareMethod.Text) = 0 Then
            oReturn.MultiLeg = True
            asSymbols = oWELRITECOrder.Symbol.Split(CChar("|"))
            oReturn.NumMultiLegs = asSymbols.Length
            oReturn.MultiLegDescription = oWELRITECOrder.Symbol
            ' Example leg '-2 XYZ': the leading integer gives Sell (zero or below means sell) and
            ' quantity 2, and the text after the first space is the symbol. Symbols shorter than
            ' six characters are stocks; longer ones are options with unit 100. The underlyer used
            ' below comes from the last leg.
            For nLoop = 0 To oReturn.NumMultiLegs - 1

                'Strip out the individual values.
                asSymbolParts = asSymbols(nLoop).Split(CChar(" "))
                oMultiLeg = New CMultiLeg

                'Set the action.
                Integer.TryParse(asSymbolParts(0), nOrderAction)
                If nOrderAction > 0 Then
                    oMultiLeg.OrderAction = ZenveLor.IOrder.enuOrderAction.enuBuy
                Else
                    oMultiLeg.OrderAction = ZenveLor.IOrder.enuOrderAction.enuSell
                End If

                'Set the quantity.
                oMultiLeg.Quantity = CInt(Math.Abs(nOrderAction))

                'Set the symbol and symbol type.
                oMultiLeg.Symbol = asSymbols(nLoop).Substring(asSymbols(nLoop).IndexOf(" "c) + 1)
                ' The length test is the only thing that separates stock legs from option legs.
                If oMultiLeg.Symbol.Length < 6 Then
                    oMultiLeg.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock
                    sSymbol = oMultiLeg.Symbol
                    sUnderlyer = oMultiLeg.Symbol
                Else
                    oMultiLeg.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption
                    oOption = New COption
                    oOption.Symbol = oMultiLeg.Symbol
                    oOption.Unit = 100
                    VelnoMex.modOptionsUtils.ParseOptionSymbol(oOption.Symbol, oOption.Call, oOption.UnderlyingSymbol, oOption.ExpirationDate, oOption.StrikePrice)
                    sSymbol = oOption.UnderlyingSymbol
                    sUnderlyer = oOption.UnderlyingSymbol
                End If

                oReturn.MultiLegs.Add(oMultiLeg)
            Next
        Else
            eSymbolType = CTranscendUtils.SymbolTypeFromString(oWELRITECOrder.SecurityType)
            'Create an option container if we're trading an option.
            If eSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                oOption = New COption
                oOption.Symbol = oWELRITECOrder.Symbol
                oOption.Unit = 100
                VelnoMex.modOptionsUtils.ParseOptionSymbol(oWELRITECOrder.Symbol, oOption.Call, oOption.UnderlyingSymbol, oOption.ExpirationDate, oOption.StrikePrice)
                sSymbol = oOption.Symbol
                sUnderlyer = oOption.UnderlyingSymbol
            Else
                sSymbol = oWELRITECOrder.Symbol
                sUnderlyer = oWELRITECOrder.Symbol
            End If
        End If


        ' Without a matching symbol, the order gets the same US, NASDAQ and stock fallback as
        ' positions, so both produce the same keys.
        If moOTUtility IsNot Nothing Then moOTUtility.GetSymbolInfo(sUnderlyer, Me.Country, oSymbolInfo)

        If oSymbolInfo Is Nothing Then
            oReturn.Country = "US"
            oReturn.Exchange = "NASDAQ"
            oReturn.UnderlyerSymbol = sUnderlyer
            oReturn.UnderlyerCountry = oReturn.Country
            oReturn.UnderlyerExchange = oReturn.Exchange
            oReturn.UnderlyerSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock
            oReturn.Margin = 0
            oReturn.PriceFactor = 1
            CLogUtils.LogIt(String.Format("{1},{0}: Symbol object could not be loaded.", "OrderWELRITECToNS", oWELRITECOrder.Symbol), CLogUtils.enuLogFrequency.enuHigh)
        Else
            oReturn.Country = oSymbolInfo.Country
            oReturn.Exchange = oSymbolInfo.Exchange
            oReturn.UnderlyerSymbol = oSymbolInfo.Symbol
            oReturn.UnderlyerCountry = oSymbolInfo.Country
            oReturn.UnderlyerExchange = oSymbolInfo.Exchange
            oReturn.UnderlyerSymbolType = oSymbolInfo.SymbolType
            oReturn.Margin = oSymbolInfo.Margin
            oReturn.PriceFactor = oSymbolInfo.PriceFactor
        End If

        oReturn.AccountName = oWELRITECOrder.AccountNumber
        oReturn.Symbol = sSymbol
        oReturn.SymbolType = eSymbolType
        oReturn.OptionContract = oOption
        oReturn.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily
        oReturn.Compression = 1
        oReturn.Commission = oWELRITECOrder.Commission
        oReturn.ExecutionDate = oWELRITECOrder.ExecutionDate
        oReturn.LimitPrice = oWELRITECOrder.LimitPrice
        oReturn.OrderAction = CTranscendUtils.OrderActionFromString(oWELRITECOrder.OrderDirection)
        oReturn.OrderDate = oWELRITECOrder.UTCTransactionTimeToDate
        oReturn.OrderEvent = CTranscendUtils.OrderEventFromString(oWELRITECOrder.OrderStatus)
        oReturn.OrderNumber = oWELRITECOrder.OrderID
        ' Matches the token built by PlaceOrder, CancelOrder and ReplaceOrder, which is the text
        ' before the first hyphen.
        oReturn.Token = Split(oWELRITECOrder.OrderID, "-")(0)
        oReturn.OrderType = CTranscendUtils.OrderTypeFromChar(oWELRITECOrder.OrderType)
        oReturn.Quantity = CInt(oWELRITECOrder.Quantity)
        oReturn.StopPrice = oWELRITECOrder.StopPrice
        oReturn.TimeInForce = CTranscendUtils.OrderTIFFromChar(oWELRITECOrder.TIF)
        oReturn.Message = oWELRITECOrder.OrderMsg
        ' The execution and last prices come from the latest execution report; orders without
        ' reports keep the default values.
        If oWELRITECOrder.NumExecutionReports > 0 Then
            oReturn.ExecutionPrice = oWELRITECOrder.ExecutionReportPrice(oWELRITECOrder.NumExecutionReports - 1)
            oReturn.LastPrice = oWELRITECOrder.ExecutionReportPrice(oWELRITECOrder.NumExecutionReports - 1)
        End If

        Return oReturn

    End Function

#End Region 'Conversion functions

#Region " Utility functions "

    ''' <summary>
    ''' Resets to a disconnected state in a fixed order: clear the logon flag, shut down the
    ''' session, stop the reader thread, dispose the reconnect timer if asked, shut the window and
    ''' the trade plan manager, then drop delegates, collections and subscriptions. Connect and
    ''' MessageLogout pass False so that reconnection keeps running.
    ''' </summary>
    Private Sub DisconnectInternal(ByVal bDisableTimer As Boolean)
        'Reset member variables which track state/connection information
        mbLoggedIn = False

        'Disconnect from the server by logging out of FIX connection
        If moFixServer IsNot Nothing Then
            moFixServer.Shutdown(True)
            moFixServer = Nothing
        End If

        ' Only a running or waiting thread is signalled. It checks the event between 10 ms waits;
        ' if it has not ended after five seconds it is aborted, with a log entry before and after.
        If moMessageThread IsNot Nothing Then
            If moMessageThread.ThreadState = System.Threading.ThreadState.Running OrElse _
                    moMessageThread.ThreadState = System.Threading.ThreadState.WaitSleepJoin Then
                moEventTerminate.Set()  'Post an event to terminate the message thread
                If moMessageThread.Join(5000) = False Then
                    modOTError.Log("CTranscendClient_MessageThread couldn't be terminated gracefully. Aborting it...")
                    moMessageThread.Abort()
                    modOTError.Log("CTranscendClient_MessageThread aborted.")
                End If
            End If
        End If
        moMessageThread = Nothing
        moEventTerminate = Nothing
        mqueMessagesToProcess = Nothing

        ' Only an explicit disconnect or Dispose passes True; everywhere else the timer survives.
        If bDisableTimer Then
            'Free the monitoring timer
            If moTimerMonitor IsNot Nothing Then
                moTimerMonitor.Dispose()
                moTimerMonitor = Nothing
            End If
        End If

        If moNSManager IsNot Nothing Then
            'Release the BrokerManager object
            moNSManager.Shutdown()
        End If

        If moTradePlanManager IsNot Nothing Then
            moTradePlanManager.Dispose()
        End If

        mdelMessageLogout = Nothing
        mdelMessageLogon = Nothing
        mdelMessageReject = Nothing
        mdelMessageRoutes = Nothing
        mdelMessageAccounts = Nothing
        mdelMessagePositionUpdate = Nothing
        mdelMessageOrder = Nothing
        mdelMessageOrderExecutionReport = Nothing
        mdelMessageOrderCancelReject = Nothing

        ' The position database is disposed here, and its field is cleared further down.
        If moPositionData IsNot Nothing Then moPositionData.Dispose()

        'Release data management objects
        mcolAccounts = Nothing
        mcolOpenPositions = Nothing
        mcolHistPositions = Nothing
        mcolOpenOrders = Nothing
        mcolHistOrders = Nothing
        mcolStockRoutes = Nothing
        mcolOptionRoutes = Nothing
        mcolFutureRoutes = Nothing
        mlistEasyToBorrow = Nothing

        moTradePlanManager = Nothing
        moNSManager = Nothing

        moPositionData = Nothing

        'Unadvise from notify manager
        If moNotifyManager IsNot Nothing Then
            ' Unsubscribes with the handles saved at the last successful Connect.
            moNotifyManager.UnadviseAccountEvents(Broker, msAccountHandle)
            moNotifyManager.UnadviseOrderEvents(Broker, msOrderHandle)
            moNotifyManager.UnadvisePositionEvents(Broker, msPositionHandle)
        End If

    End Sub

    ''' <summary>
    ''' Polls every 10 ms while pumping UI events through goProcess; that pumping is what lets the
    ''' handlers posted by the reader thread run and change the flag. bSignal is a field passed
    ''' ByRef, so the loop sees those changes. Returns True once the flag is set, and False on
    ''' timeout, on a recorded server error, when the session is gone or when goProcess is Nothing.
    ''' </summary>
    Private Function WaitSignal(ByVal nTimeout As TimeSpan, ByRef bSignal As Boolean) As Boolean
        'Wait for the given signal to become true, with the given timeout. Returns false if the timeout
        'expired instead triggering the signal

        Dim dStart As Date
        Try
            dStart = Date.Now

            Do
                If moFixServer Is Nothing Then Exit Function

                If msServerError.Length > 0 Then
                    Return False
                End If

                If bSignal Then Return True

                ' Compare turns negative once the elapsed time is longer than the allowed timeout.
                If TimeSpan.Compare(nTimeout, Date.Now.Subtract(dStart)) < 0 Then Return False

                If goProcess Is Nothing Then Exit Do
                goProcess.DoEvents(True)
                System.Threading.Thread.Sleep(10)

            Loop

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Uses the same polling and event pumping as WaitSignal and ends True once neither order
    ''' number is in the open list. Returns False on timeout, when goProcess is Nothing, or when a
    ''' disconnect has released the collection.
    ''' </summary>
    Private Function WaitForOrderCancellation(ByVal sPriorOrderNumber As String, ByVal sNewOrderNumber As String, ByVal nTimeout As TimeSpan) As Boolean
        'Special function, waits for the given new order to appear in our lists, the prior order to disappear
        Dim dStart As Date

        Try
            dStart = Date.Now

            Do
                If mcolOpenOrders Is Nothing Then Return Nothing
                ' The cancel counts as done only when both numbers have left the open list.
                If mcolOpenOrders.ContainsOrder(sPriorOrderNumber) = False AndAlso mcolOpenOrders.ContainsOrder(sNewOrderNumber) = False Then Return True
                If TimeSpan.Compare(nTimeout, Date.Now.Subtract(dStart)) < 0 Then Return False
                If goProcess Is Nothing Then Exit Do
                goProcess.DoEvents(True)
                System.Threading.Thread.Sleep(10)
            Loop

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Adds up the value of every open position manager in the account, each valued through the
    ''' utility and data manager.
    ''' </summary>
    Private Function AllPositionsValue(ByVal sAccountName As String) As Double
        'Sum the position values for each open position in the account

        Dim dReturnValue As Double
        Dim oPosition As ZenveLor.IPositionManager
        For Each oPosition In mcolOpenPositions.PositionsByAccount(sAccountName)
            dReturnValue += oPosition.AllPositionsValue(moOTUtility, moDataManager)
        Next
        Return dReturnValue
    End Function

    ''' <summary>
    ''' Timer callback, run on a thread-pool thread. It ignores overlapping ticks and disposes the
    ''' timer once the credentials have been cleared. While not logged in, it posts MonitorReconnect
    ''' to the UI thread so that Connect runs there.
    ''' </summary>
    Private Sub MonitorConnection(ByVal oState As Object)
        'Routine which monitors whether timer disconnected from the server when out-of-hours. To handle this, we disconnect & reconnect immediately
        'on restart (server timeout for welritec session)
        Static lCanReenter As Boolean

        If lCanReenter Then Exit Sub
        lCanReenter = True

        Try

            'Ensure the controls we need to run are still around.
            If moThreadSynch Is Nothing Then Exit Sub
            If mdelMonitorReconnect Is Nothing Then Exit Sub

            ' Empty credentials mean the user disconnected or the last logon failed, so the timer
            ' stops for good.
            If msUserID Is Nothing OrElse msUserID.Length <= 0 OrElse _
               msPassword Is Nothing OrElse msPassword.Length <= 0 Then
                If moTimerMonitor IsNot Nothing Then
                    moTimerMonitor.Dispose()
                    moTimerMonitor = Nothing
                End If
                Exit Sub
            End If

            ' A tick posts a reconnect only while logged out; the posted call checks again before
            ' connecting.
            If mbLoggedIn = False Then
                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMonitorReconnect)
            End If

        Finally
            lCanReenter = False
        End Try
    End Sub

    ''' <summary>
    ''' Reconnects with the stored credentials, timeout and leverage. If Connect is still busy, its
    ''' re-entry flag returns False at once and the next tick tries again.
    ''' </summary>
    Private Sub MonitorReconnect()
        If mbLoggedIn = False Then
            Connect(msUserID, msPassword, msAccountName, "", 0, 0, "", "", mnTimeout, mfMaxLeverage, "", "", String.Empty, String.Empty, False, "")
        End If
    End Sub

#End Region 'Utility functions

#Region " Message Manager "

    ''' <summary>
    ''' Main loop of the reader thread: swap the queues under the server's write lock, post every
    ''' drained message to the UI thread with BeginInvoke, then wait 10 ms on the terminate event.
    ''' Posting keeps messages in arrival order on the UI thread; message types without a case are
    ''' dropped. Exceptions are logged and the loop continues.
    ''' </summary>
    Private Sub MessageProcessingThread(ByVal oData As Object)

        'This runs in its own thread, watching for events in queue and performing the requested operations(calls the message handler functions)
        Do
            Try
                Dim oMessage As CMessage

                If moFixServer IsNot Nothing Then
                    'Pull the queue and set a new queue.
                    moFixServer.RcvdLock.EnterWriteLock()
                    Try
                        If Not moFixServer Is Nothing Then
                            Dim orgQueue As Queue(Of CMessage)
                            orgQueue = moFixServer.RcvdQueue
                            moFixServer.RcvdQueue = mqueMessagesToProcess
                            mqueMessagesToProcess = orgQueue
                        End If
                    Finally
                        moFixServer.RcvdLock.ExitWriteLock()
                    End Try

                End If

                'If we have messages to process, dequeue each one and process
                Do While mqueMessagesToProcess IsNot Nothing AndAlso mqueMessagesToProcess.Count > 0

                    ' Handlers run later, on the UI thread, in the order they were posted; this
                    ' thread does not wait for them.
                    oMessage = mqueMessagesToProcess.Dequeue()

                    'Call the appropriate handler for the message sent in the thread
                    Select Case True

                        Case TypeOf oMessage Is CMessageA_Logon
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageLogon, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessageC_EMail
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageEMail, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessageXc_PositionUpdate
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessagePositionUpdate, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessageXe_Order
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageOrder, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessage8_ExecutionReport
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageOrderExecutionReport, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessage3_Reject
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageReject, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessage9_OrderCancelReject
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageOrderCancelReject, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessageXd_AccountUpdate
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageAccountUpdate, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessageXa_Routes
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageRoutes, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessageXb_Accounts
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageAccounts, New Object() {oMessage})

                        Case TypeOf oMessage Is CMessage5_Logout
                            moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMessageLogout, New Object() {oMessage})

                    End Select

                Loop

                'Wait and then loop again if we don't have a terminate signal
                If moEventTerminate IsNot Nothing Then

                    ' The wait both paces the loop and ends it when DisconnectInternal sets the
                    ' event; if the event field has been cleared, the loop ends as well.
                    If moEventTerminate.WaitOne(10, True) = True Then Exit Do

                Else
                    Exit Do

                End If

            Catch ex As Exception
                modOTError.LogException(ex, True)
            End Try

        Loop

    End Sub

#End Region 'Message Manager

#Region " Delegate Declarations "

    ''' <summary>
    ''' Each delegate has the same signature as the handler it wraps, so the message in
    ''' BeginInvoke's argument array reaches that handler with its own type.
    ''' </summary>
    Private Delegate Sub del_MonitorReconnect()
    Private Delegate Sub del_MessageLogon(ByVal oMessage As CMessageA_Logon)
    Private Delegate Sub del_MessageLogout(ByVal oMessage As CMessage5_Logout)
    Private Delegate Sub del_MessageReject(ByVal oMessage As CMessage3_Reject)
    Private Delegate Sub del_MessageRoutes(ByVal oMessage As CMessageXa_Routes)
    Private Delegate Sub del_MessageAccounts(ByVal oMessage As CMessageXb_Accounts)
    Private Delegate Sub del_MessageAccountUpdate(ByVal oMessage As CMessageXd_AccountUpdate)
    Private Delegate Sub del_MessagePositionUpdate(ByVal oMessage As CMessageXc_PositionUpdate)
    Private Delegate Sub del_MessageOrder(ByVal oMessage As CMessageXe_Order)
    Private Delegate Sub del_MessageOrderExecutionReport(ByVal oMessage As CMessage8_ExecutionReport)
    Private Delegate Sub del_MessageOrderCancelReject(ByVal oMessage As CMessage9_OrderCancelReject)
    Private Delegate Sub del_MessageEMail(ByVal oMessage As CMessageC_EMail)

#End Region 'Delegate Declarations

End Class
