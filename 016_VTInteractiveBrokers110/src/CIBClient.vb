' Adapts the Interactive Brokers socket API to VT.IBrokerClient. It connects to a running TWS or
' IB Gateway, mirrors accounts, open orders and positions into local collections, and turns order,
' cancel and close requests into IB calls. Each EWrapper callback only enqueues a CUpdateInfo
' under moLockUpdates. UpdatesProcessingThread drains that queue and BeginInvokes the matching
' handler on moThreadSynch's control, so every collection change from IB happens on that one
' thread. Blocking operations poll in sleep loops that pump VT.goProcess.DoEvents so those
' handlers can run. ConnectInternal creates the queue, lock, thread, delegates and collections,
' and DisconnectInternal sets them all back to Nothing.
Imports System.Globalization
Imports System.Threading

Imports System.Windows.Forms.Application
Imports System.Runtime.InteropServices
Imports System.Collections.ObjectModel
Imports VT = ZenveLor
Imports VU = VelnoMex
Imports VBU = SyvaNo
Imports VTT = VTTradePlanEngine110

''' <summary>
''' Implements both sides of the bridge: VT.IBrokerClient for callers inside the application, and
''' EWrapper so the EClientSocket created with Me in ConnectInternal can call back into this
''' instance.
''' </summary>
Public Class CIBClient
    Implements VT.IBrokerClient
    Implements com.ib.client.EWrapper

#Region " Class Data "

    ''' <summary>
    ''' Names given to the two worker threads this class starts, the one running eConnect and the
    ''' one draining the update queue, so they are recognisable among the process's threads.
    ''' </summary>
    Private Const THREAD_NAME_CONNECT As String = "PriveRel : IB TWS Connection Thread"
    Private Const THREAD_NAME_UPDATES As String = "PriveRel : IB Updates Processing Thread"

    ''' <summary>
    ''' Period in milliseconds of the reconnect timer that ConnectionClosed starts; with 5000 a
    ''' reconnect attempt is considered every five seconds until ConnectInternal succeeds and
    ''' disposes the timer.
    ''' </summary>
    Private Const MONITOR_DELAY_INTERVAL As Long = 5000
    Private Const ACCOUNT_UPDATE_INTERVAL As Long = 15000

    ''' <summary>
    ''' Process names that IsTWSRunning and ShowTWS look for; either one running counts as a usable
    ''' IB endpoint, and ShowTWS prefers the TWS process when both exist.
    ''' </summary>
    Private Const TWS_PROCESS_NAME As String = "tws"
    Private Const GATEWAY_PROCESS_NAME As String = "ibgateway"
    ''' <summary>
    ''' Also returned by the Broker property, so this text is the broker name passed to every
    ''' notification and subscription call on moNotifyManager.
    ''' </summary>
    Private Const TWS_WINDOW_TITLE As String = "Interactive Brokers"

    ''' <summary>
    ''' Standard Win32 values: the GetWindow command for the next window in Z order, used to walk
    ''' the top-level windows, and the ShowWindow commands ShowTWS applies, restore first so a
    ''' minimised window comes back, then show.
    ''' </summary>
    Private Const GW_HWNDNEXT As Integer = 2
    Private Const SW_SHOW As Integer = 5
    Private Const SW_RESTORE As Integer = 9

    ''' <summary>
    ''' Compared as text against dMarketPrice.ToString in UpdatePortfolio; a portfolio update whose
    ''' price formats to exactly this string is dropped before any position is created or touched.
    ''' </summary>
    Private Const INVALID_ENTRY_PRICE As String = "1.79769313486232E+308"
    Private Const GENERIC_TICKS As String = "100,101,104,106,162,165,221,225"

    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpFileName As String) As IntPtr

    ''' <summary>
    ''' ANSI Win32 entry points used only by ShowTWS to walk top-level windows, match one to the TWS
    ''' or Gateway process and bring it to the front; window handles are passed as 32-bit Integers.
    ''' </summary>
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal sClassName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal sWindowName As String) As Integer

    ''' <summary>
    ''' The ByRef argument receives the id of the process that owns the window, while the return
    ''' value is the thread id; ShowTWS therefore compares its ByRef variable against the process
    ''' id.
    ''' </summary>
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function GetWindow Lib "user32" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer
    ''' <summary>
    ''' GetWindowText writes into the caller's preallocated String buffer, at most cch characters
    ''' including the terminator; ShowTWS sizes that buffer from GetWindowTextLength and passes
    ''' length + 1.
    ''' </summary>
    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Private Declare Function GetWindowTextLength Lib "user32" Alias "GetWindowTextLengthA" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' One delegate type per queued callback, each matching its handler's signature, so
    ''' UpdatesProcessingThread can BeginInvoke the handler with the callback arguments packed into
    ''' an Object array in the same order.
    ''' </summary>
    Private Delegate Sub del_AccountDownloadEnd(ByVal sAccountName As String)
    Private Delegate Sub del_ConnectionClosed()
    Private Delegate Sub del_Error(ByVal nID As Integer, ByVal nErrorCode As Integer, ByVal sErrorMsg As String)
    Private Delegate Sub del_ExecDetails(ByVal nOrderId As Integer, ByVal oContract As com.ib.client.Contract, ByVal oExecution As com.ib.client.Execution)
    Private Delegate Sub del_ExecDetailsEnd(ByVal nClientID As Integer)
    Private Delegate Sub del_ManagedAccounts(ByVal sAccountsList As String)
    Private Delegate Sub del_MonitorReconnect()
    Private Delegate Sub del_NextValidID(ByVal nOrderID As Integer)
    Private Delegate Sub del_OpenOrder(ByVal nOrderID As Integer, ByVal oContract As com.ib.client.Contract, ByVal oIBOrder As com.ib.client.Order, ByVal oState As com.ib.client.OrderState)
    Private Delegate Sub del_OpenOrderEnd()
    Private Delegate Sub del_OrderStatus(ByVal nOrderId As Integer, ByVal sStatus As String, ByVal nFilled As Integer, ByVal nRemaining As Integer, ByVal dAvgFillPrice As Double, ByVal nPermID As Integer, ByVal nParentID As Integer, ByVal dLastFillPrice As Double, ByVal nClientID As Integer, ByVal sWhyHeld As String)
    Private Delegate Sub del_UpdateAccountTime(ByVal sTimeStamp As String)
    Private Delegate Sub del_UpdateAccountValue(ByVal sKey As String, ByVal sValue As String, ByVal sCurrency As String, ByVal sAccountName As String)
    Private Delegate Sub del_UpdatePortfolio(ByVal oContract As com.ib.client.Contract, ByVal nPosition As Integer, ByVal dMarketPrice As Double, ByVal dMarketValue As Double, ByVal dAverageCost As Double, ByVal dUnrealizedPNL As Double, ByVal dRealizedPNL As Double, ByVal sAccountName As String)

    ''' <summary>
    ''' Socket client created in ConnectInternal with Me as its wrapper and set to Nothing by
    ''' DisconnectInternal; PlaceOrder, CancelOrder and ReplaceOrder call it directly and therefore
    ''' need a live connection.
    ''' </summary>
    Private moIB As com.ib.client.EClientSocket
    ''' <summary>
    ''' Worker that drains mqueUpdates, and the event DisconnectInternal sets to make it leave its
    ''' loop; both are replaced on every ConnectInternal.
    ''' </summary>
    Private moUpdatesThread As Thread
    Private moExitThreadEvent As ManualResetEvent
    ''' <summary>
    ''' Queue shared between the socket's callback thread, which enqueues, and
    ''' UpdatesProcessingThread, which dequeues; every access, including reading Count, goes through
    ''' moLockUpdates.
    ''' </summary>
    Private mqueUpdates As Queue(Of CUpdateInfo)
    Private moLockUpdates As ReaderWriterLockSlim
    ''' <summary>
    ''' Reconnect timer. It exists only while a reconnect cycle is running, which ConnectionClosed
    ''' relies on to avoid starting a second cycle; a successful ConnectInternal or a user
    ''' Disconnect disposes it.
    ''' </summary>
    Private moTimerMonitor As Threading.Timer
    ''' <summary>
    ''' Form whose ctlThreadSynchronization control is the BeginInvoke target for every queued
    ''' update and for reconnect attempts, so those all run on the control's thread in posting
    ''' order.
    ''' </summary>
    Private moThreadSynch As VU.frmThreadSynch

    ''' <summary>
    ''' Handler delegates bound in ConnectInternal and cleared in DisconnectInternal only after the
    ''' updates thread has been stopped, so the worker does not post a cleared delegate.
    ''' </summary>
    Private mdelConnectionClosed As del_ConnectionClosed
    Private mdelError As del_Error
    Private mdelNextValidID As del_NextValidID
    Private mdelOpenOrder As del_OpenOrder
    Private mdelOpenOrderEnd As del_OpenOrderEnd
    Private mdelOrderStatus As del_OrderStatus
    Private mdelExecDetails As del_ExecDetails
    Private mdelExecDetailsEnd As del_ExecDetailsEnd
    Private mdelManagedAccounts As del_ManagedAccounts
    Private mdelUpdateAccountTime As del_UpdateAccountTime
    Private mdelUpdateAccountValue As del_UpdateAccountValue
    Private mdelAccountDownloadEnd As del_AccountDownloadEnd
    Private mdelUpdatePortfolio As del_UpdatePortfolio
    ''' <summary>
    ''' Posted by MonitorConnection on each timer tick; while it is Nothing the timer ticks do
    ''' nothing.
    ''' </summary>
    Private mdelMonitorReconnect As del_MonitorReconnect

    ''' <summary>
    ''' Local mirrors of IB state, recreated empty by each ConnectInternal and filled by the queued
    ''' handlers; all are Nothing while disconnected, which is why several handlers exit early when
    ''' they find them unset.
    ''' </summary>
    Private mcolAccounts As VT.IAccountCollection
    Private mcolOpenOrders As VT.IOrderCollection
    Private mcolOpenPositions As VT.IPositionCollection
    Private mcolHistPositions As VT.IPositionHistCollection
    Private mcolRoutes As VT.IRouteCollection
    Private moDataManager As VT.IDataManager
    Private moSWLiveTradeServer As VBU.CSWLiveTradeServerAPI
    Private moAnalyzeManager As VT.IAnalyzeManager
    Private moTradePlanManager As VT.ITradePlanManager
    Private moOTUtility As VT.IOTUtility
    Private moBrokerageDB As dao.Database
    Private moNotifyManager As VBU.CNotificationManager
    Private moVendorUtils As VBU.CVendorUtils
    ''' <summary>
    ''' Last order id used. NextValidID overwrites it with the value IB reports, and PlaceOrder
    ''' increments before each use, so after nextValidId(100) the next order is sent as 101.
    ''' </summary>
    Private mnNextOrderID As Integer

    ''' <summary>
    ''' Connection settings copied in by Connect so that ConnectInternal, and later reconnect
    ''' attempts started from the timer, can reuse them without the caller.
    ''' </summary>
    Private msAccountName As String
    Private msHost As String
    Private mnPort As Integer
    Private mnClientID As Integer
    Private mnTimeout As Integer
    Private mfMaxLeverage As Single
    Private msForexSpotCode As String
    Private msForexContributor As String

    ''' <summary>
    ''' FA settings. When msFAProfile is non-empty, orders carry the profile or percentage
    ''' allocation, the all-accounts update request is skipped, positions are merged under
    ''' msFAAccount, and updates for msFAAccount itself are ignored.
    ''' </summary>
    Private msFAAccount As String
    Private msFAProfile As String

    ''' <summary>
    ''' Kept only so the UserID and Password properties can return them; the socket connection here
    ''' uses host, port and client id only.
    ''' </summary>
    Private msUserID As String
    Private msPassword As String

    ''' <summary>
    ''' Set when Error receives code 502 and cleared by DisconnectInternal.
    ''' </summary>
    Private mbTWSDown As Boolean
    ''' <summary>
    ''' Completion flags set by OpenOrderEnd, ExecDetailsEnd and AccountDownloadEnd.
    ''' ConnectInternal's wait loops poll them, and DisconnectInternal clears them so the next
    ''' connect waits afresh.
    ''' </summary>
    Private mbOpenOrdersEnded As Boolean
    Private mbExecDetailsEnded As Boolean
    Private mbAccountsDownloadEnded As Boolean
    ''' <summary>
    ''' True only after the socket connected and both the account download and the order history
    ''' completed; handlers, the reconnect path and ConnectionClosed branch on it.
    ''' </summary>
    Private mbConnected As Boolean

    ''' <summary>
    ''' Contract ids for the legs of the multi-leg order being placed. PlaceOrder sizes it,
    ''' contractDetails stores each id at reqID - 1, and WaitLegIDsReceived treats any zero as not
    ''' yet received. It is Nothing outside that window, so stray contractDetails callbacks are
    ''' ignored.
    ''' </summary>
    Private manLegContractID() As Integer

#End Region

