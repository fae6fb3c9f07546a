Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports MBTORDERSLib
Imports MBTQUOTELib
Imports Microsoft.Win32
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex

Partial Public Class CMBClient
    Implements ZenveLor.IBrokerClient
    Implements IDisposable

#Region "Class Members"

    Private Const REQUIRED_VERSION As String = "12.0.0.100"

    ''' <summary>
    ''' Broker name of a route that LoadRoutes treats as a default route, compared
    ''' case-insensitively. This name also triggers PlaceOrder's conversion of GTC requests to Day,
    ''' since that check compares the outgoing route against this constant only.
    ''' </summary>
    Private Const DEFAULT_MB_ROUTE_AB As String = "MBTX"
    ''' <summary>
    ''' Second broker route name that LoadRoutes flags as a default route; unlike the constant above
    ''' it takes part in no time-in-force rule.
    ''' </summary>
    Private Const DEFAULT_MB_ROUTE_C As String = "MBTR"
    ''' <summary>
    ''' Passed as the timeout argument of GetSingleQuote when InitOrderPrices fetches a quote to
    ''' price an order.
    ''' </summary>
    Private Const QUOTE_TIMEOUT As Integer = 10000
    ''' <summary>
    ''' Period handed to Threading.Timer in Connect, which reads it as milliseconds:
    ''' MonitorConnection runs at once and then every 5000 ms, that is every five seconds.
    ''' </summary>
    Private Const MONITOR_DELAY_PERIOD As Long = 5000

    ''' <summary>
    ''' In each begin/end pair the begin time is later in the day than the end time, so each window
    ''' as written runs across midnight; the forex pair spans thirty minutes and the equities pair
    ''' eight and a half hours.
    ''' </summary>
    Private Const FOREX_RECON_BEGIN As Date = #11:45:00 PM#
    Private Const FOREX_RECON_END As Date = #12:15:00 AM#
    Private Const EQUITIES_RECON_BEGIN As Date = #11:00:00 PM#
    Private Const EQUITIES_RECON_END As Date = #7:30:00 AM#

    ''' <summary>
    ''' Events of these three COM objects are wired by WithEvents and the Handles clauses in the
    ''' event region; every such handler only posts the work to the sync control instead of doing it
    ''' on the thread that raised the event.
    ''' </summary>
    Private WithEvents moMBCommManager As MBTCOMLib.MbtComMgr
    Private WithEvents moMBOrderClient As MBTORDERSLib.MbtOrderClient
    Private WithEvents moMBQuotesClient As MBTQUOTELib.MbtQuotes

    ''' <summary>
    ''' Latest connection state per server, keyed by enumServerIndex and written by OnHealthUpdate.
    ''' WaitDisconnect stops polling as soon as this list is Nothing.
    ''' </summary>
    Private mcolServerStatus As SortedList
    ''' <summary>
    ''' Platform-side mirrors of broker state. OnOrderServerLogonSucceed creates all five fresh and
    ''' TerminateGlobals sets them to Nothing, which is why most event handlers test their
    ''' collection for Nothing and drop the event while no session is loaded.
    ''' </summary>
    Private mcolAccounts As ZenveLor.IAccountCollection
    Private mcolOpenOrders As ZenveLor.IOrderCollection
    Private mcolOpenPositions As ZenveLor.IPositionCollection
    Private mcolHistPositions As ZenveLor.IPositionHistCollection
    Private mcolRoutes As ZenveLor.IRouteCollection

    ''' <summary>
    ''' Created only after a successful Connect. Its OnSavePrefs event is attached there with
    ''' AddHandler, because moMBTManager_OnSavePrefs carries no Handles clause and would otherwise
    ''' never run.
    ''' </summary>
    Private WithEvents moMBTManager As frmMBManager

    ''' <summary>
    ''' Shared platform services. moDataManager, moAnalyzeManager, moSWLiveTradeServer and
    ''' moBrokerageDB are handed to the trade plan manager in InitGlobals, moOTUtility supplies
    ''' symbol lookups, window details and connection relays, and moVendorUtils translates symbols
    ''' between platform and broker forms in both directions.
    ''' </summary>
    Private moSWLiveTradeServer As SyvaNo.CSWLiveTradeServerAPI
    Private moDataManager As ZenveLor.IDataManager
    Private moAnalyzeManager As ZenveLor.IAnalyzeManager
    Private moTradePlanManager As ZenveLor.ITradePlanManager
    Private moOTUtility As ZenveLor.IOTUtility
    Private moBrokerageDB As DAO.Database    'Trade database
    Private moNotifyManager As SyvaNo.CNotificationManager
    Private moVendorUtils As SyvaNo.CVendorUtils

    ''' <summary>
    ''' Broker name of the default route, MBTX or MBTR, saved by LoadRoutes before that route is
    ''' renamed to the platform's default route name; PlaceOrder writes it back into any order sent
    ''' on the platform default route.
    ''' </summary>
    Private msDefaultRoute As String
    ''' <summary>
    ''' True only while Disconnect runs. During that time Connect refuses to start, most COM event
    ''' forwarders drop their events, InitGlobals loads nothing, and the monitor queues
    ''' MonitorDisconnect instead of a reconnect.
    ''' </summary>
    Private mbDisconnecting As Boolean

    ''' <summary>
    ''' Set by OnAccountLoaded once every broker account reports AS_OK; cleared by Disconnect and by
    ''' OnOrderServerClose. Connect's order wait loop polls it.
    ''' </summary>
    Private mbOrdersLoggedIn As Boolean 'Connection to Order Server
    ''' <summary>
    ''' Set by OnQuotesServerLogonSucceed and cleared by OnQuotesServerClose and Disconnect;
    ''' Connect's quote wait loop polls it.
    ''' </summary>
    Private mbQuotesLoggedIn As Boolean 'Connection to Quotes Server
    ''' <summary>
    ''' Becomes True only through InitGlobals, called from Connect or MonitorReconnect; either
    ''' server's close handler and Disconnect clear it.
    ''' </summary>
    Private mbConnected As Boolean      'Connection to both Order and Quotes Server
    ''' <summary>
    ''' Reset by each Connect and then copied from the broker's default account every time an
    ''' account finishes loading.
    ''' </summary>
    Private mbPermedForForex As Boolean 'Is permed for Forex trading

    ''' <summary>
    ''' Returned by the Name property, so every notice this client sends carries this value, not the
    ''' broker name.
    ''' </summary>
    Private msAccountName As String 'Name of the account to make available at instantiation time
    Private msUserID As String
    Private msPassword As String
    ''' <summary>
    ''' Seconds. Connect and CancelOrder wrap it in TimeSpan.FromSeconds, and WaitOrderComplete
    ''' compares it with elapsed seconds from a stopwatch.
    ''' </summary>
    Private mnTimeout As Integer
    Private mfMaxLeverage As Single
    Private msForexSpotCode As String
    Private msForexContributor As String

#End Region

#Region " IDisposable Implementation "

    ''' <summary>
    ''' Disconnect runs first so the timer, session objects and COM objects are released while the
    ''' service references cleared below still exist; only then are those references dropped.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        'Disconnect
        Me.Disconnect()

        'Disconnect vendors
        If moVendorUtils IsNot Nothing Then moVendorUtils.Dispose()

        'Release all references
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moOTUtility = Nothing
        moNotifyManager = Nothing
        moBrokerageDB = Nothing
        moVendorUtils = Nothing
        ' With moThreadSynch cleared, every COM event forwarder and every monitor tick exits early
        ' from here on.
        moThreadSynch = Nothing

        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "IBrokerClient Implementation"

    ''' <summary>
    ''' The result is mbConnected, which ends True only when both servers logged in, routes
    ''' including a default route were loaded, and InitGlobals succeeded; on any other outcome
    ''' sError carries a reason and Disconnect has already cleaned up. A call made while another
    ''' Connect or a Disconnect is running returns False at once without touching sError.
    ''' </summary>
    Private Function Connect(ByVal sUserID As String, ByVal sPassword As String, ByVal sAccountName As String, ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, ByVal sToken As String, ByVal sTokenSecret As String, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, ByVal sForexSpotCode As String, ByVal sForexContributor As String, ByVal sPrimaryExchange As String, ByVal sDefaultCurrency As String, ByRef bUnrecoverableError As Boolean, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.Connect
        ' Static locals in an instance method are kept per instance, so this flag blocks re-entry
        ' into Connect on the same client, for example through the message pumping inside the wait
        ' loops.
        Static bConnecting As Boolean
        If bConnecting Or mbDisconnecting Then Exit Function
        bConnecting = True

        ' The Finally below clears bConnecting on every exit path, including the early Exit
        ' Function and the Return of the nested call; an earlier session's COM objects, if any,
        ' are torn down first so each attempt starts from newly created objects.
        Try
            'Terminate any existing connection
            If moMBCommManager IsNot Nothing Then Disconnect()

            msAccountName = sAccountName 'sAccountName may be given for the Broker Manager Portfolio Loader
            msUserID = sUserID
            msPassword = sPassword
            mnTimeout = nTimeout
            mfMaxLeverage = fMaxLeverage
            msForexSpotCode = sForexSpotCode
            msForexContributor = sForexContributor
            ' Reset here and set again from the default account in OnAccountLoaded, so a value
            ' from a previous session never carries over.
            mbPermedForForex = False

            'Create all MB Desktop objects
            If Not InitMBObjects(sError) Then
                ' Disconnect releases whatever InitMBObjects managed to create before failing;
                ' sError keeps the text left by that call.
                Disconnect()
                Connect = False
                Exit Function
            End If
            ' When a previous instance is detected for this user, Connect is called again with the
            ' same settings, empty tokens and a literal False for bUnrecoverableError, and that
            ' call's result is returned directly.
            If moMBCommManager.IsPreviousInstanceDetected(msUserID) Then
                Return Connect(sUserID, sPassword, sAccountName, sHost, nPort, nClientID, "", "", nTimeout, fMaxLeverage, sForexSpotCode, sForexContributor, sPrimaryExchange, sDefaultCurrency, False, sError)
            End If

            'Reset any currently displayed positions... they will be refreshed when we login.
            moOTUtility.ResetOpenPositions()

            'Login
            If moMBCommManager.DoLogin(1027, msUserID, msPassword, "") Then
                ' After the login is accepted, the two waits pump messages so the queued logon and
                ' account events can set the flags. Quotes are awaited first, then orders, each
                ' for up to mnTimeout seconds, so a timeout of 30 can block the call for about 60
                ' seconds. A timeout is not treated as an error here; the flag checks below decide
                ' the outcome.
                ZenveLor.modMain.goProcess.ProcessMajor = ZenveLor.modLocalize.TL("Connecting to '%1'", Broker)
                SyvaNo.CLogUtils.LogIt(String.Format("Connecting to '{0}'", Broker), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                WaitQuoteServerConnect(TimeSpan.FromSeconds(mnTimeout))
                WaitOrderServerConnect(TimeSpan.FromSeconds(mnTimeout))
            Else
                ' Set only when DoLogin returns False. Both flags then stay False, and because
                ' sError is no longer empty the timeout texts further down do not replace it.
                sError = TL("Login failure, invalid User ID and/or Password given or connection could not be established.")
            End If

            ' Routes were loaded during the order-server logon and accounts during the
            ' account-load events, so this is the first point where both can be checked.
            If mbQuotesLoggedIn And mbOrdersLoggedIn Then
                If mcolRoutes Is Nothing OrElse mcolRoutes.NumRoutes = 0 Then
                    ' Covers both a collection never created, because the order logon event never
                    ' ran, and a logon that produced no routes.
                    sError = TL("Account failure, no routes could be loaded for your account please contact MB Trading.")
                ElseIf mcolRoutes.DefaultRoute Is Nothing Then
                    ' A default route exists only when LoadRoutes found a route named MBTX or
                    ' MBTR, so an account lacking both fails here even if other routes loaded.
                    sError = TL("Account failure, no default route (MBTX, MBTR) could be loaded for your account please contact MB Trading.")
                Else
                    ' InitGlobals checks both flags and mbDisconnecting again; its result becomes
                    ' the connection state.
                    mbConnected = InitGlobals(sError)
                End If
            End If

            If Not mbConnected Then
                ' A specific message set earlier always wins. Otherwise the quotes side is blamed
                ' when its flag is False and the order side in every other case; for example,
                ' quotes logged in but one account never reaching AS_OK gives the order-server
                ' timeout text.
                If sError Is Nothing OrElse sError.Length = 0 Then
                    If Not mbQuotesLoggedIn Then
                        sError = TL("Connection timed out connecting to MB Trading quotes server.")
                    Else
                        sError = TL("Connection timed out connecting to MB Trading order server.")
                    End If
                End If
                ' Cleanup on failure, so a failed Connect leaves no live COM objects, collections
                ' or session objects behind.
                Disconnect()
            Else
                ' Only a fully connected session gets the manager form and the monitor timer; a
                ' failed Connect has neither, so the Show methods do nothing.
                moMBTManager = New frmMBManager
                AddHandler moMBTManager.OnSavePrefs, AddressOf moMBTManager_OnSavePrefs

                'Start Monitor thread to check connection
                moTimerMonitor = New Threading.Timer(AddressOf MonitorConnection, Nothing, 0L, MONITOR_DELAY_PERIOD)
            End If
        Finally
            ' Runs on every path out of the Try, so a failed or nested attempt never leaves
            ' Connect locked.
            bConnecting = False
        End Try

        Return mbConnected
    End Function

    ''' <summary>
    ''' Tears down in a fixed order: the flags first, so waits and event handlers see the session as
    ''' gone; then the monitor timer, so it cannot queue a reconnect; then the session objects; then
    ''' the COM objects; and finally a disconnect notice. The Static lExit guard makes a nested call
    ''' during teardown return False at once.
    ''' </summary>
    Private Function Disconnect() As Boolean Implements ZenveLor.IBrokerClient.Disconnect
        Static lExit As Boolean
        If lExit Then Exit Function
        lExit = True

        ' Held True for the whole teardown and reset in the Finally, so a new Connect is allowed
        ' again afterwards.
        mbDisconnecting = True

        Try
            mbConnected = False
            mbOrdersLoggedIn = False
            mbQuotesLoggedIn = False

            'Closing monitor thread
            If moTimerMonitor IsNot Nothing Then
                moTimerMonitor.Dispose()
                moTimerMonitor = Nothing
            End If

            'Kill the main global object
            TerminateGlobals()

            TerminateMBObjects()
            If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyBrokerEvent(Broker, Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuDisconnect, True, False)
            ' Reached only when no step threw; an exception still runs the Finally and then
            ' propagates to the caller.
            Disconnect = True
        Finally
            lExit = False
            mbDisconnecting = False
        End Try
    End Function

    ''' <summary>
    ''' Hides the form instead of closing it, so the same form can be shown again by the Show
    ''' methods until a new successful Connect creates another one.
    ''' </summary>
    Private Sub CloseManagers() Implements ZenveLor.IBrokerClient.CloseManagers
        If moMBTManager IsNot Nothing Then moMBTManager.Hide()
    End Sub

    ''' <summary>
    ''' Restores the manager form if it is minimized, asks moOTUtility for the main window details,
    ''' shows the form with those details and the current mode, and brings it to the front. Before a
    ''' successful Connect the form is Nothing and nothing happens. The three Show methods below run
    ''' the same steps.
    ''' </summary>
    Private Sub ShowAccountInfo() Implements ZenveLor.IBrokerClient.ShowAccountInfo
        Dim oWindowInfo As ZenveLor.IWindowInfo

        If moMBTManager IsNot Nothing Then
            moMBTManager.WindowState = FormWindowState.Normal
            ' oWindowInfo is declared without a value and handed straight to MainWindowDetails
            ' before ShowManager reads it.
            moOTUtility.MainWindowDetails(oWindowInfo)
            moMBTManager.ShowManager(moOTUtility.Mode, oWindowInfo)
            moMBTManager.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Same steps as ShowAccountInfo; nothing specific to positions is passed to the form.
    ''' </summary>
    Private Sub ShowPositionInfo() Implements ZenveLor.IBrokerClient.ShowPositionInfo
        Dim oWindowInfo As ZenveLor.IWindowInfo

        If moMBTManager IsNot Nothing Then
            moMBTManager.WindowState = FormWindowState.Normal
            moOTUtility.MainWindowDetails(oWindowInfo)
            moMBTManager.ShowManager(moOTUtility.Mode, oWindowInfo)
            moMBTManager.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Same steps as ShowAccountInfo; nothing specific to orders is passed to the form.
    ''' </summary>
    Private Sub ShowOrderInfo() Implements ZenveLor.IBrokerClient.ShowOrderInfo
        Dim oWindowInfo As ZenveLor.IWindowInfo

        If moMBTManager IsNot Nothing Then
            moMBTManager.WindowState = FormWindowState.Normal
            moOTUtility.MainWindowDetails(oWindowInfo)
            moMBTManager.ShowManager(moOTUtility.Mode, oWindowInfo)
            moMBTManager.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Same steps as ShowAccountInfo; nothing specific to notifications is passed to the form.
    ''' </summary>
    Private Sub ShowNotifications() Implements ZenveLor.IBrokerClient.ShowNotifications
        Dim oWindowInfo As ZenveLor.IWindowInfo

        If moMBTManager IsNot Nothing Then
            moMBTManager.WindowState = FormWindowState.Normal
            moOTUtility.MainWindowDetails(oWindowInfo)
            moMBTManager.ShowManager(moOTUtility.Mode, oWindowInfo)
            moMBTManager.BringToFront()
        End If
    End Sub

    Private Function EditSettings() As Boolean Implements ZenveLor.IBrokerClient.EditSettings
        'No settings to edit.
        Return False
    End Function

    ''' <summary>
    ''' Builds a fresh COrderSupport describing what the platform may offer for this broker: one
    ''' entry per loaded account, the names of the loaded routes, the four order actions, and for
    ''' each symbol type and order type the allowed time-in-force values. Nothing here queries the
    ''' broker, so a call before login gives an object with no accounts and a route list of Nothing.
    ''' </summary>
    Private Function OrderSupport() As ZenveLor.IOrderSupport Implements ZenveLor.IBrokerClient.OrderSupport
        Dim asRouteSupport() As String = Nothing
        Dim oAccount As ZenveLor.IAccount = Nothing
        Dim alOrderActionSupport() As ZenveLor.IOrder.enuOrderAction
        Dim oOrderSupport As ZenveLor.IOrderSupport
        Dim sRouteSupport As ZenveLor.IRoute
        Dim lCurRoute As Integer

        ' Single-entry route list used for the option rows at the end, so those option order types
        ' are offered only on the route named Default.
        Dim asEmpty(0) As String
        asEmpty(0) = "Default"

        'Create a collection of routes and order types and what TIF types are supported.
        oOrderSupport = New VelnoMex.COrderSupport(Me.Broker)
        With oOrderSupport
            'Add in account info
            If mcolAccounts IsNot Nothing Then
                For Each oAccount In mcolAccounts.Accounts
                    ' The last argument is the summed value of the account's open positions from
                    ' AllPositionsValue; margin, equity and buying power are read from the
                    ' platform account as last updated by the balance events.
                    .AddAccountSupport(oAccount.AccountName, oAccount.Margin, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.CurrentEquity, Me.AllPositionsValue(oAccount.AccountName))
                Next
            End If

            'Create the route list 
            If mcolRoutes IsNot Nothing Then
                ' The array grows by one slot per route with ReDim Preserve, so three routes end
                ' up at indices 0 to 2. Default routes already carry the platform's default route
                ' name here, because LoadRoutes renamed them.
                lCurRoute = 0
                For Each sRouteSupport In mcolRoutes.Routes()
                    ReDim Preserve asRouteSupport(lCurRoute)
                    asRouteSupport(lCurRoute) = sRouteSupport.Name
                    lCurRoute += 1
                Next
            End If

            ' The same platform default route name that LoadRoutes gave to the MBTX or MBTR route,
            ' so the default shown to the user matches an entry of the route list.
            .DefaultRoute = VelnoMex.COrderUtils.DefaultRoute

            ' Buy, sell, sell short and cover are offered for every symbol type and order type
            ' registered below.
            ReDim alOrderActionSupport(3)
            alOrderActionSupport(0) = ZenveLor.IOrder.enuOrderAction.enuBuy
            alOrderActionSupport(1) = ZenveLor.IOrder.enuOrderAction.enuSell
            alOrderActionSupport(2) = ZenveLor.IOrder.enuOrderAction.enuSellShort
            alOrderActionSupport(3) = ZenveLor.IOrder.enuOrderAction.enuCover

            ' Rows with enuNoOrder allow only DayPlus, for stock, fund, future, option and forex
            ' alike.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuNoOrder, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFund, ZenveLor.IOrder.enuOrderType.enuNoOrder, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuNoOrder, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuNoOrder, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeForex, ZenveLor.IOrder.enuOrderType.enuNoOrder, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, False)

            ' Limit orders: forex allows only DayPlus or None, stocks add Day and GTC, and futures
            ' take Day, GTC or None but not DayPlus.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeForex, ZenveLor.IOrder.enuOrderType.enuLimit, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuLimit, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuDayPlus, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuLimit, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)

            ' Stop-market is registered only for stocks and futures, both with Day, GTC or None.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuStopMarket, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuStopMarket, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)

            ' Market orders cover forex, index, stock, fund, future and option; forex is the only
            ' one limited to DayPlus or None, the rest take Day, GTC or None.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeForex, ZenveLor.IOrder.enuOrderType.enuMarket, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeIndex, ZenveLor.IOrder.enuOrderType.enuMarket, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuMarket, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFund, ZenveLor.IOrder.enuOrderType.enuMarket, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuMarket, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuMarket, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)

            ' Stop-limit adds funds and options to the stock and future rows, all with Day, GTC or
            ' None.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuStopLimit, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFund, ZenveLor.IOrder.enuOrderType.enuStopLimit, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuStopLimit, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuStopLimit, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)

            ' Trailing stops accept Day only, whatever the symbol type.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuTrailingStop, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFund, ZenveLor.IOrder.enuOrderType.enuTrailingStop, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuTrailingStop, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuTrailingStop, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay}, False)

            ' Limit-stop and, below, reserve peg follow the limit pattern: forex DayPlus or None,
            ' stocks Day, GTC, DayPlus or None, futures without DayPlus.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeForex, ZenveLor.IOrder.enuOrderType.enuLimitStop, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuLimitStop, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuDayPlus, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuLimitStop, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)

            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeForex, ZenveLor.IOrder.enuOrderType.enuReservePEG, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDayPlus, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuReservePEG, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuDayPlus, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuReservePEG, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, True)

            ' Limit-trail is registered for stocks and futures with the full route list; options
            ' get it further down on the Default route only.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.IOrder.enuOrderType.enuLimitTrail, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuDayPlus, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeFuture, ZenveLor.IOrder.enuOrderType.enuLimitTrail, alOrderActionSupport, asRouteSupport, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC, ZenveLor.IOrder.enuTimeInForce.enuNone}, False)

            'Options use the default route only
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuMarket, alOrderActionSupport, asEmpty, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, True)
            ' From here on, options get limit, reserve peg, limit-stop, limit-trail and stop-trail
            ' on the Default route with Day or DayPlus. The market row just above repeats the
            ' option market registration made earlier with the full route list; how a repeated
            ' symbol and order type pair is treated is decided inside COrderSupport.
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuLimit, alOrderActionSupport, asEmpty, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuReservePEG, alOrderActionSupport, asEmpty, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuLimitStop, alOrderActionSupport, asEmpty, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, True)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuLimitTrail, alOrderActionSupport, asEmpty, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, False)
            .AddOrderTypeSupport(ZenveLor.enuSymbolType.enuSymbolTypeOption, ZenveLor.IOrder.enuOrderType.enuStopTrail, alOrderActionSupport, asEmpty, New ZenveLor.IOrder.enuTimeInForce() {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuDayPlus}, False)

            ' Leverage is the value passed to Connect; all-or-none is never offered.
            .MaxLeverage = mfMaxLeverage
            .AllorNone = False

            Return oOrderSupport
        End With
    End Function

    ''' <summary>
    ''' Cancels each open order for the exact symbol, country, exchange and type whose state is at
    ''' or below enuOrderLive in the enum's order. CancelOrder blocks until each order leaves the
    ''' open collection, so cancels run one after another; the first failure returns False with its
    ''' reason in sError, and orders cancelled before it stay cancelled. No matching orders gives
    ''' True.
    ''' </summary>
    Private Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrders
        Dim oOrder As ZenveLor.IOrder
        Dim bReturn As Boolean

        bReturn = True
        For Each oOrder In mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            If oOrder.OrderEvent <= ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then
                bReturn = bReturn And CancelOrder(oOrder.OrderNumber, sError)
                If Not bReturn Then Return False
            End If
        Next

        Return bReturn
    End Function

    ''' <summary>
    ''' Same as the overload above, but matched only by account, symbol and country, so orders for
    ''' that symbol on any exchange or of any type are cancelled.
    ''' </summary>
    Private Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrders
        Dim oOrder As ZenveLor.IOrder
        Dim bReturn As Boolean

        bReturn = True
        For Each oOrder In mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry)
            If oOrder.OrderEvent <= ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then
                bReturn = bReturn And CancelOrder(oOrder.OrderNumber, sError)
                If Not bReturn Then Return False
            End If
        Next

        Return bReturn
    End Function

    ''' <summary>
    ''' Matched by underlyer, so option orders on the symbol are included, and orders in the
    ''' enuOrderExpired state are cancelled as well as those at or below live.
    ''' </summary>
    Private Function CancelOrdersByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrdersByUnderlyer
        Dim oOrder As ZenveLor.IOrder
        Dim bReturn As Boolean

        bReturn = True
        For Each oOrder In mcolOpenOrders.OrdersByUnderlyer(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            If oOrder.OrderEvent <= ZenveLor.IOrder.enuOrderEvent.enuOrderLive OrElse oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExpired Then
                bReturn = bReturn And CancelOrder(oOrder.OrderNumber, sError)
                If Not bReturn Then Return False
            End If
        Next

        Return bReturn
    End Function

    ''' <summary>
    ''' Every cancellable open order in the account, one after another, stopping at the first
    ''' failure.
    ''' </summary>
    Private Function CancelAllOrdersInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelAllOrdersInAccount
        Dim oOrder As ZenveLor.IOrder
        Dim bReturn As Boolean

        bReturn = True
        For Each oOrder In mcolOpenOrders.OrdersByAccount(sAccountName)
            If oOrder.OrderEvent <= ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then
                bReturn = bReturn And CancelOrder(oOrder.OrderNumber, sError)
                If Not bReturn Then Return False
            End If
        Next

        Return bReturn
    End Function

    ''' <summary>
    ''' Sends the cancel and then waits in WaitForOrderCancellation until OnRemove takes the order
    ''' out of mcolOpenOrders or mnTimeout seconds pass. The Boolean from the broker's Cancel call
    ''' is discarded; success means only that the order disappeared from the collection in time.
    ''' </summary>
    Private Function CancelOrder(ByVal sOrderNumber As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrder
        Dim oOrder As ZenveLor.IOrder
        Dim bSuccess As Boolean

        'Check execution log for this order
        If mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            oOrder = mcolOpenOrders.Order(sOrderNumber)

            'Cancel the order
            SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: MB Trading cancelling order (Order Number: {2}).", oOrder.Symbol, oOrder.Exchange, sOrderNumber), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            ' sError is handed to the broker call, so a broker-side message may already be in it
            ' when the timeout branch checks it below.
            Call Me.moMBOrderClient.Cancel(sOrderNumber, sError)

            bSuccess = WaitForOrderCancellation(sOrderNumber, TimeSpan.FromSeconds(mnTimeout))
            If bSuccess Then
                SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: MB Trading order cancelled (Order Number: {2}).", oOrder.Symbol, oOrder.Exchange, sOrderNumber), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
            Else
                ' A message from the broker is kept; the generic timeout text is used only when
                ' sError is still Nothing or empty.
                If sError Is Nothing OrElse sError.Length <= 0 Then
                    sError = TL("Attempting to cancel order#: '%1' has timed out.  Please try again later.", sOrderNumber)
                End If

                SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: MB Trading order cancellation failed (Order Number: {2}, Reason: {3}).", oOrder.Symbol, oOrder.Exchange, sOrderNumber, sError), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
            End If
            ' The progress caption is cleared whether the cancel succeeded or timed out.
            ZenveLor.modMain.goProcess.ProcessMajor = ""
            Return bSuccess
        Else
            ' An order missing from mcolOpenOrders is refused without contacting the broker, which
            ' includes orders that already finished and orders never loaded because their symbol
            ' lookup failed.
            sError = TL("The given order number '%1' does not exist!", sOrderNumber)

            SyvaNo.CLogUtils.LogIt(String.Format("MB Trading order cancellation failed (Order Number: {0}, Reason: {1}).", sOrderNumber, sError), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            Return False
        End If
    End Function

    ''' <summary>
    ''' Closes every sub-position of one account's position in an underlyer. The trade plan is
    ''' unapplied first and a failure there aborts with its message. Working orders on the underlyer
    ''' are then cancelled, but a cancel failure is only logged, through sOrderToken, and closing
    ''' goes on. Sub-positions are closed short first and the loop stops at the first failure.
    ''' </summary>
    Private Function CloseEntirePosition(ByVal sAccountName As String, ByVal sUnderlyer As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bConfirmValues As Boolean, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseEntirePosition
        Dim oPositionManager As ZenveLor.IPositionManager
        Dim sOrderToken As String
        Dim bSuccess As Boolean

        'Make sure the trade plan has been unapplied
        bSuccess = True
        If moTradePlanManager IsNot Nothing Then
            If Not moTradePlanManager.UnapplyTradePlan(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sError) Then Return False
        End If

        'Cancel all of the open orders first
        If Not CancelOrdersByUnderlyer(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sOrderToken) Then
            'Some error occurred
            SyvaNo.CLogUtils.LogIt(String.Format("{0}: Failed to cancel orders for symbol during position closure. Error: {1}", sUnderlyer, sOrderToken), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
        End If

        'Find the position manager
        If mcolAccounts.ContainsAccount(sAccountName) Then
            oPositionManager = mcolOpenPositions.Position(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType)
            If oPositionManager IsNot Nothing Then
                If oPositionManager.NumPositions > 0 Then
                    For Each oSubPosition As ZenveLor.IPosition In oPositionManager.PositionsShortFirst
                        ' Only short option legs, option type with a negative aggregate quantity,
                        ' are waited on until their order completes, so each is bought back before
                        ' the next leg's order is placed.
                        bSuccess = bSuccess AndAlso CloseSubPositionInternal(oSubPosition, oSubPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption AndAlso oSubPosition.AggregateQuantity < 0, sError)
                        If Not bSuccess Then Exit For 'A Sub-Position close failed.  Don't try to close any more.
                    Next
                Else
                    ' A manager with no sub-positions is dropped from the open positions without
                    ' placing any order.
                    mcolOpenPositions.RemovePosition(oPositionManager)
                End If
            End If
        Else
            ' The account check comes after the unapply and cancel steps, so those have already
            ' run when an unknown account is reported.
            sError = TL("The account given does not exist: '%1'", sAccountName)
            Return False
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Public entry point that never waits for the closing order to finish. An exception accepted
    ''' by the FilterNativeException filter is logged with the filter's native stack text, and the
    ''' function then ends with its default result, False; other exceptions propagate.
    ''' </summary>
    Public Function CloseSubPosition(ByVal oSubPosition As ZenveLor.IPosition, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseSubPosition
        Dim sStackTrace As String = String.Empty

        Try
            Return Me.CloseSubPositionInternal(oSubPosition, False, sError)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Closes every sub-position of every position in the account, short legs first within each
    ''' position, waiting only for short option legs. An unknown account sets sError and returns
    ''' False.
    ''' </summary>
    Private Function CloseAllPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseAllPositionsInAccount
        Dim aoPositionManagerList As Generic.List(Of ZenveLor.IPositionManager)
        Dim oPositionManager As ZenveLor.IPositionManager
        Dim bSuccess As Boolean

        If mcolAccounts.ContainsAccount(sAccountName) Then
            aoPositionManagerList = mcolOpenPositions.PositionsByAccount(sAccountName)
            bSuccess = True
            For Each oPositionManager In aoPositionManagerList
                For Each oSubPosition As ZenveLor.IPosition In oPositionManager.PositionsShortFirst()
                    bSuccess = bSuccess And CloseSubPositionInternal(oSubPosition, oSubPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption AndAlso oSubPosition.AggregateQuantity < 0, sError)
                    If Not bSuccess Then
                        Exit For
                    End If
                Next
            Next
        Else
            sError = TL("The account does not exist: '%1'", sAccountName)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Only sub-positions with a positive aggregate quantity are closed, through CloseSubPosition,
    ''' so nothing is waited on and a position without long legs is left alone. An unknown account
    ''' sets sError and returns False.
    ''' </summary>
    Private Function CloseLongPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseLongPositionsInAccount
        Dim aoPositionManagerList As Generic.List(Of ZenveLor.IPositionManager)
        Dim oPositionManager As ZenveLor.IPositionManager
        Dim bSuccess As Boolean

        If mcolAccounts.ContainsAccount(sAccountName) Then
            aoPositionManagerList = mcolOpenPositions.PositionsByAccount(sAccountName)
            bSuccess = True
            For Each oPositionManager In aoPositionManagerList
                For Each oSubPosition As ZenveLor.IPosition In oPositionManager.Positions()
                    If oSubPosition.AggregateQuantity > 0 Then
                        bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                        If Not bSuccess Then
                            Exit For
                        End If
                    End If
                Next
            Next
        Else
            sError = TL("The account does not exist: '%1'", sAccountName)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Mirror of the long-side method for sub-positions with a negative aggregate quantity, again
    ''' without waiting for completion.
    ''' </summary>
    Private Function CloseShortPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseShortPositionsInAccount
        Dim aoPositionManagerList As Generic.List(Of ZenveLor.IPositionManager)
        Dim oPositionManager As ZenveLor.IPositionManager
        Dim bSuccess As Boolean

        If mcolAccounts.ContainsAccount(sAccountName) Then
            aoPositionManagerList = mcolOpenPositions.PositionsByAccount(sAccountName)
            bSuccess = True
            For Each oPositionManager In aoPositionManagerList
                For Each oSubPosition As ZenveLor.IPosition In oPositionManager.Positions()
                    If oSubPosition.AggregateQuantity < 0 Then
                        bSuccess = bSuccess And CloseSubPosition(oSubPosition, sError)
                        If Not bSuccess Then
                            Exit For
                        End If
                    End If
                Next
            Next
        Else
            sError = TL("The account does not exist: '%1'", sAccountName)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Covers every account's positions, short legs first within each position; it needs no account
    ''' check and returns True when there are no positions.
    ''' </summary>
    Private Function CloseAllPositions(ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseAllPositions
        Dim bSuccess As Boolean

        bSuccess = True
        For Each oPositionManager As ZenveLor.IPositionManager In mcolOpenPositions.Positions()
            For Each oSubPosition As ZenveLor.IPosition In oPositionManager.PositionsShortFirst()
                bSuccess = bSuccess And CloseSubPositionInternal(oSubPosition, oSubPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption AndAlso oSubPosition.AggregateQuantity < 0, sError)
                If Not bSuccess Then
                    Exit For
                End If
            Next
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' Unsupported by this broker; always fails with a fixed message.
    ''' </summary>
    Private Function AddAccount(ByVal sAccountNumber As String, ByVal sAccountName As String, ByVal dCash As Double, ByRef oCommissions As ZenveLor.ICommissions, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, ByVal dDate As Date, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.AddAccount
        sError = TL("Adding an account is not supported in MB Trading")
        Return False
    End Function

    ''' <summary>
    ''' Unsupported by this broker; always fails with a fixed message.
    ''' </summary>
    Private Function ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ResetAccount
        sError = TL("Resetting an account is not supported in MB Trading!")
        Return False
    End Function

    ''' <summary>
    ''' Makes the named account the default both at the broker and in mcolAccounts. The broker
    ''' account is found by account number; False is returned when the name is unknown, the broker
    ''' has no such account, or the local collection refuses, and in that last case the broker
    ''' default has already been changed. The broker-side change can also raise
    ''' OnDefaultAccountChanged, which updates the local flags again.
    ''' </summary>
    Private Function SetDefaultAccount(ByVal sAccountName As String) As Boolean Implements ZenveLor.IBrokerClient.SetDefaultAccount
        Dim oAccount As ZenveLor.IAccount
        Dim oMBAccount As MBTORDERSLib.MbtAccount

        If mcolAccounts.ContainsAccount(sAccountName) Then
            oAccount = mcolAccounts.Account(sAccountName)

            oMBAccount = Me.moMBOrderClient.Accounts.FindBySemiDelimited(oAccount.AccountNumber)
            If oMBAccount IsNot Nothing Then
                moMBOrderClient.Accounts.DefaultAccount = oMBAccount
                If mcolAccounts.SetDefaultAccount(sAccountName) Then
                    Return True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Always returns False with a fixed message; the Try only guards that assignment.
    ''' </summary>
    Public Function DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.DeleteAccount
        Dim sStackTrace As String = String.Empty

        Try
            sError = TL("Account deletion is not supported in MB Trading.")
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Always returns False with a fixed message; the Try only guards that assignment.
    ''' </summary>
    Public Function DeleteAllAccounts(ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.DeleteAllAccounts
        Dim sStackTrace As String = String.Empty

        Try
            sError = TL("Account deletion is not supported in MB Trading.")
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Translates one platform order into a broker Submit call: validation, symbol lookup through
    ''' moOTUtility, type and permission checks against the broker account, price setup in
    ''' InitOrderPrices, route and time-in-force checks, and finally Submit, whose result is
    ''' returned. A refusal puts its reason in sOrderToken, except for a missing symbol, route or
    ''' account name and an unknown account or route, which return False and leave sOrderToken as it
    ''' was.
    ''' </summary>
    Private Function PlaceOrder(ByVal oOrderDetails As ZenveLor.CTypePlaceOrderDetails, ByRef sOrderToken As String, ByRef aoOrdersToSubmit As Generic.List(Of ZenveLor.ITradePlanOrder)) As Boolean Implements ZenveLor.IBrokerClient.PlaceOrder
        Dim oAccount As MBTORDERSLib.MbtAccount
        Dim oMBRoute As ZenveLor.IRoute
        Dim oSymbolDef As ZenveLor.INSSymbol = Nothing
        Dim sBrokerSymbol As String
        Dim sNirvSymbol As String
        Dim sMBSymbol As String
        Dim sExchange As String
        Dim nExpirationYear As Integer = 0
        Dim nExpirationMonth As Integer = 0
        Dim dStrikePrice As Double = 0.0
        Dim dEntryPrice As Double
        Dim dExitPrice As Double
        Dim dPriceOther2 As Double
        Dim nMBSide As Integer
        Dim nMBTIF As Integer
        Dim nMBOrdType As Integer
        Dim nMBVolType As Integer
        Dim dTime As Date

        'Validate order details
        If oOrderDetails.sSymbol Is Nothing OrElse oOrderDetails.sSymbol.Length = 0 Then Return False
        ' An empty route or account name passes these tests; only Nothing is refused here, and an
        ' empty name then fails the lookups further down.
        If oOrderDetails.sOrderRoute Is Nothing Then Return False
        If oOrderDetails.sAccountName Is Nothing Then Return False

        'Get platform symbol and symbol type
        sNirvSymbol = oOrderDetails.sSymbol
        ' For an option the type is forced to option and the underlying symbol is used for the
        ' lookup, so oSymbolDef describes the underlyer rather than the contract.
        If Not oOrderDetails.OptionContract Is Nothing Then
            oOrderDetails.nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption
            sNirvSymbol = oOrderDetails.OptionContract.UnderlyingSymbol
        End If
        moOTUtility.GetSymbolInfo(sNirvSymbol, Me.Country, oSymbolDef)
        ' The N/A exchange only fills the log line; a missing symbol definition ends in the final
        ' Else branch with its own message.
        sExchange = If(oSymbolDef Is Nothing, "N/A", oSymbolDef.Exchange)
        SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: MB Trading Place Order (Order Type: {2}).", oOrderDetails.sSymbol, sExchange, VelnoMex.COrderUtils.OrderTypeToString(oOrderDetails.nOrderType)), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

        If Not oSymbolDef Is Nothing Then
            ' An unspecified type is taken from the symbol definition; a type given by the caller
            ' is kept even when it differs.
            If oOrderDetails.nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeInvalid Then
                oOrderDetails.nSymbolType = oSymbolDef.SymbolType
            End If

            ' Accepted types are stock, fund, future, option, forex and forex base; any other
            ' type, such as index, is refused with a message.
            If (oOrderDetails.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeStock) And (oOrderDetails.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeFund) And (oOrderDetails.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeFuture) And (oOrderDetails.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeOption) And (oOrderDetails.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeForex) And (oOrderDetails.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeForexBase) And (oOrderDetails.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeOption) Then
                sOrderToken = TL("The symbol type for symbol '%1' is not supported by MB Trading.", oOrderDetails.sSymbol)
                Return False
            End If

            'Bail if the account or route could not be found
            If mcolAccounts.ContainsAccount(oOrderDetails.sAccountName) = False Or mcolRoutes.ContainsRoute(oOrderDetails.sOrderRoute) = False Then
                ' An unknown account or route fails without any message in sOrderToken.
                Return False
            End If

            'Get needed objects for order entry
            oAccount = Me.moMBOrderClient.Accounts.FindBySemiDelimited(mcolAccounts.Account(oOrderDetails.sAccountName).AccountNumber)

            'Handle option
            If oOrderDetails.OptionContract Is Nothing Then
                ' Non-option orders send the translated vendor symbol. Options send the translated
                ' contract symbol and pass expiry month, year and strike to Submit separately; for
                ' other orders those three stay at zero.
                sMBSymbol = Me.moVendorUtils.VendorSymbol(oSymbolDef.Symbol, oSymbolDef.Country, oSymbolDef.Exchange, oSymbolDef.SymbolType, CMBUtils.FuturesTranslationID, CMBUtils.IndexTranslationID, "")
                sBrokerSymbol = sMBSymbol
            Else
                sMBSymbol = Me.moVendorUtils.VendorSymbol(oOrderDetails.OptionContract.Symbol, oSymbolDef.Country, oSymbolDef.Exchange, ZenveLor.enuSymbolType.enuSymbolTypeOption, CMBUtils.FuturesTranslationID, CMBUtils.IndexTranslationID, "")
                sBrokerSymbol = sNirvSymbol
                nExpirationMonth = oOrderDetails.OptionContract.ExpirationDate.Month
                nExpirationYear = oOrderDetails.OptionContract.ExpirationDate.Year
                dStrikePrice = oOrderDetails.OptionContract.StrikePrice
            End If

            'Is this a FX contract?
            If ((oSymbolDef.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex) Or (oSymbolDef.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForexBase)) AndAlso InStr(sMBSymbol, "/", CompareMethod.Text) = 0 Then
                ' Forex symbols must come back from translation containing a slash, as in EUR/USD;
                ' a form such as EURUSD is refused here, before any permission check.
                sOrderToken = TL("The given Forex symbol '%1' is not supported by MB Trading.", sMBSymbol)
                Return False
            End If

            'Make sure that the account is permed to trade the given asset class
            If ((oSymbolDef.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock) Or (oSymbolDef.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFund)) And oAccount.PermedForEquities = False Then
                ' The permission checks read the looked-up symbol's type, not the order's, so an
                ' option order whose underlyer is a stock is tested against the equities
                ' permission.
                sOrderToken = TL("You cannot trade equities with this account ('%1') please use a different account.", oAccount.Account)
                Return False
            End If

            ' Futures and options share the futures permission flag.
            If ((oSymbolDef.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture) Or (oSymbolDef.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption)) And oAccount.PermedForFutures = False Then
                sOrderToken = TL("You cannot trade futures with this account ('%1') please use a different account.", oAccount.Account)
                Return False
            End If

            ' Forex and forex base both need the account's forex permission.
            If ((oSymbolDef.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex) Or (oSymbolDef.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForexBase)) And oAccount.PermedForForex = False Then
                sOrderToken = TL("You cannot trade the forex with this account ('%1') please use a different account.", oAccount.Account)
                Return False
            End If

            'Calculate prices for different order types
            If Not InitOrderPrices(oOrderDetails.nOrderAction, oOrderDetails.nOrderType, sMBSymbol, oSymbolDef.SymbolType, oOrderDetails.dLimitPrice, oOrderDetails.dTrailOffset, oOrderDetails.dLastPrice, dEntryPrice, oOrderDetails.dStopPrice, dExitPrice, dPriceOther2) Then
                ' dStopPrice is passed by reference straight from the order details; dEntryPrice,
                ' dExitPrice and dPriceOther2 come back from InitOrderPrices and go to Submit. A
                ' limit type with a zero or negative limit price fails here.
                sOrderToken = TL("Invalid order price(s) given or obtained for order.")
                Return False
            End If

            ' The route is looked up by its platform name, which for default routes is the name
            ' given in LoadRoutes.
            oMBRoute = mcolRoutes.Route(oOrderDetails.sOrderRoute)

            'If this is a default route replace it with the MB route name
            If oMBRoute.DefaultRoute = True Then
                ' Swaps the platform default route name for the broker name saved in
                ' msDefaultRoute; oOrderDetails is changed in place, so the caller's object
                ' carries the broker route name afterwards.
                oOrderDetails.sOrderRoute = msDefaultRoute
            End If

            'MBTX route only supports DAY orders
            'Convert GTC requests to DAY
            If StrComp(oOrderDetails.sOrderRoute, DEFAULT_MB_ROUTE_AB, CompareMethod.Text) = 0 And oOrderDetails.nOrderTIF = ZenveLor.IOrder.enuTimeInForce.enuGTC Then
                oOrderDetails.nOrderTIF = ZenveLor.IOrder.enuTimeInForce.enuDay
            End If

            ' The GTC-to-Day swap above runs before these checks, so a GTC request on MBTX is both
            ' checked and sent as Day. The allowed types and TIFs come from the CMBRoute objects
            ' built in LoadRoutes.
            If Not oMBRoute.IsAllowableOrderType(oOrderDetails.nOrderType) Then
                sOrderToken = TL("Route does not support given order type!")
                Return False
            End If
            If Not oMBRoute.IsAllowableTIF(oOrderDetails.nOrderTIF) Then
                sOrderToken = TL("Route does not support given order TIF!")
                Return False
            End If

            'Translate for MB Trading
            nMBSide = CMBUtils.GetMBOrderAction(oOrderDetails.nOrderAction)
            ' CMBUtils maps the platform enums to the broker's integer codes; the volume type
            ' needs no input.
            nMBTIF = CMBUtils.GetMBTimeInForce(oOrderDetails.nOrderTIF)
            nMBOrdType = CMBUtils.GetMBOrderType(oOrderDetails.nOrderType)
            nMBVolType = CMBUtils.GetMBVolumeType()

            ' Without a time trigger, dTriggerTime is cleared to the default Date value before it
            ' is sent.
            If Not oOrderDetails.bTimeTrigger Then
                oOrderDetails.dTriggerTime = Nothing
            Else
                'Translate the trigger time to UTC
                oOrderDetails.dTriggerTime = (Now.Date.AddHours(oOrderDetails.dTriggerTime.Hour).AddMinutes(oOrderDetails.dTriggerTime.Minute))
                oOrderDetails.dTriggerTime = VelnoMex.modUtilityMain.goTradePeriodMgr.TimeZoneMgr.ConvertDateToUTC(oOrderDetails.dTriggerTime, ZenveLor.enuNSTimeZone.enuTZCentral, True)
            End If

            ' Submit receives the computed prices, the broker account object, the possibly
            ' rewritten route and time in force, the option fields, and sOrderToken by reference;
            ' its Boolean result is the result of PlaceOrder.
            Return Me.moMBOrderClient.Submit(nMBSide, oOrderDetails.fQuantity, sMBSymbol, dEntryPrice, oOrderDetails.dStopPrice, nMBTIF, 10020, nMBOrdType, nMBVolType, 0, oAccount, oOrderDetails.sOrderRoute, "", dExitPrice, dPriceOther2, oOrderDetails.dTriggerTime, dTime, nExpirationMonth, nExpirationYear, dStrikePrice, "", 0, 0, 0, "", True, sOrderToken)
        Else
            'Could not find the symbol info
            sOrderToken = TL("The symbol information for '%1' could not be loaded.", oOrderDetails.sSymbol)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Changes price, type and time in force of an open order while keeping its current quantity.
    ''' The order must be in mcolOpenOrders; the symbol definition comes from the underlyer for
    ''' options, and a failed lookup returns False with sError unchanged. Prices are rebuilt by
    ''' InitOrderPrices exactly as for a new order, so a limit type still needs a positive limit
    ''' price.
    ''' </summary>
    Private Function ReplaceOrder(ByVal sOrderNumber As String, ByVal oOrderDetails As ZenveLor.CTypePlaceOrderDetails, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ReplaceOrder
        Dim oOpenOrder As ZenveLor.IOrder
        Dim oSymbolDef As ZenveLor.INSSymbol
        Dim sBrokerSymbol As String
        Dim dEntryPrice As Double
        Dim dExitPrice As Double
        Dim dPriceOther2 As Double
        Dim nMBOrdType As Integer
        Dim nMBTIF As Integer
        Dim sNirvSymbol As String
        Dim dStopPriceToSubmit As Double
        Dim bReplaced As Boolean

        'Check to see if the order number is in the open order collection
        If mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            oOpenOrder = mcolOpenOrders.Order(sOrderNumber)
        Else
            sError = TL("Order number '%1' cannot be found!", sOrderNumber)
            Return False
        End If

        'Get platform symbol and symbol type
        If Not oOrderDetails.OptionContract Is Nothing Then
            sBrokerSymbol = oOrderDetails.OptionContract.UnderlyingSymbol
            moOTUtility.GetSymbolInfo(oOrderDetails.OptionContract.UnderlyingSymbol, Me.Country, oSymbolDef)
        Else
            sBrokerSymbol = oOrderDetails.sSymbol
            moOTUtility.GetSymbolInfo(oOrderDetails.sSymbol, Me.Country, oSymbolDef)
        End If
        ' The vendor symbol is built from sSymbol and the nSymbolType given in the order details,
        ' and it is used only to fetch the quote for pricing; the replace itself refers to the
        ' order by number.
        If Not oSymbolDef Is Nothing Then

            'Get the MB symbol (with futures translations)
            sNirvSymbol = Me.moVendorUtils.VendorSymbol(oOrderDetails.sSymbol, oSymbolDef.Country, oSymbolDef.Exchange, oOrderDetails.nSymbolType, CMBUtils.FuturesTranslationID, CMBUtils.IndexTranslationID, "")

            'Calculate prices for different order types
            If Not InitOrderPrices(oOrderDetails.nOrderAction, oOrderDetails.nOrderType, sNirvSymbol, oSymbolDef.SymbolType, oOrderDetails.dLimitPrice, oOrderDetails.dTrailOffset, oOrderDetails.dLastPrice, dEntryPrice, oOrderDetails.dStopPrice, dExitPrice, dPriceOther2) Then
                sError = TL("Invalid order price(s) given or obtained for order.")
                Return False
            End If

            'Translate for DTL
            nMBTIF = CMBUtils.GetMBTimeInForce(oOrderDetails.nOrderTIF)
            nMBOrdType = CMBUtils.GetMBOrderType(oOrderDetails.nOrderType)

            'Trailing orders are repriced on the stop field with the trailing offset
            If VelnoMex.COrderUtils.IsTrailingOrder(oOrderDetails.nOrderType) Then
                ' For trailing types InitOrderPrices puts the trail offset into dExitPrice, so an
                ' offset of 0.50 goes out in the stop field as 0.50 and also in the exit price
                ' field.
                dStopPriceToSubmit = dExitPrice
            Else
                dStopPriceToSubmit = oOrderDetails.dStopPrice
            End If

            SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: MB Trading replacing order (Order Type: {2}).", oOpenOrder.Symbol, oOpenOrder.Exchange, VelnoMex.COrderUtils.OrderTypeToString(oOrderDetails.nOrderType)), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            ZenveLor.modMain.goProcess.ProcessMajor = TL("Replacing '%1' order for '%2'.", VelnoMex.COrderUtils.OrderTypeToString(oOrderDetails.nOrderType), oOrderDetails.sSymbol)

            ' The quantity comes from the open order, not from oOrderDetails, so a replace cannot
            ' resize an order; sError is handed to the broker call for its message.
            bReplaced = Me.moMBOrderClient.Replace(sOrderNumber, oOpenOrder.Quantity, 0, nMBOrdType, nMBTIF, dEntryPrice, dStopPriceToSubmit, dExitPrice, dPriceOther2, -1, 0, True, sError)

            ' The progress caption is reset after the call whatever its result.
            ZenveLor.modMain.goProcess.ProcessMajor = TL("")
            Return bReplaced
        Else
            'Could not find the symbol info
            Return False
        End If
    End Function

    ''' <summary>
    ''' The Advise and Unadvise pairs only forward to moNotifyManager under this broker's name; the
    ''' handle comes back through sHandle and must be passed to the matching Unadvise to stop the
    ''' events.
    ''' </summary>
    Private Sub AdviseBrokerEvents(ByVal oNotify As ZenveLor.IBrokerEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdviseBrokerEvents
        Me.moNotifyManager.AdviseBrokerEvents(Me.Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadviseBrokerEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadviseBrokerEvents
        Me.moNotifyManager.UnadviseBrokerEvents(Me.Broker, sHandle)
    End Sub

    Private Sub AdviseAccountEvents(ByVal oNotify As ZenveLor.IAccountEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdviseAccountEvents
        Me.moNotifyManager.AdviseAccountEvents(Me.Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadviseAccountEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadviseAccountEvents
        Me.moNotifyManager.UnadviseAccountEvents(Me.Broker, sHandle)
    End Sub

    Private Sub AdviseOrderEvents(ByVal oNotify As ZenveLor.IOrderEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdviseOrderEvents
        Me.moNotifyManager.AdviseOrderEvents(Me.Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadviseOrderEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadviseOrderEvents
        Me.moNotifyManager.UnadviseOrderEvents(Me.Broker, sHandle)
    End Sub

    Private Sub AdviseOrderNotificationEvents(ByVal oNotify As ZenveLor.IOrderNotificationEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdviseOrderNotificationEvents
        Me.moNotifyManager.AdviseOrderNotificationEvents(Me.Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadviseOrderNotificationEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadviseOrderNotificationEvents
        Me.moNotifyManager.UnadviseOrderNotificationEvents(Me.Broker, sHandle)
    End Sub

    Private Sub AdvisePositionEvents(ByVal oNotify As ZenveLor.IPositionEventsNotify, ByRef sHandle As String) Implements ZenveLor.IBrokerClient.AdvisePositionEvents
        Me.moNotifyManager.AdvisePositionEvents(Me.Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadvisePositionEvents(ByVal sHandle As String) Implements ZenveLor.IBrokerClient.UnadvisePositionEvents
        Me.moNotifyManager.UnadvisePositionEvents(Me.Broker, sHandle)
    End Sub

    ''' <summary>
    ''' No portfolio import happens for this broker.
    ''' </summary>
    Private Sub ImportPortfolio(ByVal sDBPath As String) Implements ZenveLor.IBrokerClient.ImportPortfolio

    End Sub

    ''' <summary>
    ''' Auto, real and simulation modes are accepted and every other mode is rejected.
    ''' </summary>
    Private Function SupportedMode(ByVal nMode As ZenveLor.enuMode) As Boolean Implements ZenveLor.IBrokerClient.SupportedMode
        Return (nMode = ZenveLor.enuMode.AUTO_MODE) Or (nMode = ZenveLor.enuMode.REAL_MODE) Or (nMode = ZenveLor.enuMode.SIMULATION_MODE)
    End Function

    Private Sub AddOpenNotification(ByVal oNotification As ZenveLor.IOrderNotification) Implements ZenveLor.IBrokerClient.AddOpenNotification

    End Sub

    Private Sub ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Implements ZenveLor.IBrokerClient.ClearOpenNotifications

    End Sub

    Private Function ValidateTradePlan(ByVal oTradePlan As ZenveLor.ITradePlan, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ValidateTradePlan
        'MB Trading handles all trade plans the same.
        Return True
    End Function

    Private Sub ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements ZenveLor.IBrokerClient.ProcessSymbolPortfolio

    End Sub

    Public Sub ProcessEntirePortfolio(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements ZenveLor.IBrokerClient.ProcessEntirePortfolio
        Dim sStackTrace As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first open position, in any account, whose symbol, country and exchange match
    ''' case-insensitively and whose type matches. If it has active sub-positions, closing is
    ''' allowed only while the symbol's daily trade period is in session; with no matching or no
    ''' active position the result is True.
    ''' </summary>
    Private Function SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.SafeToClosePosition
        Dim bOpenPos As Boolean
        Dim oPositionManager As ZenveLor.IPositionManager
        Dim oTradePeriod As ZenveLor.INSTradePeriodPC

        For Each oPositionManager In mcolOpenPositions.Positions()
            With oPositionManager
                If (StrComp(.Symbol, sSymbol, CompareMethod.Text) = 0) And (StrComp(.Country, sCountry, CompareMethod.Text) = 0) And (StrComp(.Exchange, sExchange, CompareMethod.Text) = 0) And (.SymbolType = nSymbolType) Then
                    bOpenPos = (.NumActive() > 0)
                    Exit For
                End If
            End With
        Next

        'We can only trade futures during regular trading hours.
        If bOpenPos = True Then
            ' The period is fetched for the symbol with daily periodicity in the system time zone,
            ' and InSession is asked about the current local time.
            oTradePeriod = VelnoMex.modUtilityMain.goTradePeriodMgr.GetReference(sSymbol, sCountry, sExchange, ZenveLor.enuPeriodicity.enuPeriodDaily, 1, ZenveLor.enuNSTimeZone.enuTZSystem, Nothing)

            If oTradePeriod.InSession(Date.Now) = False Then
                sError = TL("You cannot close a position outside of regular trading hours." & vbCrLf & "MB Trading does not have Market GTC support.")
                Return False
            End If
        End If

        Return True
    End Function

    Private Function GetBrokerSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As String Implements ZenveLor.IBrokerClient.GetBrokerSymbol
        ' Uses the same futures and index translation tables as PlaceOrder, so for non-option
        ' symbols the result equals the symbol an order would be sent with.
        Return Me.moVendorUtils.VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType, CMBUtils.FuturesTranslationID, CMBUtils.IndexTranslationID, "")
    End Function

    Public Sub UpdateEquityCurve(ByVal sAccountName As String) Implements ZenveLor.IBrokerClient.UpdateEquityCurve

    End Sub

    ''' <summary>
    ''' The account name given to Connect, not the broker name; it labels every notice this client
    ''' sends.
    ''' </summary>
    Private ReadOnly Property Name() As String Implements ZenveLor.IBrokerClient.Name
        Get
            Return msAccountName
        End Get
    End Property

    Private ReadOnly Property Broker() As String Implements ZenveLor.IBrokerClient.Broker
        Get
            Return "MB Trading"
        End Get
    End Property

    Private ReadOnly Property PaperBased() As Boolean Implements ZenveLor.IBrokerClient.PaperBased
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property AllowNaked() As Boolean Implements ZenveLor.IBrokerClient.AllowNaked
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property AllowMultiLegOrders() As Boolean Implements ZenveLor.IBrokerClient.AllowMultiLegOrders
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property Connected() As Boolean Implements ZenveLor.IBrokerClient.Connected
        Get
            Return mbConnected
        End Get
    End Property

    Private ReadOnly Property DefaultAccount() As ZenveLor.IAccount Implements ZenveLor.IBrokerClient.DefaultAccount
        Get
            If mcolAccounts Is Nothing Then Return Nothing
            Return mcolAccounts.DefaultAccount()
        End Get
    End Property

    Private ReadOnly Property AccountCollection() As ZenveLor.IAccountCollection Implements ZenveLor.IBrokerClient.AccountCollection
        Get
            Return mcolAccounts
        End Get
    End Property

    Private ReadOnly Property OpenConfirmationCollection() As ZenveLor.IOrderCollection Implements ZenveLor.IBrokerClient.OpenConfirmationCollection
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property OpenOrderCollection() As ZenveLor.IOrderCollection Implements ZenveLor.IBrokerClient.OpenOrderCollection
        Get
            Return mcolOpenOrders
        End Get
    End Property

    Private ReadOnly Property HistConfirmationCollection() As ZenveLor.IOrderCollection Implements ZenveLor.IBrokerClient.HistConfirmationCollection
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property HistOrderCollection() As ZenveLor.IOrderCollection Implements ZenveLor.IBrokerClient.HistOrderCollection
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property OpenPositionCollection() As ZenveLor.IPositionCollection Implements ZenveLor.IBrokerClient.OpenPositionCollection
        Get
            Return mcolOpenPositions
        End Get
    End Property

    Private ReadOnly Property HistPositionCollection() As ZenveLor.IPositionHistCollection Implements ZenveLor.IBrokerClient.HistPositionCollection
        Get
            Return mcolHistPositions
        End Get
    End Property

    Private ReadOnly Property TradePlanManager() As ZenveLor.ITradePlanManager Implements ZenveLor.IBrokerClient.TradePlanManager
        Get
            Return moTradePlanManager
        End Get
    End Property

    ''' <summary>
    ''' Every symbol lookup and translation in this class passes this country, and WaitOrderComplete
    ''' matches orders with the same fixed value.
    ''' </summary>
    Private ReadOnly Property Country() As String Implements ZenveLor.IBrokerClient.Country
        Get
            Return "US"
        End Get
    End Property

    Private ReadOnly Property UserID() As String Implements ZenveLor.IBrokerClient.UserID
        Get
            Return msUserID
        End Get
    End Property

    Private ReadOnly Property Password() As String Implements ZenveLor.IBrokerClient.Password
        Get
            Return msPassword
        End Get
    End Property

    Private ReadOnly Property Timeout() As Integer Implements ZenveLor.IBrokerClient.Timeout
        Get
            Return mnTimeout
        End Get
    End Property

    Private ReadOnly Property Host() As String Implements ZenveLor.IBrokerClient.Host
        Get
            Return ""
        End Get
    End Property

    Private ReadOnly Property Port() As Integer Implements ZenveLor.IBrokerClient.Port
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property ClientID() As Integer Implements ZenveLor.IBrokerClient.ClientID
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property UsesSeperateHost() As Boolean Implements ZenveLor.IBrokerClient.UsesSeperateHost
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property UsesForexTranslation() As Boolean Implements ZenveLor.IBrokerClient.UsesForexTranslation
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property MaxLeverage() As Single Implements ZenveLor.IBrokerClient.MaxLeverage
        Get
            Return mfMaxLeverage
        End Get
    End Property

    Private ReadOnly Property ForexSpotCode() As String Implements ZenveLor.IBrokerClient.ForexSpotCode
        Get
            Return msForexSpotCode
        End Get
    End Property

    Private ReadOnly Property ForexContributor() As String Implements ZenveLor.IBrokerClient.ForexContributor
        Get
            Return msForexContributor
        End Get
    End Property

#End Region

#Region "MBT Event Implementation"

    'MDI_Main_ServerHealthUpdate
    Private Delegate Sub del_OnHealthUpdate(ByVal nIndex As MBTCOMLib.enumServerIndex, ByVal nState As MBTQUOTELib.enumConnectionState)
    ''' <summary>
    ''' Each forwarder below follows one pattern: the COM event and its arguments are posted with
    ''' BeginInvoke to moThreadSynch's synchronization control, and the matching handler in the next
    ''' region runs later on that control's thread. The delegate instances are created once per
    ''' client and reused for every event; when moThreadSynch is Nothing the event is dropped.
    ''' </summary>
    Private mdelOnHealthUpdate As New del_OnHealthUpdate(AddressOf OnHealthUpdate)
    ''' <summary>
    ''' Health and critical-shutdown events are forwarded even while disconnecting, so the status
    ''' list keeps updating and a shutdown request still reaches Disconnect during teardown.
    ''' </summary>
    Private Sub moMBCommManager_OnHealthUpdate(ByVal nIndex As MBTCOMLib.enumServerIndex, ByVal nState As MBTQUOTELib.enumConnectionState) Handles moMBCommManager.OnHealthUpdate
        Dim sStackTrace As String = String.Empty

        Try
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnHealthUpdate, nIndex, nState)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'mdi_Main_OnHalt - Called when DTL calls RequestCriticalShutDown
    Private Delegate Sub del_OnCriticalShutdown()
    Private mdelOnCriticalShutdown As New del_OnCriticalShutdown(AddressOf OnCriticalShutdown)
    ''' <summary>
    ''' The handler ends in Disconnect on the sync thread; if a Disconnect is already running, its
    ''' guard turns this call into a no-op.
    ''' </summary>
    Private Sub moMBCommManager_OnCriticalShutdown() Handles moMBCommManager.OnCriticalShutdown
        Dim sStackTrace As String = String.Empty

        Try
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnCriticalShutdown)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Called when quotes server succesfully establishes a connection to the quotes server.
    Private Delegate Sub del_OnQuoteServerConnect(ByVal lErrorCode As Integer)
    Private mdelOnQuoteServerConnect As New del_OnQuoteServerConnect(AddressOf OnQuotesServerConnect)
    ''' <summary>
    ''' Connect and logon events are dropped while mbDisconnecting is True, so a late login cannot
    ''' mark the session live during teardown.
    ''' </summary>
    Private Sub moMBQuotesClient_OnConnect(ByVal lErrorCode As Integer) Handles moMBQuotesClient.OnConnect
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnQuoteServerConnect, lErrorCode)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Called when the quotes server terminates connection to the server.
    Private Delegate Sub del_OnQuoteServerClose(ByVal lErrorCode As Integer)
    Private mdelOnQuoteServerClose As New del_OnQuoteServerClose(AddressOf OnQuotesServerClose)
    ''' <summary>
    ''' Close events are forwarded even during Disconnect, so their handlers still clear the flags
    ''' and send their notices.
    ''' </summary>
    Private Sub moMBQuotesClient_OnClose(ByVal lErrorCode As Integer) Handles moMBQuotesClient.OnClose
        Dim sStackTrace As String = String.Empty

        Try
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnQuoteServerClose, lErrorCode)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when the quotes server has successfully logged on and QTS_OK is about to be issued.
    Private Delegate Sub del_OnQuoteServerLogonSucceed()
    Private mdelOnQuoteServerLogonSucceed As New del_OnQuoteServerLogonSucceed(AddressOf OnQuotesServerLogonSucceed)
    ''' <summary>
    ''' This is the event that finally sets mbQuotesLoggedIn, which Connect's quote wait polls.
    ''' </summary>
    Private Sub moMBQuotesClient_OnLogonSucceed() Handles moMBQuotesClient.OnLogonSucceed
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnQuoteServerLogonSucceed)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Called when Order server succesfully establishes a connection to the Order server.
    Private Delegate Sub del_OnOrderServerConnect(ByVal lErrorCode As Integer)
    Private mdelOnOrderServerConnect As New del_OnOrderServerConnect(AddressOf OnOrderServerConnect)
    ''' <summary>
    ''' Only produces a notice; the order side counts as logged in later, once all accounts have
    ''' loaded.
    ''' </summary>
    Private Sub moMBOrderClient_OnConnect(ByVal lErrorCode As Integer) Handles moMBOrderClient.OnConnect
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnOrderServerConnect, lErrorCode)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Called when the Order server terminates connection to the server.
    Private Delegate Sub del_OnOrderServerClose(ByVal lErrorCode As Integer)
    Private mdelOnOrderServerClose As New del_OnOrderServerClose(AddressOf OnOrderServerClose)
    Private Sub moMBOrderClient_OnClose(ByVal lErrorCode As Integer) Handles moMBOrderClient.OnClose
        Dim sStackTrace As String = String.Empty

        Try
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnOrderServerClose, lErrorCode)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when the Order server has successfully logged on.
    Private Delegate Sub del_OnOrderServerLogonSucceed()
    Private mdelOnOrderServerLogonSucceed As New del_OnOrderServerLogonSucceed(AddressOf OnOrderServerLogonSucceed)
    ''' <summary>
    ''' Leads to new collections and the loading of accounts and routes on the sync thread.
    ''' </summary>
    Private Sub moMBOrderClient_OnLogonSucceed() Handles moMBOrderClient.OnLogonSucceed
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnOrderServerLogonSucceed)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when an account description is available.
    Private Delegate Sub del_OnAccountLoaded(ByVal oMBAccount As MBTORDERSLib.MbtAccount)
    Private mdelOnAccountLoaded As New del_OnAccountLoaded(AddressOf OnAccountLoaded)
    ''' <summary>
    ''' One event arrives per broker account as its load completes; together they decide
    ''' mbOrdersLoggedIn.
    ''' </summary>
    Private Sub moMBOrderClient_OnAccountLoaded(ByVal oMBAccount As MBTORDERSLib.MbtAccount) Handles moMBOrderClient.OnAccountLoaded
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnAccountLoaded, oMBAccount)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when an account's balance data is available.
    Private Delegate Sub del_OnBalanceUpdate(ByVal oMBAccount As MBTORDERSLib.MbtAccount)
    Private mdelOnBalanceUpdate As New del_OnBalanceUpdate(AddressOf OnBalanceUpdate)
    Private Sub moMBOrderClient_OnBalanceUpdate(ByVal oMBAccount As MBTORDERSLib.MbtAccount) Handles moMBOrderClient.OnBalanceUpdate
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnBalanceUpdate, oMBAccount)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when the current default account has changed (either by command, by logon or because the current account was removed).  
    Private Delegate Sub del_OnDefaultAccountChanged(ByVal oMBAccount As MBTORDERSLib.MbtAccount)
    Private mdelOnDefaultAccountChanged As New del_OnDefaultAccountChanged(AddressOf OnDefaultAccountChanged)
    Private Sub moMBOrderClient_OnDefaultAccountChanged(ByVal oMBAccount As MBTORDERSLib.MbtAccount) Handles moMBOrderClient.OnDefaultAccountChanged
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnDefaultAccountChanged, oMBAccount)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when an order is submitted.
    Private Delegate Sub del_OnSubmit(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
    ''' <summary>
    ''' Order events pass the broker's open-order object itself, and the handler reads its fields
    ''' when it runs, which may be some time after the event was raised.
    ''' </summary>
    Private mdelOnSubmit As New del_OnSubmit(AddressOf OnSubmit)
    Private Sub moMBOrderClient_OnSubmit(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder) Handles moMBOrderClient.OnSubmit
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnSubmit, oMBOpenOrder)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when an order is acknowledged.
    Private Delegate Sub del_OnAcknowledge(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
    Private mdelOnAcknowledge As New del_OnAcknowledge(AddressOf OnAcknowledge)
    Private Sub moMBOrderClient_OnAcknowledge(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder) Handles moMBOrderClient.OnAcknowledge
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnAcknowledge, oMBOpenOrder)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when an order is executed.
    Private Delegate Sub del_OnExecute(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
    Private mdelOnExecute As New del_OnAcknowledge(AddressOf OnExecute)
    Private Sub moMBOrderClient_OnExecute(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder) Handles moMBOrderClient.OnExecute
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnExecute, oMBOpenOrder)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when a replace is placed.
    '   - MBT renotifies us of an issued replace to an existing order by placing 
    '     the original order on the open order table with the new stats
    Private Delegate Sub del_OnReplacedPlaced(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
    Private mdelOnReplacePlaced As New del_OnReplacedPlaced(AddressOf OnReplacePlaced)
    Private Sub moMBOrderClient_OnReplacePlaced(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder) Handles moMBOrderClient.OnReplacePlaced
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnReplacePlaced, oMBOpenOrder)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when an Replace is rejected.
    Private Delegate Sub del_OnReplaceRejected(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
    Private mdelOnReplaceRejected As New del_OnReplaceRejected(AddressOf OnReplaceRejected)
    Private Sub moMBOrderClient_OnReplaceRejected(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder) Handles moMBOrderClient.OnReplaceRejected
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnReplaceRejected, oMBOpenOrder)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when an order is removed from the open order list.
    Private Delegate Sub del_OnRemove(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
    Private mdelOnRemove As New del_OnRemove(AddressOf OnRemove)
    Private Sub moMBOrderClient_OnRemove(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder) Handles moMBOrderClient.OnRemove
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnRemove, oMBOpenOrder)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when a history record of an order is added.
    Private Delegate Sub del_OnHistoryAdded(ByVal oMBHistOrder As MBTORDERSLib.MbtOrderHistory)
    Private mdelOnHistoryAdded As New del_OnHistoryAdded(AddressOf OnHistoryAdded)
    ''' <summary>
    ''' History records arrive for fills and rejections; their handler completes or removes the
    ''' orders that OnRemove leaves in place.
    ''' </summary>
    Private Sub moMBOrderClient_OnHistoryAdded(ByVal oMBHistOrder As MBTORDERSLib.MbtOrderHistory) Handles moMBOrderClient.OnHistoryAdded
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnHistoryAdded, oMBHistOrder)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when a position is made available.
    Private Delegate Sub del_OnPositionAdded(ByVal oMBPosition As MBTORDERSLib.MbtPosition)
    Private mdelOnPositionAdded As New del_OnPositionAdded(AddressOf OnPositionAdded)
    Private Sub moMBOrderClient_OnPositionAdded(ByVal oMBPosition As MBTORDERSLib.MbtPosition) Handles moMBOrderClient.OnPositionAdded
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnPositionAdded, oMBPosition)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

    'Raised when a position with the same account, symbol, strategy and underlier are applied to an existing position.
    Private Delegate Sub del_OnPositionUpdated(ByVal oMBPosition As MBTORDERSLib.MbtPosition)
    Private mdelOnPositionUpdated As New del_OnPositionUpdated(AddressOf OnPositionUpdated)
    Private Sub moMBOrderClient_OnPositionUpdated(ByVal oMBPosition As MBTORDERSLib.MbtPosition) Handles moMBOrderClient.OnPositionUpdated
        Dim sStackTrace As String = String.Empty

        Try
            If mbDisconnecting Then Exit Sub

            'Handle thread synchronization
            If moThreadSynch Is Nothing Then Exit Sub

            With moThreadSynch.ctlThreadSynchronization
                .BeginInvoke(mdelOnPositionUpdated, oMBPosition)
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

#End Region

#Region "MBT Event Handlers"

    '*******************************************************************************
    'NAME: OnHealthUpdate
    'DESCRIPTION: MDI_Main_ServerHealthUpdate
    'PARAMETERS: nIndex - enumServerIndex type describing the server whose connection state has changed (Quotes or Orders)
    '            nState - enumConnectionState type describing connection state which was changed
    ' 
    'SIDE EFFECTS: The received value will be written into the ServerStatus 
    '              dictionary array, where nIndex property will be the key 
    '              for the stored value. 
    Private Sub OnHealthUpdate(ByVal nIndex As MBTCOMLib.enumServerIndex, ByVal nState As MBTQUOTELib.enumConnectionState)
        ' The SortedList indexer adds the server key on its first report and overwrites it
        ' afterwards, so only the latest state per server is kept.
        Dim sStackTrace As String = String.Empty

        Try
            mcolServerStatus(nIndex) = nState

            SyvaNo.CLogUtils.LogIt("MB Trading Health Update Event (Server Index: " & nIndex.ToString & ", State: " & nState.ToString & ")", SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'MDI_Main_OnHalt
    Private Sub OnCriticalShutdown()
        Dim sStackTrace As String = String.Empty

        Try
            SyvaNo.CLogUtils.LogIt("MB Trading critical shutdown has occurred!", SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            ' Full teardown on the sync thread, including the COM objects, so the client must be
            ' connected again afterwards.
            Disconnect()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBQuotesClient.OnConnect
    Private Sub OnQuotesServerConnect(ByVal lErrorCode As Integer)
        Dim sStackTrace As String = String.Empty

        Try
            ' A nonzero error code sends no notice; the quotes flag is set only by the logon
            ' event, never here.
            If lErrorCode = 0 Then
                moNotifyManager.NotifyBrokerEvent(Me.Broker, Me.Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuQuotesConnect, True, False)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBQuotesClient.OnClose
    Private Sub OnQuotesServerClose(ByVal lErrorCode As Integer)
        Dim sStackTrace As String = String.Empty

        Try
            ' Runs for every quotes close, even during teardown. It drops the connection state and
            ' the trade plan manager at once, and because mbOrdersLoggedIn stays as it is,
            ' MonitorReconnect can rebuild the session when the quotes server logs in again.
            mbConnected = False
            mbQuotesLoggedIn = False

            'Dispose of trade plan manager
            If moTradePlanManager IsNot Nothing Then
                moTradePlanManager.Dispose()
                moTradePlanManager = Nothing
            End If

            'Relay the connection to the platform first (stops new orders to be placed after disconnect)
            If (moOTUtility Is Nothing = False) And (mbDisconnecting = False) Then
                ' Skipped during Disconnect because the TerminateGlobals call there sends the same
                ' disconnected relay.
                moOTUtility.RelayBrokerConnection(False)
            End If

            If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyBrokerEvent(Me.Broker, Me.Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuQuotesDisconnect, True, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBQuotesClient.OnLogonSucceed
    Private Sub OnQuotesServerLogonSucceed()
        Dim sStackTrace As String = String.Empty

        Try
            mbQuotesLoggedIn = True

            moNotifyManager.NotifyBrokerEvent(Me.Broker, Me.Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuQuotesLogon, True, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnConnect
    Private Sub OnOrderServerConnect(ByVal lErrorCode As Integer)
        Dim sStackTrace As String = String.Empty

        Try
            ' Only a clean connect sends the order-server connect notice; the logged-in state
            ' comes later from the account events.
            If lErrorCode = 0 Then moNotifyManager.NotifyBrokerEvent(Me.Broker, Me.Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuConnect, True, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnClose
    Private Sub OnOrderServerClose(ByVal lErrorCode As Integer)
        Dim sStackTrace As String = String.Empty

        Try
            ' Acts only while mbConnected is True. If the quotes side closed first and already
            ' cleared it, this handler returns without clearing mbOrdersLoggedIn or the
            ' collections.
            If mbConnected = False Then Exit Sub

            mbConnected = False
            mbOrdersLoggedIn = False

            'Kill the main global object
            TerminateGlobals()

            If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyBrokerEvent(Me.Broker, Me.Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuDisconnect, True, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnLogonSucceed
    Private Sub OnOrderServerLogonSucceed()
        Dim sStackTrace As String = String.Empty

        Try
            'Init objects
            mcolAccounts = New SyvaNo.CAccountCollection
            mcolOpenOrders = New SyvaNo.COrderCollection
            mcolOpenPositions = New SyvaNo.CPositionCollection
            mcolHistPositions = New SyvaNo.CPositionHistCollection
            mcolRoutes = New SyvaNo.CRouteCollection

            ' The collections are created before LoadAccounts because the account-load events it
            ' triggers add to them; collections from an earlier logon are replaced, not merged.
            LoadAccounts()
            LoadRoutes()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnAccountLoaded
    Private Sub OnAccountLoaded(ByVal oMBAccount As MBTORDERSLib.MbtAccount)
        Dim sStackTrace As String = String.Empty
        Dim bAllLoggedIn As Boolean
        Dim oAccount As ZenveLor.IAccount
        Dim oDefaultAccount As MBTORDERSLib.MbtAccount
        Dim oOrderClientAccount As MBTORDERSLib.MbtAccount

        Try
            ' mbPermedForForex follows the broker's default account each time any account finishes
            ' loading.
            oDefaultAccount = Me.moMBOrderClient.Accounts.DefaultAccount
            mbPermedForForex = oDefaultAccount.PermedForForex

            'Create the account object
            oAccount = New SyvaNo.CAccount

            ' Case-insensitive comparison of account names decides which platform account carries
            ' the default flag.
            oAccount.DefaultAccount = (StrComp(oDefaultAccount.Account, oMBAccount.Account, CompareMethod.Text) = 0)

            CMBUtils.SetAccountDetails(oAccount, oMBAccount)

            'Add to the collections
            mcolAccounts.AddAccount(oAccount.AccountName, oAccount)

            'Load open orders and positions
            ZenveLor.modMain.goProcess.ProcessMajor = ZenveLor.modLocalize.TL("Loading account: '%1'", oAccount.AccountName)

            SyvaNo.CLogUtils.LogIt(String.Format("Loading account '{0}'", oAccount.AccountName), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            ' Orders and positions are loaded filtered to this account, so accounts loading one
            ' after another never load each other's items twice.
            LoadOrders(oMBAccount)
            LoadPositions(oMBAccount)

            ZenveLor.modMain.goProcess.ProcessMajor = ZenveLor.modLocalize.TL("'%1' account '%2' loaded.", Broker, oMBAccount.Account)

            SyvaNo.CLogUtils.LogIt(String.Format("'{0}' account '{1}' loaded.", Me.Broker, oMBAccount.Account), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            'Uses the MBT order client to determine if
            'all accounts have logged in.
            bAllLoggedIn = True
            ' Every broker account must be in AS_OK for the flag to become True; with three
            ' accounts of which two have loaded it stays False and Connect keeps waiting. An empty
            ' account list leaves it True.
            For Each oOrderClientAccount In Me.moMBOrderClient.Accounts
                bAllLoggedIn = bAllLoggedIn And (oOrderClientAccount.State = enumAcctState.AS_OK)
            Next oOrderClientAccount
            mbOrdersLoggedIn = bAllLoggedIn
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnBalanceUpdate
    Private Sub OnBalanceUpdate(ByVal oMBAccount As MBTORDERSLib.MbtAccount)
        Dim sStackTrace As String = String.Empty
        Dim oAccount As ZenveLor.IAccount

        Try
            ' Balance updates for accounts not yet in the collection are ignored.
            If mcolAccounts Is Nothing Then Exit Sub

            If mcolAccounts.ContainsAccount(oMBAccount.Account) Then
                oAccount = mcolAccounts.Account(oMBAccount.Account)
                CMBUtils.SetAccountDetails(oAccount, oMBAccount)
                moNotifyManager.NotifyAccountEvent(Me.Broker, SyvaNo.CNotificationManager.enuAccountEvent.enuAccountUpdated, oAccount)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnDefaultAccountChanged
    Private Sub OnDefaultAccountChanged(ByVal oMBAccount As MBTORDERSLib.MbtAccount)
        Dim sStackTrace As String = String.Empty

        Try
            If mcolAccounts Is Nothing Then Exit Sub

            'Wait until account is done loading before handling this event.
            If mcolAccounts.NumAccounts <= 0 Then Exit Sub

            ' The previous default stops carrying the flag before the new account is marked.
            ' Changes arriving before any account has loaded are ignored entirely.
            If mcolAccounts.DefaultAccount IsNot Nothing Then
                mcolAccounts.DefaultAccount.DefaultAccount = False
            End If

            mcolAccounts.Account(oMBAccount.Account).DefaultAccount = True

            moNotifyManager.NotifyAccountEvent(Me.Broker, SyvaNo.CNotificationManager.enuAccountEvent.enuAccountDefaultChanged, mcolAccounts.Account(oMBAccount.Account))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnSubmit
    Private Sub OnSubmit(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
        Dim sStackTrace As String = String.Empty
        Dim nSymbolType As ZenveLor.enuSymbolType
        Dim oMBOrder As ZenveLor.IOrder
        Dim oOptionContract As ZenveLor.IOption = Nothing
        Dim oSymbolDef As ZenveLor.INSSymbol = Nothing
        Dim sOptionSymbol As String
        Dim sUnderlyerSymbol As String

        Try
            If mcolOpenOrders Is Nothing Then Exit Sub

            ' The symbol type comes from CMBUtils using the broker account and symbol; NirvSymbol
            ' then maps the broker symbol to the platform symbol with the futures table and the
            ' forex settings saved by Connect.
            nSymbolType = CMBUtils.GetSymbolType(oMBOpenOrder.Account, oMBOpenOrder.Symbol)

            'Get platform symbol
            sOptionSymbol = Me.moVendorUtils.NirvSymbol(CMBUtils.FuturesTranslationID, oMBOpenOrder.Symbol, Me.Country, nSymbolType, (msForexSpotCode), msForexContributor)
            sUnderlyerSymbol = sOptionSymbol

            'Handle option symbols
            If nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                ' Option orders get a contract with a unit of 100. When the broker symbol parses,
                ' the order symbol becomes the BuildOptionSymbolOSI form and the underlyer the
                ' parsed underlying; when it does not, both stay at the translated broker symbol.
                oOptionContract = New ZenveLor.COption
                oOptionContract.Unit = 100
                If ((Me.ParseOptionSymbolMB(oMBOpenOrder.Symbol, oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice) = True)) Then
                    oOptionContract.Symbol = modOptionsUtils.BuildOptionSymbolOSI(oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice)
                    sOptionSymbol = oOptionContract.Symbol
                    sUnderlyerSymbol = oOptionContract.UnderlyingSymbol
                End If
            End If

            SyvaNo.CLogUtils.LogIt(String.Format("{0}: MB Trading OnSubmit event fired.", sOptionSymbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            'Get Symbol Data
            moOTUtility.GetSymbolInfo(sUnderlyerSymbol, Me.Country, oSymbolDef)
            ' An order whose underlyer is unknown to the platform is dropped, with only the log
            ' line above as a trace, so later events for it are ignored too.
            If oSymbolDef IsNot Nothing Then
                SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: MB Trading OnSubmit event obtained symbol object.", oSymbolDef.Symbol, oSymbolDef.Exchange), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

                oMBOrder = New SyvaNo.COrder
                oMBOrder.AccountName = oMBOpenOrder.Account.Account
                oMBOrder.Symbol = sOptionSymbol
                oMBOrder.Country = oSymbolDef.Country
                oMBOrder.Exchange = oSymbolDef.Exchange
                oMBOrder.SymbolType = nSymbolType
                oMBOrder.UnderlyerSymbol = sUnderlyerSymbol
                oMBOrder.UnderlyerCountry = oMBOrder.Country
                oMBOrder.UnderlyerExchange = oMBOrder.Exchange
                oMBOrder.UnderlyerSymbolType = oSymbolDef.SymbolType
                oMBOrder.OptionContract = oOptionContract
                ' Tick periodicity with compression 1 is set only for orders arriving through this
                ' event; orders read by LoadOrders keep the defaults of a new COrder.
                oMBOrder.Periodicity = ZenveLor.enuPeriodicity.enuPeriodTicks
                oMBOrder.Compression = 1

                CMBUtils.SetOpenOrderDetails(oMBOrder, oMBOpenOrder)

                'Add order to the order collection
                mcolOpenOrders.AddOrder(oMBOrder.OrderNumber, oMBOrder)
                ' A rejected order is still added so OnHistoryAdded can find it, copy the
                ' rejection message and remove it; it just gets no submitted notice.
                If oMBOrder.OrderEvent <> ZenveLor.IOrder.enuOrderEvent.enuOrderRejected Then
                    moNotifyManager.NotifyOrderEvent(Me.Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderSubmitted, oMBOrder)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnAcknowledge
    Private Sub OnAcknowledge(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
        Dim sStackTrace As String = String.Empty
        Dim oMBOrder As ZenveLor.IOrder

        Try
            If mcolOpenOrders Is Nothing Then Exit Sub

            ' Events for orders not in the collection, such as ones whose symbol lookup failed in
            ' OnSubmit, are ignored.
            If mcolOpenOrders.ContainsOrder(oMBOpenOrder.OrderNumber) Then
                oMBOrder = mcolOpenOrders.Order(oMBOpenOrder.OrderNumber)

                CMBUtils.SetOpenOrderDetails(oMBOrder, oMBOpenOrder)

                moNotifyManager.NotifyOrderEvent(Me.Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderAcknowledged, oMBOrder)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient_OnExecute
    Private Sub OnExecute(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
        Dim sStackTrace As String = String.Empty
        Dim oMBOrder As ZenveLor.IOrder

        Try
            If mcolOpenOrders Is Nothing Then Exit Sub

            If mcolOpenOrders.ContainsOrder(oMBOpenOrder.OrderNumber) Then
                oMBOrder = mcolOpenOrders.Order(oMBOpenOrder.OrderNumber)

                CMBUtils.SetOpenOrderDetails(oMBOrder, oMBOpenOrder)
                ' The state is forced to executing after the details are copied, and no notice is
                ' sent here; fill notices come from OnHistoryAdded.
                oMBOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuting
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient_OnReplacePlaced
    Private Sub OnReplacePlaced(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
        Dim sStackTrace As String = String.Empty
        Dim oMBOrder As ZenveLor.IOrder

        Try
            If mcolOpenOrders Is Nothing Then Exit Sub

            If mcolOpenOrders.ContainsOrder(oMBOpenOrder.OrderNumber) Then
                oMBOrder = mcolOpenOrders.Order(oMBOpenOrder.OrderNumber)

                CMBUtils.SetOpenOrderDetails(oMBOrder, oMBOpenOrder)
                moNotifyManager.NotifyOrderEvent(Me.Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderReplacePlaced, oMBOrder)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient_OnReplaceRejected
    Private Sub OnReplaceRejected(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
        Dim sStackTrace As String = String.Empty
        Dim oMBOrder As ZenveLor.IOrder

        Try
            If mcolOpenOrders Is Nothing Then Exit Sub

            If mcolOpenOrders.ContainsOrder(oMBOpenOrder.OrderNumber) Then
                oMBOrder = mcolOpenOrders.Order(oMBOpenOrder.OrderNumber)

                CMBUtils.SetOpenOrderDetails(oMBOrder, oMBOpenOrder)
                moNotifyManager.NotifyOrderEvent(Me.Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderReplaceRejected, oMBOrder)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient.OnRemove
    Private Sub OnRemove(ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
        Dim sStackTrace As String = String.Empty
        Dim oMBOrder As ZenveLor.IOrder

        Try
            If mcolOpenOrders Is Nothing Then Exit Sub

            'Remove if it exists
            If mcolOpenOrders.ContainsOrder(oMBOpenOrder.OrderNumber) Then
                oMBOrder = mcolOpenOrders.Order(oMBOpenOrder.OrderNumber)

                CMBUtils.SetOpenOrderDetails(oMBOrder, oMBOpenOrder)

                'Executed and rejected orders are removed when their history event arrives.
                If (oMBOrder.OrderEvent <> ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted) And (oMBOrder.OrderEvent <> ZenveLor.IOrder.enuOrderEvent.enuOrderRejected) Then
                    ' This removal is what WaitForOrderCancellation polls for after CancelOrder
                    ' sends a cancel.
                    Me.mcolOpenOrders.RemoveOrder(oMBOrder.OrderNumber)
                    moNotifyManager.NotifyOrderEvent(Me.Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderRemoved, oMBOrder)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient_OnHistoryAdded
    Private Sub OnHistoryAdded(ByVal oMBHistOrder As MBTORDERSLib.MbtOrderHistory)
        Dim sStackTrace As String = String.Empty
        Dim oMBOrder As ZenveLor.IOrder
        Dim oMBPositionManager As ZenveLor.IPositionManager
        Dim oMBSubPosition As ZenveLor.IPosition
        Dim sSymbol As String

        Try
            'History events need to be ignored when BuySell = 0.
            'History events of type BuySell=0 hit the event system after a position is all closed out.
            If oMBHistOrder.BuySell = 0 Then Exit Sub

            'Ignore any execution that is reported with an execution price of zero.
            If CMBUtils.GetNSOrderEvent(oMBHistOrder.Event) = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted AndAlso oMBHistOrder.Price <= 0 Then Exit Sub

            SyvaNo.CLogUtils.LogIt(String.Format("{0}: MB Trading OnHistoryAdded event fired.", sSymbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            ' History for orders no longer in the open collection, including ones already
            ' completed or removed, is ignored.
            If mcolOpenOrders.ContainsOrder(oMBHistOrder.OrderNumber) Then
                oMBOrder = mcolOpenOrders.Order(oMBHistOrder.OrderNumber)
                CMBUtils.SetHisoOrderDetails(oMBOrder, oMBHistOrder)

                If oMBOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted Then
                    SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}, {2}, {3}: MB Trading OnHistoryAdded event executed.", oMBOrder.Symbol, oMBOrder.Exchange, oMBHistOrder.Quantity, oMBHistOrder.SharesFilled), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

                    ' Only a complete fill touches positions: an order of 100 with 40 filled is
                    ' marked executing and notified, and only when QuantityFilled reaches 100 is
                    ' the position updated and the order removed.
                    If oMBOrder.Quantity - oMBOrder.QuantityFilled = 0 Then
                        'Update the positions
                        oMBPositionManager = mcolOpenPositions.Position(oMBOrder.AccountName, oMBOrder.UnderlyerSymbol, oMBOrder.UnderlyerCountry, oMBOrder.UnderlyerExchange, oMBOrder.UnderlyerSymbolType)

                        ' The manager is looked up by underlyer, so option fills land in the
                        ' position of their underlying; with no manager, only the order itself is
                        ' completed.
                        If oMBPositionManager IsNot Nothing Then
                            'Try and match the sub-position
                            oMBSubPosition = oMBPositionManager.Position(oMBOrder.Symbol, oMBOrder.SymbolType)
                            ' An active sub-position without an entry price takes this fill as its
                            ' entry; in every other case the fill is recorded as the exit, dated
                            ' with the current local time.
                            If SyvaNo.CBrokerUtils.IsSubPositionActive(oMBSubPosition) AndAlso oMBSubPosition.EntryPrice <= 0.0 Then
                                oMBSubPosition.EntryDate = Now
                                oMBSubPosition.EntryPrice = oMBOrder.ExecutionPrice
                            Else
                                oMBSubPosition.ExitDate = Now
                                oMBSubPosition.ExitPrice = oMBOrder.ExecutionPrice
                            End If
                            Call SyvaNo.CBrokerUtils.AddPositionTransaction(oMBSubPosition, oMBOrder)

                            ' A manager still active after the transaction gets an update notice;
                            ' otherwise the whole position is archived into mcolHistPositions and
                            ' removed from the open collection.
                            If SyvaNo.CBrokerUtils.IsPositionActive(oMBPositionManager) Then
                                moNotifyManager.NotifyPositionEvent(Me.Broker, SyvaNo.CNotificationManager.enuPositionEvent.enuPositionUpdated, oMBSubPosition)
                            Else
                                Call SyvaNo.CBrokerUtils.AddHistPosition(oMBPositionManager, Me.mcolHistPositions, Nothing)
                                mcolOpenPositions.RemovePosition(oMBPositionManager)
                                moNotifyManager.NotifyPositionEvent(Me.Broker, SyvaNo.CNotificationManager.enuPositionEvent.enuPositionRemoved, oMBSubPosition)
                            End If
                        End If

                        ' The order leaves the open collection after the position work, so
                        ' listeners see the position change before the executed notice.
                        mcolOpenOrders.RemoveOrder(oMBOrder.OrderNumber)
                        moNotifyManager.NotifyOrderEvent(Me.Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderExecuted, oMBOrder)
                    Else
                        oMBOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuting
                        moNotifyManager.NotifyOrderEvent(Me.Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderExecuting, oMBOrder)
                    End If
                ElseIf oMBOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderRejected Then
                    ' The rejection text from the history record is kept on the order before it is
                    ' removed and announced.
                    oMBOrder.Message = oMBHistOrder.Message

                    Me.mcolOpenOrders.RemoveOrder(oMBOrder.OrderNumber)
                    moNotifyManager.NotifyOrderEvent(Me.Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderRemoved, oMBOrder)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient_OnPositionAdded
    Private Sub OnPositionAdded(ByVal oMBPosition As MBTORDERSLib.MbtPosition)
        Dim sStackTrace As String = String.Empty
        Dim nSymbolType As ZenveLor.enuSymbolType
        Dim oOptionContract As ZenveLor.IOption = Nothing
        Dim sOptionSymbol As String
        Dim sUnderlyerSymbol As String
        Dim oMBPositionManager As ZenveLor.IPositionManager
        Dim oMBSubPosition As ZenveLor.IPosition
        Dim oSymbolDef As ZenveLor.INSSymbol = Nothing
        Dim sAccountName As String

        Try
            If mcolOpenPositions Is Nothing Then Exit Sub

            'Ignore blank positions
            If Me.IsEmptyMBPosition(oMBPosition) Then
                SyvaNo.CLogUtils.LogIt(String.Format("{0}: MB Trading - OnPositionAdded event fired, but position is empty - possible due to trading options.", oMBPosition.Symbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
            Else
                'Ignore position of Order Manager type
                If oMBPosition.AggregatePosition = 0 AndAlso oMBPosition.CloseableShares = 0 AndAlso oMBPosition.PendingBuyShares = 0 AndAlso oMBPosition.PendingSellShares = 0 Then Exit Sub

                'Get platform symbol
                sOptionSymbol = Me.moVendorUtils.NirvSymbol(CMBUtils.FuturesTranslationID, oMBPosition.Symbol, Me.Country, nSymbolType, (msForexSpotCode), msForexContributor)
                sUnderlyerSymbol = sOptionSymbol

                nSymbolType = CMBUtils.GetSymbolType(oMBPosition.Account, oMBPosition.Symbol)

                'Handle options
                If nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                    oOptionContract = New ZenveLor.COption
                    oOptionContract.Unit = 100
                    If ((Me.ParseOptionSymbolMB(oMBPosition.Symbol, oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice) = True)) Then
                        oOptionContract.Symbol = modOptionsUtils.BuildOptionSymbolOSI(oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice)
                        sOptionSymbol = oOptionContract.Symbol
                        sUnderlyerSymbol = oOptionContract.UnderlyingSymbol
                    End If
                End If

                SyvaNo.CLogUtils.LogIt(String.Format("{0}: MB Trading OnPositionAdded event fired.", sOptionSymbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

                Call Me.moOTUtility.GetSymbolInfo(sUnderlyerSymbol, Me.Country, oSymbolDef)
                If oSymbolDef IsNot Nothing Then
                    SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: MB Trading OnPositionAdded event obtained symbol object.", oSymbolDef.Symbol, oSymbolDef.Exchange), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

                    sAccountName = oMBPosition.Account.Account
                    'Get the position manager
                    oMBPositionManager = mcolOpenPositions.Position(sAccountName, oSymbolDef.Symbol, oSymbolDef.Country, oSymbolDef.Exchange, oSymbolDef.SymbolType)
                    ' A missing manager is created and registered at once, so later events for the
                    ' same underlyer find it.
                    If oMBPositionManager Is Nothing Then
                        oMBPositionManager = SyvaNo.CBrokerUtils.CreatePosition(sAccountName, oSymbolDef)
                        mcolOpenPositions.AddPosition(oMBPositionManager)
                    End If
                    ' The sub-position is looked up by the definition's symbol and type; when
                    ' missing it is created with the option symbol, the broker-derived type and
                    ' the option contract, if any.
                    oMBSubPosition = oMBPositionManager.Position(oSymbolDef.Symbol, oSymbolDef.SymbolType)
                    If oMBSubPosition Is Nothing Then
                        oMBSubPosition = SyvaNo.CBrokerUtils.CreateSubPosition(oMBPositionManager, oSymbolDef)
                        oMBSubPosition.SymbolType = nSymbolType
                        oMBSubPosition.Symbol = sOptionSymbol
                        oMBSubPosition.OptionContract = oOptionContract
                        oMBPositionManager.AddPosition(oMBSubPosition)
                    End If

                    CMBUtils.SetPositionDetails(oMBSubPosition, oMBPosition)
                    ' SetFLPositionValue runs after the broker details are copied, so it works on
                    ' the current quantities.
                    moOTUtility.SetFLPositionValue(oMBSubPosition)

                    moNotifyManager.NotifyPositionEvent(Me.Broker, SyvaNo.CNotificationManager.enuPositionEvent.enuPositionAdded, oMBSubPosition)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBOrderClient_OnPositionUpdated
    Private Sub OnPositionUpdated(ByVal oMBPosition As MBTORDERSLib.MbtPosition)
        Dim sStackTrace As String = String.Empty
        Dim nSymbolType As ZenveLor.enuSymbolType
        Dim oOptionContract As ZenveLor.IOption = Nothing
        Dim sOptionSymbol As String
        Dim sUnderlyerSymbol As String
        Dim oMBPositionManager As ZenveLor.IPositionManager
        Dim oMBSubPosition As ZenveLor.IPosition
        Dim oSymbolDef As ZenveLor.INSSymbol = Nothing
        Dim sAccountName As String

        Try
            If mcolOpenPositions Is Nothing Then Exit Sub

            'Ignore blank positions
            If Me.IsEmptyMBPosition(oMBPosition) Then
                SyvaNo.CLogUtils.LogIt(String.Format("{0}: MB Trading - OnPositionUpdated event fired, but position is empty - possible due to trading options.", oMBPosition.Symbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
            Else
                nSymbolType = CMBUtils.GetSymbolType(oMBPosition.Account, oMBPosition.Symbol)

                'Get platform symbol
                sOptionSymbol = Me.moVendorUtils.NirvSymbol(CMBUtils.FuturesTranslationID, oMBPosition.Symbol, Me.Country, nSymbolType, (msForexSpotCode), msForexContributor)
                sUnderlyerSymbol = sOptionSymbol

                'Handle options
                If nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                    oOptionContract = New ZenveLor.COption
                    oOptionContract.Unit = 100
                    If ((Me.ParseOptionSymbolMB(oMBPosition.Symbol, oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice) = True)) Then
                        oOptionContract.Symbol = modOptionsUtils.BuildOptionSymbolOSI(oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice)
                        sOptionSymbol = oOptionContract.Symbol
                        sUnderlyerSymbol = oOptionContract.UnderlyingSymbol
                    End If
                End If

                SyvaNo.CLogUtils.LogIt(String.Format("{0}: MB Trading OnPositionUpdated event fired.", sOptionSymbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

                Call Me.moOTUtility.GetSymbolInfo(sUnderlyerSymbol, Me.Country, oSymbolDef)
                If oSymbolDef IsNot Nothing Then
                    SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: MB Trading OnPositionUpdated event obtained symbol object.", oSymbolDef.Symbol, oSymbolDef.Exchange), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

                    sAccountName = oMBPosition.Account.Account
                    'Get the position manager
                    oMBPositionManager = mcolOpenPositions.Position(sAccountName, oSymbolDef.Symbol, oSymbolDef.Country, oSymbolDef.Exchange, oSymbolDef.SymbolType)
                    ' With an existing manager, the sub-position is matched by the option symbol
                    ' and broker-derived type, and a newly created one gets an added notice before
                    ' the update notice.
                    If oMBPositionManager IsNot Nothing Then
                        oMBSubPosition = oMBPositionManager.Position(sOptionSymbol, nSymbolType)
                        If oMBSubPosition Is Nothing Then
                            oMBSubPosition = SyvaNo.CBrokerUtils.CreateSubPosition(oMBPositionManager, oSymbolDef)
                            oMBSubPosition.SymbolType = nSymbolType
                            oMBSubPosition.Symbol = sOptionSymbol
                            oMBSubPosition.OptionContract = oOptionContract
                            oMBPositionManager.AddPosition(oMBSubPosition)
                            moNotifyManager.NotifyPositionEvent(Me.Broker, SyvaNo.CNotificationManager.enuPositionEvent.enuPositionAdded, oMBSubPosition)
                        End If
                        CMBUtils.SetPositionDetails(oMBSubPosition, oMBPosition)
                        moOTUtility.SetFLPositionValue(oMBSubPosition)
                        moNotifyManager.NotifyPositionEvent(Me.Broker, SyvaNo.CNotificationManager.enuPositionEvent.enuPositionUpdated, oMBSubPosition)
                    Else
                        ' With no manager at all the event is handled as a new position, including
                        ' OnPositionAdded's check for order-manager entries with all quantities
                        ' zero.
                        Call OnPositionAdded(oMBPosition)
                    End If
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
            Err.Clear()
        End Try
    End Sub

    'moMBTManager_OnSavePrefs
    Private Sub moMBTManager_OnSavePrefs()
        Dim sStackTrace As String = String.Empty

        Try
            ZenveLor.modMain.goProcess.ProcessMajor = ZenveLor.modLocalize.TL("Saving MB Trading Manager preferences.")
            Try
                ' Serializing the preferences is the only work; the inner Finally shows Done in
                ' the caption even when serializing throws, before the outer filter sees the
                ' exception.
                Me.moMBCommManager.Prefs.Serialize(True, True)
            Finally
                'Change the window caption to "Done"
                ZenveLor.modMain.goProcess.ProcessMajor = ZenveLor.modLocalize.TL("Done.")
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Sub

#End Region

#Region "Initializations/Startup Procedures"

    ''' <summary>
    ''' Builds the session objects once both servers are logged in: a new CTradePlanManager given
    ''' this client and the shared services, a connected relay to moOTUtility, and a connect notice.
    ''' It returns False and leaves sError untouched while Disconnect runs or either flag is False;
    ''' callers store the result in mbConnected.
    ''' </summary>
    Private Function InitGlobals(ByRef sError As String) As Boolean
        If mbDisconnecting Then
            'Don't load anything when disconnect is pending
        ElseIf mbOrdersLoggedIn And mbQuotesLoggedIn Then
            moTradePlanManager = New VTTradePlanEngine110.CTradePlanManager(Me, Me.moDataManager, Me.moAnalyzeManager, Me.moOTUtility, Me.moSWLiveTradeServer, moThreadSynch, moBrokerageDB, True) With {.NotifyManager = moNotifyManager}
            moOTUtility.RelayBrokerConnection(True)
            moNotifyManager.NotifyBrokerEvent(Me.Broker, Me.Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuConnect, True, False)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reverses InitGlobals and drops every collection; after this, the event handlers that test
    ''' their collection for Nothing ignore events until the next order-server logon builds new
    ''' ones. A second call only sends the disconnected relay again.
    ''' </summary>
    Private Sub TerminateGlobals()
        If moTradePlanManager IsNot Nothing Then
            moTradePlanManager.Dispose()
        End If
        If moOTUtility IsNot Nothing Then
            'Make sure any pending changes are disconnected from the OrderSupport control
            moOTUtility.RelayBrokerConnection(False)
        End If

        'Release all existing objects
        mcolAccounts = Nothing
        mcolOpenPositions = Nothing
        mcolHistPositions = Nothing
        mcolOpenOrders = Nothing
        mcolRoutes = Nothing

        moTradePlanManager = Nothing
    End Sub

    Private Sub LoadAccounts()
        Dim oAccount As MBTORDERSLib.MbtAccount

        ' Does nothing unless OnOrderServerLogonSucceed has already created the collections.
        If mcolAccounts Is Nothing Then Exit Sub

        'This call instantiates all the accounts...
        'any errors in credentials throw an error code.
        For Each oAccount In Me.moMBOrderClient.Accounts
            ' Each Load leads to an OnAccountLoaded event for that account, which then loads its
            ' orders and positions.
            oAccount.Load()
        Next
    End Sub

    Private Sub LoadRoutes()
        Dim oMBRoute As MBTORDERSLib.MbtRoute
        Dim oRoute As ZenveLor.IRoute

        For Each oMBRoute In Me.moMBOrderClient.Routes
            'Create the route object
            oRoute = New CMBRoute

            ' CMBUtils copies the route's name and capabilities from the broker route into the new
            ' CMBRoute.
            CMBUtils.SetRouteDetails(oRoute, oMBRoute)

            'Determine if the route is a default route.  
            'Default routes on MB have names "MBTX" and "MBTR"
            oRoute.DefaultRoute = ((StrComp(oRoute.Name, DEFAULT_MB_ROUTE_AB, CompareMethod.Text) = 0) Or (StrComp(oRoute.Name, DEFAULT_MB_ROUTE_C, CompareMethod.Text) = 0))
            'Save off the MB name of the default routes and then change the name
            If oRoute.DefaultRoute Then
                ' When both MBTX and MBTR are present, msDefaultRoute keeps the broker name of
                ' whichever came last in the broker's route list.
                msDefaultRoute = oRoute.Name
                oRoute.Name = VelnoMex.COrderUtils.DefaultRoute
            End If

            'Add to the collection
            mcolRoutes.AddRoute(oRoute.Name, oRoute)
        Next
    End Sub

    ''' <summary>
    ''' Copies the broker's open orders for one account into mcolOpenOrders without sending notices.
    ''' Symbols are translated and option symbols parsed as in OnSubmit, and orders whose underlyer
    ''' is unknown to the platform are skipped.
    ''' </summary>
    Private Sub LoadOrders(ByVal oMBAccount As MBTORDERSLib.MbtAccount)
        Dim nSymbolType As ZenveLor.enuSymbolType
        Dim oMBOpenOrder As MBTORDERSLib.MbtOpenOrder
        Dim oMBOrder As ZenveLor.IOrder
        Dim oOptionContract As ZenveLor.IOption = Nothing
        Dim oSymbolDef As ZenveLor.INSSymbol = Nothing
        Dim sOptionSymbol As String
        Dim sUnderlyerSymbol As String

        ZenveLor.modMain.goProcess.ProcessMajor = ZenveLor.modLocalize.TL("Loading orders.")
        SyvaNo.CLogUtils.LogIt(String.Format("Loading orders."), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

        For Each oMBOpenOrder In Me.moMBOrderClient.OpenOrders
            ' The broker's open-order list holds every account, so each order is matched to this
            ' account by case-insensitive name.
            If StrComp(oMBAccount.Account, oMBOpenOrder.Account.Account, CompareMethod.Text) = 0 Then
                nSymbolType = CMBUtils.GetSymbolType(oMBOpenOrder.Account, oMBOpenOrder.Symbol)

                'Get platform symbol
                sOptionSymbol = Me.moVendorUtils.NirvSymbol(CMBUtils.FuturesTranslationID, oMBOpenOrder.Symbol, Me.Country, nSymbolType, (msForexSpotCode), msForexContributor)
                sUnderlyerSymbol = sOptionSymbol

                'Handle option symbols
                If nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                    oOptionContract = New ZenveLor.COption
                    oOptionContract.Unit = 100
                    If ((Me.ParseOptionSymbolMB(oMBOpenOrder.Symbol, oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice) = True)) Then
                        oOptionContract.Symbol = modOptionsUtils.BuildOptionSymbolOSI(oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice)
                        sOptionSymbol = oOptionContract.Symbol
                        sUnderlyerSymbol = oOptionContract.UnderlyingSymbol
                    End If
                End If

                'Get Symbol Data
                Call Me.moOTUtility.GetSymbolInfo(sUnderlyerSymbol, Me.Country, oSymbolDef)
                If oSymbolDef IsNot Nothing Then
                    oMBOrder = New SyvaNo.COrder
                    oMBOrder.AccountName = oMBOpenOrder.Account.Account
                    oMBOrder.Symbol = sOptionSymbol
                    oMBOrder.Country = oSymbolDef.Country
                    oMBOrder.Exchange = oSymbolDef.Exchange
                    oMBOrder.SymbolType = nSymbolType
                    oMBOrder.OptionContract = oOptionContract
                    oMBOrder.UnderlyerSymbol = sUnderlyerSymbol
                    oMBOrder.UnderlyerCountry = oMBOrder.Country
                    oMBOrder.UnderlyerExchange = oMBOrder.Exchange
                    oMBOrder.UnderlyerSymbolType = oSymbolDef.SymbolType

                    CMBUtils.SetOpenOrderDetails(oMBOrder, oMBOpenOrder)

                    'Add order to the order collection
                    mcolOpenOrders.AddOrder(oMBOrder.OrderNumber, oMBOrder)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds sub-positions for one account's broker positions. A manager is found or created per
    ''' underlyer, every non-empty broker position becomes a new sub-position with AveragePrice2 as
    ''' its entry price, and the manager is registered and the floating value set only when that
    ''' sub-position is active. No notices are sent.
    ''' </summary>
    Private Sub LoadPositions(ByVal oMBAccount As MBTORDERSLib.MbtAccount)
        Dim nSymbolType As ZenveLor.enuSymbolType
        Dim oMBPosition As MBTORDERSLib.MbtPosition
        Dim oOptionContract As ZenveLor.IOption = Nothing
        Dim oMBPositionManager As ZenveLor.IPositionManager
        Dim oMBSubPosition As ZenveLor.IPosition
        Dim oSymbolDef As ZenveLor.INSSymbol = Nothing
        Dim sOptionSymbol As String
        Dim sUnderlyerSymbol As String

        ZenveLor.modMain.goProcess.ProcessMajor = ZenveLor.modLocalize.TL("Loading positions.")
        SyvaNo.CLogUtils.LogIt(String.Format("Loading positions."), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

        For Each oMBPosition In Me.moMBOrderClient.Positions
            If StrComp(oMBAccount.Account, oMBPosition.Account.Account, CompareMethod.Text) = 0 Then
                'Ignore blank positions
                If Me.IsEmptyMBPosition(oMBPosition) Then
                Else
                    'Get platform symbol
                    sOptionSymbol = Me.moVendorUtils.NirvSymbol(CMBUtils.FuturesTranslationID, oMBPosition.Symbol, Me.Country, nSymbolType, (msForexSpotCode), msForexContributor)
                    sUnderlyerSymbol = sOptionSymbol

                    nSymbolType = CMBUtils.GetSymbolType(oMBPosition.Account, oMBPosition.Symbol)

                    'Handle options
                    If nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                        oOptionContract = New ZenveLor.COption
                        oOptionContract.Unit = 100
                        If ((Me.ParseOptionSymbolMB(oMBPosition.Symbol, oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice) = True)) Then
                            oOptionContract.Symbol = modOptionsUtils.BuildOptionSymbolOSI(oOptionContract.Call, oOptionContract.UnderlyingSymbol, oOptionContract.ExpirationDate, oOptionContract.StrikePrice)
                            sOptionSymbol = oOptionContract.Symbol
                            sUnderlyerSymbol = oOptionContract.UnderlyingSymbol
                        End If
                    End If

                    Call Me.moOTUtility.GetSymbolInfo(sUnderlyerSymbol, Me.Country, oSymbolDef)

                    'Get the position manager
                    If oSymbolDef IsNot Nothing Then
                        oMBPositionManager = mcolOpenPositions.Position(oMBAccount.Account, oSymbolDef.Symbol, oSymbolDef.Country, oSymbolDef.Exchange, oSymbolDef.SymbolType)
                        ' A newly created manager is not in mcolOpenPositions until an active
                        ' sub-position is added below; otherwise it stays unregistered.
                        If oMBPositionManager Is Nothing Then oMBPositionManager = SyvaNo.CBrokerUtils.CreatePosition(oMBPosition.Account.Account, oSymbolDef)

                        'Create the sub-position
                        oMBSubPosition = SyvaNo.CBrokerUtils.CreateSubPosition(oMBPositionManager, oSymbolDef)
                        CMBUtils.SetPositionDetails(oMBSubPosition, oMBPosition)
                        ' Set after SetPositionDetails, so this is the entry price the
                        ' sub-position keeps.
                        oMBSubPosition.EntryPrice = oMBPosition.AveragePrice2
                        oMBSubPosition.Symbol = sOptionSymbol
                        oMBSubPosition.SymbolType = nSymbolType
                        oMBSubPosition.OptionContract = oOptionContract
                        oMBPositionManager.AddPosition(oMBSubPosition)

                        'Only add the position if it has a real value
                        If SyvaNo.CBrokerUtils.IsSubPositionActive(oMBSubPosition) Then
                            mcolOpenPositions.AddPosition(oMBPositionManager)

                            moOTUtility.SetFLPositionValue(oMBSubPosition)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    'Function:  InitOrderPrices
    'Purpose:   Shared functionality to create an order.
    'Inputs:    (See PlaceOrder)
    'Outputs:   (See PlaceOrder)
    Private Function InitOrderPrices(ByVal nOrderAction As ZenveLor.IOrder.enuOrderAction, ByVal nOrderType As ZenveLor.IOrder.enuOrderType, ByVal sSymbol As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal dLimitPrice As Double, ByVal dTrailOffset As Double, ByVal dLastPrice As Double, ByRef dPrice As Double, ByRef dStopPrice As Double, ByRef dPriceOther As Double, ByRef dPriceOther2 As Double) As Boolean
        ' Fills dPrice and, for trailing types, dPriceOther from a fresh quote and the caller's
        ' prices: market and stop types take the last trade, limit types take dLimitPrice and fail
        ' when it is zero or below, and trailing types take the last trade and the trail offset.
        ' Types matched by none of the tests leave dPrice as it was and still return True;
        ' dStopPrice and dPriceOther2 are not changed.
        Dim oQuote As MBTQUOTELib.QUOTERECORD

        'Retrieve quote data
        oQuote = moMBQuotesClient.GetSingleQuote(sSymbol, QUOTE_TIMEOUT)
        ' When the quote has no last trade, 0 or below, the caller's dLastPrice stands in for the
        ' types priced from the last trade; limit types never read it.
        If (VelnoMex.COrderUtils.IsMarketOrder(nOrderType) Or VelnoMex.COrderUtils.IsStopOrder(nOrderType) Or (VelnoMex.COrderUtils.IsTrailingOrder(nOrderType))) Then
            If oQuote.dLast <= 0.0# Then oQuote.dLast = dLastPrice
        End If

        'Entry Prices
        '================================
        If VelnoMex.COrderUtils.IsMarketOrder(nOrderType) Or VelnoMex.COrderUtils.IsStopOrder(nOrderType) Then dPrice = oQuote.dLast
        ' Checked after the market and stop step, so a type that both IsStopOrder and IsLimitOrder
        ' accept ends with the limit price: limit 25.10 and last 25.00 give dPrice 25.10.
        If VelnoMex.COrderUtils.IsLimitOrder(nOrderType) Then
            If (dLimitPrice > 0) Then
                dPrice = dLimitPrice
            Else
                Return False
            End If
        End If
        ' For a trailing stop with last 50.00 and offset 0.25, dPrice becomes 50.00 and
        ' dPriceOther 0.25.
        If (VelnoMex.COrderUtils.IsTrailingOrder(nOrderType)) Then dPrice = oQuote.dLast : dPriceOther = dTrailOffset

        Return True
    End Function

    ''' <summary>
    ''' Polls mbOrdersLoggedIn every 100 ms while pumping messages through goProcess.DoEvents, so
    ''' the queued logon and account handlers can run. It returns on login or on timeout without
    ''' saying which; callers check the flag.
    ''' </summary>
    Private Sub WaitOrderServerConnect(ByVal nTimeout As TimeSpan)
        Dim dtStartWait As DateTime

        Try
            dtStartWait = Date.Now
            Do While mbOrdersLoggedIn = False
                If nTimeout < Date.Now.Subtract(dtStartWait) Then Exit Do 'Timeout
                Threading.Thread.Sleep(100)
                ZenveLor.modMain.goProcess.DoEvents(True)
            Loop
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same loop for mbQuotesLoggedIn, used first in Connect.
    ''' </summary>
    Private Sub WaitQuoteServerConnect(ByVal nTimeout As TimeSpan)
        Dim dtStartWait As DateTime

        Try
            dtStartWait = Date.Now
            Do While mbQuotesLoggedIn = False
                If nTimeout < Date.Now.Subtract(dtStartWait) Then Exit Do 'Timeout
                Threading.Thread.Sleep(100)
                ZenveLor.modMain.goProcess.DoEvents(True)
            Loop
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as the order number is no longer in mcolOpenOrders, and False when the
    ''' collection has been dropped by a disconnect or the timeout passes. It polls every 10 ms
    ''' while pumping messages, because the removal happens in OnRemove, which runs from the message
    ''' queue.
    ''' </summary>
    Private Function WaitForOrderCancellation(ByVal sOrderNumber As String, ByVal nTimeout As TimeSpan) As Boolean
        Dim dtStartWait As DateTime

        Try
            dtStartWait = Date.Now
            Do
                If mcolOpenOrders Is Nothing Then Return False
                If mcolOpenOrders.ContainsOrder(sOrderNumber) = False Then Return True 'Success
                If nTimeout < Date.Now.Subtract(dtStartWait) Then Return False 'Timeout
                Threading.Thread.Sleep(10)
                ZenveLor.modMain.goProcess.DoEvents(True)
            Loop
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Waits until the chosen server's logged-in flag is False or the timeout passes; it exits at
    ''' once when mcolServerStatus is Nothing, and any other server index simply waits out the
    ''' timeout.
    ''' </summary>
    Private Sub WaitDisconnect(ByVal nTimeout As TimeSpan, ByVal nServer As MBTCOMLib.enumServerIndex)
        Dim dtStartWait As DateTime

        Try
            dtStartWait = Date.Now
            Do
                If mcolServerStatus Is Nothing Then Exit Sub
                Select Case nServer
                    Case MBTCOMLib.enumServerIndex.Index_Orders
                        If mbOrdersLoggedIn = False Then Exit Do 'Success
                    Case MBTCOMLib.enumServerIndex.Index_Quotes
                        If mbQuotesLoggedIn = False Then Exit Do 'Success
                End Select
                If nTimeout < Date.Now.Subtract(dtStartWait) Then Exit Do 'Timeout
                Threading.Thread.Sleep(100)
                ZenveLor.modMain.goProcess.DoEvents(True)
            Loop
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Pumps messages for the whole timeout, stopping early only when goProcess has been released;
    ''' no other state is checked.
    ''' </summary>
    Private Sub WaitForUIRelease(ByVal nTimeout As TimeSpan)
        Dim dtStartWait As DateTime

        Try
            dtStartWait = Date.Now
            Do
                If nTimeout < Date.Now.Subtract(dtStartWait) Then Exit Do 'Timeout
                Threading.Thread.Sleep(100)
                If ZenveLor.modMain.goProcess Is Nothing Then Exit Do 'Global unload
                ZenveLor.modMain.goProcess.DoEvents(True)
            Loop
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the desktop software's global settings key under the current user, opened
    ''' read-only; the key's presence is the whole test. A filtered exception is logged and the
    ''' function returns False.
    ''' </summary>
    Public Function IsMBInstalled() As Boolean
        Dim cuSubkey As RegistryKey
        Dim sCUSubkey As String
        Dim sStackTrace As String = String.Empty

        Try
            sCUSubkey = "SOFTWARE\MBTrading\MBT Desktop\SettingsGlobal"
            cuSubkey = Registry.CurrentUser.OpenSubKey(sCUSubkey, False)

            Return cuSubkey IsNot Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Function

#End Region

#Region "Monitor Methods and Delegates"

    ''' <summary>
    ''' Created by Connect and disposed by Disconnect; its callback runs on a thread-pool thread and
    ''' only queues work onto the sync control.
    ''' </summary>
    Private moTimerMonitor As Threading.Timer
    ''' <summary>
    ''' Target of every BeginInvoke in this class; while it is Nothing, COM events and monitor ticks
    ''' do nothing.
    ''' </summary>
    Private moThreadSynch As VelnoMex.frmThreadSynch

    ''' <summary>
    ''' The Static flag skips a tick while the previous one is still inside. MonitorReconnect is
    ''' queued when the session is down and no teardown is running, MonitorDisconnect during a
    ''' teardown, and nothing at all for a connected session.
    ''' </summary>
    Private Sub MonitorConnection(ByVal oState As Object)
        Static bChecking As Boolean
        If bChecking Then Exit Sub
        bChecking = True

        Try
            If moThreadSynch Is Nothing Then Exit Sub

            If (mbConnected = False) And (mbDisconnecting = False) Then
                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMonitorReconnect)
            ElseIf mbDisconnecting Then
                moThreadSynch.ctlThreadSynchronization.BeginInvoke(mdelMonitorDisconnect)
            End If
        Finally
            bChecking = False
        End Try
    End Sub

    Private Delegate Sub del_MonitorReconnect()
    Private mdelMonitorReconnect As New del_MonitorReconnect(AddressOf MonitorReconnect)
    ''' <summary>
    ''' Rebuilds the session once both servers are logged in again, for example after the quotes
    ''' server closed and logged back on while the order side stayed up. InitGlobals gets a literal
    ''' empty string, so its error text is discarded.
    ''' </summary>
    Private Sub MonitorReconnect()
        If mbQuotesLoggedIn And mbOrdersLoggedIn Then
            mbConnected = InitGlobals("")
            If mbConnected Then moNotifyManager.NotifyBrokerEvent(Me.Broker, Me.Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuConnect, True, False)
        End If
    End Sub

    Private Delegate Sub del_MonitorDisconnect()
    Private mdelMonitorDisconnect As New del_MonitorDisconnect(AddressOf MonitorDisconnect)
    ''' <summary>
    ''' Runs on the sync thread when a tick finds mbDisconnecting set; it clears mbConnected and
    ''' drops the session objects and collections.
    ''' </summary>
    Private Sub MonitorDisconnect()
        mbConnected = False
        TerminateGlobals()
    End Sub

#End Region

#Region "Msc Methods"

    ''' <summary>
    ''' Flattens one sub-position with a market order on the default route. Working orders on the
    ''' exact symbol are cancelled first with the result ignored, then the underlyer's trade plan is
    ''' unapplied and a failure there aborts. A sub-position with nothing closeable is removed
    ''' instead of traded, along with its manager when that becomes empty. If no manager is found,
    ''' nothing is done and True is returned.
    ''' </summary>
    Public Function CloseSubPositionInternal(ByVal oSubPosition As ZenveLor.IPosition, ByVal bWaitComplete As Boolean, ByRef sError As String) As Boolean
        Dim oPositionManager As ZenveLor.IPositionManager
        Dim sOrderToken As String
        Dim oOrder As ZenveLor.CTypePlaceOrderDetails
        Dim sStackTrace As String = String.Empty

        Try
            'Prepare to place the order
            oOrder = New ZenveLor.CTypePlaceOrderDetails

            With oSubPosition
                'Cancel any working orders on this symbol first.
                Call CancelOrders(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, sError)

                'Make sure the trade plan has been unapplied
                If moTradePlanManager IsNot Nothing Then
                    If Not moTradePlanManager.UnapplyTradePlan(.AccountName, .UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType, sError) Then Return False
                End If

                oPositionManager = mcolOpenPositions.Position(.AccountName, .UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType)
            End With

            If oPositionManager IsNot Nothing Then
                'If SubPosition is empty then remove it from the system
                If (oSubPosition.CloseableQuantity = 0.0) Then
                    oPositionManager.RemovePosition(oSubPosition)
                    moNotifyManager.NotifyPositionEvent(Me.Name, SyvaNo.CNotificationManager.enuPositionEvent.enuPositionRemoved, oSubPosition)

                    'Check to see if we need to remove the entire position as well
                    If (oPositionManager.NumPositions = 0) Then
                        mcolOpenPositions.RemovePosition(oPositionManager)
                    End If
                Else
                    'Build the order to close the sub position
                    oOrder.sAccountName = oSubPosition.AccountName
                    oOrder.sSymbol = oSubPosition.Symbol
                    oOrder.nSymbolType = oSubPosition.SymbolType
                    oOrder.nPeriodicity = oSubPosition.Periodicity
                    oOrder.nCompression = oSubPosition.Compression
                    ' The side follows the sign of CloseableQuantity and the size is its absolute
                    ' value: -300 gives a cover of 300 and +200 a sell of 200.
                    If oSubPosition.CloseableQuantity > 0 Then oOrder.nOrderAction = ZenveLor.IOrder.enuOrderAction.enuSell Else oOrder.nOrderAction = ZenveLor.IOrder.enuOrderAction.enuCover

                    'Order Type
                    oOrder.nOrderType = ZenveLor.IOrder.enuOrderType.enuMarket

                    'TIF
                    If (oSubPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex) Or (oSubPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForexBase) Or (oSubPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption) Then
                        oOrder.nOrderTIF = ZenveLor.IOrder.enuTimeInForce.enuDayPlus
                    ElseIf oSubPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture Then
                        oOrder.nOrderTIF = ZenveLor.IOrder.enuTimeInForce.enuDay
                    Else
                        oOrder.nOrderTIF = ZenveLor.IOrder.enuTimeInForce.enuGTC
                    End If

                    ' Forex and options close DayPlus, futures Day and everything else GTC;
                    ' PlaceOrder swaps this platform route name for msDefaultRoute and turns GTC
                    ' into Day when that route is MBTX.
                    oOrder.sOrderRoute = VelnoMex.COrderUtils.DefaultRoute
                    oOrder.fQuantity = System.Math.Abs(oSubPosition.CloseableQuantity)

                    oOrder.OptionContract = oSubPosition.OptionContract

                    'Place the order
                    If Me.PlaceOrder(oOrder, sOrderToken, Nothing) Then
                        ' Waits only when asked, for up to mnTimeout seconds; the wait's result
                        ' does not change the True returned below.
                        If bWaitComplete Then WaitOrderComplete(oOrder, mnTimeout)
                    Else
                        ' PlaceOrder's reason text comes back in sOrderToken and is handed to the
                        ' caller as sError.
                        sError = sOrderToken
                        Return False
                    End If
                End If
            End If

            'If we make it here successfully closed the position or tried to close an empty position
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Blocks, with a busy cursor, until every open order for the account and symbol has left the
    ''' pending states, until nTimeout seconds pass, or until the global exit flag is set. Each pass
    ''' pumps messages so order events can change the states it reads. A timeout or a dropped
    ''' collection returns False.
    ''' </summary>
    Public Function WaitOrderComplete(ByVal oOrderDetails As ZenveLor.CTypePlaceOrderDetails, ByVal nTimeout As Integer) As Boolean
        Dim sWaitingSymbols As String
        Dim sStackTrace As String = String.Empty

        Try
            '========================================================================================================================
            'A watch dog timer that is set for timeout seconds. If it is set off, then report that order execution is taking too long
            'after 'timeout seconds.
            '========================================================================================================================
            Dim bOrderProcessDone As Boolean
            Dim aoOrderList As Generic.List(Of ZenveLor.IOrder)
            Dim bOrderErrors As Boolean
            Dim swWaitOrderComplete As New Stopwatch

            swWaitOrderComplete.Start()

            ZenveLor.modMain.goMouse.Busy()

            SyvaNo.CLogUtils.LogIt(String.Format("{0}: Entering WaitOrderComplete.", oOrderDetails.sSymbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

            ZenveLor.modMain.goProcess.ProcessMajor = oOrderDetails.sSymbol & ": Waiting for order to execute..."

            Try
                Do While VelnoMex.modUtilityMain.goGlobals.gbExit = False
                    If mcolOpenOrders Is Nothing Then Return False

                    'Dump out on a timeout
                    If swWaitOrderComplete.Elapsed.TotalSeconds > nTimeout Then
                        ZenveLor.modMain.goProcess.ProcessMajor = oOrderDetails.sSymbol & ": Order execution timeout"

                        SyvaNo.CLogUtils.LogIt(String.Format("{0}: WaitOrderComplete timeout.", oOrderDetails.sSymbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                        Return False
                    End If

                    'If there are no open orders then we know we are finished
                    If mcolOpenOrders.NumOrders = 0 Then
                        System.Windows.Forms.Application.DoEvents()
                        Threading.Thread.Sleep(10)
                    Else
                        ' Orders are matched with the country fixed to US, the same value the
                        ' Country property gives every lookup in this class.
                        aoOrderList = mcolOpenOrders.OrdersBySymbol(oOrderDetails.sAccountName, oOrderDetails.sSymbol, "US")
                        If aoOrderList Is Nothing Then
                            SyvaNo.CLogUtils.LogIt(String.Format("{0}: WaitOrderComplete error. Open orders not found for the given symbol.", oOrderDetails.sSymbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                            System.Windows.Forms.Application.DoEvents()
                            Threading.Thread.Sleep(1000)
                        ElseIf aoOrderList.Count = 0 Then
                            SyvaNo.CLogUtils.LogIt(String.Format("{0}: WaitOrderComplete error. Open orders collection is empty.", oOrderDetails.sSymbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                            System.Windows.Forms.Application.DoEvents()
                            Threading.Thread.Sleep(1000)
                        Else
                            bOrderProcessDone = True
                            bOrderErrors = False
                            sWaitingSymbols = String.Empty

                            For Each oOrder As ZenveLor.IOrder In aoOrderList
                                ' Live, submitted, pending-cancel and enter count as pending, and
                                ' one such order keeps the loop going. Executing or executed
                                ' counts as done; any other state counts as done with an error and
                                ' sets bOrderErrors.
                                If (oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderLive) OrElse (oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderSubmitted) OrElse (oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderPendingCancel) OrElse (oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderEnter) Then
                                    bOrderProcessDone = False
                                    Exit For
                                ElseIf (oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuting) OrElse (oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted) Then
                                    ZenveLor.modMain.goProcess.ProcessMajor = oOrder.Symbol & ": Order executed."
                                    SyvaNo.CLogUtils.LogIt(String.Format("{0}: WaitOrderComplete - order successfully executed.", oOrder.Symbol), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                                Else
                                    bOrderErrors = True
                                    ' Substring(3) drops the first three characters of the enum
                                    ' name, so enuOrderRejected is shown as OrderRejected.
                                    ZenveLor.modMain.goProcess.ProcessMajor = oOrder.Symbol & ": Order error - " & oOrder.OrderEvent.ToString.Substring(3)
                                    SyvaNo.CLogUtils.LogIt(String.Format("{0}: WaitOrderComplete - order error, OrderEvent={1}.", oOrder.Symbol, oOrder.OrderEvent), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                                End If
                                sWaitingSymbols = sWaitingSymbols & " " & oOrder.Symbol
                            Next

                            'If there are no open orders or the open orders have been executed then we are done.
                            If bOrderProcessDone Then
                                SyvaNo.CLogUtils.LogIt(String.Format("{0}: WaitOrderComplete done, OrderErrors={1}.", sWaitingSymbols, bOrderErrors), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                                Exit Do
                            Else
                                System.Windows.Forms.Application.DoEvents()
                                Threading.Thread.Sleep(10)
                            End If
                        End If
                    End If
                Loop
            Finally
                ' The busy cursor is released on every exit from the loop, including the early
                ' Returns.
                ZenveLor.modMain.goMouse.Done()
            End Try

            'if we make it here then orders have executed.
            Return bOrderErrors
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' True only when every listed quantity, price, margin and profit field is zero and Underlier
    ''' is empty; the first nonzero field returns False.
    ''' </summary>
    Private Function IsEmptyMBPosition(ByVal oMBPosition As MBTORDERSLib.MbtPosition) As Boolean
        If oMBPosition.AggregatePosition <> 0 Then Return False
        If oMBPosition.AveragePrice2 <> 0 Then Return False
        If oMBPosition.CloseableShares <> 0 Then Return False
        If oMBPosition.IntradayPrice <> 0 Then Return False
        If oMBPosition.IntradayPosition <> 0 Then Return False
        If oMBPosition.MarginAlert <> 0 Then Return False
        If oMBPosition.MMRPct <> 0 Then Return False
        If oMBPosition.MMRUsed <> 0 Then Return False
        If oMBPosition.OvernightPosition <> 0 Then Return False
        If oMBPosition.OvernightPrice <> 0 Then Return False
        If oMBPosition.PendingBuyShares <> 0 Then Return False
        If oMBPosition.PendingSellShares <> 0 Then Return False
        If oMBPosition.RealizedPNL <> 0 Then Return False
        If oMBPosition.RealizedPNL2 <> 0 Then Return False
        If oMBPosition.StrategyShares <> 0 Then Return False
        If oMBPosition.Underlier <> String.Empty Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Adds up AllPositionsValue over the account's position managers in the function's own return
    ''' variable, which starts at 0: managers worth 1500 and -200 give 1300, and no managers give 0.
    ''' </summary>
    Private Function AllPositionsValue(ByVal sAccountName As String) As Double
        Dim aoPositionManagers As Generic.List(Of ZenveLor.IPositionManager)
        Dim oPositionManager As ZenveLor.IPositionManager

        aoPositionManagers = mcolOpenPositions.PositionsByAccount(sAccountName)
        For Each oPositionManager In aoPositionManagers
            AllPositionsValue += oPositionManager.AllPositionsValue(moOTUtility, moDataManager)
        Next
    End Function

#End Region

End Class