#Region " Constructor And Destructor "

    ''' <summary>
    ''' Disconnects first, with the timer disabled, so the socket, worker thread and collections are
    ''' released before the injected helpers are dropped; moVendorUtils is the only helper disposed
    ''' rather than just released.
    ''' </summary>
    Private Sub CIBClient_Dispose_IDisposable_Dispose() Implements IDisposable.Dispose
        Disconnect()

        moTimerMonitor = Nothing
        mdelMonitorReconnect = Nothing

        If Not moVendorUtils Is Nothing Then moVendorUtils.Dispose()

        moOTUtility = Nothing
        moNotifyManager = Nothing
        moBrokerageDB = Nothing
        moVendorUtils = Nothing
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moThreadSynch = Nothing

        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " IBrokerClient Interface "

    ''' <summary>
    ''' Stores the settings and runs ConnectInternal, returning mbConnected. sToken and sTokenSecret
    ''' are not used. mbInProcess makes a nested call, for example one reached through a DoEvents
    ''' pump during the wait loops, leave at once with the default result False.
    ''' </summary>
    Private Function CIBClient_Connect( _
        ByVal sUserID As String, _
        ByVal sPassword As String, _
        ByVal sAccountName As String, _
        ByVal sHost As String, _
        ByVal nPort As Integer, _
        ByVal nClientID As Integer, _
        ByVal sToken As String, _
        ByVal sTokenSecret As String, _
        ByVal nTimeout As Integer, _
        ByVal fMaxLeverage As Single, _
        ByVal sForexSpotCode As String, _
        ByVal sForexContributor As String, _
        ByVal sPrimaryExchange As String, _
        ByVal sDefaultCurrency As String, _
        ByRef bUnrecoverableError As Boolean, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.Connect

        Dim sRequiredInstallations As String = VT.TL("For a link to the required installation, select Help-->Brokerage Installations.")

        If mbInProcess Then Exit Function
        mbInProcess = True

        Try

            '  Disconnect from IB if currently connected.
            '
            If mbConnected Then DisconnectInternal(False)

            ' Progress text shown while connecting; it is cleared again only on the success path,
            ' because a failed ConnectInternal returns before the reset.
            VT.goProcess.ProcessMajor = VT.TL("Connecting to '%1'", Broker)

            msAccountName = sAccountName
            msUserID = sUserID
            msPassword = sPassword
            msHost = sHost
            mnPort = nPort
            mnClientID = nClientID
            mnTimeout = nTimeout
            mfMaxLeverage = fMaxLeverage
            msForexSpotCode = sForexSpotCode
            msForexContributor = sForexContributor
            ' Set on CIBUtils itself rather than on this instance, so they apply to every contract
            ' built afterwards by CreateIBContract and ReplaceOrder.
            CIBUtils.PrimaryExchange = sPrimaryExchange
            CIBUtils.DefaultCurrency = sDefaultCurrency

            '  Connect to IB.
            '
            If Not ConnectInternal(bUnrecoverableError, sError) Then Return False
            If Not VT.goProcess Is Nothing Then VT.goProcess.ProcessMajor = ""

            ' Mirrors whatever ConnectInternal decided; True here means accounts and order history
            ' were both loaded.
            Return mbConnected

        Finally
            mbInProcess = False
        End Try
    End Function

    ''' <summary>
    ''' Passes True so the reconnect timer is also stopped; the internal callers pass False to keep
    ''' any reconnect cycle alive.
    ''' </summary>
    Private Function Disconnect() As Boolean Implements VT.IBrokerClient.Disconnect

        DisconnectInternal(True)
    End Function

    Private Sub CIBClient_CloseManagers() Implements VT.IBrokerClient.CloseManagers

    End Sub

    ''' <summary>
    ''' The account, position, order and notification views all just bring the TWS or Gateway window
    ''' to the front through ShowTWS; nothing is shown when neither process is running.
    ''' </summary>
    Private Sub ShowAccountInfo() Implements VT.IBrokerClient.ShowAccountInfo

        ShowTWS()
    End Sub

    Private Sub ShowPositionInfo() Implements VT.IBrokerClient.ShowPositionInfo

        ShowTWS()
    End Sub

    Private Sub ShowOrderInfo() Implements VT.IBrokerClient.ShowOrderInfo

        ShowTWS()
    End Sub

    Private Sub CIBClient_ShowNotifications() Implements VT.IBrokerClient.ShowNotifications

        ShowTWS()
    End Sub

    Private Function CIBClient_EditSettings() As Boolean Implements VT.IBrokerClient.EditSettings

        Return True
    End Function

    ''' <summary>
    ''' Builds a fresh capability description for the order UI on every call: per-account figures
    ''' first, then a fixed table of symbol type, order type, allowed actions, routes and
    ''' time-in-force entries. It reads mcolRoutes, so it needs a completed connection.
    ''' </summary>
    Private Function CIBClient_OrderSupport() As VT.IOrderSupport Implements VT.IBrokerClient.OrderSupport

        Dim oAllowedActions() As VT.IOrder.enuOrderAction
        Dim lTempAccounts() As String
        Dim oAccount As VT.IAccount
        Dim oOrderSupport As VT.IOrderSupport

        oOrderSupport = New VU.COrderSupport(Broker)

        If Not mcolAccounts Is Nothing Then

            ' Per-account figures come from values UpdateAccountValue has already applied;
            ' AllPositionsValue sums the open position managers of that account.
            For Each oAccount In mcolAccounts.Accounts
                oOrderSupport.AddAccountSupport( _
                    oAccount.AccountName, _
                    oAccount.Margin, _
                    oAccount.CurrentEquity, _
                    oAccount.CurrentBP, _
                    oAccount.CurrentEquity, _
                    AllPositionsValue(oAccount.AccountName) _
                )
            Next
        End If

        ' Route list holding only the default route name; every AddOrderTypeSupport call below
        ' shares it, so each entry offers only that route.
        ReDim lTempAccounts(0)
        lTempAccounts(0) = VU.COrderUtils.DefaultRoute

        ' All four actions, buy, sell, sell short and cover, are allowed for every order type
        ' registered here.
        oAllowedActions = New VT.IOrder.enuOrderAction() {VT.IOrder.enuOrderAction.enuBuy, VT.IOrder.enuOrderAction.enuSell, VT.IOrder.enuOrderAction.enuSellShort, VT.IOrder.enuOrderAction.enuCover}

        '  Market on close orders.
        '
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeStock, VT.IOrder.enuOrderType.enuMarketClose, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuDay}, False)
        ' Market on close is offered for stocks, indexes, futures, options and forex, each with
        ' Day as its only time in force.
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeIndex, VT.IOrder.enuOrderType.enuMarketClose, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuDay}, False)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeFuture, VT.IOrder.enuOrderType.enuMarketClose, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuDay}, False)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeFuture, VT.IOrder.enuOrderType.enuMarketClose, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuDay}, False)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeOption, VT.IOrder.enuOrderType.enuMarketClose, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuDay}, False)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeForex, VT.IOrder.enuOrderType.enuMarketClose, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuDay}, False)

        '  Market orders.
        '
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeFuture, VT.IOrder.enuOrderType.enuMarket, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        ' Market orders cover futures, forex, options and stocks with GTC, Day and Day+; indexes
        ' and funds get no plain market entry.
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeForex, VT.IOrder.enuOrderType.enuMarket, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeOption, VT.IOrder.enuOrderType.enuMarket, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeStock, VT.IOrder.enuOrderType.enuMarket, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)

        '  Market to limit orders.
        '
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeFund, VT.IOrder.enuOrderType.enuMarketToLimit, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus, _
             VT.IOrder.enuTimeInForce.enuIOC}, True)
        ' Market to limit for funds and stocks also allows IOC; futures, forex and options below
        ' get a shorter list, with options limited to GTC and Day.
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeStock, VT.IOrder.enuOrderType.enuMarketToLimit, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus, _
             VT.IOrder.enuTimeInForce.enuIOC}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeIndex, VT.IOrder.enuOrderType.enuMarketToLimit, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus, _
             VT.IOrder.enuTimeInForce.enuIOC}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeFuture, VT.IOrder.enuOrderType.enuMarketToLimit, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeFuture, VT.IOrder.enuOrderType.enuMarketToLimit, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeForex, VT.IOrder.enuOrderType.enuMarketToLimit, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeOption, VT.IOrder.enuOrderType.enuMarketToLimit, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay}, True)

        '  Stop limit orders.
        '
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeStock, VT.IOrder.enuOrderType.enuStopLimit, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuIOC}, False)
        ' Stop limit is registered only for stocks and indexes, with IOC as the sole time in
        ' force, and plain stop (next) only for the same two types with GTC alone.
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeIndex, VT.IOrder.enuOrderType.enuStopLimit, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuIOC}, False)

        '  Stop orders.
        '
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeStock, VT.IOrder.enuOrderType.enuStopMarket, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuGTC}, False)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeIndex, VT.IOrder.enuOrderType.enuStopMarket, oAllowedActions, lTempAccounts, {VT.IOrder.enuTimeInForce.enuGTC}, False)

        '  Trailing stop orders.
        '
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeFuture, VT.IOrder.enuOrderType.enuTrailingStop, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        ' Trailing stop and trailing stop limit are both offered for futures, forex, options and
        ' stocks with GTC, Day and Day+.
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeForex, VT.IOrder.enuOrderType.enuTrailingStop, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeOption, VT.IOrder.enuOrderType.enuTrailingStop, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeStock, VT.IOrder.enuOrderType.enuTrailingStop, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)

        '  Trailing stop limit orders.
        '
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeFuture, VT.IOrder.enuOrderType.enuLimitTrail, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeForex, VT.IOrder.enuOrderType.enuLimitTrail, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeOption, VT.IOrder.enuOrderType.enuLimitTrail, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)
        oOrderSupport.AddOrderTypeSupport(VT.enuSymbolType.enuSymbolTypeStock, VT.IOrder.enuOrderType.enuLimitTrail, oAllowedActions, lTempAccounts, _
            {VT.IOrder.enuTimeInForce.enuGTC, _
             VT.IOrder.enuTimeInForce.enuDay, _
             VT.IOrder.enuTimeInForce.enuDayPlus}, True)

        ' Throws while disconnected, since mcolRoutes is then Nothing; ConnectInternal adds the
        ' single default route this reads.
        oOrderSupport.DefaultRoute = mcolRoutes.DefaultRoute.Name
        ' MaxLeverage is the value given to Connect; AllorNone is offered for every order.
        oOrderSupport.MaxLeverage = mfMaxLeverage
        oOrderSupport.AllorNone = True

        Return oOrderSupport
    End Function

    ''' <summary>
    ''' Cancels the matching open orders one at a time and returns False at the first failure, with
    ''' sError from that cancel. Each CancelOrder blocks until the order leaves mcolOpenOrders or
    ''' times out. Only orders whose event is at or before enuOrderReplacePlaced in the enum order
    ''' are cancelled; the rest are skipped.
    ''' </summary>
    Private Function CancelOrders( _
        ByVal sAccountName As String, _
        ByVal sSymbol As String, _
        ByVal sCountry As String, _
        ByVal sExchange As String, _
        ByVal nSymbolType As VT.enuSymbolType, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CancelOrders

        Dim oOrder As VT.IOrder
        Dim bSuccess As Boolean

        bSuccess = True

        For Each oOrder In mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            If oOrder.OrderEvent <= VT.IOrder.enuOrderEvent.enuOrderReplacePlaced Then
                bSuccess = bSuccess And CancelOrder(oOrder.OrderNumber, sError)
                If Not bSuccess Then Return False
            End If
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' Same as the overload above but selects orders by account, symbol and country only, so every
    ''' exchange and symbol type for that symbol is included.
    ''' </summary>
    Private Function CancelOrders( _
        ByVal sAccountName As String, _
        ByVal sSymbol As String, _
        ByVal sCountry As String, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CancelOrders

        Dim oOrder As VT.IOrder
        Dim bSuccess As Boolean

        bSuccess = True

        For Each oOrder In mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry)
            If oOrder.OrderEvent <= VT.IOrder.enuOrderEvent.enuOrderReplacePlaced Then
                bSuccess = bSuccess And CancelOrder(oOrder.OrderNumber, sError)
                If Not bSuccess Then Return False
            End If
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' Same pattern, selecting orders through OrdersByUnderlyer on the underlyer's account, symbol,
    ''' country, exchange and type.
    ''' </summary>
    Private Function CancelOrdersByUnderlyer( _
        ByVal sAccountName As String, _
        ByVal sSymbol As String, _
        ByVal sCountry As String, _
        ByVal sExchange As String, _
        ByVal nSymbolType As VT.enuSymbolType, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CancelOrdersByUnderlyer

        Dim oOrder As VT.IOrder
        Dim bSuccess As Boolean

        bSuccess = True

        For Each oOrder In mcolOpenOrders.OrdersByUnderlyer(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            If oOrder.OrderEvent <= VT.IOrder.enuOrderEvent.enuOrderReplacePlaced Then
                bSuccess = bSuccess And CancelOrder(oOrder.OrderNumber, sError)
                If Not bSuccess Then Return False
            End If
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' Unlike the symbol variants, cancels every open order in the account whatever its event
    ''' state, and stops at the first failure; an unknown account fails before anything is sent.
    ''' </summary>
    Private Function CancelAllOrdersInAccount( _
        ByVal sAccountName As String, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CancelAllOrdersInAccount

        Dim oOrder As VT.IOrder

        If Not mcolAccounts.ContainsAccount(sAccountName) Then
            sError = VT.TL("The given account does not exist!")
            Return False
        End If

        For Each oOrder In mcolOpenOrders.OrdersByAccount(sAccountName)
            If Not CancelOrder(oOrder.OrderNumber, sError) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Sends the cancel, then blocks for up to mnTimeout seconds until the OrderStatus or
    ''' HandleOrderError handler removes the order from mcolOpenOrders. The order number must be
    ''' numeric because it is converted with CInt. Returns False with sError set for an unknown
    ''' number or a timeout; the outcome is logged either way.
    ''' </summary>
    Private Function CancelOrder( _
        ByVal sOrderNumber As String, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CancelOrder

        Dim oOrder As VT.IOrder

        If Not mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            sError = VT.TL("The given order number '%1' does not exist!", sOrderNumber)
            VBU.CLogUtils.LogIt(String.Format("Interactive Brokers order cancellation failed (Order Number: {0}, Reason: {1}).", _
                                sOrderNumber, sError), VBU.CLogUtils.enuLogFrequency.enuNormal)
            Return False
        End If

        oOrder = mcolOpenOrders.Order(sOrderNumber)

        VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers cancelling order (Order Number: {2}).", _
                            oOrder.Symbol, oOrder.Exchange, sOrderNumber), VBU.CLogUtils.enuLogFrequency.enuNormal)

        ' The result arrives later through the queued orderStatus or error callback, not from this
        ' call.
        moIB.cancelOrder(CInt(sOrderNumber))

        ' With mnTimeout = 30 the wait polls every 10 ms for up to 30 seconds, pumping DoEvents so
        ' the queued handlers can remove the order meanwhile.
        Dim bCancelled As Boolean = WaitForOrderCancellation(sOrderNumber, TimeSpan.FromSeconds(mnTimeout))

        VT.goProcess.ProcessMajor = ""

        If bCancelled Then
            VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers order cancelled (Order Number: {2}).", _
                                oOrder.Symbol, oOrder.Exchange, sOrderNumber), VBU.CLogUtils.enuLogFrequency.enuNormal)
        Else
            sError = VT.TL("Attempting to cancel order#: '%1' has timed out.  Please try again later.", sOrderNumber)
            VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers order cancellation failed (Order Number: {2}, Reason: {3})!", _
                                oOrder.Symbol, oOrder.Exchange, sOrderNumber, sError), VBU.CLogUtils.enuLogFrequency.enuNormal)
        End If

        Return bCancelled
    End Function

    ''' <summary>
    ''' Closes every subposition under one underlyer. It unapplies the trade plan (a failure
    ''' aborts), cancels open orders for the underlyer (a failure is only logged), then places one
    ''' multi-leg market-to-limit order or closes each subposition on its own. An unknown account
    ''' returns False with sError; a missing position manager returns True with nothing done.
    ''' </summary>
    Private Function CloseEntirePosition( _
        ByVal sAccountName As String, _
        ByVal sUnderlyer As String, _
        ByVal sCountry As String, _
        ByVal sExchange As String, _
        ByVal nSymbolType As VT.enuSymbolType, _
        ByVal bMultiLegOrder As Boolean, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CloseEntirePosition

        Dim oPlaceOrderDetails As VT.CTypePlaceOrderDetails
        Dim sPlaceOrderResponse As String = Nothing
        Dim sCancelError As String = Nothing
        Dim nNumLegs As Integer
        Dim oPositionManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition
        Dim bSuccess As Boolean

        '  Assume success until an error is caught.
        '
        bSuccess = True

        '  Disable trade plan.
        '
        If Not moTradePlanManager Is Nothing Then
            If Not moTradePlanManager.UnapplyTradePlan(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sError) Then
                Return False
            End If
        End If

        '  Cancel all open orders for the given symbol/contract.
        '
        If Not CancelOrdersByUnderlyer(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sCancelError) Then
            VBU.CLogUtils.LogIt(String.Format("{0}: Failed to cancel orders for symbol during position closure. Error: {1}", _
                                            sUnderlyer, sCancelError), VBU.CLogUtils.enuLogFrequency.enuNormal)
        End If

        '  Get entire position to be closed.
        '
        If mcolAccounts.ContainsAccount(sAccountName) Then
            oPositionManager = mcolOpenPositions.Position(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType)

            If Not oPositionManager Is Nothing Then
                If oPositionManager.NumPositions > 0 Then

                    '  Determine whether or not the position can be safely closed with a single
                    '  multilegged order.
                    '
                    bMultiLegOrder = bMultiLegOrder AndAlso (oPositionManager.NumPositions > 1)

                    If bMultiLegOrder Then
                        '  Position can be closed with a single multilegged 
                        '  order.
                        '
                        oPlaceOrderDetails = New VT.CTypePlaceOrderDetails()
                        ' The combined order is flagged multi-leg now; its header fields are
                        ' filled from the first leg that has quantity to close.
                        oPlaceOrderDetails.bMultiLeg = True

                        For Each oSubPosition In oPositionManager.Positions
                            ' Subpositions with nothing to close are removed locally and announced
                            ' instead of becoming legs, and the manager goes too once it is empty.
                            If oSubPosition.CloseableQuantity = 0 OrElse oSubPosition.AggregateQuantity = 0 Then
                                oPositionManager.RemovePosition(oSubPosition)
                                moNotifyManager.NotifyPositionEvent(Name, VBU.CNotificationManager.enuPositionEvent.enuPositionRemoved, oSubPosition)
                                If oPositionManager.NumPositions = 0 Then
                                    mcolOpenPositions.RemovePosition(oPositionManager)
                                End If
                            Else
                                ' The header comes from the first closable leg: overall quantity
                                ' 1, Day market to limit on the default route. The real sizes sit
                                ' in the leg quantities, which PlaceOrder later reduces to ratios.
                                If nNumLegs = 0 Then
                                    With oPlaceOrderDetails
                                        .sAccountName = oSubPosition.AccountName
                                        .sSymbol = oSubPosition.UnderlyerSymbol
                                        .nPeriodicity = oSubPosition.Periodicity
                                        .nCompression = oSubPosition.Compression
                                        .nOrderType = VT.IOrder.enuOrderType.enuMarketToLimit
                                        .nOrderTIF = VT.IOrder.enuTimeInForce.enuDay
                                        .sOrderRoute = VU.COrderUtils.DefaultRoute
                                        .fQuantity = 1
                                    End With
                                End If

                                ' Each parallel leg array grows by one; ReDim Preserve with upper
                                ' bound nNumLegs gives nNumLegs + 1 elements. The last-price array
                                ' is grown but left at 0.
                                ReDim Preserve oPlaceOrderDetails.asMultiLegSymbols(nNumLegs)
                                ReDim Preserve oPlaceOrderDetails.anMutliLegSymbolTypes(nNumLegs)
                                ReDim Preserve oPlaceOrderDetails.aoMultiLegOptionContracts(nNumLegs)
                                ReDim Preserve oPlaceOrderDetails.anMultiLegOrderActions(nNumLegs)
                                ReDim Preserve oPlaceOrderDetails.afMultiLegQuantities(nNumLegs)
                                ReDim Preserve oPlaceOrderDetails.adMultiLegLastPrices(nNumLegs)

                                oPlaceOrderDetails.asMultiLegSymbols(nNumLegs) = oSubPosition.Symbol
                                oPlaceOrderDetails.anMutliLegSymbolTypes(nNumLegs) = oSubPosition.SymbolType
                                oPlaceOrderDetails.aoMultiLegOptionContracts(nNumLegs) = oSubPosition.OptionContract
                                ' A positive closeable quantity is a long holding, so the leg
                                ' sells; a negative one is short, so the leg covers. The size is
                                ' the absolute value, so -200 becomes Cover 200.
                                If oSubPosition.CloseableQuantity > 0 Then
                                    oPlaceOrderDetails.anMultiLegOrderActions(nNumLegs) = VT.IOrder.enuOrderAction.enuSell
                                Else
                                    oPlaceOrderDetails.anMultiLegOrderActions(nNumLegs) = VT.IOrder.enuOrderAction.enuCover
                                End If
                                oPlaceOrderDetails.afMultiLegQuantities(nNumLegs) = Math.Abs(oSubPosition.CloseableQuantity)

                                nNumLegs = nNumLegs + 1
                            End If


                        Next

                        ' If every subposition was removed, nNumLegs is 0 and the symbol was never
                        ' set, so PlaceOrder returns False on its first check and this method
                        ' reports the order as not placed.
                        oPlaceOrderDetails.nNumLegs = nNumLegs

                        If Not PlaceOrder(oPlaceOrderDetails, sPlaceOrderResponse, Nothing) Then
                            sError = VT.TL("The order to close the position for '%1' could not be placed.  Error: '%2'", oPlaceOrderDetails.sSymbol, sPlaceOrderResponse)
                            Return False
                        End If

                        bSuccess = True
                    Else

                        '  Position cannot be closed with a single multilegged 
                        '  order so close each subposition separately with individual
                        '  orders.
                        '
                        For Each oSubPosition In oPositionManager.Positions
                            ' AndAlso stops calling CloseSubPosition after the first failure, and
                            ' Exit For ends the loop with sError from that failure.
                            bSuccess = bSuccess AndAlso CloseSubPosition(oSubPosition, sError)
                            If Not bSuccess Then Exit For
                        Next
                    End If
                Else

                    '  Position already closed, force close it internally.
                    '
                    mcolOpenPositions.RemovePosition(oPositionManager)
                End If
            End If
        Else
            sError = VT.TL("The account given does not exist: '%1'", sAccountName)
            Return False
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Closes one subposition with a Day market-to-limit order on the default route for its
    ''' absolute closeable quantity. It first cancels orders on that exact symbol (result ignored)
    ''' and unapplies the underlyer's trade plan (a failure aborts). A zero closeable quantity is
    ''' treated as already closed and only removed locally. With no position manager it returns True
    ''' without placing anything.
    ''' </summary>
    Public Function CloseSubPosition(ByVal oSubPosition As VT.IPosition, ByRef sError As String) As Boolean Implements VT.IBrokerClient.CloseSubPosition

        Dim oPlaceOrderDetails As VT.CTypePlaceOrderDetails
        Dim sPlaceOrderResponse As String
        Dim oPositionManager As VT.IPositionManager
        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            oPlaceOrderDetails = New VT.CTypePlaceOrderDetails()

            With oSubPosition
                '  Cancel all open orders for the given symbol.
                '
                CancelOrders(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, sError)

                '  Disable trade plan.
                '
                If Not moTradePlanManager Is Nothing Then
                    ' The trade plan is looked up by the underlyer fields, so closing one option
                    ' leg disables the plan for the whole underlyer.
                    If Not moTradePlanManager.UnapplyTradePlan(.AccountName, .UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType, sError) Then
                        Return False
                    End If
                End If

                ' Looked up by underlyer because managers are keyed on the underlyer while
                ' subpositions hold the traded symbol.
                oPositionManager = mcolOpenPositions.Position(.AccountName, .UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType)
            End With

            '  Get subposition to be closed.
            '
            If Not oPositionManager Is Nothing Then
                ' Zero means the position is already flat at IB, so no order is sent and only the
                ' local records and listeners are updated.
                If oSubPosition.CloseableQuantity = 0 Then

                    '  Position already closed, force close it internally.
                    '
                    oPositionManager.RemovePosition(oSubPosition)
                    moNotifyManager.NotifyPositionEvent(Name, VBU.CNotificationManager.enuPositionEvent.enuPositionRemoved, oSubPosition)
                    If oPositionManager.NumPositions = 0 Then
                        mcolOpenPositions.RemovePosition(oPositionManager)
                    End If

                Else

                    '  Close the position.
                    '
                    With oPlaceOrderDetails
                        ' The order symbol is the underlyer because PlaceOrder looks up symbol
                        ' information by this field; OptionContract then makes it an option order
                        ' when set.
                        .sAccountName = oSubPosition.AccountName
                        .sSymbol = oSubPosition.UnderlyerSymbol
                        .nPeriodicity = oSubPosition.Periodicity
                        .nCompression = oSubPosition.Compression
                        .OptionContract = oSubPosition.OptionContract
                        ' Positive closeable quantity sells a long; otherwise the short is
                        ' covered, always for the absolute size.
                        If oSubPosition.CloseableQuantity > 0 Then
                            .nOrderAction = VT.IOrder.enuOrderAction.enuSell
                        Else
                            .nOrderAction = VT.IOrder.enuOrderAction.enuCover
                        End If
                        .nOrderType = VT.IOrder.enuOrderType.enuMarketToLimit
                        .nOrderTIF = VT.IOrder.enuTimeInForce.enuDay
                        .sOrderRoute = VU.COrderUtils.DefaultRoute
                        .fQuantity = Math.Abs(oSubPosition.CloseableQuantity)
                    End With

                    ' sError receives PlaceOrder's token, which is a message on most failures and
                    ' Nothing when PlaceOrder fails one of its first field checks.
                    If Not PlaceOrder(oPlaceOrderDetails, sPlaceOrderResponse, Nothing) Then
                        sError = sPlaceOrderResponse
                        Return False
                    End If
                End If
            End If

            Return True

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            ' An exception the native filter accepts is logged with the managed trace plus the
            ' filter's native stack text and the function returns False; one the filter rejects
            ' propagates to the caller.
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Closes each subposition of each manager in the account through CloseSubPosition. bSuccess
    ''' starts False, so an unknown account returns False with sError set.
    ''' </summary>
    Private Function CloseAllPositionsInAccount( _
        ByVal sAccountName As String, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CloseAllPositionsInAccount

        Dim oAccountPositions As List(Of VT.IPositionManager)
        Dim oPositionManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition
        Dim bSuccess As Boolean

        If mcolAccounts.ContainsAccount(sAccountName) Then

            oAccountPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
            bSuccess = True

            For Each oPositionManager In oAccountPositions
                For Each oSubPosition In oPositionManager.Positions
                    With oSubPosition
                        bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                        If Not bSuccess Then Exit For
                    End With
                Next
            Next
        Else

            '  Account doesn't exist.
            '
            sError = VT.TL("The account does not exist: '%1'", sAccountName)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Same as CloseAllPositionsInAccount but only subpositions with a positive AggregateQuantity;
    ''' flat subpositions are skipped by both this and the short variant.
    ''' </summary>
    Private Function CloseLongPositionsInAccount( _
        ByVal sAccountName As String, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CloseLongPositionsInAccount

        Dim oAccountPositions As List(Of VT.IPositionManager)
        Dim oPositionManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition
        Dim bSuccess As Boolean

        If mcolAccounts.ContainsAccount(sAccountName) Then

            oAccountPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
            bSuccess = True

            For Each oPositionManager In oAccountPositions
                For Each oSubPosition In oPositionManager.Positions
                    With oSubPosition
                        If .AggregateQuantity > 0 Then
                            bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                            If Not bSuccess Then Exit For
                        End If
                    End With
                Next
            Next
        Else
            '  Account doesn't exist.
            '
            sError = VT.TL("The account does not exist: '%1'", sAccountName)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Same again for subpositions with a negative AggregateQuantity.
    ''' </summary>
    Private Function CloseShortPositionsInAccount( _
        ByVal sAccountName As String, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.CloseShortPositionsInAccount

        Dim oAccountPositions As List(Of VT.IPositionManager)
        Dim oPositionManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition
        Dim bSuccess As Boolean

        If mcolAccounts.ContainsAccount(sAccountName) Then

            oAccountPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
            bSuccess = True

            For Each oPositionManager In oAccountPositions
                For Each oSubPosition In oPositionManager.Positions
                    With oSubPosition
                        If .AggregateQuantity < 0 Then
                            bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                            If Not bSuccess Then Exit For
                        End If
                    End With
                Next
            Next
        Else

            '  Account doesn't exist.
            '
            sError = VT.TL("The account does not exist: '%1'", sAccountName)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Walks every manager across all accounts; it throws while disconnected, because
    ''' mcolOpenPositions is then Nothing.
    ''' </summary>
    Private Function CloseAllPositions(ByRef sError As String) As Boolean Implements VT.IBrokerClient.CloseAllPositions

        Dim oPositionManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition
        Dim bSuccess As Boolean

        bSuccess = True

        For Each oPositionManager In mcolOpenPositions.Positions
            For Each oSubPosition In oPositionManager.Positions
                With oSubPosition
                    bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                    If Not bSuccess Then Exit For
                End With
            Next
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' Accounts come only from IB, so adding, resetting and deleting accounts always report
    ''' unsupported with a translated message.
    ''' </summary>
    Private Function CIBClient_AddAccount( _
        ByVal sAccountNumber As String, _
        ByVal sAccountName As String, _
        ByVal dCash As Double, _
        ByRef tCommissions As VT.ICommissions, _
        ByVal dMargin As Double, _
        ByVal bDefaultAccount As Boolean, _
        ByVal dDate As Date, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.AddAccount

        sError = VT.TL("Adding an account is not supported in Interactive Brokers")
        Return False
    End Function

    Private Function CIBClient_ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements VT.IBrokerClient.ResetAccount

        sError = VT.TL("Resetting an account is not supported in Interactive Brokers!")

        Return False
    End Function

    ''' <summary>
    ''' Only switches to an account IB has already reported; an unknown name returns False and
    ''' leaves the default unchanged.
    ''' </summary>
    Private Function CIBClient_SetDefaultAccount(ByVal sAccountName As String) As Boolean Implements VT.IBrokerClient.SetDefaultAccount

        If mcolAccounts.ContainsAccount(sAccountName) Then
            mcolAccounts.SetDefaultAccount(sAccountName)

            Return True
        End If

        Return False
    End Function

    Public Function DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements VT.IBrokerClient.DeleteAccount

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            sError = VT.TL("Account deletion is not supported in Interactive Brokers.")
            Return False

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, False)
        End Try
    End Function

    Public Function DeleteAllAccounts(ByRef sError As String) As Boolean Implements VT.IBrokerClient.DeleteAllAccounts

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            sError = VT.TL("Account deletion is not supported in Interactive Brokers.")
            Return False

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Validates the request, builds a local VBU.COrder, records it in mcolOpenOrders and the
    ''' positions (unless bPctChange), converts it to an IB contract and order, and sends
    ''' placeOrder. sOrderToken returns the order number on success or a message on most failures.
    ''' Only stock, future and forex underlyers are accepted, the route must be in mcolRoutes, and
    ''' aoOrdersToSubmit is not used.
    ''' </summary>
    Private Function PlaceOrder(ByVal oOrderDetails As VT.CTypePlaceOrderDetails, ByRef sOrderToken As String, ByRef aoOrdersToSubmit As List(Of VT.ITradePlanOrder)) As Boolean Implements VT.IBrokerClient.PlaceOrder

        Dim oContract As com.ib.client.Contract
        Dim oComboLeg As com.ib.client.ComboLeg
        Dim oVector As java.util.Vector
        Dim oOrder As com.ib.client.Order
        Dim oOTOrder As VT.IOrder
        Dim oLegOrder As VT.IOrder
        Dim oMultiLeg As VT.IMultiLeg
        Dim oSym As VT.INSSymbol
        Dim bQuantitiesCombo As Boolean
        Dim nLowestLegQuantity As Integer
        Dim nNumLegs As Integer
        Dim nLegIdx As Integer

        oOrder = New com.ib.client.Order

        ' Required fields; an empty symbol, or a missing route or account, aborts before any state
        ' changes and leaves sOrderToken as it was.
        If oOrderDetails.sSymbol Is Nothing OrElse oOrderDetails.sSymbol.Length = 0 Then Return False
        If oOrderDetails.sOrderRoute Is Nothing Then Return False
        If oOrderDetails.sAccountName Is Nothing Then Return False

        ' Symbol lookup always uses this broker's Country property, which is "US"; when the lookup
        ' fills nothing the order fails with a load message.
        moOTUtility.GetSymbolInfo(oOrderDetails.sSymbol, Country, oSym)

        If Not oSym Is Nothing Then

            VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers Place Order (Order Type: {2}).", _
                                oSym.Symbol, oSym.Exchange, VU.COrderUtils.OrderTypeToString(oOrderDetails.nOrderType)), VBU.CLogUtils.enuLogFrequency.enuNormal)

            '  Currently only supporting stock, futures and currency symbol
            '  trading through this interface.
            '
            If oSym.SymbolType <> VT.enuSymbolType.enuSymbolTypeStock AndAlso _
               oSym.SymbolType <> VT.enuSymbolType.enuSymbolTypeFuture AndAlso _
               oSym.SymbolType <> VT.enuSymbolType.enuSymbolTypeForex _
            Then
                ' The underlyer's type decides this, so an option order is accepted when its
                ' underlyer is a stock.
                sOrderToken = VT.TL("Stocks, Futures and Forex are the only supported symbol types for Interactive Brokers at this time.")
                Return False
            End If

            '  Validate that the given route is in our list of routes.
            '
            If mcolRoutes.ContainsRoute(oOrderDetails.sOrderRoute) Then

                ' Ids must be unique for this client. If the incremented id already belongs to an
                ' open order, it moves past the highest numeric order number: with the counter at
                ' 100 and open orders 101 and 105, the id becomes 106 whatever the enumeration
                ' order.
                mnNextOrderID = mnNextOrderID + 1

                If mcolOpenOrders.ContainsOrder(mnNextOrderID.ToString) Then

                    For Each oLegOrder In mcolOpenOrders.Orders
                        ' Non-numeric order numbers are skipped, since they cannot collide with an
                        ' IB integer id.
                        If IsNumeric(oLegOrder.OrderNumber) Then
                            If mnNextOrderID <= CInt(oLegOrder.OrderNumber) Then mnNextOrderID = CInt(oLegOrder.OrderNumber) + 1
                        End If
                    Next
                End If

                ' The local order starts as acknowledged; the queued openOrder and orderStatus
                ' handlers overwrite its event once IB reports.
                oOTOrder = New VBU.COrder()
                oOTOrder.OrderNumber = mnNextOrderID.ToString()
                oOTOrder.OrderDate = Now
                ' Token and order number are the same string, which is also the key in
                ' mcolOpenOrders and the id sent to IB.
                oOTOrder.Token = oOTOrder.OrderNumber
                oOTOrder.OrderAction = oOrderDetails.nOrderAction
                oOTOrder.OrderEvent = VT.IOrder.enuOrderEvent.enuOrderAcknowleged
                oOTOrder.OrderType = oOrderDetails.nOrderType
                oOTOrder.TimeInForce = oOrderDetails.nOrderTIF
                oOTOrder.AccountName = oOrderDetails.sAccountName

                '  Fill in the option contract object.
                '
                If Not oOrderDetails.OptionContract Is Nothing Then
                    oOTOrder.Symbol = oOrderDetails.OptionContract.Symbol
                    oOTOrder.Country = oSym.Country
                    oOTOrder.Exchange = oSym.Exchange
                    oOTOrder.SymbolType = VT.enuSymbolType.enuSymbolTypeOption
                    oOTOrder.OptionContract = oOrderDetails.OptionContract

                Else
                    oOTOrder.Symbol = oSym.Symbol
                    oOTOrder.Country = oSym.Country
                    oOTOrder.Exchange = oSym.Exchange
                    oOTOrder.SymbolType = oSym.SymbolType
                End If

                '  Fill in the Underlying contract info.
                '
                oOTOrder.UnderlyerSymbol = oSym.Symbol
                ' The underlyer fields always come from the symbol lookup; UpdatePositionOnSubmit
                ' uses them to find or create the position manager.
                oOTOrder.UnderlyerCountry = oSym.Country
                oOTOrder.UnderlyerExchange = oSym.Exchange
                oOTOrder.UnderlyerSymbolType = oSym.SymbolType

                ' Price factor and margin are copied from the looked-up symbol for later position
                ' calculations.
                oOTOrder.PriceFactor = oSym.PriceFactor
                oOTOrder.Margin = oSym.Margin

                oOTOrder.Periodicity = oOrderDetails.nPeriodicity
                oOTOrder.Compression = oOrderDetails.nCompression
                ' QuantityRemaining starts equal to the full quantity; OrderStatus reduces it as
                ' fills arrive.
                oOTOrder.Quantity = oOrderDetails.fQuantity
                oOTOrder.QuantityRemaining = oOTOrder.Quantity
                oOTOrder.StopPrice = oOrderDetails.dStopPrice
                oOTOrder.LimitPrice = oOrderDetails.dLimitPrice

                ' Legs are copied from the parallel arrays, and the method checks whether every
                ' leg quantity is a whole multiple of the first leg's; if so, leg quantities
                ' become ratios and the order quantity becomes the first leg's size.
                oOTOrder.MultiLeg = oOrderDetails.bMultiLeg
                If oOTOrder.MultiLeg Then
                    oOTOrder.NumMultiLegs = oOrderDetails.nNumLegs
                    For nLegIdx = 0 To oOTOrder.NumMultiLegs - 1
                        oMultiLeg = New VBU.CMultiLeg()
                        oMultiLeg.Symbol = oOrderDetails.asMultiLegSymbols(nLegIdx)
                        oMultiLeg.SymbolType = oOrderDetails.anMutliLegSymbolTypes(nLegIdx)
                        oMultiLeg.Quantity = oOrderDetails.afMultiLegQuantities(nLegIdx)
                        oMultiLeg.OrderAction = oOrderDetails.anMultiLegOrderActions(nLegIdx)
                        oMultiLeg.OptionContract = oOrderDetails.aoMultiLegOptionContracts(nLegIdx)
                        oMultiLeg.LastPrice = oOrderDetails.adMultiLegLastPrices(nLegIdx)
                        If nLegIdx = 0 Then
                            ' The first leg sets the base. IEEERemainder(q, CInt(q)) is 0 only for
                            ' a whole q, and a zero q gives NaN, so a fractional or zero first leg
                            ' disables the ratio conversion and keeps a base of 1.
                            If Math.IEEERemainder(oMultiLeg.Quantity, CInt(oMultiLeg.Quantity)) = 0 Then
                                nLowestLegQuantity = CInt(oMultiLeg.Quantity)
                                bQuantitiesCombo = True
                            Else
                                nLowestLegQuantity = 1
                            End If
                        Else
                            ' Each later leg must divide evenly by the base; once one does not,
                            ' the flag stays False for the rest.
                            If bQuantitiesCombo Then bQuantitiesCombo = (Math.IEEERemainder(oMultiLeg.Quantity, nLowestLegQuantity) = 0)
                        End If
                        oOTOrder.MultiLegs.Add(oMultiLeg)
                    Next

                    '  Fill in quantity percentages for each leg.
                    '
                    If bQuantitiesCombo Then
                        ' With legs 200 and 400 the base is 200, the ratios become 1 and 2 and the
                        ' order quantity 200. Legs 300 and 200 fail, because 200 is not a multiple
                        ' of 300, and keep their raw sizes.
                        For nLegIdx = 0 To oOTOrder.NumMultiLegs - 1
                            oOTOrder.MultiLegs(nLegIdx).Quantity = oOTOrder.MultiLegs(nLegIdx).Quantity / nLowestLegQuantity
                        Next
                        oOTOrder.Quantity = nLowestLegQuantity
                        oOTOrder.QuantityRemaining = nLowestLegQuantity
                    End If
                End If

                ' The trigger time is stored on the local order; the IB order gets its good-after
                ' time further down.
                If oOrderDetails.bTimeTrigger Then
                    oOTOrder.OrderAtTime = oOrderDetails.dTriggerTime
                End If


                '  Use default IB routes if the default route is selected.
                '
                If StrComp(oOrderDetails.sOrderRoute, VU.COrderUtils.DefaultRoute, CompareMethod.Text) = 0 Then
                    ' The default route name becomes a concrete IB route per symbol type: stocks
                    ' and options use CIBUtils.DefaultStocksRoute, futures the symbol's
                    ' BrokerRoute, forex CIBUtils.DefaultForexRoute. Any other type leaves Route
                    ' unset. The name match above ignores case.
                    Select Case oOTOrder.SymbolType
                        Case VT.enuSymbolType.enuSymbolTypeStock, VT.enuSymbolType.enuSymbolTypeOption
                            oOTOrder.Route = CIBUtils.DefaultStocksRoute
                        Case VT.enuSymbolType.enuSymbolTypeFuture
                            oOTOrder.Route = oSym.BrokerRoute
                        Case VT.enuSymbolType.enuSymbolTypeForex
                            oOTOrder.Route = CIBUtils.DefaultForexRoute
                    End Select
                Else
                    oOTOrder.Route = oOrderDetails.sOrderRoute
                End If

                '  Add the new order to the open order collection.
                '
                If Not oOrderDetails.bPctChange Then
                    ' Registered before placeOrder is sent, so the first status callback for this
                    ' id finds it; bPctChange orders skip this and are never tracked locally.
                    mcolOpenOrders.AddOrder(oOTOrder.OrderNumber, oOTOrder)

                    '  Update position manager collections.
                    '
                    UpdatePositionOnSubmit(oOTOrder)
                End If

                '  Create the IB contract.
                '
                If oOrderDetails.bMultiLeg Then
                    ' Fresh zeroed slots for this order. Each leg's details request uses reqID =
                    ' leg index + 1 so contractDetails can store the id at reqID - 1; three legs
                    ' send reqIDs 1, 2 and 3 into slots 0, 1 and 2.
                    ReDim manLegContractID(0 To oOrderDetails.nNumLegs - 1)
                    For nNumLegs = 0 To oOrderDetails.nNumLegs - 1

                        ' Every leg contract is built from the underlyer symbol with that leg's
                        ' own symbol type and option contract, on the order's route.
                        oContract = CreateIBContract(oSym.Symbol, _
                                        oSym.Country, _
                                        oSym.Exchange, _
                                        oSym.SymbolType, _
                                        oOrderDetails.anMutliLegSymbolTypes(nNumLegs), _
                                        oOTOrder.Route, _
                                        oOrderDetails.aoMultiLegOptionContracts(nNumLegs))

                        ' Obtain contract ID for each leg of the combo order.
                        '
                        moIB.reqContractDetails(nNumLegs + 1, oContract)
                    Next

                    ' Wait for leg contract IDs to be populated.
                    '
                    If Not WaitLegIDsReceived(TimeSpan.FromSeconds(mnTimeout), sOrderToken) Then
                        ' On timeout the local order and its pending quantities are rolled back,
                        ' and sOrderToken already holds the timeout message set by
                        ' WaitLegIDsReceived.
                        manLegContractID = Nothing
                        If Not oOrderDetails.bPctChange Then
                            mcolOpenOrders.RemoveOrder(oOTOrder.OrderNumber)
                            UpdatePositionOnCancel(oOTOrder)
                        End If
                        Return False
                    End If

                    ' Combo legs use the received contract ids, the ratios computed above and each
                    ' leg's own action, all routed to SMART with no open/close or short-sale
                    ' details.
                    oVector = New java.util.Vector
                    For nNumLegs = 0 To oOrderDetails.nNumLegs - 1
                        oComboLeg = New com.ib.client.ComboLeg
                        oComboLeg.m_conId = manLegContractID(nNumLegs)
                        ' CInt of the stored leg quantity, which is the ratio when the conversion
                        ' applied and the raw leg size otherwise.
                        oComboLeg.m_ratio = CInt(oOTOrder.MultiLegs(nNumLegs).Quantity)
                        oComboLeg.m_action = CIBUtils.DalrizaOrderActionToIB(oOrderDetails.anMultiLegOrderActions(nNumLegs))
                        oComboLeg.m_exchange = "SMART"
                        oComboLeg.m_openClose = 0
                        oComboLeg.m_shortSaleSlot = 0
                        oComboLeg.m_designatedLocation = ""
                        oVector.add(oComboLeg)
                    Next
                    ' Cleared right after use so any late contractDetails callback is ignored.
                    manLegContractID = Nothing

                    ' The combo is sent as a BAG contract in USD on SMART, whatever the legs' own
                    ' currencies.
                    oContract = New com.ib.client.Contract()
                    oContract.m_symbol = "USD"
                    oContract.m_secType = "BAG"
                    oContract.m_exchange = "SMART"
                    oContract.m_currency = "USD"
                    oContract.m_comboLegs = oVector

                    ' The combo order's own action is always Buy, so the direction of each leg is
                    ' decided by its leg action alone.
                    oOrder.m_action = CIBUtils.DalrizaOrderActionToIB(VT.IOrder.enuOrderAction.enuBuy)
                Else

                    ' Single-leg path: the contract uses the order's symbol type, which is option
                    ' when an option contract was given, on the resolved route.
                    oContract = CreateIBContract(oSym.Symbol, _
                                    oSym.Country, _
                                    oSym.Exchange, _
                                    oSym.SymbolType, _
                                    oOTOrder.SymbolType, _
                                    oOTOrder.Route, _
                                    oOTOrder.OptionContract)

                    oOrder.m_action = CIBUtils.DalrizaOrderActionToIB(oOrderDetails.nOrderAction)

                End If

                '  Create the IB order.
                '
                oOrder.m_transmit = True
                ' Account, type and time in force are mapped to IB values by CIBUtils; stop price
                ' goes to the aux price and limit price to the limit price, whether or not the
                ' order type uses them.
                oOrder.m_account = oOTOrder.AccountName
                oOrder.m_orderType = CIBUtils.DalrizaOrderTypeToIB(oOrderDetails.nOrderType)
                oOrder.m_tif = CIBUtils.DalrizaOrderTIFToIB(oOrderDetails.nOrderTIF)
                ' A bPctChange order gets no total quantity; its size travels as the FA percentage
                ' below.
                If Not oOrderDetails.bPctChange Then oOrder.m_totalQuantity = CInt(oOTOrder.Quantity)
                oOrder.m_auxPrice = oOrderDetails.dStopPrice
                oOrder.m_lmtPrice = oOrderDetails.dLimitPrice
                ' With an FA profile, bPctChange orders are allocated to the "All" group by
                ' percentage change using fQuantity as the percentage, and other orders carry the
                ' profile name.
                If Not msFAProfile Is Nothing AndAlso msFAProfile.Length > 0 Then
                    oOrder.m_clearingIntent = "IB"
                    If oOrderDetails.bPctChange Then
                        oOrder.m_faGroup = "All"
                        oOrder.m_faMethod = "PctChange"
                        oOrder.m_faPercentage = oOrderDetails.fQuantity.ToString
                    Else
                        oOrder.m_faProfile = msFAProfile
                    End If
                End If
                oOrder.m_allOrNone = oOrderDetails.bAllOrNone
                ' Outside-regular-hours is set only for Day+ orders on futures.
                If oOrderDetails.nOrderTIF = VT.IOrder.enuTimeInForce.enuDayPlus And (oOTOrder.SymbolType = VT.enuSymbolType.enuSymbolTypeFuture) Then
                    oOrder.m_outsideRth = True
                Else
                    oOrder.m_outsideRth = False
                End If
                If oOrderDetails.bTimeTrigger Then
                    ' Good-after time is today's yyyyMMdd followed by the trigger's time of day
                    ' and an EST suffix; the date part of dTriggerTime is ignored, so a trigger of
                    ' 9:30:00 gives today's date plus " 9:30:00 EST".
                    oOrder.m_goodAfterTime = Format(Now.Date, "yyyyMMdd") & " " & Format(oOrderDetails.dTriggerTime, "H:mm:ss EST")
                End If

                '  Place the new order.
                '
                moIB.placeOrder(CInt(oOTOrder.OrderNumber), oContract, oOrder)

                ' The token returned is the IB order id as text, the same key used in
                ' mcolOpenOrders.
                sOrderToken = oOTOrder.OrderNumber

                Return True
            Else
                sOrderToken = VT.TL("The provided order route '%1' is invalid.", oOrderDetails.sOrderRoute)
                Return False
            End If
        Else
            sOrderToken = VT.TL("The symbol information for '%1' could not be loaded.", oOrderDetails.sSymbol)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a single-leg IB contract. The symbol comes from IBSymbol on the underlyer; futures
    ''' split that result into root and expiry, options add expiry, strike, right and multiplier,
    ''' forex splits the symbol into base and quote currency. Other contracts use CIBUtils' default
    ''' currency, stocks also its primary exchange, and sOrderRoute becomes the contract exchange.
    ''' </summary>
    Private Function CreateIBContract( _
        ByVal sUnderlyerSymbol As String, _
        ByVal sCountry As String, _
        ByVal sExchange As String, _
        ByVal nUnderlyerSymbolType As VT.enuSymbolType, _
        ByVal nSymbolType As VT.enuSymbolType, _
        ByVal sOrderRoute As String, _
        ByVal oOptionContract As VT.IOption _
    ) As com.ib.client.Contract

        Dim oContract As com.ib.client.Contract
        Dim sIBSymbolBase As String

        oContract = New com.ib.client.Contract()
        ' sIBSymbolBase is filled by IBSymbol only for non-stock underlyers; for stocks it stays
        ' empty.
        oContract.m_symbol = IBSymbol(sUnderlyerSymbol, sCountry, sExchange, nUnderlyerSymbolType, sIBSymbolBase)

        If nSymbolType = VT.enuSymbolType.enuSymbolTypeFuture Then
            ' For futures, deleting the root case-insensitively from the translated symbol leaves
            ' the expiry part: if IBSymbol returned ESZ9 with root ES, the expiry becomes Z9 and
            ' the symbol ES.
            oContract.m_expiry = Replace(oContract.m_symbol, sIBSymbolBase, "", , , CompareMethod.Text)
            oContract.m_symbol = sIBSymbolBase
        End If

        If nSymbolType = VT.enuSymbolType.enuSymbolTypeOption Then
            ' Expiry is written as year, two-digit month and two-digit day, so an option expiring
            ' on the 5th of March gets month 03 and day 05. oOptionContract must be set for option
            ' contracts.
            oContract.m_expiry = VU.NumericToUS(oOptionContract.ExpirationDate.Year) & oOptionContract.ExpirationDate.Month.ToString("D2") & oOptionContract.ExpirationDate.Day.ToString("D2")
            oContract.m_strike = oOptionContract.StrikePrice
            ' Right is "C" for calls and "P" for everything else; the multiplier is the option's
            ' Unit as text.
            oContract.m_right = VU.TIIf(oOptionContract.Call, "C", "P")
            oContract.m_multiplier = oOptionContract.Unit.ToString
        Else
            oContract.m_strike = 0
            oContract.m_right = ""
        End If

        If nSymbolType = VT.enuSymbolType.enuSymbolTypeForex Then
            ' The forex symbol is split by position: characters 5 to 7 become the currency and 1
            ' to 3 the symbol, so EUR.USD yields EUR and USD. A string shorter than seven
            ' characters throws.
            oContract.m_currency = oContract.m_symbol.Substring(4, 3)
            oContract.m_symbol = oContract.m_symbol.Substring(0, 3)
        Else
            oContract.m_currency = CIBUtils.DefaultCurrency
        End If

        ' Only stocks get a primary exchange; every other type sends an empty one.
        If nSymbolType = VT.enuSymbolType.enuSymbolTypeStock Then
            oContract.m_primaryExch = CIBUtils.PrimaryExchange
        Else
            oContract.m_primaryExch = ""
        End If

        oContract.m_secType = CIBUtils.DalrizaSecurityTypeToIB(nSymbolType)
        ' The route name is used directly as the contract's exchange.
        oContract.m_exchange = sOrderRoute

        Return oContract
    End Function

    ''' <summary>
    ''' Modifies an open order by sending placeOrder again with the same id. Action, time in force
    ''' and quantity come from the stored order; order type, stop, limit and trigger come from
    ''' oOrderDetails. The local order is not changed here; the openOrder handler later copies the
    ''' new stop or limit price. Returns True once the request is sent, without waiting for a reply.
    ''' </summary>
    Private Function CIBClient_ReplaceOrder( _
        ByVal sOrderNumber As String, _
        ByVal oOrderDetails As VT.CTypePlaceOrderDetails, _
        ByRef sError As String _
    ) As Boolean Implements VT.IBrokerClient.ReplaceOrder


        Dim oOrder As com.ib.client.Order = New com.ib.client.Order
        Dim oContract As com.ib.client.Contract = New com.ib.client.Contract
        Dim oOTOrder As VT.IOrder
        Dim sIBSymbolBase As String

        ' Unknown order numbers fail before anything is built or sent.
        If mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            oOTOrder = mcolOpenOrders.Order(sOrderNumber)
        Else
            sError = VT.TL("Order number '%1' cannot be found!", sOrderNumber)
            Return False
        End If

        ' Non-option contracts are built inline from the order's own symbol fields; options are
        ' rebuilt from the underlyer by CreateIBContract, which replaces everything set before it.
        oContract.m_symbol = IBSymbol(oOTOrder.Symbol, oOTOrder.Country, oOTOrder.Exchange, oOTOrder.SymbolType, sIBSymbolBase)

        '  This is a kludgy bit to get around a defect in the
        '  IB API...

        If oOTOrder.SymbolType = VT.enuSymbolType.enuSymbolTypeFuture Then
            ' Same root and expiry split as in CreateIBContract.
            oContract.m_expiry = Replace(oContract.m_symbol, sIBSymbolBase, "", , , CompareMethod.Text)
            oContract.m_symbol = sIBSymbolBase
        End If

        If oOTOrder.SymbolType = VT.enuSymbolType.enuSymbolTypeForex Then
            oContract.m_currency = oContract.m_symbol.Substring(3, 3)
            oContract.m_symbol = oContract.m_symbol.Substring(0, 3)
        Else
            oContract.m_currency = CIBUtils.DefaultCurrency
        End If

        If oOTOrder.SymbolType = VT.enuSymbolType.enuSymbolTypeStock Then
            oContract.m_primaryExch = CIBUtils.PrimaryExchange
        Else
            oContract.m_primaryExch = ""
        End If

        oContract.m_secType = CIBUtils.DalrizaSecurityTypeToIB(oOTOrder.SymbolType)
        oContract.m_exchange = oOTOrder.Route
        If oOTOrder.SymbolType = VT.enuSymbolType.enuSymbolTypeOption Then
            oContract = CreateIBContract(oOTOrder.UnderlyerSymbol, _
                            oOTOrder.UnderlyerCountry, _
                            oOTOrder.UnderlyerExchange, _
                            oOTOrder.UnderlyerSymbolType, _
                            oOTOrder.SymbolType, _
                            oOTOrder.Route, _
                            oOTOrder.OptionContract)
        Else
            ' Non-option contracts are sent with strike 0, an empty right and multiplier "1".
            oContract.m_strike = 0
            oContract.m_right = ""
            oContract.m_multiplier = "1"
        End If

        oOrder.m_transmit = True
        oOrder.m_action = CIBUtils.DalrizaOrderActionToIB(oOTOrder.OrderAction)
        oOrder.m_orderType = CIBUtils.DalrizaOrderTypeToIB(oOrderDetails.nOrderType)
        oOrder.m_tif = CIBUtils.DalrizaOrderTIFToIB(oOTOrder.TimeInForce)
        ' Quantity is the stored order quantity, so a replace cannot change the size.
        oOrder.m_totalQuantity = CInt(oOTOrder.Quantity)
        oOrder.m_auxPrice = oOrderDetails.dStopPrice
        oOrder.m_lmtPrice = oOrderDetails.dLimitPrice
        If oOrderDetails.nOrderTIF = VT.IOrder.enuTimeInForce.enuDayPlus And (oOTOrder.SymbolType = VT.enuSymbolType.enuSymbolTypeFuture) Then
            oOrder.m_outsideRth = True
        Else
            oOrder.m_outsideRth = False
        End If
        If oOrderDetails.bTimeTrigger Then
            oOrder.m_goodAfterTime = Format(Now.Date, "yyyyMMdd") & " " & Format(oOrderDetails.dTriggerTime, "H:mm:ss EST")
        End If

        VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers replacing order (Order Type: {2}).", _
                            oOTOrder.Symbol, oOTOrder.Exchange, VU.COrderUtils.OrderTypeToString(oOrderDetails.nOrderType)), VBU.CLogUtils.enuLogFrequency.enuNormal)

        ' Progress text is shown only around the placeOrder call and cleared right after.
        VT.goProcess.ProcessMajor = VT.TL("Replacing '%1' order for '%2'.", VU.COrderUtils.OrderTypeToString(oOrderDetails.nOrderType), oOrderDetails.sSymbol)

        ' Reusing the order's own id is what makes this a modification of the existing IB order
        ' rather than a new one.
        moIB.placeOrder(CInt(oOTOrder.OrderNumber), oContract, oOrder)

        VT.goProcess.ProcessMajor = VT.TL("")

        Return True
    End Function

    ''' <summary>
    ''' Event subscriptions are handed to moNotifyManager, keyed by the broker name; the Unadvise
    ''' methods remove them by the handle returned here.
    ''' </summary>
    Private Sub CIBClient_AdviseBrokerEvents(ByVal oNotify As VT.IBrokerEventsNotify, ByRef sHandle As String) Implements VT.IBrokerClient.AdviseBrokerEvents

        moNotifyManager.AdviseBrokerEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub CIBClient_UnadviseBrokerEvents(ByVal sHandle As String) Implements VT.IBrokerClient.UnadviseBrokerEvents

        moNotifyManager.UnadviseBrokerEvents(Broker, sHandle)
    End Sub

    Private Sub CIBClient_AdviseAccountEvents(ByVal oNotify As VT.IAccountEventsNotify, ByRef sHandle As String) Implements VT.IBrokerClient.AdviseAccountEvents

        moNotifyManager.AdviseAccountEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub CIBClient_UnadviseAccountEvents(ByVal sHandle As String) Implements VT.IBrokerClient.UnadviseAccountEvents

        moNotifyManager.UnadviseAccountEvents(Broker, sHandle)
    End Sub

    Private Sub CIBClient_AdviseOrderEvents(ByVal oNotify As VT.IOrderEventsNotify, ByRef sHandle As String) Implements VT.IBrokerClient.AdviseOrderEvents

        moNotifyManager.AdviseOrderEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub CIBClient_UnadviseOrderEvents(ByVal sHandle As String) Implements VT.IBrokerClient.UnadviseOrderEvents

        moNotifyManager.UnadviseOrderEvents(Broker, sHandle)
    End Sub

    Private Sub CIBClient_AdviseOrderNotificationEvents(ByVal oNotify As VT.IOrderNotificationEventsNotify, ByRef sHandle As String) Implements VT.IBrokerClient.AdviseOrderNotificationEvents

        moNotifyManager.AdviseOrderNotificationEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub CIBClient_UnadviseOrderNotificationEvents(ByVal sHandle As String) Implements VT.IBrokerClient.UnadviseOrderNotificationEvents

        moNotifyManager.UnadviseOrderNotificationEvents(Broker, sHandle)
    End Sub

    Private Sub CIBClient_AdvisePositionEvents(ByVal oNotify As VT.IPositionEventsNotify, ByRef sHandle As String) Implements VT.IBrokerClient.AdvisePositionEvents

        moNotifyManager.AdvisePositionEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub CIBClient_UnadvisePositionEvents(ByVal sHandle As String) Implements VT.IBrokerClient.UnadvisePositionEvents

        moNotifyManager.UnadvisePositionEvents(Broker, sHandle)
    End Sub

    Private Sub CIBClient_ImportPortfolio(ByVal sDBPath As String) Implements VT.IBrokerClient.ImportPortfolio
    End Sub

    ''' <summary>
    ''' Real, simulation and auto modes are accepted; any other mode is reported unsupported.
    ''' </summary>
    Private Function CIBClient_SupportedMode(ByVal nMode As VT.enuMode) As Boolean Implements VT.IBrokerClient.SupportedMode

        Return ((nMode = VT.enuMode.REAL_MODE) Or (nMode = VT.enuMode.SIMULATION_MODE) Or (nMode = VT.enuMode.AUTO_MODE))
    End Function

    Private Sub CIBClient_AddOpenNotification(ByVal oNotification As VT.IOrderNotification) Implements VT.IBrokerClient.AddOpenNotification

    End Sub

    Private Sub CIBClient_ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As VT.enuSymbolType) Implements VT.IBrokerClient.ClearOpenNotifications

    End Sub

    Private Function CIBClient_ValidateTradePlan(ByVal oTradePlan As VT.ITradePlan, ByRef sError As String) As Boolean Implements VT.IBrokerClient.ValidateTradePlan

        Return True
    End Function

    Private Sub CIBClient_ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As VT.enuSymbolType, ByVal nPeriodicity As VT.enuPeriodicity, ByVal nCompression As Short) Implements VT.IBrokerClient.ProcessSymbolPortfolio

        '  Order processing handled through top level event notification calls.
        '
    End Sub

    Public Sub ProcessEntirePortfolio(ByVal nPeriodicity As VT.enuPeriodicity, ByVal nCompression As Short) Implements VT.IBrokerClient.ProcessEntirePortfolio

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try


        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, False)
        End Try
    End Sub

    Private Function CIBClient_SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As VT.enuSymbolType, ByVal nPeriodicity As VT.enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean Implements VT.IBrokerClient.SafeToClosePosition

        Return True
    End Function

    ''' <summary>
    ''' Unlike IBSymbol, always goes through the vendor translation, even for stocks, and discards
    ''' the root symbol it returns.
    ''' </summary>
    Private Function CIBClient_GetBrokerSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As VT.enuSymbolType) As String Implements VT.IBrokerClient.GetBrokerSymbol

        Dim sIBSymbolBase As String = ""

        Return moVendorUtils.VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType, CIBUtils.FuturesTranslationID, CIBUtils.IndexTranslationID, sIBSymbolBase)
    End Function

    ''' <summary>
    ''' Stocks first try an IB symbol mapping from VT.goIDataServer and fall back to the given
    ''' symbol, leaving sIBSymbolBase untouched. Every other type is translated by
    ''' moVendorUtils.VendorSymbol with the futures and index translation ids, which also fills
    ''' sIBSymbolBase.
    ''' </summary>
    Private Function IBSymbol( _
        ByVal sSymbol As String, _
        ByVal sCountry As String, _
        ByVal sExchange As String, _
        ByVal nSymbolType As VT.enuSymbolType, _
        ByRef sIBSymbolBase As String _
    ) As String

        If nSymbolType = VT.enuSymbolType.enuSymbolTypeStock Then

            Dim sIBSymbol As String = VT.goIDataServer.GetIBSymbol(sSymbol, sCountry, sExchange, nSymbolType)
            ' An empty mapping means none exists, so the original symbol is sent as is.
            If sIBSymbol <> String.Empty Then
                Return sIBSymbol
            Else
                Return sSymbol
            End If
        End If

        Return moVendorUtils.VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType, CIBUtils.FuturesTranslationID, CIBUtils.IndexTranslationID, sIBSymbolBase)
    End Function

    Public Sub UpdateEquityCurve(ByVal sAccountName As String) Implements VT.IBrokerClient.UpdateEquityCurve

    End Sub

    ''' <summary>
    ''' The account name passed to Connect; it is the source name sent with broker events and some
    ''' position notifications.
    ''' </summary>
    Private ReadOnly Property Name() As String Implements VT.IBrokerClient.Name

        Get
            Return msAccountName
        End Get
    End Property

    ''' <summary>
    ''' Broker name used in every notification call, taken from the TWS window title constant.
    ''' </summary>
    Private ReadOnly Property Broker() As String Implements VT.IBrokerClient.Broker

        Get
            Return TWS_WINDOW_TITLE
        End Get
    End Property

    Private ReadOnly Property CIBClient_PaperBased() As Boolean Implements VT.IBrokerClient.PaperBased

        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property CIBClient_AllowNaked() As Boolean Implements VT.IBrokerClient.AllowNaked

        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property CIBClient_AllowMultiLegOrders() As Boolean Implements VT.IBrokerClient.AllowMultiLegOrders

        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reflects mbConnected, which is True only after the full connect sequence completed.
    ''' </summary>
    Private ReadOnly Property Connected() As Boolean Implements VT.IBrokerClient.Connected

        Get
            Return mbConnected
        End Get
    End Property

    ''' <summary>
    ''' Nothing while disconnected, since mcolAccounts is then Nothing.
    ''' </summary>
    Private ReadOnly Property DefaultAccount() As VT.IAccount Implements VT.IBrokerClient.DefaultAccount

        Get
            If Not mcolAccounts Is Nothing Then
                Return mcolAccounts.DefaultAccount
            End If

            Return Nothing
        End Get
    End Property

    Private ReadOnly Property CIBClient_AccountCollection() As VT.IAccountCollection Implements VT.IBrokerClient.AccountCollection

        Get
            Return mcolAccounts
        End Get
    End Property

    Private ReadOnly Property CIBClient_OpenConfirmationCollection() As VT.IOrderCollection Implements VT.IBrokerClient.OpenConfirmationCollection

        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property CIBClient_OpenOrderCollection() As VT.IOrderCollection Implements VT.IBrokerClient.OpenOrderCollection

        Get
            Return mcolOpenOrders
        End Get
    End Property

    Private ReadOnly Property CIBClient_HistConfirmationCollection() As VT.IOrderCollection Implements VT.IBrokerClient.HistConfirmationCollection

        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property CIBClient_HistOrderCollection() As VT.IOrderCollection Implements VT.IBrokerClient.HistOrderCollection

        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property CIBClient_OpenPositionCollection() As VT.IPositionCollection Implements VT.IBrokerClient.OpenPositionCollection

        Get
            Return mcolOpenPositions
        End Get
    End Property

    Private ReadOnly Property CIBClient_HistPositionCollection() As VT.IPositionHistCollection Implements VT.IBrokerClient.HistPositionCollection

        Get
            Return mcolHistPositions
        End Get
    End Property

    Private ReadOnly Property CIBClient_TradePlanManager() As VT.ITradePlanManager Implements VT.IBrokerClient.TradePlanManager

        Get
            Return moTradePlanManager
        End Get
    End Property

    ''' <summary>
    ''' Fixed country used for every symbol lookup in this class.
    ''' </summary>
    Private ReadOnly Property Country() As String Implements VT.IBrokerClient.Country

        Get
            Return "US"
        End Get
    End Property

    Private ReadOnly Property CIBClient_UserID() As String Implements VT.IBrokerClient.UserID

        Get
            Return msUserID
        End Get
    End Property

    Private ReadOnly Property CIBClient_Password() As String Implements VT.IBrokerClient.Password

        Get
            Return msPassword
        End Get
    End Property

    Private ReadOnly Property CIBClient_Timeout() As Integer Implements VT.IBrokerClient.Timeout

        Get
            Return mnTimeout
        End Get
    End Property

    Private ReadOnly Property CIBClient_Host() As String Implements VT.IBrokerClient.Host

        Get
            Return msHost
        End Get
    End Property

    Private ReadOnly Property CIBClient_Port() As Integer Implements VT.IBrokerClient.Port

        Get
            Return mnPort
        End Get
    End Property

    Private ReadOnly Property CIBClient_ClientID() As Integer Implements VT.IBrokerClient.ClientID

        Get
            Return mnClientID
        End Get
    End Property

    Private ReadOnly Property CIBClient_UsesSeperateHost() As Boolean Implements VT.IBrokerClient.UsesSeperateHost

        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property CIBClient_UsesForexTranslation() As Boolean Implements VT.IBrokerClient.UsesForexTranslation

        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property CIBClient_MaxLeverage() As Single Implements VT.IBrokerClient.MaxLeverage

        Get
            Return mfMaxLeverage
        End Get
    End Property

    Private ReadOnly Property CIBClient_ForexSpotCode() As String Implements VT.IBrokerClient.ForexSpotCode

        Get
            Return msForexSpotCode
        End Get
    End Property

    Private ReadOnly Property CIBClient_ForexContributor() As String Implements VT.IBrokerClient.ForexContributor

        Get
            Return msForexContributor
        End Get
    End Property

#End Region

#Region " IB AnyWrapper Implementation "

    ''' <summary>
    ''' Each EWrapper handler below follows the same pattern: leave if the queue or lock is Nothing,
    ''' which is the state before a connect or after a disconnect, and otherwise enqueue a
    ''' CUpdateInfo under the write lock. Nothing else runs on the socket's thread, so collection
    ''' updates never block it.
    ''' </summary>
    Private Sub com_ib_client_AnyWrapper_connectionClosed() Implements com.ib.client.AnyWrapper.connectionClosed

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        ' The write lock serialises this enqueue with the worker's dequeue; the Finally releases
        ' it even if Enqueue throws.
        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(CUpdateInfo.enuUpdateType.enuConnectionClosed))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    Private Sub com_ib_client_AnyWrapper_error(ByVal nErrorID As Integer, ByVal nErrorCode As Integer, ByVal sErrorMessage As String) Implements com.ib.client.AnyWrapper.error

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(nErrorID, nErrorCode, sErrorMessage))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' The Java exception and plain-string error overloads are ignored; only coded errors reach the
    ''' queue.
    ''' </summary>
    Private Sub com_ib_client_AnyWrapper_error(ByVal oEx As java.lang.Exception) Implements com.ib.client.AnyWrapper.error

    End Sub

    Private Sub com_ib_client_AnyWrapper_error(ByVal sError As String) Implements com.ib.client.AnyWrapper.error

    End Sub

#End Region

#Region " IB EWrapper Implementation "

    ''' <summary>
    ''' The value reaches NextValidID through the queue, so it replaces mnNextOrderID only when that
    ''' handler runs on the synch thread.
    ''' </summary>
    Private Sub com_ib_client_EWrapper_nextValidId(ByVal nNextOrderID As Integer) Implements com.ib.client.EWrapper.nextValidId

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(nNextOrderID, CUpdateInfo.enuUpdateType.enuNextValidID))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Open order reports are queued with the contract, order and state objects; OpenOrder later
    ''' uses them to refresh prices or to adopt orders placed elsewhere.
    ''' </summary>
    Private Sub com_ib_client_EWrapper_openOrder(ByVal nOrderID As Integer, ByVal oContract As com.ib.client.Contract, ByVal oOrder As com.ib.client.Order, ByVal oState As com.ib.client.OrderState) Implements com.ib.client.EWrapper.openOrder

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(nOrderID, oContract, oOrder, oState))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    Private Sub com_ib_client_EWrapper_openOrderEnd() Implements com.ib.client.EWrapper.openOrderEnd

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(CUpdateInfo.enuUpdateType.enuOpenOrderEnd))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    Private Sub com_ib_client_EWrapper_execDetails(ByVal nOrderID As Integer, ByVal oContract As com.ib.client.Contract, ByVal oExecution As com.ib.client.Execution) Implements com.ib.client.EWrapper.execDetails

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(nOrderID, oContract, oExecution))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    Private Sub com_ib_client_EWrapper_execDetailsEnd(ByVal nClientID As Integer) Implements com.ib.client.EWrapper.execDetailsEnd

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(nClientID, CUpdateInfo.enuUpdateType.enuExecDetailsEnd))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' All status fields are queued unchanged; OrderStatus maps the status text and decides removal
    ''' and notifications.
    ''' </summary>
    Private Sub com_ib_client_EWrapper_orderStatus(ByVal nOrderId As Integer, ByVal sStatus As String, ByVal nFilled As Integer, ByVal nRemaining As Integer, ByVal dAvgFillPrice As Double, ByVal nPermID As Integer, ByVal nParentID As Integer, ByVal dLastFillPrice As Double, ByVal nClientID As Integer, ByVal sWhyHeld As String) Implements com.ib.client.EWrapper.orderStatus

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(nOrderId, sStatus, nFilled, nRemaining, dAvgFillPrice, nPermID, nParentID, dLastFillPrice, nClientID, sWhyHeld))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    Private Sub com_ib_client_EWrapper_updateAccountTime(ByVal sTimeStamp As String) Implements com.ib.client.EWrapper.updateAccountTime

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(sTimeStamp, CUpdateInfo.enuUpdateType.enuAccountTimeStamp))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    Private Sub com_ib_client_EWrapper_updateAccountValue(ByVal sAccountValueKey As String, ByVal sAccountValue As String, ByVal sCurrency As String, ByVal sAccountName As String) Implements com.ib.client.EWrapper.updateAccountValue

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(sAccountValueKey, sAccountValue, sCurrency, sAccountName))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    Private Sub com_ib_client_EWrapper_accountDownloadEnd(ByVal sAccountName As String) Implements com.ib.client.EWrapper.accountDownloadEnd

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(sAccountName, CUpdateInfo.enuUpdateType.enuAccountDownloadEnd))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Portfolio rows are queued whole; UpdatePortfolio applies them as the authoritative position
    ''' size.
    ''' </summary>
    Private Sub com_ib_client_EWrapper_updatePortfolio(ByVal oContract As com.ib.client.Contract, ByVal nPosition As Integer, ByVal dMarketPrice As Double, ByVal dMarketValue As Double, ByVal dAverageCost As Double, ByVal dUnrealizedPNL As Double, ByVal dRealizedPNL As Double, ByVal sAccountName As String) Implements com.ib.client.EWrapper.updatePortfolio

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(oContract, nPosition, dMarketPrice, dMarketValue, dAverageCost, dUnrealizedPNL, dRealizedPNL, sAccountName))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    Private Sub com_ib_client_EWrapper_managedAccounts(ByVal sAccountsList As String) Implements com.ib.client.EWrapper.managedAccounts

        If moLockUpdates Is Nothing Then Exit Sub
        If mqueUpdates Is Nothing Then Exit Sub

        moLockUpdates.EnterWriteLock()

        Try
            mqueUpdates.Enqueue(New CUpdateInfo(sAccountsList))
        Finally
            moLockUpdates.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Runs directly on the callback thread, not through the queue, writing into manLegContractID
    ''' while PlaceOrder polls it in WaitLegIDsReceived. reqID must lie between 1 and the leg count;
    ''' a value outside that range throws on the callback thread.
    ''' </summary>
    Private Sub com_ib_client_EWrapper_contractDetails(ByVal nReqID As Integer, ByVal oContractDetails As com.ib.client.ContractDetails) Implements com.ib.client.EWrapper.contractDetails
        ' Populate the array of leg IDs.
        ' The leg IDs were requested earlier in the PlaceOrder() implementation.

        If manLegContractID Is Nothing Then Exit Sub
        manLegContractID(nReqID - 1) = oContractDetails.m_summary.m_conId

    End Sub

    ''' <summary>
    ''' The end markers and the remaining EWrapper callbacks are not used; their bodies are empty.
    ''' </summary>
    Private Sub com_ib_client_EWrapper_contractDetailsEnd(ByVal nReqID As Integer) Implements com.ib.client.EWrapper.contractDetailsEnd

    End Sub

    Private Sub com_ib_client_EWrapper_bondContractDetails(ByVal nReqID As Integer, ByVal oContractDetails As com.ib.client.ContractDetails) Implements com.ib.client.EWrapper.bondContractDetails

    End Sub

    Private Sub com_ib_client_EWrapper_fundamentalData(ByVal nReqID As Integer, ByVal sData As String) Implements com.ib.client.EWrapper.fundamentalData

    End Sub

    Private Sub com_ib_client_EWrapper_deltaNeutralValidation(ByVal nReqID As Integer, ByVal oUnderComp As com.ib.client.UnderComp) Implements com.ib.client.EWrapper.deltaNeutralValidation

    End Sub

    Private Sub com_ib_client_EWrapper_tickSnapshotEnd(ByVal nReqID As Integer) Implements com.ib.client.EWrapper.tickSnapshotEnd

    End Sub

    Private Sub com_ib_client_EWrapper_currentTime(ByVal lTime As Long) Implements com.ib.client.EWrapper.currentTime

    End Sub

    Private Sub com_ib_client_EWrapper_historicalData(ByVal nReqID As Integer, ByVal sDate As String, ByVal dOpen As Double, ByVal dHigh As Double, ByVal dLow As Double, ByVal dClose As Double, ByVal nVolume As Integer, ByVal nCount As Integer, ByVal dWAP As Double, ByVal bHasGaps As Boolean) Implements com.ib.client.EWrapper.historicalData

    End Sub

    Private Sub com_ib_client_EWrapper_realtimeBar(ByVal nReqID As Integer, ByVal lTime As Long, ByVal dOpen As Double, ByVal dHigh As Double, ByVal dLow As Double, ByVal dClose As Double, ByVal lVolume As Long, ByVal dWAP As Double, ByVal nCount As Integer) Implements com.ib.client.EWrapper.realtimeBar

    End Sub

    Private Sub com_ib_client_EWrapper_receiveFA(ByVal nFADataType As Integer, ByVal sXML As String) Implements com.ib.client.EWrapper.receiveFA

    End Sub

    Private Sub com_ib_client_EWrapper_scannerData(ByVal nReqID As Integer, ByVal nRank As Integer, ByVal oContractDetails As com.ib.client.ContractDetails, ByVal sDistance As String, ByVal sBenchmark As String, ByVal sProjection As String, ByVal sLegsStr As String) Implements com.ib.client.EWrapper.scannerData

    End Sub

    Private Sub com_ib_client_EWrapper_scannerParameters(ByVal sXML As String) Implements com.ib.client.EWrapper.scannerParameters

    End Sub

    Private Sub com_ib_client_EWrapper_tickEFP(ByVal nTickerId As Integer, ByVal nTickType As Integer, ByVal dBasisPoints As Double, ByVal sFormattedBasisPoints As String, ByVal dImpliedFuture As Double, ByVal dHoldDays As Integer, ByVal dFutureExpiry As String, ByVal dDividendImpact As Double, ByVal dDividendsToExpiry As Double) Implements com.ib.client.EWrapper.tickEFP

    End Sub

    Private Sub com_ib_client_EWrapper_tickGeneric(ByVal nTickerID As Integer, ByVal nTickType As Integer, ByVal dValue As Double) Implements com.ib.client.EWrapper.tickGeneric

    End Sub

    Private Sub com_ib_client_EWrapper_accountSummary(ByVal nReqId As Integer, ByVal sAccount As String, ByVal sTag As String, ByVal sValue As String, ByVal sCurrency As String) Implements com.ib.client.EWrapper.accountSummary

    End Sub

    Private Sub com_ib_client_EWrapper_accountSummaryEnd(ByVal nReqId As Integer) Implements com.ib.client.EWrapper.accountSummaryEnd

    End Sub

    Private Sub com_ib_client_EWrapper_commissionReport(ByVal oCommissionReport As com.ib.client.CommissionReport) Implements com.ib.client.EWrapper.commissionReport

    End Sub

    Private Sub com_ib_client_EWrapper_marketDataType(ByVal nReqId As Integer, ByVal nMarketDataType As Integer) Implements com.ib.client.EWrapper.marketDataType

    End Sub

    Private Sub com_ib_client_EWrapper_position(ByVal sAccount As String, ByVal oContract As com.ib.client.Contract, ByVal nPos As Integer) Implements com.ib.client.EWrapper.position

    End Sub

    Private Sub com_ib_client_EWrapper_positionEnd() Implements com.ib.client.EWrapper.positionEnd

    End Sub

    Private Sub com_ib_client_EWrapper_tickOptionComputation(ByVal nTickerId As Integer, ByVal nField As Integer, ByVal dImpliedVol As Double, ByVal dDelta As Double, ByVal doptPrice As Double, ByVal dDividend As Double, ByVal dGamma As Double, ByVal dVega As Double, ByVal dTheta As Double, ByVal dPrice As Double) Implements com.ib.client.EWrapper.tickOptionComputation

    End Sub

    Private Sub com_ib_client_EWrapper_tickPrice(ByVal nTickerID As Integer, ByVal nField As Integer, ByVal dPrice As Double, ByVal nCanAutoExecute As Integer) Implements com.ib.client.EWrapper.tickPrice

    End Sub

    Private Sub com_ib_client_EWrapper_tickSize(ByVal nTickerID As Integer, ByVal nField As Integer, ByVal nSize As Integer) Implements com.ib.client.EWrapper.tickSize

    End Sub

    Private Sub com_ib_client_EWrapper_tickString(ByVal nTickerId As Integer, ByVal nTickType As Integer, ByVal sValue As String) Implements com.ib.client.EWrapper.tickString

    End Sub

    Private Sub com_ib_client_EWrapper_updateMktDepth(ByVal nTickerID As Integer, ByVal nPosition As Integer, ByVal nOperation As Integer, ByVal nSide As Integer, ByVal dPrice As Double, ByVal nSize As Integer) Implements com.ib.client.EWrapper.updateMktDepth

    End Sub

    Private Sub com_ib_client_EWrapper_updateMktDepthL2(ByVal nTickerId As Integer, ByVal nPosition As Integer, ByVal sMarketMaker As String, ByVal nOperation As Integer, ByVal nSide As Integer, ByVal dPrice As Double, ByVal nSize As Integer) Implements com.ib.client.EWrapper.updateMktDepthL2

    End Sub

    Private Sub com_ib_client_EWrapper_updateNewsBulletin(ByVal nMsgID As Integer, ByVal nMsgType As Integer, ByVal sMessage As String, ByVal sOrigExchange As String) Implements com.ib.client.EWrapper.updateNewsBulletin

    End Sub

    Public Sub scannerDataEnd(ByVal nRequestID As Integer)

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the synch control's thread for a closed socket and for error codes 1100 and 1102. It
    ''' acts only when connected and no reconnect timer exists yet: it disconnects without stopping
    ''' timers and starts a timer that fires at once and then every MONITOR_DELAY_INTERVAL
    ''' milliseconds.
    ''' </summary>
    Private Sub ConnectionClosed()

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            If Not mbConnected Then Exit Sub
            If Not moTimerMonitor Is Nothing Then Exit Sub

            ' Clears mbConnected, so a second close report arriving later leaves at the first
            ' check.
            DisconnectInternal(False)
            moTimerMonitor = New Threading.Timer(AddressOf MonitorConnection, Nothing, 0, MONITOR_DELAY_INTERVAL)

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Routes IB messages by code: the listed order codes go to HandleOrderError, 502 marks TWS as
    ''' down, 1100 and 1102 start the reconnect path. Every message, whether handled or not, is then
    ''' logged with its code.
    ''' </summary>
    Private Sub [Error](ByVal nOrderID As Integer, ByVal nErrorCode As Integer, ByVal sErrorMsg As String)

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            Select Case nErrorCode
                Case 135
                    HandleOrderError(nOrderID, nErrorCode, sErrorMsg)
                Case 200
                    HandleOrderError(nOrderID, nErrorCode, sErrorMsg)
                Case 201
                    HandleOrderError(nOrderID, nErrorCode, sErrorMsg)
                Case 202
                    HandleOrderError(nOrderID, nErrorCode, sErrorMsg)
                Case 203
                    HandleOrderError(nOrderID, nErrorCode, sErrorMsg)
                Case Is = 321
                    HandleOrderError(nOrderID, nErrorCode, sErrorMsg)
                Case Is = 434
                    HandleOrderError(nOrderID, nErrorCode, sErrorMsg)
                Case 502
                    mbTWSDown = True
                Case 1100
                    ConnectionClosed()
                Case 1102
                    ConnectionClosed()
            End Select

            ' Logging happens after the handling, so an exception in a handler skips the log
            ' entry.
            VBU.CLogUtils.LogIt(String.Format("Interactive Brokers Message ID({0}) Received: '{1}'", nErrorCode, sErrorMsg), VBU.CLogUtils.enuLogFrequency.enuNormal)

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the local counter; PlaceOrder adds one before using it, so the reported id itself
    ''' is not used for the next order.
    ''' </summary>
    Private Sub NextValidID(ByVal nOrderID As Integer)

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            mnNextOrderID = nOrderID

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' For an order already tracked, refreshes the stop and limit prices from IB according to the
    ''' local order type. For an unknown id that is not already executed, builds and registers a
    ''' local order from the IB contract and order, so orders entered elsewhere are tracked too.
    ''' Unknown security types and symbols that cannot be resolved are ignored.
    ''' </summary>
    Private Sub OpenOrder(ByVal nOrderID As Integer, ByVal oContract As com.ib.client.Contract, ByVal oIBOrder As com.ib.client.Order, ByVal oState As com.ib.client.OrderState)

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            ' BeginInvoke calls are queued, so this handler can run after a disconnect has cleared
            ' the collections.
            If mcolOpenOrders Is Nothing Then Exit Sub

            Dim bOptionCall As Boolean
            Dim dtOptionExpiration As Date
            Dim fOptionStrike As Single
            Dim nOptionUnit As Integer
            Dim nSymbolType As VT.enuSymbolType
            Dim nSecType As VT.enuSymbolType
            Dim oOrder As VT.IOrder
            Dim oOption As VT.IOption = Nothing
            Dim oSymbol As VT.INSSymbol = Nothing
            Dim nEvent As VT.IOrder.enuOrderEvent
            Dim sSymbol As String

            ' The mapped event decides whether an unknown order is adopted; executed orders are
            ' not.
            nEvent = CIBUtils.IBOrderEventToDalriza(oState.m_status)

            If mcolOpenOrders.ContainsOrder(nOrderID.ToString) Then
                oOrder = mcolOpenOrders.Order(nOrderID.ToString)

                ' Only prices relevant to the local order type are copied, so a replace that
                ' changed the type is not reflected here.
                If VU.COrderUtils.IsStopOrder(oOrder.OrderType) Then
                    oOrder.StopPrice = oIBOrder.m_auxPrice
                End If

                If VU.COrderUtils.IsLimitOrder(oOrder.OrderType) Then
                    oOrder.LimitPrice = oIBOrder.m_lmtPrice
                End If
            Else

                '  Look for new orders originally submitted by TWS.
                '
                If nEvent <> VT.IOrder.enuOrderEvent.enuOrderExecuted Then

                    ' Orders not placed through this client, such as ones entered in TWS, are
                    ' adopted here unless already executed. A security type that
                    ' IBSymbolTypeToDalriza maps to -1 is ignored.
                    nSymbolType = CIBUtils.IBSymbolTypeToDalriza(oContract.m_secType)

                    ' Security types that map to the invalid symbol type are skipped entirely.
                    If nSymbolType = VT.enuSymbolType.enuSymbolTypeInvalid Then Exit Sub

                    ' Options are resolved through their underlying stock symbol; the option
                    ' itself is rebuilt below from the contract's right, expiry, strike and
                    ' multiplier.
                    If nSymbolType = VT.enuSymbolType.enuSymbolTypeOption Then
                        nSecType = VT.enuSymbolType.enuSymbolTypeStock
                    Else
                        nSecType = nSymbolType
                    End If

                    ' The IB symbol, expiry and currency are turned into the application's symbol
                    ' using the broker country and moVendorUtils.
                    sSymbol = CIBUtils.GetOTSymbol(oContract.m_symbol, oContract.m_expiry, Country, nSecType, oContract.m_currency, moVendorUtils)
                    VBU.CLogUtils.LogIt(String.Format("{0}: Interactive Brokers OpenOrder event fired.", _
                                        sSymbol), VBU.CLogUtils.enuLogFrequency.enuNormal)

                    moOTUtility.GetSymbolInfo(sSymbol, Country, oSymbol)
                    ' Futures whose translated symbol is not found get a second lookup by the
                    ' contract's local symbol.
                    If oSymbol Is Nothing AndAlso (nSecType = VT.enuSymbolType.enuSymbolTypeFuture) Then
                        moOTUtility.GetSymbolInfo(oContract.m_localSymbol, Country, oSymbol)
                    End If

                    If Not oSymbol Is Nothing Then

                        VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers OpenOrder event obtained symbol object.", _
                                            oSymbol.Symbol, oSymbol.Exchange), VBU.CLogUtils.enuLogFrequency.enuNormal)

                        oOrder = New VBU.COrder

                        If nSymbolType = VT.enuSymbolType.enuSymbolTypeOption Then
                            bOptionCall = VU.TIIf(StrComp(oContract.m_right, "C", CompareMethod.Text) = 0, True, False)
                            ' Expiry must be exactly yyyyMMdd; ParseExact throws otherwise, and
                            ' the order is then not added.
                            dtOptionExpiration = Date.ParseExact(oContract.m_expiry, "yyyyMMdd", (New System.Globalization.CultureInfo("en-US")).DateTimeFormat)
                            fOptionStrike = oContract.m_strike
                            nOptionUnit = CInt(oContract.m_multiplier)

                            ' The option symbol is built in OSI form from the call flag,
                            ' underlying symbol, expiry and strike, and replaces the underlyer
                            ' symbol for this order.
                            sSymbol = VU.BuildOptionSymbolOSI(bOptionCall, oSymbol.Symbol, dtOptionExpiration, fOptionStrike)

                            oOption = New ZenveLor.COption
                            oOption.Call = bOptionCall
                            oOption.ExpirationDate = dtOptionExpiration
                            oOption.StrikePrice = fOptionStrike
                            oOption.Symbol = sSymbol
                            oOption.UnderlyingSymbol = oSymbol.Symbol
                            oOption.Unit = nOptionUnit

                            oOrder.Symbol = oOption.Symbol
                            oOrder.Country = oSymbol.Country
                            oOrder.Exchange = oSymbol.Exchange
                            oOrder.SymbolType = VT.enuSymbolType.enuSymbolTypeOption
                            oOrder.OptionContract = oOption
                        Else
                            oOrder.Symbol = oSymbol.Symbol
                            oOrder.Country = oSymbol.Country
                            oOrder.Exchange = oSymbol.Exchange
                            oOrder.SymbolType = oSymbol.SymbolType
                        End If

                        oOrder.OrderNumber = nOrderID.ToString
                        oOrder.OrderDate = Now

                        ' When IB sends no account and an FA profile is set, the order is
                        ' attributed to msFAAccount; otherwise IB's account is used, which may be
                        ' Nothing.
                        If oIBOrder.m_account Is Nothing AndAlso HasFAProfile() Then
                            oOrder.AccountName = msFAAccount
                        Else
                            oOrder.AccountName = oIBOrder.m_account
                        End If

                        oOrder.UnderlyerSymbol = oSymbol.Symbol
                        oOrder.UnderlyerCountry = oSymbol.Country
                        oOrder.UnderlyerExchange = oSymbol.Exchange
                        oOrder.UnderlyerSymbolType = oSymbol.SymbolType

                        ' Margin and price factor come from the underlyer's symbol record, as in
                        ' PlaceOrder.
                        oOrder.Margin = oSymbol.Margin
                        oOrder.PriceFactor = oSymbol.PriceFactor
                        oOrder.OrderAction = CIBUtils.IBOrderActionToDalriza(oIBOrder.m_action)
                        oOrder.OrderEvent = nEvent
                        oOrder.OrderType = CIBUtils.IBOrderTypeToDalriza(oIBOrder.m_orderType)
                        oOrder.TimeInForce = CIBUtils.IBOrderTIFToDalriza(oIBOrder.m_tif)
                        ' As with orders placed here, the token equals the order number.
                        oOrder.Token = oOrder.OrderNumber
                        oOrder.Quantity = oIBOrder.m_totalQuantity
                        oOrder.QuantityRemaining = oOrder.Quantity
                        ' The contract's exchange is kept as the route, so later replaces go to
                        ' the same exchange.
                        oOrder.Route = oContract.m_exchange


                        ' The good-after time is applied only if IsDate accepts IB's string.
                        If IsDate(oIBOrder.m_goodAfterTime) Then oOrder.OrderAtTime = CDate(oIBOrder.m_goodAfterTime)

                        If VU.COrderUtils.IsStopOrder(oOrder.OrderType) Then
                            oOrder.StopPrice = oIBOrder.m_auxPrice
                        End If

                        If VU.COrderUtils.IsLimitOrder(oOrder.OrderType) Then
                            oOrder.LimitPrice = oIBOrder.m_lmtPrice
                        End If

                        '  Mark the order as submitted.
                        '  This flag is important to prevent multiple counting
                        '  of certain values (largest among which is the FLEntryPrice)
                        '  after processing is resumed.
                        '
                        oOrder.Submitted = True

                        '  Add the new order to the open order collection.
                        '
                        mcolOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)

                        '  Update position manager collections.
                        '
                        UpdatePositionOnLive(oOrder)
                    End If
                End If
            End If

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    Private Sub OpenOrderEnd()

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            ' Set when IB finishes the open order list; ConnectInternal waits for this and
            ' mbExecDetailsEnded together.
            mbOpenOrdersEnded = True
            VBU.CLogUtils.LogIt(String.Format("{0}: Interactive Brokers OpenOrderEnd event fired.", _
                                mbOpenOrdersEnded), VBU.CLogUtils.enuLogFrequency.enuNormal)

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the IB status text to an order event, updates fill quantities, adjusts local state by
    ''' event, then notifies listeners using the event as adjusted. Unknown ids are ignored, which
    ''' is why PlaceOrder registers an order before sending it.
    ''' </summary>
    Private Sub OrderStatus(ByVal nOrderId As Integer, ByVal sStatus As String, ByVal nFilled As Integer, ByVal nRemaining As Integer, ByVal dAvgFillPrice As Double, ByVal nPermID As Integer, ByVal nParentID As Integer, ByVal dLastFillPrice As Double, ByVal nClientID As Integer, ByVal sWhyHeld As String)

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            If mcolOpenOrders Is Nothing Then Exit Sub

            Dim fFilled As Single
            Dim oOTOrder As VT.IOrder

            If mcolOpenOrders.ContainsOrder(nOrderId.ToString) Then
                oOTOrder = mcolOpenOrders.Order(nOrderId.ToString)

                ' The raw mapped event is stored first; the cases below may overwrite it.
                oOTOrder.OrderEvent = CIBUtils.IBOrderEventToDalriza(sStatus)

                ' nFilled is cumulative, so QuantityFilledLast is the increase since the previous
                ' status: earlier 100 filled, now nFilled 250 and nRemaining 150, gives
                ' QuantityFilledLast 150. Statuses with no fill leave the counts as they are.
                If nFilled > 0 Then
                    fFilled = oOTOrder.QuantityFilled
                    oOTOrder.QuantityRemaining = nRemaining
                    oOTOrder.QuantityFilled = nFilled
                    oOTOrder.QuantityFilledLast = oOTOrder.QuantityFilled - fFilled

                End If

                Select Case oOTOrder.OrderEvent

                    ' Pending quantities and QuantityInPosition are recounted when IB acknowledges
                    ' the order.
                    Case VT.IOrder.enuOrderEvent.enuOrderAcknowleged

                        '  Update position manager collections.
                        '
                        UpdatePositionOnLive(oOTOrder)

                    Case VT.IOrder.enuOrderEvent.enuOrderReplacePlaced
                        '  Note: An order could be revised and partially filled at the same time.

                        If nFilled > 0 Then
                            ' A replaced order that already has fills is reported as executing at
                            ' the last fill price, instead of recounting pending quantities.
                            oOTOrder.ExecutionPrice = dLastFillPrice
                            oOTOrder.OrderEvent = VT.IOrder.enuOrderEvent.enuOrderExecuting
                        Else

                            '  Update position manager collections.
                            '
                            UpdatePositionOnLive(oOTOrder)
                        End If

                    ' Cancellation is final here: the order is removed and its pending quantities
                    ' recounted.
                    Case VT.IOrder.enuOrderEvent.enuOrderCanceled
                        '  Note: An order could be cancelled and partially filled at the same time.

                        '  Order status shows order as canceled.
                        '
                        '  CANCELLED is a final state (with no subsequent PENDINGCANCEL in the pipeline).

                        oOTOrder.OrderEvent = VT.IOrder.enuOrderEvent.enuOrderCanceled
                        ' Removal must come before UpdatePositionOnCancel, which recounts pending
                        ' quantities from mcolOpenOrders and so must no longer see this order.
                        mcolOpenOrders.RemoveOrder(nOrderId.ToString)

                        '  Update position manager collections.
                        '
                        UpdatePositionOnCancel(oOTOrder)

                    ' A fill status counts as complete only when nothing remains; a partial fill
                    ' becomes executing and the order stays open.
                    Case VT.IOrder.enuOrderEvent.enuOrderExecuted
                        '  Order is now complete.  Remove it from the open
                        '  order collection and add it to the historical chain.

                        If oOTOrder.QuantityRemaining = 0 Then
                            ' Removal happens before UpdatePositionOnExecution so the recount of
                            ' pending quantities no longer includes this order.
                            oOTOrder.OrderEvent = VT.IOrder.enuOrderEvent.enuOrderExecuted
                            oOTOrder.ExecutionDate = Now
                            If nFilled > 0 Then
                                ' The average price across all fills becomes the execution price,
                                ' which UpdatePositionOnExecution uses for entry or exit prices.
                                oOTOrder.ExecutionPrice = dAvgFillPrice
                            End If

                            mcolOpenOrders.RemoveOrder(nOrderId.ToString)

                            '  Update position manager collections.
                            '
                            UpdatePositionOnExecution(oOTOrder)
                        Else
                            ' With quantity still remaining the order is treated as executing, and
                            ' it stays in mcolOpenOrders.
                            oOTOrder.OrderEvent = VT.IOrder.enuOrderEvent.enuOrderExecuting
                        End If

                End Select

                ' Notifications use the event as adjusted above, so a partly filled replace or
                ' fill reports executing. Events not listed send nothing.
                Select Case oOTOrder.OrderEvent
                    Case VT.IOrder.enuOrderEvent.enuOrderAcknowleged
                        moNotifyManager.NotifyOrderEvent(Broker, VBU.CNotificationManager.enuOrderEvent.enuOrderAcknowledged, oOTOrder)

                    Case VT.IOrder.enuOrderEvent.enuOrderReplacePlaced
                        moNotifyManager.NotifyOrderEvent(Broker, VBU.CNotificationManager.enuOrderEvent.enuOrderReplacePlaced, oOTOrder)

                    Case VT.IOrder.enuOrderEvent.enuOrderCanceled
                        moNotifyManager.NotifyOrderEvent(Broker, VBU.CNotificationManager.enuOrderEvent.enuOrderRemoved, oOTOrder)
                        VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers Order Cancelled (Order Number: {2}).", _
                                            oOTOrder.Symbol, oOTOrder.Exchange, oOTOrder.OrderNumber), VBU.CLogUtils.enuLogFrequency.enuNormal)

                    Case VT.IOrder.enuOrderEvent.enuOrderExecuted
                        moNotifyManager.NotifyOrderEvent(Broker, VBU.CNotificationManager.enuOrderEvent.enuOrderExecuted, oOTOrder)

                    Case VT.IOrder.enuOrderEvent.enuOrderExecuting
                        moNotifyManager.NotifyOrderEvent(Broker, VBU.CNotificationManager.enuOrderEvent.enuOrderExecuting, oOTOrder)

                End Select
            End If

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the execution date of a tracked order from IB's execution time text read by position:
    ''' year from characters 1 to 4, month 5 to 6, day 7 to 8, time 11 to 18. The pieces are
    ''' reassembled as month/day/year and parsed with CDate. Executions for untracked ids are
    ''' ignored.
    ''' </summary>
    Private Sub ExecDetails(ByVal nOrderId As Integer, ByVal oContract As com.ib.client.Contract, ByVal oExecution As com.ib.client.Execution)

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            If mcolOpenOrders Is Nothing Then Exit Sub

            Dim dtExecution As Date
            Dim sMonth As String
            Dim sYear As String
            Dim sDay As String
            Dim sMinutes As String
            Dim oOrder As VT.IOrder

            If mcolOpenOrders.ContainsOrder(nOrderId.ToString) Then
                oOrder = mcolOpenOrders.Order(nOrderId.ToString)

                sYear = Mid(oExecution.m_time, 1, 4)
                sMonth = Mid(oExecution.m_time, 5, 2)
                sDay = Mid(oExecution.m_time, 7, 2)
                sMinutes = Mid(oExecution.m_time, 11, 8)

                dtExecution = CDate(sMonth & "/" & sDay & "/" & sYear & " " & sMinutes)
                oOrder.ExecutionDate = dtExecution
            End If

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    Private Sub ExecDetailsEnd(ByVal nClientID As Integer)

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            ' True only when the end marker is for this client's id, the id sent with
            ' reqExecutions; an end for another id keeps ConnectInternal waiting.
            mbExecDetailsEnded = (nClientID = mnClientID)
            VBU.CLogUtils.LogIt(String.Format("{0}: Interactive Brokers ExecDetailsEnd event fired.", _
                                mbExecDetailsEnded), VBU.CLogUtils.enuLogFrequency.enuNormal)

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    Private Sub UpdateAccountTime(ByVal sTimeStamp As String)

    End Sub

    ''' <summary>
    ''' Creates an account on first mention, with margin 0.25, a type from AccountType, and default
    ''' status if no default exists yet, then lets CIBUtils.UpdateAccountField apply the key. When
    ''' that reports a change, a totals account is recomputed. Updates with an empty account name
    ''' are ignored.
    ''' </summary>
    Private Sub UpdateAccountValue(ByVal sKey As String, ByVal sValue As String, ByVal sCurrency As String, ByVal sAccountName As String)

        Dim oAccount As VT.IAccount
        Dim oTotals As VT.IAccount = Nothing

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            If mcolAccounts Is Nothing Then Exit Sub
            If sAccountName Is Nothing OrElse sAccountName.Length = 0 Then Exit Sub

            If mcolAccounts.ContainsAccount(sAccountName) Then
                oAccount = mcolAccounts.Account(sAccountName)
            Else
                oAccount = New VBU.CAccount
                oAccount.AccountName = sAccountName
                oAccount.AccountNumber = sAccountName
                ' 0.25 is the starting margin for every account created from IB data, here and in
                ' ManagedAccounts.
                oAccount.Margin = 0.25
                oAccount.AccountType = AccountType(sAccountName)
                mcolAccounts.AddAccount(sAccountName, oAccount)

                If mcolAccounts.DefaultAccount Is Nothing Then
                    mcolAccounts.SetDefaultAccount(sAccountName)
                End If
            End If
            ' Totals are recomputed only when UpdateAccountField returns True for this key.
            If CIBUtils.UpdateAccountField(oAccount, sKey, sValue, sCurrency) Then

                For Each oAccount In mcolAccounts.Accounts
                    ' An account whose name starts with F or DF, ignoring case, is treated as the
                    ' totals account; the first match wins and only that one is recomputed.
                    If (StrComp(Left(oAccount.AccountName, 1), "F", CompareMethod.Text) = 0) OrElse (StrComp(Left(oAccount.AccountName, 2), "DF", CompareMethod.Text) = 0) Then
                        oTotals = oAccount
                        Exit For
                    End If
                Next

                ' Totals are zeroed and then summed over every other account, so repeated updates
                ' do not double count: two other accounts with cash 1000 and 2500 give the totals
                ' account cash 3500.
                If Not oTotals Is Nothing Then
                    oTotals.CurrentCash = 0
                    oTotals.CurrentBP = 0
                    oTotals.RealizedPL = 0
                    oTotals.TotalPositionsValue = 0
                    oTotals.CurrentEquity = 0
                    oTotals.Margin = 0
                    For Each oAccount In mcolAccounts.Accounts
                        If StrComp(oTotals.AccountName, oAccount.AccountName, CompareMethod.Text) <> 0 Then
                            oTotals.CurrentCash = oTotals.CurrentCash + oAccount.CurrentCash
                            oTotals.CurrentBP = oTotals.CurrentBP + oAccount.CurrentBP
                            oTotals.RealizedPL = oTotals.RealizedPL + oAccount.RealizedPL
                            oTotals.TotalPositionsValue = oTotals.TotalPositionsValue + oAccount.TotalPositionsValue
                            oTotals.CurrentEquity = oTotals.CurrentEquity + oAccount.CurrentEquity
                            oTotals.Margin = oTotals.Margin + oAccount.Margin
                        End If
                    Next
                End If
            End If

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Names starting with DU or DF are paper accounts and all others are live; the test is
    ''' case-sensitive.
    ''' </summary>
    Private Function AccountType(ByVal sAccountName As String) As VT.IAccount.enuAccountType

        If sAccountName.StartsWith("DU") OrElse sAccountName.StartsWith("DF") Then
            Return VT.IAccount.enuAccountType.enuPaperLive
        End If

        Return VT.IAccount.enuAccountType.enuLive
    End Function

    ''' <summary>
    ''' Marks the named account loaded and sets mbAccountsDownloadEnded only when every known
    ''' account is loaded. With no accounts known yet nothing is set, so ConnectInternal keeps
    ''' waiting.
    ''' </summary>
    Private Sub AccountDownloadEnd(ByVal sAccountName As String)

        Dim bAccountsEnded As Boolean
        Dim oAccount As VT.IAccount

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            VBU.CLogUtils.LogIt(String.Format("{0}: Interactive Brokers AccountDownloadEnd event fired.", _
                                sAccountName), VBU.CLogUtils.enuLogFrequency.enuNormal)

            If Not mcolAccounts Is Nothing AndAlso mcolAccounts.NumAccounts > 0 Then
                '  Mark the account that just finished downloading
                '  as being loaded.
                '  Then check to see if we have completed loading all
                '  applicable accounts.
                '
                If mcolAccounts.ContainsAccount(sAccountName) Then
                    mcolAccounts.Account(sAccountName).Loaded = True
                End If

                ' The all-loaded check runs even when the named account is unknown, so an already
                ' complete set stays complete.
                bAccountsEnded = True

                For Each oAccount In mcolAccounts.Accounts
                    bAccountsEnded = bAccountsEnded And oAccount.Loaded
                Next

                VBU.CLogUtils.LogIt(String.Format("{0}: Interactive Brokers AccountDownloadEnd event all acounts loaded.", _
                                bAccountsEnded), VBU.CLogUtils.enuLogFrequency.enuNormal)

                mbAccountsDownloadEnded = bAccountsEnded
            End If

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Applies IB's portfolio row for one contract to the matching position manager and
    ''' subposition, creating them when missing, overwriting price, P&amp;L and quantities, and
    ''' closing and archiving the manager once it is no longer active. Rows for unknown security
    ''' types or unresolved symbols are only logged.
    ''' </summary>
    Private Sub UpdatePortfolio(ByVal oContract As com.ib.client.Contract, ByVal nPosition As Integer, ByVal dMarketPrice As Double, ByVal dMarketValue As Double, ByVal dAverageCost As Double, ByVal dUnrealizedPNL As Double, ByVal dRealizedPNL As Double, ByVal sAccountName As String)

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try
            Dim bOptionCall As Boolean
            Dim dtOptionExpiration As Date
            Dim fOptionStrike As Single
            Dim nOptionUnit As Integer
            Dim nSymbolType As VT.enuSymbolType
            Dim nSecType As VT.enuSymbolType
            Dim oManager As VT.IPositionManager
            Dim oSubPosition As VT.IPosition
            Dim oSymbol As VT.INSSymbol = Nothing
            Dim oOption As VT.IOption
            Dim oOpenOrder As VT.IOrder
            Dim sSymbol As String


            If mcolOpenPositions Is Nothing Then Exit Sub


            VBU.CLogUtils.LogIt(String.Format("{0}, {1}, {2}: Interactive Brokers UpdatePortfolio event fired.", _
                                oContract.m_symbol, sAccountName, nPosition), VBU.CLogUtils.enuLogFrequency.enuNormal)

            ' The security type mapping and the option-to-stock underlyer rule match OpenOrder.
            nSymbolType = CIBUtils.IBSymbolTypeToDalriza(oContract.m_secType)

            If nSymbolType = VT.enuSymbolType.enuSymbolTypeInvalid Then Exit Sub

            If nSymbolType = VT.enuSymbolType.enuSymbolTypeOption Then
                nSecType = VT.enuSymbolType.enuSymbolTypeStock
            Else
                nSecType = nSymbolType
            End If

            ' A missing account falls back to the default account; this throws if no default
            ' exists yet.
            If sAccountName Is Nothing Then sAccountName = mcolAccounts.DefaultAccount.AccountName

            '  This is the FA Master Account and we aren't an FA account taking over.
            '  Ignore positions from this account so we don't double count.
            '
            If HasFAProfile() AndAlso StrComp(sAccountName, msFAAccount, CompareMethod.Text) = 0 Then Exit Sub

            ' The translated symbol is logged a second time after translation so both forms appear
            ' in the log.
            sSymbol = CIBUtils.GetOTSymbol(oContract.m_symbol, oContract.m_expiry, Country, nSecType, oContract.m_currency, moVendorUtils)
            VBU.CLogUtils.LogIt(String.Format("{0}, {1}, {2}: Interactive Brokers UpdatePortfolio event fired.", _
                                sSymbol, sAccountName, nPosition), VBU.CLogUtils.enuLogFrequency.enuNormal)

            moOTUtility.GetSymbolInfo(sSymbol, Country, oSymbol)
            ' Futures fall back to a lookup by local symbol, as in OpenOrder.
            If oSymbol Is Nothing AndAlso (nSecType = VT.enuSymbolType.enuSymbolTypeFuture) Then
                moOTUtility.GetSymbolInfo(oContract.m_localSymbol, Country, oSymbol)
            End If

            If Not oSymbol Is Nothing Then

                VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers UpdatePortfolio event obtained symbol object.", _
                                    oSymbol.Symbol, oSymbol.Exchange), VBU.CLogUtils.enuLogFrequency.enuNormal)

                ' Rows with the sentinel price are dropped before any position is created.
                If StrComp(dMarketPrice.ToString, INVALID_ENTRY_PRICE, CompareMethod.Text) = 0 Then Exit Sub

                '  Get the position manager for the given account/symbol.
                '
                oManager = mcolOpenPositions.Position(sAccountName, oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType)

                ' Managers are keyed by account and the underlyer symbol's fields; a new one is
                ' created and added on first sight.
                If oManager Is Nothing Then
                    oManager = VBU.CBrokerUtils.CreatePosition(sAccountName, oSymbol)
                    mcolOpenPositions.AddPosition(oManager)
                End If

                If nSymbolType = VT.enuSymbolType.enuSymbolTypeOption Then
                    bOptionCall = VU.TIIf(StrComp(oContract.m_right, "C", CompareMethod.Text) = 0, True, False)
                    dtOptionExpiration = Date.ParseExact(oContract.m_expiry, "yyyyMMdd", (New System.Globalization.CultureInfo("en-US")).DateTimeFormat)
                    fOptionStrike = oContract.m_strike
                    nOptionUnit = CInt(oContract.m_multiplier)

                    sSymbol = VU.BuildOptionSymbolOSI(bOptionCall, oSymbol.Symbol, dtOptionExpiration, fOptionStrike)

                    ' Option subpositions are keyed by the OSI symbol built from the contract, so
                    ' each strike and expiry is its own subposition.
                    oSubPosition = oManager.Position(sSymbol, VT.enuSymbolType.enuSymbolTypeOption)

                    oOption = New ZenveLor.COption
                    oOption.Call = bOptionCall
                    oOption.ExpirationDate = dtOptionExpiration
                    oOption.StrikePrice = fOptionStrike
                    oOption.Symbol = sSymbol
                    oOption.UnderlyingSymbol = oSymbol.Symbol
                    oOption.Unit = nOptionUnit

                    If oSubPosition Is Nothing Then
                        oSubPosition = VBU.CBrokerUtils.CreateSubPosition(oManager, oOption.Symbol, oSymbol.Country, oSymbol.Exchange, VT.enuSymbolType.enuSymbolTypeOption, oOption)
                        oManager.AddPosition(oSubPosition)
                        moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionAdded, oSubPosition)
                    End If

                    ' An option contract is attached once and not replaced by later rows.
                    If oSubPosition.OptionContract Is Nothing Then
                        oSubPosition.OptionContract = oOption
                    End If

                Else

                    oSubPosition = oManager.Position(oSymbol.Symbol, oSymbol.SymbolType)
                    If oSubPosition Is Nothing Then
                        oSubPosition = VBU.CBrokerUtils.CreateSubPosition(oManager, oSymbol)
                        oManager.AddPosition(oSubPosition)
                        moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionAdded, oSubPosition)

                    End If

                End If

                ' The market price always overwrites the last price.
                oSubPosition.LastPrice = dMarketPrice
                ' Entry price is seeded only when not already positive and IB's average cost is
                ' non-zero. For futures the cost is divided by the price factor: an average cost
                ' of 250000 with price factor 50 gives an entry of 5000.
                If oSubPosition.EntryPrice <= 0 AndAlso dAverageCost <> 0 Then
                    oSubPosition.EntryDate = Now
                    If oSubPosition.SymbolType = VT.enuSymbolType.enuSymbolTypeFuture Then
                        oSubPosition.EntryPrice = dAverageCost / oSubPosition.PriceFactor
                    Else
                        oSubPosition.EntryPrice = dAverageCost
                    End If
                End If
                ' Stocks use IB's unrealized P&L; other types use the absolute market value minus
                ' the average cost.
                If oSymbol.SymbolType = VT.enuSymbolType.enuSymbolTypeStock Then
                    oSubPosition.CurrentPL = dUnrealizedPNL
                Else
                    oSubPosition.CurrentPL = Math.Abs(dMarketValue) - dAverageCost
                End If

                oSubPosition.RealizedPL = dRealizedPNL

                '  Update the position and closeable quantities.
                '
                oSubPosition.AggregateQuantity = nPosition
                ' IB's signed position overrides local counts; aggregate and closeable quantity
                ' both take it, negative for a short.
                oSubPosition.CloseableQuantity = nPosition

                ' Before the connection is marked complete, during the initial download, the open
                ' orders on this symbol receive the position size here.
                If Not mbConnected Then
                    For Each oOpenOrder In mcolOpenOrders.OrdersBySymbol(sAccountName, oSubPosition.Symbol, oSubPosition.Country, oSubPosition.Exchange, oSubPosition.SymbolType)
                        oOpenOrder.QuantityInPosition = oSubPosition.AggregateQuantity
                    Next
                End If

                '  Broadcast an update event.
                '
                moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionUpdated, oSubPosition)

                '  Is closed?

                If Not VBU.CBrokerUtils.IsPositionActive(oManager) Then

                    ' An inactive manager gets an exit date, is archived as a clone if this
                    ' subposition had transactions, and is removed from the open positions.
                    oSubPosition.ExitDate = Now

                    '  Add the closed position to the history log.
                    '
                    If oSubPosition.NumTransactions > 0 Then
                        mcolHistPositions.AddPosition(oManager.Clone)
                    End If

                    '  Remove it from the open position pool.
                    '
                    mcolOpenPositions.RemovePosition(oManager)

                    '  Broadcast an update event.
                    '
                    moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionRemoved, oSubPosition)
                End If
                ' Called even after removal so moOTUtility receives the subposition's final state.
                moOTUtility.SetFLPositionValue(oSubPosition)
            Else
                VBU.CLogUtils.LogIt(String.Format("{0}: Symbol object could not be loaded.", _
                                    oContract.m_symbol), VBU.CLogUtils.enuLogFrequency.enuNormal)

            End If

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds each comma-separated account not yet known, skipping empty entries, then for every
    ''' account restarts account updates and waits up to mnTimeout seconds for it to load. The loop
    ''' stops at the first account that does not load in time. The waits pump DoEvents, so the
    ''' account handlers run while this handler is still active.
    ''' </summary>
    Private Sub ManagedAccounts(ByVal sAccountsList As String)

        Dim sIB() As String
        Dim oAccount As VT.IAccount
        Dim nIdx As Integer

        Dim sErrorStackTrace As String = String.Empty

        '  Setup an error handler to catch and log errors without
        '  halting the program...
        '
        Try

            If Not sAccountsList Is Nothing AndAlso sAccountsList.Length > 0 Then

                sIB = Split(sAccountsList, ",")

                For nIdx = 0 To sIB.Length - 1
                    If sIB(nIdx).Length > 0 Then
                        If Not mcolAccounts.ContainsAccount(sIB(nIdx)) Then
                            oAccount = New VBU.CAccount
                            oAccount.AccountName = sIB(nIdx)
                            oAccount.AccountNumber = sIB(nIdx)
                            oAccount.Margin = 0.25
                            oAccount.AccountType = AccountType(oAccount.AccountName)

                            mcolAccounts.AddAccount(sIB(nIdx), oAccount)

                            If mcolAccounts.DefaultAccount Is Nothing Then
                                mcolAccounts.SetDefaultAccount(sIB(nIdx))
                            End If
                        End If
                    End If
                Next

                For Each oAccount In mcolAccounts.Accounts
                    ' The False call ends any earlier subscription for the account before the new
                    ' one starts.
                    moIB.reqAccountUpdates(False, oAccount.AccountName)
                    moIB.reqAccountUpdates(True, oAccount.AccountName)
                    WaitAccountLoaded(oAccount, TimeSpan.FromSeconds(mnTimeout))
                    ' A timeout on one account leaves the accounts after it without a new
                    ' subscription.
                    If Not oAccount.Loaded Then Exit Sub
                Next

            End If

        Catch ex As Exception When VT.FilterNativeException(Marshal.GetExceptionPointers, sErrorStackTrace)
            VT.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' True when either a TWS or a Gateway process exists; it does not check that the API port is
    ''' open.
    ''' </summary>
    Private Function IsTWSRunning() As Boolean

        If Process.GetProcessesByName(TWS_PROCESS_NAME).Count <= 0 AndAlso _
           Process.GetProcessesByName(GATEWAY_PROCESS_NAME).Count <= 0 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs on its own thread so a slow eConnect does not block the caller; ConnectInternal polls
    ''' isConnected instead. An interrupted thread is logged with False as VT.LogException's second
    ''' argument, any other exception with True.
    ''' </summary>
    Private Sub TWSConnect()

        Try
            If Not moIB Is Nothing Then
                moIB.eConnect(msHost, mnPort, mnClientID)
            End If
        Catch ex As ThreadInterruptedException
            VT.LogException(ex, False)
        Catch ex As Exception
            VT.LogException(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Polls every 10 ms until the socket reports connected, moIB is gone, the timeout passes, or
    ''' VT.goProcess is Nothing, pumping DoEvents on each pass. oTimeout is ByRef but never changed.
    ''' </summary>
    Private Sub WaitTWSConnect(ByRef oTimeout As TimeSpan)
        Dim dtStart As Date

        dtStart = Now
        Do
            If moIB Is Nothing Then Exit Do
            If moIB.isConnected Then Exit Do
            If oTimeout < Now.Subtract(dtStart) Then Exit Do
            Thread.Sleep(10)
            If VT.goProcess Is Nothing Then Exit Do
            VT.goProcess.DoEvents(True)
        Loop
    End Sub

    ''' <summary>
    ''' Same polling shape; it returns nothing, so ConnectInternal checks mbAccountsDownloadEnded
    ''' again afterwards.
    ''' </summary>
    Private Sub WaitAccountsLoaded(ByVal oTimeout As TimeSpan)
        Dim dtStart As Date

        dtStart = Now
        Do
            If mbAccountsDownloadEnded Then Exit Do
            If oTimeout < Now.Subtract(dtStart) Then Exit Do
            Thread.Sleep(10)
            If VT.goProcess Is Nothing Then Exit Do
            VT.goProcess.DoEvents(True)
        Loop
    End Sub

    ''' <summary>
    ''' Waits for both the open order list and the execution list to finish.
    ''' </summary>
    Private Sub WaitOrdersLoaded(ByVal oTimeout As TimeSpan)
        Dim dtStart As Date

        dtStart = Now
        Do
            If mbOpenOrdersEnded AndAlso mbExecDetailsEnded Then Exit Do
            If oTimeout < Now.Subtract(dtStart) Then Exit Do
            Thread.Sleep(10)
            If VT.goProcess Is Nothing Then Exit Do
            VT.goProcess.DoEvents(True)
        Loop
    End Sub

    ''' <summary>
    ''' Waits for one account's Loaded flag, which AccountDownloadEnd sets through the queue.
    ''' </summary>
    Private Sub WaitAccountLoaded(ByVal oAccount As VT.IAccount, ByVal oTimeout As TimeSpan)
        Dim dtStart As Date

        dtStart = Now
        Do
            If oAccount.Loaded Then Exit Do
            If oTimeout < Now.Subtract(dtStart) Then Exit Do
            Thread.Sleep(10)
            If VT.goProcess Is Nothing Then Exit Do
            VT.goProcess.DoEvents(True)
        Loop
    End Sub

    ''' <summary>
    ''' True as soon as the order is no longer in mcolOpenOrders, whatever removed it: a cancel, a
    ''' rejection or a final fill. False on timeout or when the collection is gone. If VT.goProcess
    ''' is Nothing the loop ends and the default False is returned.
    ''' </summary>
    Private Function WaitForOrderCancellation(ByVal sOrderNumber As String, ByVal nTimeout As TimeSpan) As Boolean

        Dim oStart As Date

        Try

            oStart = Now
            Do
                If mcolOpenOrders Is Nothing Then
                    Return False
                ElseIf Not mcolOpenOrders.ContainsOrder(sOrderNumber) Then
                    Return True
                ElseIf nTimeout < Now.Subtract(oStart) Then
                    Return False
                Else
                    Thread.Sleep(10)
                    If VT.goProcess Is Nothing Then Exit Do
                    VT.goProcess.DoEvents(True)
                End If
            Loop

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Polls until every slot of manLegContractID is positive, treating a zero contract id as not
    ''' yet received. On timeout sError is set to a fixed message. As in the other waits, a missing
    ''' VT.goProcess ends the loop with the default False.
    ''' </summary>
    Private Function WaitLegIDsReceived(ByVal nTimeout As TimeSpan, ByRef sError As String) As Boolean

        Dim oStart As Date
        Dim bLegIDsSet As Boolean
        Dim nCount As Integer

        Try

            oStart = Now
            Do
                ' Note:
                ' there should be no 0 (zero) value in array of leg IDs.
                bLegIDsSet = True
                For nCount = 0 To manLegContractID.Length - 1
                    bLegIDsSet = bLegIDsSet AndAlso (manLegContractID(nCount) > 0)
                Next

                If bLegIDsSet Then
                    Return True
                ElseIf nTimeout < Now.Subtract(oStart) Then
                    sError = String.Format("Timed out waiting for multi-leg order leg IDs.")
                    Return False
                Else
                    Thread.Sleep(10)
                    If VT.goProcess Is Nothing Then Exit Do
                    VT.goProcess.DoEvents(True)
                End If
            Loop

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Re-entrancy guards for Connect, for timer ticks and for MonitorReconnect. They are plain
    ''' Booleans, so they stop nested calls reached through DoEvents and overlapping ticks, but they
    ''' are not locks.
    ''' </summary>
    Private mbInProcess As Boolean
    Private mbInReconnect As Boolean
    Private mbInProcess2 As Boolean

    ''' <summary>
    ''' Runs on a thread-pool thread for each timer tick. It only posts MonitorReconnect to the
    ''' synch control when disconnected, so the reconnect itself runs on the same thread as the
    ''' queued handlers.
    ''' </summary>
    Private Sub MonitorConnection(ByVal oState As Object)

        If mbInReconnect Then Exit Sub
        mbInReconnect = True

        Try

            If moThreadSynch Is Nothing Then Exit Sub
            If mdelMonitorReconnect Is Nothing Then Exit Sub

            If Not mbConnected Then
                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMonitorReconnect)
            End If

        Finally
            mbInReconnect = False
        End Try
    End Sub

    ''' <summary>
    ''' Tries ConnectInternal with the saved settings; on failure it logs and tears down again so
    ''' the next tick starts clean. DisconnectInternal(False) keeps the timer, so attempts continue
    ''' until a connect succeeds and disposes it.
    ''' </summary>
    Private Sub MonitorReconnect()

        If mbInProcess2 Then Exit Sub
        mbInProcess2 = True

        Dim sError As String

        Try

            If Not mbConnected Then
                If Not ConnectInternal(False, sError) Then
                    VT.Log("IB Reconnect Error: " & sError)
                    DisconnectInternal(False)
                End If
            End If

        Finally
            mbInProcess2 = False
        End Try
    End Sub

    ''' <summary>
    ''' Finds the TWS process, or the Gateway when TWS is not running, walks the top-level windows
    ''' in Z order, and brings forward the first one owned by that process whose title contains "IB
    ''' Gateway" or the default account name followed by " Interactive Brokers". Nothing happens if
    ''' no such window exists.
    ''' </summary>
    Private Sub ShowTWS()
        If Not IsTWSRunning() Then Exit Sub

        Dim hwnd As Integer
        Dim ret As Integer
        Dim pid As Integer
        Dim threadID As Integer
        Dim windowHandle As System.IntPtr
        Dim windowText As String
        Dim length As Integer
        Dim IsGateway As Boolean

        If Process.GetProcessesByName(TWS_PROCESS_NAME).Count > 0 Then
            pid = Process.GetProcessesByName(TWS_PROCESS_NAME).First.Id
        ElseIf Process.GetProcessesByName(GATEWAY_PROCESS_NAME).Count > 0 Then
            pid = Process.GetProcessesByName(GATEWAY_PROCESS_NAME).First.Id
            IsGateway = True
        End If

        If pid > 0 Then
            ' FindWindow with both arguments Nothing returns the first top-level window, the start
            ' of the walk.
            hwnd = FindWindow(Nothing, Nothing)

            While hwnd <> 0
                windowHandle = New IntPtr(hwnd)
                ' Only windows without a parent are considered, so dialogs owned by other windows
                ' are skipped.
                If (VU.GetParent(windowHandle).ToInt32 = 0) Then
                    ret = GetWindowThreadProcessId(hwnd, threadID)

                    If threadID = pid Then
                        length = GetWindowTextLength(hwnd)
                        windowText = New String(" "c, length)
                        GetWindowText(hwnd, windowText, length + 1)
                        ' IIf evaluates both branches, so DefaultAccount must be set even when
                        ' matching the Gateway title.
                        If IIf(IsGateway, windowText.Contains("IB Gateway"), windowText.Contains(DefaultAccount.AccountName & " Interactive Brokers")) Then
                            ' Restore first so a minimised window returns to its size, then show
                            ' it and give it focus.
                            ShowWindow(hwnd, SW_RESTORE)
                            ShowWindow(hwnd, SW_SHOW)
                            SetForegroundWindow(hwnd)
                            Exit While
                        End If
                    End If
                End If
                hwnd = GetWindow(hwnd, GW_HWNDNEXT)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Marks a tracked order rejected with IB's message, removes it, recounts pending quantities
    ''' and notifies removal. A message exactly equal to "Order Canceled - reason:", ignoring case,
    ''' is ignored so a plain cancellation is left to OrderStatus.
    ''' </summary>
    Private Sub HandleOrderError(ByVal nOrderID As Integer, ByVal nErrorCode As Integer, ByVal sErrorMsg As String)

        Dim oOrder As VT.IOrder
        Dim sOrderNumber As String

        sOrderNumber = nOrderID.ToString

        If StrComp(sErrorMsg, "Order Canceled - reason:", CompareMethod.Text) = 0 Then
            Exit Sub
        End If

        If mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            oOrder = mcolOpenOrders.Order(sOrderNumber)
            oOrder.Message = sErrorMsg
            oOrder.OrderEvent = VT.IOrder.enuOrderEvent.enuOrderRejected

            ' Removed before the recount so UpdatePositionOnCancel no longer counts the rejected
            ' order's remaining quantity.
            mcolOpenOrders.RemoveOrder(sOrderNumber)
            UpdatePositionOnCancel(oOrder)

            moNotifyManager.NotifyOrderEvent(Broker, VBU.CNotificationManager.enuOrderEvent.enuOrderRemoved, oOrder)
            VBU.CLogUtils.LogIt(String.Format("{0}, {1}: Interactive Brokers Order Rejected (Order Number: {2}, Reason: {3}).", _
                    oOrder.Symbol, oOrder.Exchange, oOrder.OrderNumber, oOrder.Message), VBU.CLogUtils.enuLogFrequency.enuNormal)
        End If

        ' For code 434 the order is also cancelled at IB, whether or not it was tracked locally.
        If nErrorCode = 434 Then moIB.cancelOrder(nOrderID)

    End Sub

    ''' <summary>
    ''' Guard that makes a nested ConnectInternal, reached for example through DoEvents or the
    ''' reconnect timer, return False at once.
    ''' </summary>
    Private mbConnecting As Boolean

    ''' <summary>
    ''' Requires TWS or Gateway to be running. Rebuilds the queue, lock, worker, delegates,
    ''' collections and socket, connects on a separate thread, then waits in turn for the socket,
    ''' the account download, and the open orders plus executions, each for up to mnTimeout seconds.
    ''' The trade plan manager is created and mbConnected set only when all succeed; any failure
    ''' tears down and sets bUnrecoverableError.
    ''' </summary>
    Private Function ConnectInternal( _
        ByRef bUnrecoverableError As Boolean, _
        ByRef sError As String _
    ) As Boolean

        Dim eeFilter As com.ib.client.ExecutionFilter
        Dim oRoute As VT.IRoute

        If mbConnecting Then Return False
        mbConnecting = True

        Try

            ' A missing TWS or Gateway process fails before any object is created.
            If Not IsTWSRunning() Then
                sError = VT.TL("Interactive Brokers Trader Workstation is not running.")
                bUnrecoverableError = True
                Return False
            End If

            ' Fresh objects on every attempt, since DisconnectInternal sets them to Nothing.
            mqueUpdates = New Queue(Of CUpdateInfo)
            moLockUpdates = New ReaderWriterLockSlim()
            moExitThreadEvent = New ManualResetEvent(False)

            ' The worker starts before the socket exists, so callbacks have a consumer from the
            ' first one onwards.
            moUpdatesThread = New Thread(AddressOf UpdatesProcessingThread)
            moUpdatesThread.Name = THREAD_NAME_UPDATES
            moUpdatesThread.Start()

            ' Delegates are bound before any callback can be dequeued, since the worker posts them
            ' by reference.
            mdelConnectionClosed = New del_ConnectionClosed(AddressOf ConnectionClosed)
            mdelError = New del_Error(AddressOf [Error])
            mdelNextValidID = New del_NextValidID(AddressOf NextValidID)
            mdelOpenOrder = New del_OpenOrder(AddressOf OpenOrder)
            mdelOpenOrderEnd = New del_OpenOrderEnd(AddressOf OpenOrderEnd)
            mdelOrderStatus = New del_OrderStatus(AddressOf OrderStatus)
            mdelExecDetails = New del_ExecDetails(AddressOf ExecDetails)
            mdelExecDetailsEnd = New del_ExecDetailsEnd(AddressOf ExecDetailsEnd)
            mdelManagedAccounts = New del_ManagedAccounts(AddressOf ManagedAccounts)
            mdelUpdateAccountTime = New del_UpdateAccountTime(AddressOf UpdateAccountTime)
            mdelUpdateAccountValue = New del_UpdateAccountValue(AddressOf UpdateAccountValue)
            mdelAccountDownloadEnd = New del_AccountDownloadEnd(AddressOf AccountDownloadEnd)
            mdelUpdatePortfolio = New del_UpdatePortfolio(AddressOf UpdatePortfolio)

            ' New empty collections, so nothing from an earlier session survives a reconnect.
            mcolAccounts = New VBU.CAccountCollection
            mcolOpenOrders = New VBU.COrderCollection
            mcolOpenPositions = New VBU.CPositionCollection
            mcolHistPositions = New VBU.CPositionHistCollection
            mcolRoutes = New VBU.CRouteCollection

            ' Passing Me makes this class the wrapper that receives every socket callback.
            moIB = New com.ib.client.EClientSocket(Me)

            ' Static keeps the connect thread for this instance across calls; an earlier attempt
            ' still running gets 10 seconds to finish and is then aborted before a new one starts.
            Static moConnectThread As Thread
            If Not moConnectThread Is Nothing Then
                Try
                    If Not moConnectThread.Join(10000) Then moConnectThread.Abort()
                Catch ex As Exception
                    VT.Log("WARNING: Failed to stop the TWS connect thread currently running: " & ex.Message)
                Finally
                    moConnectThread = Nothing
                End Try
            End If
            moConnectThread = New Thread(AddressOf TWSConnect)
            moConnectThread.Name = THREAD_NAME_CONNECT
            moConnectThread.Start()

            ' Waits for the socket only; the account and order waits follow once it is connected.
            WaitTWSConnect(TimeSpan.FromSeconds(mnTimeout))

            '  Return an error if we can't connect to TWS.
            '
            If Not moIB Is Nothing AndAlso moIB.isConnected Then
                ' Open positions held by moOTUtility are reset before IB resends the portfolio.
                moOTUtility.ResetOpenPositions()
                ' Without an FA profile, updates are requested for all accounts with an empty
                ' account code; with one, only the per-account requests made in ManagedAccounts
                ' remain.
                If Not HasFAProfile() Then moIB.reqAccountUpdates(True, "")
                WaitAccountsLoaded(TimeSpan.FromSeconds(mnTimeout))
                ' No complete account download within the timeout counts as unrecoverable;
                ' everything is torn down.
                If Not mbAccountsDownloadEnded Then
                    sError = VT.TL("Could not load any accounts from IB Trader Workstation or IB Gateway.") & vbCrLf & _
                            VT.TL("Ensure you have enabled API communication and your settings are correct.") & vbCrLf & _
                            VT.TL("Also make sure your accounts are properly setup with IB.")
                    DisconnectInternal(False)
                    bUnrecoverableError = True
                    Return False
                End If

                ' A single default route is registered; PlaceOrder accepts only names in
                ' mcolRoutes, and OrderSupport reads this as the default.
                oRoute = New CIBRoute
                oRoute.Name = VU.COrderUtils.DefaultRoute
                oRoute.DefaultRoute = True
                oRoute.AllowStop = True
                oRoute.AllowStopLimit = True
                oRoute.AllowGTC = True
                oRoute.AllowDay = True
                oRoute.AllowIOC = True
                oRoute.AllowMarket = True
                mcolRoutes.AddRoute(VU.COrderUtils.DefaultRoute, oRoute)

                ' An empty ExecutionFilter asks for all executions. reqAutoOpenOrders is requested
                ' only for client id 0.
                eeFilter = New com.ib.client.ExecutionFilter
                moIB.reqOpenOrders()
                moIB.reqExecutions(mnClientID, eeFilter)
                If mnClientID = 0 Then
                    moIB.reqAutoOpenOrders(True)
                End If

                ' Both end markers must arrive, the execution end for this client id, before the
                ' connection counts as complete.
                WaitOrdersLoaded(TimeSpan.FromSeconds(mnTimeout))

                If mbOpenOrdersEnded AndAlso mbExecDetailsEnded Then
                    ' The trade plan manager receives this client and the injected helpers and
                    ' shares the notification manager.
                    moTradePlanManager = New VTT.CTradePlanManager( _
                                                CType(Me, VT.IBrokerClient), _
                                                moDataManager, _
                                                moAnalyzeManager, _
                                                moOTUtility, _
                                                moSWLiveTradeServer, _
                                                moThreadSynch, _
                                                moBrokerageDB, _
                                                True _
                                            ) With {.NotifyManager = moNotifyManager}
                    ' FA positions are merged before mbConnected is set and before listeners are
                    ' told about the connect.
                    If HasFAProfile() Then CombineFAPositions()
                    mbConnected = True
                Else
                    sError = VT.TL("Could not load order history from IB Trader Workstation or IB Gateway.") & vbCrLf & _
                             VT.TL("Ensure you have enabled API communication and your settings are correct.")
                    DisconnectInternal(False)
                    bUnrecoverableError = True
                End If
            Else
                sError = VT.TL("Could not connect to IB.  Please make sure that either IB Trader Workstation or IB Gateway is running.") & vbCrLf & _
                         VT.TL("Also ensure you have enabled API communication and your settings are correct.")
                DisconnectInternal(False)
                bUnrecoverableError = True
            End If

            ' On success any reconnect timer is stopped, connect and logon events are sent, and
            ' moOTUtility is told the broker is connected.
            If mbConnected Then
                If Not moTimerMonitor Is Nothing Then
                    moTimerMonitor.Dispose()
                    moTimerMonitor = Nothing
                End If

                moNotifyManager.NotifyBrokerEvent(Broker, Name, VBU.CNotificationManager.enuBrokerEvent.enuConnect, True, True)
                moNotifyManager.NotifyBrokerEvent(Broker, Name, VBU.CNotificationManager.enuBrokerEvent.enuLogon, True, True)

                '  Broadcast connection state to indicator plug-in.
                moOTUtility.RelayBrokerConnection(True)
            End If

            ' False here means a failure was already torn down and sError filled.
            Return mbConnected

        Finally
            mbConnecting = False
        End Try
    End Function

    Private mbDisconnecting As Boolean

    ''' <summary>
    ''' Resets all state so a later ConnectInternal starts from scratch. A nested call while one is
    ''' running returns False at once. Flags are cleared before the socket closes, so wait loops and
    ''' handlers see a disconnected client. bDisableTimer False keeps a reconnect timer alive.
    ''' </summary>
    Private Function DisconnectInternal(ByVal bDisableTimer As Boolean) As Boolean

        '  Return TRUE if the disconnect was not in error.
        '
        If mbDisconnecting Then Return False
        mbDisconnecting = True

        Try

            ' The drop is relayed only if the client was connected, checked before mbConnected is
            ' cleared.
            If Not moOTUtility Is Nothing AndAlso mbConnected Then
                moOTUtility.RelayBrokerConnection(False)
            End If

            ' Clearing the end flags makes the next connect wait for fresh downloads.
            mbOpenOrdersEnded = False
            mbExecDetailsEnded = False
            mbAccountsDownloadEnded = False
            mbTWSDown = False
            mbConnected = False

            If bDisableTimer AndAlso Not moTimerMonitor Is Nothing Then
                moTimerMonitor.Dispose()
                moTimerMonitor = Nothing
            End If

            ' The socket is disconnected and closed before the worker stops, so no new callbacks
            ' are queued while it drains.
            If Not moIB Is Nothing Then
                moIB.eDisconnect()
                moIB.close()
            End If

            If Not moUpdatesThread Is Nothing Then
                ' The worker is signalled and given 5 seconds to finish its current pass before
                ' being aborted; it and its event are released only when it was running or
                ' waiting.
                If moUpdatesThread.ThreadState = ThreadState.Running OrElse moUpdatesThread.ThreadState = ThreadState.WaitSleepJoin Then
                    moExitThreadEvent.Set()
                    If Not moUpdatesThread.Join(5000) Then
                        VT.Log("CIBClient_UpdatesThread couldn't be terminated gracefully. Aborting it...")
                        moUpdatesThread.Abort()
                        VT.Log("CIBClient_UpdatesThread aborted.")
                    End If
                    moUpdatesThread = Nothing
                    moExitThreadEvent = Nothing
                End If
            End If

            ' The trade plan manager is disposed before the collections it may reference are
            ' released.
            If Not moTradePlanManager Is Nothing Then moTradePlanManager.Dispose()

            mdelConnectionClosed = Nothing
            mdelError = Nothing
            mdelNextValidID = Nothing
            mdelOpenOrder = Nothing
            mdelOpenOrderEnd = Nothing
            mdelOrderStatus = Nothing
            mdelExecDetails = Nothing
            mdelExecDetailsEnd = Nothing
            mdelManagedAccounts = Nothing
            mdelUpdateAccountTime = Nothing
            mdelUpdateAccountValue = Nothing
            mdelAccountDownloadEnd = Nothing
            mdelUpdatePortfolio = Nothing

            ' All collections become Nothing; handlers and public methods that run later must
            ' tolerate that.
            mcolAccounts = Nothing
            mcolOpenPositions = Nothing
            mcolHistPositions = Nothing
            mcolOpenOrders = Nothing
            mcolRoutes = Nothing
            moTradePlanManager = Nothing

            ' The EWrapper handlers check these for Nothing, so late socket callbacks after this
            ' point are dropped.
            mqueUpdates = Nothing
            moLockUpdates = Nothing

            moIB = Nothing

            ' Listeners get a disconnect event on every successful teardown, including internal
            ' ones before a reconnect.
            If Not moNotifyManager Is Nothing Then
                moNotifyManager.NotifyBrokerEvent(Broker, Name, VBU.CNotificationManager.enuBrokerEvent.enuDisconnect, True, True)
            End If

            Return True

        Finally
            mbDisconnecting = False
        End Try
    End Function

    ''' <summary>
    ''' Ensures a manager and a subposition exist for each leg of a newly submitted order, recounts
    ''' pending buy and sell quantities from the open orders, and records the current position size
    ''' on the order. A subposition is added and announced as new only if the manager did not
    ''' already hold it.
    ''' </summary>
    Private Sub UpdatePositionOnSubmit(ByVal oOpenOrder As VT.IOrder)

        Dim oManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition
        Dim sSymbol As String
        Dim nSymbolType As VT.enuSymbolType
        Dim nNumLegs As Integer
        Dim nLegIdx As Integer

        If mcolOpenPositions Is Nothing Then Exit Sub

        '  Get the position manager for the given account/symbol.
        '
        oManager = mcolOpenPositions.Position(oOpenOrder.AccountName, oOpenOrder.UnderlyerSymbol, oOpenOrder.UnderlyerCountry, oOpenOrder.UnderlyerExchange, oOpenOrder.UnderlyerSymbolType)

        ' A manager is created from the order's underlyer fields when none exists yet.
        If oManager Is Nothing Then
            oManager = VBU.CBrokerUtils.CreatePosition(oOpenOrder)
            mcolOpenPositions.AddPosition(oManager)
        End If

        ' A single-leg order is treated as one leg using the order's own symbol and type.
        If oOpenOrder.MultiLeg Then
            nNumLegs = oOpenOrder.NumMultiLegs
        Else
            nNumLegs = 1
        End If

        For nLegIdx = 0 To nNumLegs - 1

            If oOpenOrder.MultiLeg Then
                sSymbol = oOpenOrder.MultiLegs(nLegIdx).Symbol
                nSymbolType = oOpenOrder.MultiLegs(nLegIdx).SymbolType
            Else
                sSymbol = oOpenOrder.Symbol
                nSymbolType = oOpenOrder.SymbolType
            End If

            '  Get the subposition object for the given symbol.
            '
            oSubPosition = oManager.Position(sSymbol, nSymbolType)

            '  Create one if it doesn't yet exist...
            '
            If oSubPosition Is Nothing Then
                ' A new subposition is not yet in the manager; the check below adds it and
                ' announces it as added.
                oSubPosition = VBU.CBrokerUtils.CreateSubPosition(oOpenOrder)
            End If

            '  Update pending quantities.
            '
            UpdatePendingQuantities(oSubPosition)

            ' Overwritten per leg, so a multi-leg order ends up with the last leg's aggregate
            ' quantity.
            oOpenOrder.QuantityInPosition = oSubPosition.AggregateQuantity

            '  Add or update the subposition to the dataset.
            '
            If oManager.ContainsPosition(sSymbol, nSymbolType) Then
                ' Existing subpositions are announced as updated because their pending quantities
                ' changed.
                moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionUpdated, oSubPosition)
            Else
                oManager.AddPosition(oSubPosition)
                moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionAdded, oSubPosition)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recounts pending quantities for the cancelled order's subposition; a subposition with no
    ''' aggregate or closeable quantity left is removed, and an empty manager goes too. The
    ''' subposition is looked up by the order's own Symbol and SymbolType.
    ''' </summary>
    Private Sub UpdatePositionOnCancel(ByVal oOpenOrder As VT.IOrder)

        Dim oManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition

        If mcolOpenPositions Is Nothing Then Exit Sub

        '  Get the position manager for the given account/symbol.
        '
        oManager = mcolOpenPositions.Position(oOpenOrder.AccountName, oOpenOrder.UnderlyerSymbol, oOpenOrder.UnderlyerCountry, oOpenOrder.UnderlyerExchange, oOpenOrder.UnderlyerSymbolType)

        If Not oManager Is Nothing Then

            '  Get the subposition object for the given symbol.
            '
            oSubPosition = oManager.Position(oOpenOrder.Symbol, oOpenOrder.SymbolType)

            ' A missing subposition still lets the empty-manager check below run.
            If Not oSubPosition Is Nothing Then

                '  Update pending quantities.
                '
                UpdatePendingQuantities(oSubPosition)

                '  Is the position still active?  If not,
                '  remove it from the collection.  Otherwise,
                '  just update it.
                '
                If oSubPosition.AggregateQuantity = 0 AndAlso oSubPosition.CloseableQuantity = 0 Then
                    ' Removed only when both quantities are zero, so a subposition that still has
                    ' a holding is just updated.
                    oManager.RemovePosition(oSubPosition)
                    moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionRemoved, oSubPosition)
                Else
                    moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionUpdated, oSubPosition)
                End If

                ' moOTUtility receives the subposition's state whether it was removed or kept.
                moOTUtility.SetFLPositionValue(oSubPosition)
            End If

            '  Remove the manager object if
            '  no positions remain inside it.
            '
            If oManager.NumPositions <= 0 Then
                ' A manager left with no subpositions is dropped from the open collection.
                mcolOpenPositions.RemovePosition(oManager)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same steps as UpdatePositionOnSubmit; used when IB acknowledges an order or replaces it
    ''' without fills, and when an order placed elsewhere is adopted.
    ''' </summary>
    Private Sub UpdatePositionOnLive(ByVal oOpenOrder As VT.IOrder)

        Dim oManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition
        Dim sSymbol As String
        Dim nSymbolType As VT.enuSymbolType
        Dim nNumLegs As Integer
        Dim nLegIdx As Integer

        If mcolOpenPositions Is Nothing Then Exit Sub

        '  Get the position manager for the given account/symbol.
        '
        oManager = mcolOpenPositions.Position(oOpenOrder.AccountName, oOpenOrder.UnderlyerSymbol, oOpenOrder.UnderlyerCountry, oOpenOrder.UnderlyerExchange, oOpenOrder.UnderlyerSymbolType)

        If oManager Is Nothing Then
            oManager = VBU.CBrokerUtils.CreatePosition(oOpenOrder)
            mcolOpenPositions.AddPosition(oManager)
        End If

        If oOpenOrder.MultiLeg Then
            nNumLegs = oOpenOrder.NumMultiLegs
        Else
            nNumLegs = 1
        End If

        For nLegIdx = 0 To nNumLegs - 1

            If oOpenOrder.MultiLeg Then
                sSymbol = oOpenOrder.MultiLegs(nLegIdx).Symbol
                nSymbolType = oOpenOrder.MultiLegs(nLegIdx).SymbolType
            Else
                sSymbol = oOpenOrder.Symbol
                nSymbolType = oOpenOrder.SymbolType
            End If

            oSubPosition = oManager.Position(sSymbol, nSymbolType)

            '  Create if it doesn't exist...
            '
            If oSubPosition Is Nothing Then
                oSubPosition = VBU.CBrokerUtils.CreateSubPosition(oOpenOrder)
            End If

            '  Update pending quantities.
            '
            UpdatePendingQuantities(oSubPosition)

            oOpenOrder.QuantityInPosition = oSubPosition.AggregateQuantity

            '  Add or update the subposition to the dataset.
            '
            If oManager.ContainsPosition(sSymbol, nSymbolType) Then
                moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionUpdated, oSubPosition)
            Else
                oManager.AddPosition(oSubPosition)
                moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionAdded, oSubPosition)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies a completed fill to each leg's subposition: Buy and Cover add the leg quantity,
    ''' other actions subtract it, and closeable quantity then equals aggregate. Entry price and
    ''' date are set when the subposition was flat or undated, exit price and date when it becomes
    ''' inactive. A transaction is recorded, and when nothing in the manager stays active it moves
    ''' to history. Returns True unless the collection is Nothing.
    ''' </summary>
    Private Function UpdatePositionOnExecution(ByVal oOpenOrder As VT.IOrder) As Boolean

        Dim oManager As VT.IPositionManager
        Dim oSubPosition As VT.IPosition
        Dim sSymbol As String
        Dim nSymbolType As VT.enuSymbolType
        Dim nNumLegs As Integer
        Dim nLegIdx As Integer
        Dim nOrigAction As VT.IOrder.enuOrderAction
        Dim fOrigQuantity As Single

        If mcolOpenPositions Is Nothing Then Return False

        '  Get the position manager for the given account/symbol.
        '
        oManager = mcolOpenPositions.Position(oOpenOrder.AccountName, oOpenOrder.UnderlyerSymbol, oOpenOrder.UnderlyerCountry, oOpenOrder.UnderlyerExchange, oOpenOrder.UnderlyerSymbolType)

        If oManager Is Nothing Then
            oManager = VBU.CBrokerUtils.CreatePosition(oOpenOrder)
            mcolOpenPositions.AddPosition(oManager)
        End If

        If oOpenOrder.MultiLeg Then
            nNumLegs = oOpenOrder.NumMultiLegs
        Else
            nNumLegs = 1
        End If

        For nLegIdx = 0 To nNumLegs - 1

            If oOpenOrder.MultiLeg Then
                sSymbol = oOpenOrder.MultiLegs(nLegIdx).Symbol
                nSymbolType = oOpenOrder.MultiLegs(nLegIdx).SymbolType
                nOrigAction = oOpenOrder.MultiLegs(nLegIdx).OrderAction
                fOrigQuantity = oOpenOrder.MultiLegs(nLegIdx).Quantity
            Else
                sSymbol = oOpenOrder.Symbol
                nSymbolType = oOpenOrder.SymbolType
                nOrigAction = oOpenOrder.OrderAction
                fOrigQuantity = oOpenOrder.Quantity
            End If

            '  Get the subposition object for the given symbol.
            '
            oSubPosition = oManager.Position(sSymbol, nSymbolType)

            '  Create one if it doesn't yet exist...
            '
            If oSubPosition Is Nothing Then
                oSubPosition = VBU.CBrokerUtils.CreateSubPosition(oOpenOrder)
            End If

            '  Update the position and closeable quantities.
            '
            If nOrigAction = VT.IOrder.enuOrderAction.enuBuy Or nOrigAction = VT.IOrder.enuOrderAction.enuCover Then
                ' A short of -100 covered with 100 goes to 0; a sell of 50 on a long of 200 leaves
                ' 150. The stored order or leg quantity is used, not QuantityFilled.
                oSubPosition.AggregateQuantity += fOrigQuantity
            Else
                oSubPosition.AggregateQuantity -= fOrigQuantity
            End If

            ' Closeable quantity is reset to the new aggregate rather than adjusted on its own.
            oSubPosition.CloseableQuantity = oSubPosition.AggregateQuantity

            '   Update pending quantities.
            '
            UpdatePendingQuantities(oSubPosition)

            '  Reset the entry price and date if we've gone
            '  from a zero quantity.
            '
            If oSubPosition.EntryDate <= #1/1/1900# OrElse oSubPosition.EntryPrice <= 0 Then
                ' Entry uses ExecutionPrice, the average fill price OrderStatus stored before
                ' calling this.
                oSubPosition.EntryPrice = oOpenOrder.ExecutionPrice
                oSubPosition.EntryDate = Now
            End If

            '  Set the exit price and date if relevant.
            '
            If Not VBU.CBrokerUtils.IsSubPositionActive(oSubPosition) Then
                ' An inactive subposition records the fill price and time as its exit.
                oSubPosition.ExitPrice = oOpenOrder.ExecutionPrice
                oSubPosition.ExitDate = Now
            End If

            '  Add the position transaction to the subposition.
            '
            VBU.CBrokerUtils.AddPositionTransaction(oSubPosition, oOpenOrder)

            ' For multi-leg orders the leg symbol and type are written onto the subposition before
            ' the membership check below.
            If oOpenOrder.MultiLeg Then
                oSubPosition.Symbol = oOpenOrder.MultiLegs(nLegIdx).Symbol
                oSubPosition.SymbolType = oOpenOrder.MultiLegs(nLegIdx).SymbolType
            End If

            '  Add to / remove from the position collection
            '  depending on the state of the subposition.
            '
            If Not VBU.CBrokerUtils.IsSubPositionActive(oSubPosition) AndAlso oManager.NumActive = 0 Then
                ' When nothing in the manager is active, the update is announced, the manager
                ' leaves the open collection, and it is added to the history collection.
                moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionUpdated, oSubPosition)
                mcolOpenPositions.RemovePosition(oManager)
                VBU.CBrokerUtils.AddHistPosition(oManager, mcolHistPositions, Nothing)
            Else
                ' An active subposition is added to the manager on its first fill and announced as
                ' added; later fills are announced as updates.
                If oManager.ContainsPosition(oSubPosition.Symbol, oSubPosition.SymbolType) Then
                    moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionUpdated, oSubPosition)
                Else
                    oManager.AddPosition(oSubPosition)
                    moNotifyManager.NotifyPositionEvent(Broker, VBU.CNotificationManager.enuPositionEvent.enuPositionAdded, oSubPosition)
                End If
            End If
            moOTUtility.SetFLPositionValue(oSubPosition)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Rebuilt from scratch from every open order on the subposition's exact account, symbol,
    ''' country, exchange and type: remaining quantities of Buy and Cover go to pending buy, every
    ''' other action to pending sell. Open Buy with 40 remaining plus Sell with 30 remaining gives
    ''' pending buy 40 and pending sell 30.
    ''' </summary>
    Private Sub UpdatePendingQuantities(ByVal oSubPosition As VT.IPosition)

        Dim oOrders As List(Of VT.IOrder)
        Dim oOrder As VT.IOrder

        With oSubPosition
            ' Orders on other exchanges or symbol types for the same symbol do not count.
            oOrders = mcolOpenOrders.OrdersBySymbol(.AccountName, .Symbol, .Country, .Exchange, .SymbolType)
        End With

        '  Calculate the pending quantities.
        '
        oSubPosition.PendingBuyQuantity = 0
        oSubPosition.PendingSellQuantity = 0
        For Each oOrder In oOrders
            If oOrder.OrderAction = VT.IOrder.enuOrderAction.enuBuy Or oOrder.OrderAction = VT.IOrder.enuOrderAction.enuCover Then
                oSubPosition.PendingBuyQuantity += oOrder.QuantityRemaining
            Else
                oSubPosition.PendingSellQuantity += oOrder.QuantityRemaining
            End If
        Next
    End Sub

    ''' <summary>
    ''' An empty or missing profile means no FA handling anywhere in this class.
    ''' </summary>
    Private Function HasFAProfile() As Boolean

        If Not msFAProfile Is Nothing AndAlso msFAProfile.Length > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Merges position managers that share symbol and country, across accounts, into one manager
    ''' per key owned by msFAAccount. The first manager for a key is cloned, emptied and refilled
    ''' with clones of its subpositions; later ones add quantities, P&amp;L and pending quantities
    ''' into matching subpositions or add clones of new ones. Each merged manager is then removed
    ''' and re-added in mcolOpenPositions.
    ''' </summary>
    Private Sub CombineFAPositions()

        Dim dctCombined As New SortedList(Of String, VT.IPositionManager)
        Dim oCombinedManager As VT.IPositionManager
        Dim oCombinedPosition As VT.IPosition
        Dim oManager As VT.IPositionManager
        Dim oPosition As VT.IPosition
        Dim sKey As String

        For Each oManager In mcolOpenPositions.Positions
            ' The key ignores account, exchange and symbol type, so managers differing only in
            ' those are merged.
            sKey = oManager.Symbol & "_" & oManager.Country
            If dctCombined.ContainsKey(sKey) Then
                oCombinedManager = dctCombined.Item(sKey)
                For Each oPosition In oManager.Positions
                    oCombinedPosition = oCombinedManager.Position(oPosition.Symbol, oPosition.SymbolType)
                    If Not oCombinedPosition Is Nothing Then
                        ' Quantities, pending quantities and P&L are summed into the combined
                        ' subposition.
                        oCombinedPosition.AggregateQuantity += oPosition.AggregateQuantity
                        oCombinedPosition.CloseableQuantity += oPosition.CloseableQuantity
                        oCombinedPosition.CurrentPL += oPosition.CurrentPL
                        oCombinedPosition.PendingBuyQuantity += oPosition.PendingBuyQuantity
                        oCombinedPosition.PendingSellQuantity += oPosition.PendingSellQuantity
                        oCombinedPosition.RealizedPL += oPosition.RealizedPL
                        ' Entry keeps the later entry date, or takes the incoming one when no
                        ' entry price exists yet; exit follows the same rule.
                        If oCombinedPosition.EntryDate < oPosition.EntryDate OrElse oCombinedPosition.EntryPrice = 0 Then
                            oCombinedPosition.EntryDate = oPosition.EntryDate
                            oCombinedPosition.EntryPrice = oPosition.EntryPrice
                        End If
                        If oCombinedPosition.ExitDate < oPosition.ExitDate OrElse oCombinedPosition.ExitPrice = 0 Then
                            oCombinedPosition.ExitDate = oPosition.ExitDate
                            oCombinedPosition.ExitPrice = oPosition.ExitPrice
                        End If
                    Else
                        oCombinedPosition = oPosition.Clone
                        oCombinedPosition.AccountName = msFAAccount
                        oCombinedManager.AddPosition(oCombinedPosition)
                    End If
                Next
            Else
                oCombinedManager = oManager.Clone
                oCombinedManager.AccountName = msFAAccount
                oCombinedManager.ClearPositions()
                For Each oPosition In oManager.Positions
                    oCombinedPosition = oPosition.Clone
                    ' Subpositions already under msFAAccount start at zero quantity so the FA
                    ' account's own holding is not counted on top of the per-account ones.
                    If StrComp(oCombinedPosition.AccountName, msFAAccount, CompareMethod.Text) = 0 Then
                        oCombinedPosition.AggregateQuantity = 0
                        oCombinedPosition.CloseableQuantity = 0
                    End If
                    oCombinedPosition.AccountName = msFAAccount
                    oCombinedManager.AddPosition(oCombinedPosition)
                Next
                dctCombined.Add(sKey, oCombinedManager)
            End If
        Next

        For Each oManager In dctCombined.Values
            mcolOpenPositions.RemovePosition(oManager)
            mcolOpenPositions.AddPosition(oManager)
        Next
    End Sub

    ''' <summary>
    ''' Sums each manager's AllPositionsValue for the account, using the function name as the
    ''' accumulator; an account with no positions gives 0.
    ''' </summary>
    Private Function AllPositionsValue(ByVal sAccountName As String) As Double

        Dim oManager As VT.IPositionManager
        Dim oPositionManagers As List(Of VT.IPositionManager)

        oPositionManagers = mcolOpenPositions.PositionsByAccount(sAccountName)

        For Each oManager In oPositionManagers
            AllPositionsValue += oManager.AllPositionsValue(moOTUtility, moDataManager)
        Next
    End Function

    ''' <summary>
    ''' Carries one callback's arguments from the socket thread to UpdatesProcessingThread. Each
    ''' constructor fills only the fields of its update type and sets UpdateType, which decides
    ''' which fields the worker reads.
    ''' </summary>
    Private Class CUpdateInfo

        Public Enum enuUpdateType As Integer
            enuConnectionClosed
            enuError
            enuAccountTimeStamp
            enuAccountValue
            enuAccountDownloadEnd
            enuNextValidID
            enuExecDetails
            enuExecDetailsEnd
            enuManagedAccounts
            enuOpenOrder
            enuOpenOrderEnd
            enuOrderStatus
            enuPortfolioUpdate
        End Enum

        Public Contract As com.ib.client.Contract
        Public Order As com.ib.client.Order
        Public Execution As com.ib.client.Execution
        Public State As com.ib.client.OrderState

        Public OrderID As Integer
        Public Position As Integer
        Public ErrorID As Integer
        Public ErrorCode As Integer
        Public NextOrderID As Integer
        Public ClientID As Integer
        Public PermID As Integer
        Public ParentID As Integer
        Public Filled As Integer
        Public Remaining As Integer

        Public AvgFillPrice As Double
        Public LastFillPrice As Double
        Public MarketPrice As Double
        Public MarketValue As Double
        Public AverageCost As Double
        Public UnrealizedPNL As Double
        Public RealizedPNL As Double

        Public AccountName As String
        Public AccountValueKey As String
        Public AccountValue As String
        Public AccountsList As String
        Public Currency As String
        Public Status As String
        Public WhyHeld As String
        Public TimeStamp As String
        Public ErrorMessage As String

        Public UpdateType As enuUpdateType

        Public Sub New(ByVal nUpdateType As enuUpdateType)

            Me.UpdateType = nUpdateType
        End Sub

        ''' <summary>
        ''' Shared by the account time stamp and account download end callbacks; any other type
        ''' stores only the type.
        ''' </summary>
        Public Sub New(ByVal sValue As String, ByVal nUpdateType As enuUpdateType)

            Select Case nUpdateType
                Case enuUpdateType.enuAccountTimeStamp
                    Me.TimeStamp = sValue
                Case enuUpdateType.enuAccountDownloadEnd
                    Me.AccountName = sValue
            End Select

            Me.UpdateType = nUpdateType
        End Sub

        ''' <summary>
        ''' Shared by next valid id and exec details end; any other type stores only the type.
        ''' </summary>
        Public Sub New(ByVal nValue As Integer, ByVal nUpdateType As enuUpdateType)

            Select Case nUpdateType
                Case enuUpdateType.enuNextValidID
                    Me.NextOrderID = nValue
                Case enuUpdateType.enuExecDetailsEnd
                    Me.ClientID = nValue
            End Select

            Me.UpdateType = nUpdateType
        End Sub

        Public Sub New(ByVal sAccountValueKey As String, ByVal sAccountValue As String, ByVal sCurrency As String, ByVal sAccountName As String)

            Me.AccountValueKey = sAccountValueKey
            Me.AccountValue = sAccountValue
            Me.Currency = sCurrency
            Me.AccountName = sAccountName
            Me.UpdateType = enuUpdateType.enuAccountValue
        End Sub

        Public Sub New(ByVal nErrorID As Integer, ByVal nErrorCode As Integer, ByVal sErrorMessage As String)

            Me.ErrorID = nErrorID
            Me.ErrorCode = nErrorCode
            Me.ErrorMessage = sErrorMessage
            Me.UpdateType = enuUpdateType.enuError
        End Sub

        Public Sub New(ByVal nOrderID As Integer, ByVal oContract As com.ib.client.Contract, ByVal oExecution As com.ib.client.Execution)

            Me.OrderID = nOrderID
            Me.Contract = oContract
            Me.Execution = oExecution
            Me.UpdateType = enuUpdateType.enuExecDetails
        End Sub

        Public Sub New(ByVal nOrderID As Integer, ByVal oContract As com.ib.client.Contract, ByVal oOrder As com.ib.client.Order, ByVal oState As com.ib.client.OrderState)

            Me.OrderID = nOrderID
            Me.Contract = oContract
            Me.Order = oOrder
            Me.State = oState
            Me.UpdateType = enuUpdateType.enuOpenOrder
        End Sub

        Public Sub New(ByVal oContract As com.ib.client.Contract, ByVal nPosition As Integer, ByVal dMarketPrice As Double, ByVal dMarketValue As Double, ByVal dAverageCost As Double, ByVal dUnrealizedPNL As Double, ByVal dRealizedPNL As Double, ByVal sAccountName As String)

            Me.Contract = oContract
            Me.Position = nPosition
            Me.MarketPrice = dMarketPrice
            Me.MarketValue = dMarketValue
            Me.AverageCost = dAverageCost
            Me.UnrealizedPNL = dUnrealizedPNL
            Me.RealizedPNL = dRealizedPNL
            Me.AccountName = sAccountName
            Me.UpdateType = enuUpdateType.enuPortfolioUpdate
        End Sub

        Public Sub New(ByVal sAccountsList As String)

            Me.AccountsList = sAccountsList
            Me.UpdateType = enuUpdateType.enuManagedAccounts
        End Sub

        Public Sub New( _
            ByVal nOrderID As Integer, _
            ByVal sStatus As String, _
            ByVal nFilled As Integer, _
            ByVal nRemaining As Integer, _
            ByVal dAvgFillPrice As Double, _
            ByVal nPermID As Integer, _
            ByVal nParentID As Integer, _
            ByVal dLastFillPrice As Double, _
            ByVal nClientID As Integer, _
            ByVal sWhyHeld As String _
        )

            Me.OrderID = nOrderID
            Me.Status = sStatus
            Me.Filled = nFilled
            Me.Remaining = nRemaining
            Me.AvgFillPrice = dAvgFillPrice
            Me.PermID = nPermID
            Me.ParentID = nParentID
            Me.LastFillPrice = dLastFillPrice
            Me.ClientID = nClientID
            Me.WhyHeld = sWhyHeld
            Me.UpdateType = enuUpdateType.enuOrderStatus
        End Sub
    End Class

    ''' <summary>
    ''' Loop: wait up to 10 ms for the exit event, then drain the queue. Each item is dequeued under
    ''' the write lock, and the lock is released before BeginInvoke so the socket thread can keep
    ''' enqueuing. BeginInvoke only posts, so handlers run later, in queue order, on the synch
    ''' control's thread. An exception is logged and the loop carries on.
    ''' </summary>
    Private Sub UpdatesProcessingThread()

        Dim oDequeueInfo As CUpdateInfo

        Do

            Try

                ' A signalled exit event ends the thread; otherwise the 10 ms wait is the polling
                ' interval between drains.
                If moExitThreadEvent.WaitOne(10, True) Then
                    Exit Do
                End If

                ' The count is read under a read lock, so it can change before the dequeue below
                ' takes the write lock.
                Do While UpdateQueueCount() > 0
                    '  Dequeue events quickly to prevent locking of the provider.
                    '
                    moLockUpdates.EnterWriteLock()

                    Try
                        ' Rechecked under the write lock, because the count read a moment earlier
                        ' may no longer hold.
                        If mqueUpdates.Count = 0 Then Exit Do
                        oDequeueInfo = mqueUpdates.Dequeue()
                    Finally
                        moLockUpdates.ExitWriteLock()
                    End Try

                    If oDequeueInfo Is Nothing Then
                        Exit Do
                    End If

                    '  Fire update events.
                    '
                    With oDequeueInfo

                        Select Case .UpdateType

                            Case CUpdateInfo.enuUpdateType.enuConnectionClosed
                                ' Every case posts to the same control; delegates and arguments
                                ' are read from the item without further locking.
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelConnectionClosed)
                            Case CUpdateInfo.enuUpdateType.enuError
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelError, New Object() {.ErrorID, .ErrorCode, .ErrorMessage})
                            Case CUpdateInfo.enuUpdateType.enuAccountTimeStamp
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelUpdateAccountTime, New Object() {.TimeStamp})
                            Case CUpdateInfo.enuUpdateType.enuAccountValue
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelUpdateAccountValue, New Object() {.AccountValueKey, .AccountValue, .Currency, .AccountName})
                            Case CUpdateInfo.enuUpdateType.enuAccountDownloadEnd
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelAccountDownloadEnd, New Object() {.AccountName})
                            Case CUpdateInfo.enuUpdateType.enuNextValidID
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelNextValidID, New Object() {.NextOrderID})
                            Case CUpdateInfo.enuUpdateType.enuExecDetails
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelExecDetails, New Object() {.OrderID, .Contract, .Execution})
                            Case CUpdateInfo.enuUpdateType.enuExecDetailsEnd
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelExecDetailsEnd, New Object() {.ClientID})
                            Case CUpdateInfo.enuUpdateType.enuManagedAccounts
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelManagedAccounts, New Object() {.AccountsList})
                            Case CUpdateInfo.enuUpdateType.enuOpenOrder
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelOpenOrder, New Object() {.OrderID, .Contract, .Order, .State})
                            Case CUpdateInfo.enuUpdateType.enuOpenOrderEnd
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelOpenOrderEnd)
                            Case CUpdateInfo.enuUpdateType.enuOrderStatus
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelOrderStatus, New Object() {.OrderID, .Status, .Filled, .Remaining, .AvgFillPrice, .PermID, .ParentID, .LastFillPrice, .ClientID, .WhyHeld})
                            Case CUpdateInfo.enuUpdateType.enuPortfolioUpdate
                                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelUpdatePortfolio, New Object() {.Contract, .Position, .MarketPrice, .MarketValue, .AverageCost, .UnrealizedPNL, .RealizedPNL, .AccountName})
                        End Select
                    End With
                Loop

            Catch ex As Exception
                ' Logging with True and continuing keeps the worker alive after a failed post.
                VT.LogException(ex, True)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Takes the read lock only; callers recheck under the write lock before dequeuing.
    ''' </summary>
    Private Function UpdateQueueCount() As Integer

        moLockUpdates.EnterReadLock()

        Try
            Return mqueUpdates.Count
        Finally
            moLockUpdates.ExitReadLock()
        End Try
    End Function

#End Region

End Class
