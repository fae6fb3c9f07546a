' Connects the program's brokerage interface to a REST trading service that is signed with OAuth
' keys. Connect reads the keys, fetches the account summaries and each account's current orders,
' builds the order, position and route collections, opens the brokerage window, subscribes it to
' events and starts a poll timer. Placing, replacing and cancelling an order each build a FIXML
' request with FixmlOrder and post it through SendOrder and Request. The open-order collection is
' then updated from the status the service answers. Every 2000 ms PollOrders fetches each
' account's orders on a timer thread and hands the XML to the program's thread, where ApplyOrders
' reconciles the execution reports with the open and history collections and raises notifications.
' Disconnect clears mbConnected and stops the timer before it releases the window, subscriptions
' and collections, which are Nothing whenever no session exists.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports ZenveLor.modLocalize

''' <summary>
''' The DalveDex broker client: IBrokerClient over the DalveDex REST service, whose calls are
''' signed with the account's OAuth keys (Broker Settings: consumer key and secret, OAuth token and
''' token secret). Orders go out as FIXML in the service's codes (CTKUtils); the account's orders
''' are read back from the service every few seconds, and their changes are handed to the
''' program's thread through moThreadSynch.
''' </summary>
Public Class CDalveDexClient
    Implements ZenveLor.IBrokerClient
    Implements IDisposable

#Region "Class Members"

    ''' <summary>The service's address when the web INI names none ([DalveDex] APIURL).</summary>
    Private Const DEFAULT_API_URL As String = "https://api.dalvedex.com/v1/"
    ''' <summary>
    ''' Namespace given to every FIXML element built here, and the namespace under which ApplyOrders
    ''' and NewReportedOrder look up ExecRpt, Instrmt and OrdQty; element lookups only match when
    ''' the service uses exactly this string.
    ''' </summary>
    Private Const FIXML_NAMESPACE As String = "http://www.fixprotocol.org/FIXML-5-0-SP2"
    ''' <summary>How often the account's orders are read back from the service, in milliseconds.</summary>
    Private Const POLL_PERIOD As Integer = 2000
    ''' <summary>
    ''' Request timeout in seconds, used when Connect receives zero or a negative value; Request
    ''' multiplies it by 1000 for HttpWebRequest, so 30 becomes 30000 ms.
    ''' </summary>
    Private Const DEFAULT_TIMEOUT As Integer = 30

    ''' <summary>
    ''' Session collections are created by Connect after the login succeeds and set back to Nothing
    ''' by Disconnect, so they are Nothing whenever no session exists; members that index them
    ''' directly need a connected client.
    ''' </summary>
    Private mcolAccounts As ZenveLor.IAccountCollection
    Private mcolOpenOrders As ZenveLor.IOrderCollection
    Private mcolHistOrders As ZenveLor.IOrderCollection
    Private mcolOpenPositions As ZenveLor.IPositionCollection
    Private mcolHistPositions As ZenveLor.IPositionHistCollection
    Private mcolRoutes As ZenveLor.IRouteCollection

    ''' <summary>
    ''' Collaborators from the constructor, kept for the life of the object and passed to the trade
    ''' plan manager and brokerage window that Connect creates.
    ''' </summary>
    Private moSWLiveTradeServer As SyvaNo.CSWLiveTradeServerAPI
    Private moDataManager As ZenveLor.IDataManager
    Private moAnalyzeManager As ZenveLor.IAnalyzeManager
    Private moTradePlanManager As ZenveLor.ITradePlanManager
    Private moOTUtility As ZenveLor.IOTUtility
    Private moBrokerageDB As DAO.Database
    Private moNotifyManager As SyvaNo.CNotificationManager
    ''' <summary>
    ''' Form whose control's BeginInvoke carries each poll result from the timer thread onto the
    ''' program's thread.
    ''' </summary>
    Private moThreadSynch As VelnoMex.frmThreadSynch
    ''' <summary>
    ''' Periodic timer created as the last step of Connect and disposed as one of the first steps of
    ''' Disconnect.
    ''' </summary>
    Private moTimerPoll As Threading.Timer
    ''' <summary>The brokerage window (View > Brokerage) over the accounts, orders and positions, made at the connect.</summary>
    Private WithEvents moNSManager As VTBrokerageUI110.frmBrokerManager
    ''' <summary>
    ''' Subscription handles filled in by the notification manager's Advise calls in Connect;
    ''' Disconnect needs the same handles for the matching Unadvise calls.
    ''' </summary>
    Private msAccountHandle As String, msOrderHandle As String, msPositionHandle As String

    ''' <summary>
    ''' Set only after Connect has wired everything; PollOrders checks it before each tick's work
    ''' and again before handing results on.
    ''' </summary>
    Private mbConnected As Boolean
    ''' <summary>
    ''' Re-entry guard for Disconnect, which is reached from Connect's failure paths, from a second
    ''' Connect and from Dispose; while it is True, Disconnect returns False at once and PollOrders
    ''' does nothing.
    ''' </summary>
    Private mbDisconnecting As Boolean
    ''' <summary>
    ''' Broker entry name from Connect; LoadKey reads the saved keys from the settings section with
    ''' this name, and the Name property returns it.
    ''' </summary>
    Private msAccountName As String
    ''' <summary>
    ''' Base address with a trailing slash, to which Request appends relative paths such as
    ''' accounts.xml.
    ''' </summary>
    Private msAPIURL As String
    ''' <summary>
    ''' The four OAuth values that Connect decrypts or receives; OAuthHeader signs every call with
    ''' the consumer secret and the token secret and sends the consumer key and the token in the
    ''' header.
    ''' </summary>
    Private msConsumerKey As String
    Private msConsumerSecret As String
    Private msOAuthToken As String
    Private msOAuthTokenSecret As String
    Private mnTimeout As Integer
    ''' <summary>
    ''' Only stored here: OrderSupport passes it on and the MaxLeverage property returns it.
    ''' </summary>
    Private mfMaxLeverage As Single

#End Region

    ''' <summary>
    ''' Only stores the collaborators; no settings are read and no service call is made until
    ''' Connect.
    ''' </summary>
    Public Sub New(ByVal oDataManager As ZenveLor.IDataManager, ByVal oAnalyzeManager As ZenveLor.IAnalyzeManager, ByVal oOTUtility As ZenveLor.IOTUtility,
                   ByVal oSWLiveTradeServer As SyvaNo.CSWLiveTradeServerAPI, ByVal oNotifyManager As SyvaNo.CNotificationManager, ByVal oBrokerageDB As DAO.Database,
                   ByVal oThreadSynch As VelnoMex.frmThreadSynch)
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moOTUtility = oOTUtility
        moSWLiveTradeServer = oSWLiveTradeServer
        moNotifyManager = oNotifyManager
        moBrokerageDB = oBrokerageDB
        moThreadSynch = oThreadSynch
    End Sub

    ''' <summary>
    ''' Disconnect runs first so that the timer, window and subscriptions are released while the
    ''' notification manager and utility references it uses are still set; the collaborators are
    ''' dropped after that.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        Me.Disconnect()
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moOTUtility = Nothing
        moNotifyManager = Nothing
        moBrokerageDB = Nothing
        moThreadSynch = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#Region "IBrokerClient Implementation"

    ''' <summary>
    ''' sToken and sTokenSecret are the consumer key and secret (the settings window's connection
    ''' test hands them in); when they are empty, as from the brokerage engine, they are read with
    ''' the OAuth token and token secret from the settings saved for this broker entry
    ''' (sAccountName) in the brokerage database's DalveDex table. The accounts the service lists
    ''' are loaded with their open orders.
    ''' </summary>
    Private Function Connect(ByVal sUserID As String, ByVal sPassword As String, ByVal sAccountName As String, ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, ByVal sToken As String, ByVal sTokenSecret As String, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, ByVal sForexSpotCode As String, ByVal sForexContributor As String, ByVal sPrimaryExchange As String, ByVal sDefaultCurrency As String, ByRef bUnrecoverableError As Boolean, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.Connect
        ' A second Connect first tears down the running session, so the old timer and window are
        ' not left running beside the new ones.
        If mbConnected Then Disconnect()

        msAccountName = sAccountName
        ' For example, an nTimeout of 0 gives 30 seconds, while 45 stays 45.
        mnTimeout = If(nTimeout > 0, nTimeout, DEFAULT_TIMEOUT)
        mfMaxLeverage = fMaxLeverage
        ' The web INI can override the service address under its APIURL item; without an entry the
        ' default constant is used.
        msAPIURL = VelnoMex.CIni.LoadStringFromIni(VelnoMex.modAppUtils.AppPath & VelnoMex.CDBUtils.WebINIPath(), "DalveDex", "APIURL", DEFAULT_API_URL)
        ' Request joins the base address and the path directly, so a configured address ending in
        ' 'v2' would otherwise produce 'v2accounts.xml'.
        If Not msAPIURL.EndsWith("/") Then msAPIURL &= "/"

        ' Opens the broker's settings store; LoadKey reads items from the section named by
        ' msAccountName, which is why that field is set before this point.
        Dim oIni As New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, Broker)
        ' A non-empty argument takes precedence over the saved value, so keys can be tried before
        ' they are saved; the OAuth token and token secret always come from storage.
        msConsumerKey = If(String.IsNullOrEmpty(sToken), LoadKey(oIni, "ConsumerKey"), sToken)
        msConsumerSecret = If(String.IsNullOrEmpty(sTokenSecret), LoadKey(oIni, "ConsumerSecret"), sTokenSecret)
        msOAuthToken = LoadKey(oIni, "OAuthToken")
        msOAuthTokenSecret = LoadKey(oIni, "OAuthTokenSecret")
        ' Released once the four keys are read; nothing after this point reads settings.
        oIni.Dispose()

        ZenveLor.modMain.goProcess.ProcessMajor = TL("Connecting to '%1'", Broker)
        SyvaNo.CLogUtils.LogIt(String.Format("Connecting to '{0}'", Broker), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

        ' The account list is the first signed call: refused keys end the login here.
        Dim nStatus As Integer
        Dim oAccounts As XDocument = Request("GET", "accounts.xml", Nothing, sError, nStatus)
        If oAccounts Is Nothing Then
            ' Only HTTP 401 marks the failure as unrecoverable and replaces the message; timeouts
            ' and other statuses return False with sError holding the transport or service
            ' message.
            If nStatus = 401 Then
                bUnrecoverableError = True
                sError = TL("Login failure, the DalveDex API keys were refused: %1", sError)
            End If
            ' Disconnect resets the flags and raises the disconnect broker event even though no
            ' window or timer exists yet at this point.
            Disconnect()
            Return False
        End If

        ' Fresh collections for this session. Nothing in this class adds to the position
        ' collections, so they are handed to the window empty.
        mcolAccounts = New SyvaNo.CAccountCollection
        mcolOpenOrders = New SyvaNo.COrderCollection
        mcolHistOrders = New SyvaNo.COrderCollection
        mcolOpenPositions = New SyvaNo.CPositionCollection
        mcolHistPositions = New SyvaNo.CPositionHistCollection
        mcolRoutes = New SyvaNo.CRouteCollection
        ' The default route is the only route registered, so PlaceOrder's ContainsRoute check
        ' refuses every other route name.
        mcolRoutes.AddRoute(VelnoMex.COrderUtils.DefaultRoute, New CTKRoute)

        ' Each accountsummary element, matched by local name without a namespace, becomes one
        ' account; SetAccountDetails reads its name and balances.
        For Each xSummary As XElement In oAccounts.Descendants("accountsummary")
            Dim oAccount As ZenveLor.IAccount = New SyvaNo.CAccount
            SetAccountDetails(oAccount, xSummary)
            ' The first account loaded becomes the default, because NumAccounts is 0 only before
            ' the first AddAccount.
            oAccount.DefaultAccount = (mcolAccounts.NumAccounts = 0)
            mcolAccounts.AddAccount(oAccount.AccountName, oAccount)
        Next
        ' An answer with no accountsummary elements fails the connect even though the keys were
        ' accepted.
        If mcolAccounts.NumAccounts = 0 Then
            sError = TL("Account failure, no accounts could be loaded for your DalveDex login.")
            Disconnect()
            Return False
        End If

        ' The orders already at the service are loaded as open orders of their accounts.
        For Each oAccount As ZenveLor.IAccount In mcolAccounts.Accounts
            ' A failed orders read for one account is skipped and the next account is tried; the
            ' connect still succeeds, though sError can still hold that account's message.
            Dim oOrders As XDocument = Request("GET", "accounts/" & oAccount.AccountName & "/orders.xml", Nothing, sError, nStatus)
            If oOrders IsNot Nothing Then ApplyOrders(oOrders)
        Next

        ' The trade plan manager receives this client itself, so it is created only after the
        ' collections exist.
        moTradePlanManager = New VTTradePlanEngine110.CTradePlanManager(Me, moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moThreadSynch, moBrokerageDB, True) With {.NotifyManager = moNotifyManager}
        Dim oWinInfo As ZenveLor.IWindowInfo = Nothing
        moOTUtility.MainWindowDetails(oWinInfo)
        ' The window receives the collection objects themselves, so later changes to them are made
        ' on the same instances it holds. It is then subscribed to account, order and position
        ' events, and the handles are kept for Disconnect.
        moNSManager = New VTBrokerageUI110.frmBrokerManager
        moNSManager.Initialize(True, False, False, True, Me, moTradePlanManager, moOTUtility, oWinInfo.Handle)
        moNSManager.AccountsAdded(mcolAccounts)
        moNSManager.OpenOrdersAdded(mcolOpenOrders)
        moNSManager.HistOrdersAdded(mcolHistOrders)
        moNSManager.OpenPositionsAdded(mcolOpenPositions)
        moNSManager.HistPositionsAdded(mcolHistPositions)
        moNotifyManager.AdviseAccountEvents(Broker, moNSManager, msAccountHandle)
        moNotifyManager.AdviseOrderEvents(Broker, moNSManager, msOrderHandle)
        moNotifyManager.AdvisePositionEvents(Broker, moNSManager, msPositionHandle)
        ' mbConnected is set only once everything is wired, so a Connected check never reports a
        ' session that is only half built.
        mbConnected = True
        moOTUtility.RelayBrokerConnection(True)
        moNotifyManager.NotifyBrokerEvent(Broker, Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuConnect, True, False)
        ' The timer starts last. Its first tick comes 2000 ms later and then every 2000 ms on a
        ' thread-pool thread; a tick whose calls wait up to the timeout can overlap the next one.
        moTimerPoll = New Threading.Timer(AddressOf PollOrders, Nothing, POLL_PERIOD, POLL_PERIOD)
        Return True
    End Function

    Private Function Disconnect() As Boolean Implements ZenveLor.IBrokerClient.Disconnect
        ' Re-entry guard; the Finally below clears the flag even when one of the teardown steps
        ' throws.
        If mbDisconnecting Then Return False
        mbDisconnecting = True
        Try
            ' Cleared first, so a poll tick that is already running hands nothing on once it
            ' reaches its second mbConnected check.
            mbConnected = False
            ' Disposing the timer stops future ticks; a callback that is already running can still
            ' finish.
            If moTimerPoll IsNot Nothing Then
                moTimerPoll.Dispose()
                moTimerPoll = Nothing
            End If
            ' The trade plan manager is disposed now, but the reference is cleared only after the
            ' window it was given has been shut down.
            If moTradePlanManager IsNot Nothing Then moTradePlanManager.Dispose()
            If moOTUtility IsNot Nothing Then moOTUtility.RelayBrokerConnection(False)
            ' The Unadvise calls use the handles saved in Connect and run only when the window
            ' exists, so a connect that failed before creating the window unsubscribes nothing.
            If moNSManager IsNot Nothing Then
                moNotifyManager.UnadviseAccountEvents(Broker, msAccountHandle)
                moNotifyManager.UnadviseOrderEvents(Broker, msOrderHandle)
                moNotifyManager.UnadvisePositionEvents(Broker, msPositionHandle)
                moNSManager.Shutdown()
                moNSManager = Nothing
            End If
            moTradePlanManager = Nothing
            mcolAccounts = Nothing
            mcolOpenOrders = Nothing
            mcolHistOrders = Nothing
            mcolOpenPositions = Nothing
            mcolHistPositions = Nothing
            mcolRoutes = Nothing
            ' Raised on every Disconnect that gets past the guard, including those called from
            ' Connect's failure paths.
            If moNotifyManager IsNot Nothing Then moNotifyManager.NotifyBrokerEvent(Broker, Name, SyvaNo.CNotificationManager.enuBrokerEvent.enuDisconnect, True, False)
            Return True
        Finally
            mbDisconnecting = False
        End Try
    End Function

    Private Sub CloseManagers() Implements ZenveLor.IBrokerClient.CloseManagers
    End Sub

    Private Sub ShowAccountInfo() Implements ZenveLor.IBrokerClient.ShowAccountInfo
        ShowWindow(Sub() moNSManager.ShowAccountInfo())
    End Sub

    Private Sub ShowPositionInfo() Implements ZenveLor.IBrokerClient.ShowPositionInfo
        ShowWindow(Sub() moNSManager.ShowPositionInfo())
    End Sub

    Private Sub ShowOrderInfo() Implements ZenveLor.IBrokerClient.ShowOrderInfo
        ShowWindow(Sub() moNSManager.ShowOrderInfo())
    End Sub

    ''' <summary>The brokerage window brought up on one of its pages (while connected).</summary>
    Private Sub ShowWindow(ByVal oShowPage As Action)
        ' Does nothing before Connect or after Disconnect, when the window reference is Nothing.
        If moNSManager Is Nothing Then Exit Sub
        ' A minimised window is restored before the requested page is selected and the window is
        ' raised.
        moNSManager.WindowState = Windows.Forms.FormWindowState.Normal
        oShowPage()
        moNSManager.BringToFront()
    End Sub

    ''' <summary>Place Order in the window: the order dialog for the account, the order sent to the service.</summary>
    Private Sub moNSManager_OnPlaceOrder(ByVal sAccountName As String) Handles moNSManager.OnPlaceOrder
        ' Starts from an order that has only the account set; the dialog fills in the rest through
        ' GetValues.
        Dim oOrder As ZenveLor.IOrder = New SyvaNo.COrder With {.AccountName = sAccountName}
        Dim oSetup As New VTBrokerageUI110.frmOrderSetup
        ' The dialog receives the OrderSupport built from the current accounts and the fixed list
        ' of order types, actions and times in force.
        oSetup.Initialize(oOrder, OrderSupport(), False, False, True)
        If oSetup.ShowDialog(moNSManager) <> Windows.Forms.DialogResult.OK Then Exit Sub
        oSetup.GetValues(oOrder)
        ' The symbol type is left invalid, so PlaceOrder takes it from the symbol definition it
        ' looks up.
        Dim oDetails As New ZenveLor.CTypePlaceOrderDetails With {.sAccountName = oOrder.AccountName, .sSymbol = oOrder.Symbol, .nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeInvalid,
            .nPeriodicity = oOrder.Periodicity, .nCompression = oOrder.Compression, .nOrderAction = oOrder.OrderAction, .nOrderType = oOrder.OrderType,
            .nOrderTIF = oOrder.TimeInForce, .sOrderRoute = oOrder.Route, .dStopPrice = oOrder.StopPrice, .dLimitPrice = oOrder.LimitPrice, .fQuantity = oOrder.Quantity}
        Dim sToken As String = String.Empty
        ' PlaceOrder returns its reason through the token argument; its first checks (missing
        ' symbol, route or account, unknown account or route) return without setting one, so the
        ' message can show an empty reason.
        If Not PlaceOrder(oDetails, sToken, Nothing) Then moNSManager.ShowError(TL("Order could not be place for the following reason: '%1'", sToken))
    End Sub

    ''' <summary>Cancel Order in the window: the order cancelled at the service.</summary>
    Private Sub moNSManager_OnCancelOrder(ByVal sOrderNumber As String) Handles moNSManager.OnCancelOrder
        ' CancelOrder's message, either an unknown order number or the service's refusal, is shown
        ' in the window.
        Dim sError As String = String.Empty
        If Not CancelOrder(sOrderNumber, sError) Then moNSManager.ShowError(sError)
    End Sub

    Private Sub ShowNotifications() Implements ZenveLor.IBrokerClient.ShowNotifications
    End Sub

    Private Function EditSettings() As Boolean Implements ZenveLor.IBrokerClient.EditSettings
        Return False
    End Function

    Private Function OrderSupport() As ZenveLor.IOrderSupport Implements ZenveLor.IBrokerClient.OrderSupport
        ' Built fresh on each call, so the account figures are the values last stored on the
        ' account objects.
        Dim oOrderSupport As ZenveLor.IOrderSupport = New VelnoMex.COrderSupport(Me.Broker)
        Dim anActions() As ZenveLor.IOrder.enuOrderAction = {ZenveLor.IOrder.enuOrderAction.enuBuy, ZenveLor.IOrder.enuOrderAction.enuSell, ZenveLor.IOrder.enuOrderAction.enuSellShort, ZenveLor.IOrder.enuOrderAction.enuCover}
        Dim anTIFs() As ZenveLor.IOrder.enuTimeInForce = {ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuGTC}
        Dim asRoutes() As String = {VelnoMex.COrderUtils.DefaultRoute}

        With oOrderSupport
            ' Before Connect there are no accounts, and only the order types, route, times in
            ' force and leverage are described.
            If mcolAccounts IsNot Nothing Then
                For Each oAccount As ZenveLor.IAccount In mcolAccounts.Accounts
                    .AddAccountSupport(oAccount.AccountName, oAccount.Margin, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.CurrentEquity, oAccount.TotalPositionsValue)
                Next
            End If
            .DefaultRoute = VelnoMex.COrderUtils.DefaultRoute
            ' Three symbol types times four order types give 12 entries, each allowing the same
            ' four actions, the default route, and Day or GTC time in force.
            For Each nSymbolType As ZenveLor.enuSymbolType In {ZenveLor.enuSymbolType.enuSymbolTypeStock, ZenveLor.enuSymbolType.enuSymbolTypeFund, ZenveLor.enuSymbolType.enuSymbolTypeOption}
                For Each nOrderType As ZenveLor.IOrder.enuOrderType In {ZenveLor.IOrder.enuOrderType.enuMarket, ZenveLor.IOrder.enuOrderType.enuLimit, ZenveLor.IOrder.enuOrderType.enuStopMarket, ZenveLor.IOrder.enuOrderType.enuStopLimit}
                    .AddOrderTypeSupport(nSymbolType, nOrderType, anActions, asRoutes, anTIFs, False)
                Next
            Next
            .MaxLeverage = mfMaxLeverage
            .AllorNone = False
        End With
        Return oOrderSupport
    End Function

    ''' <summary>
    ''' The cancel-by-filter members differ only in which open orders they select; each hands its
    ''' selection to CancelOrderList, and each indexes mcolOpenOrders directly, so it needs a
    ''' connected session.
    ''' </summary>
    Private Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrders
        Return CancelOrderList(mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType), sError)
    End Function

    Private Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrders
        Return CancelOrderList(mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry), sError)
    End Function

    Private Function CancelOrdersByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrdersByUnderlyer
        Return CancelOrderList(mcolOpenOrders.OrdersByUnderlyer(sAccountName, sSymbol, sCountry, sExchange, nSymbolType), sError)
    End Function

    Private Function CancelAllOrdersInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelAllOrdersInAccount
        Return CancelOrderList(mcolOpenOrders.OrdersByAccount(sAccountName), sError)
    End Function

    ''' <summary>
    ''' The service answers a cancel with the order's new status; a cancelled order leaves the open
    ''' orders for the history at once.
    ''' </summary>
    Private Function CancelOrder(ByVal sOrderNumber As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrder
        ' Only orders still in the open collection can be cancelled; finished orders have already
        ' moved to the history.
        If mcolOpenOrders Is Nothing OrElse Not mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            sError = TL("The given order number '%1' does not exist!", sOrderNumber)
            Return False
        End If
        Dim oOrder As ZenveLor.IOrder = mcolOpenOrders.Order(sOrderNumber)
        SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: DalveDex cancelling order (Order Number: {2}).", oOrder.Symbol, oOrder.Exchange, sOrderNumber), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)

        ' The cancel request repeats the order's own action, type, time in force, quantity, prices
        ' and instrument; OrigID names the order to cancel.
        Dim xCancel As XElement = FixmlOrder("OrdCxlReq", oOrder.AccountName, oOrder.OrderAction, oOrder.OrderType, oOrder.TimeInForce, oOrder.Quantity, oOrder.LimitPrice, oOrder.StopPrice, oOrder.Symbol, oOrder.SymbolType, oOrder.OptionContract)
        xCancel.Add(New XAttribute("OrigID", sOrderNumber))
        Dim sStatus As String = SendOrder(oOrder.AccountName, xCancel, sError)
        ' On failure sError already holds the reason from Request.
        If sStatus Is Nothing Then Return False
        ' The order takes the status the service answered. If that status is anything other than
        ' cancelled, the order stays open until a poll reports it done.
        oOrder.OrderEvent = CTKUtils.OrderEventFromString(sStatus)
        If oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled Then CloseOrder(oOrder)
        Return True
    End Function

    ''' <summary>
    ''' Cancels the orders given, stopping at the first failure (finished orders have already left
    ''' the open orders for the history).
    ''' </summary>
    Private Function CancelOrderList(ByVal colOrders As IEnumerable(Of ZenveLor.IOrder), ByRef sError As String) As Boolean
        ' ToList takes a snapshot first, because CancelOrder can remove orders from the collection
        ' that the filter was built over.
        For Each oOrder As ZenveLor.IOrder In colOrders.ToList()
            If Not CancelOrder(oOrder.OrderNumber, sError) Then Return False
        Next
        Return True
    End Function

    Private Function CloseEntirePosition(ByVal sAccountName As String, ByVal sUnderlyer As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bConfirmValues As Boolean, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseEntirePosition
        ' The trade plan is unapplied first; if that fails, no order is cancelled and no position
        ' is closed.
        If moTradePlanManager IsNot Nothing Then
            If Not moTradePlanManager.UnapplyTradePlan(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sError) Then Return False
        End If
        Dim sCancelError As String = String.Empty
        ' Cancel errors go into a separate string that is ignored, so a failed cancel does not
        ' stop the closing orders.
        CancelOrdersByUnderlyer(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sCancelError)
        Dim oPositionManager As ZenveLor.IPositionManager = mcolOpenPositions.Position(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType)
        ' An underlyer with no open position counts as success.
        If oPositionManager Is Nothing Then Return True
        ' The position's sub-positions are passed in its PositionsShortFirst order, with nSide 0
        ' so that both long and short sides are closed.
        Return ClosePositions(oPositionManager.PositionsShortFirst(), 0, sError)
    End Function

    Public Function CloseSubPosition(ByVal oSubPosition As ZenveLor.IPosition, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseSubPosition
        Return ClosePositions({oSubPosition}, 0, sError)
    End Function

    Private Function CloseAllPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseAllPositionsInAccount
        Return ClosePositions(mcolOpenPositions.SubPositionsByAccount(sAccountName), 0, sError)
    End Function

    Private Function CloseLongPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseLongPositionsInAccount
        Return ClosePositions(mcolOpenPositions.SubPositionsByAccount(sAccountName), 1, sError)
    End Function

    Private Function CloseShortPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseShortPositionsInAccount
        Return ClosePositions(mcolOpenPositions.SubPositionsByAccount(sAccountName), -1, sError)
    End Function

    Private Function CloseAllPositions(ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CloseAllPositions
        Return ClosePositions(mcolOpenPositions.SubPositions(), 0, sError)
    End Function

    ''' <summary>
    ''' Closes each sub-position (only the long ones with nSide 1, the short ones with -1) with a
    ''' market order for its quantity, stopping at the first that the service refuses.
    ''' </summary>
    Private Function ClosePositions(ByVal colPositions As IEnumerable(Of ZenveLor.IPosition), ByVal nSide As Integer, ByRef sError As String) As Boolean
        For Each oPosition As ZenveLor.IPosition In colPositions.ToList()
            ' Flat sub-positions are skipped, and so are those of the other sign when nSide is 1
            ' or -1. For example, a quantity of -200 with nSide 1 gives a Sign of -1, which is not
            ' 1, so it is skipped.
            If oPosition.AggregateQuantity = 0 OrElse (nSide <> 0 AndAlso Math.Sign(oPosition.AggregateQuantity) <> nSide) Then Continue For
            ' A positive quantity closes with Sell and a negative one with Cover, always as a Day
            ' market order on the default route for the absolute quantity: -200 becomes Cover 200.
            Dim oDetails As New ZenveLor.CTypePlaceOrderDetails With {.sSymbol = oPosition.Symbol, .nSymbolType = oPosition.SymbolType,
                .OptionContract = oPosition.OptionContract, .nPeriodicity = oPosition.Periodicity, .nCompression = oPosition.Compression,
                .nOrderAction = If(oPosition.AggregateQuantity > 0, ZenveLor.IOrder.enuOrderAction.enuSell, ZenveLor.IOrder.enuOrderAction.enuCover),
                .nOrderType = ZenveLor.IOrder.enuOrderType.enuMarket, .nOrderTIF = ZenveLor.IOrder.enuTimeInForce.enuDay,
                .sOrderRoute = VelnoMex.COrderUtils.DefaultRoute, .fQuantity = CSng(Math.Abs(oPosition.AggregateQuantity)), .sAccountName = oPosition.AccountName}
            Dim sToken As String = String.Empty
            ' Orders already placed for earlier sub-positions remain sent when a later one is
            ' refused; the loop does not undo them.
            If Not PlaceOrder(oDetails, sToken, Nothing) Then
                sError = sToken
                Return False
            End If
        Next
        Return True
    End Function

    Private Function AddAccount(ByVal sAccountName As String, ByVal sAccountNumber As String, ByVal dCash As Double, ByRef oCommissions As ZenveLor.ICommissions, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, ByVal dDate As Date, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.AddAccount
        sError = TL("Adding an account is not supported in DalveDex")
        Return False
    End Function

    Private Function ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ResetAccount
        sError = TL("Resetting an account is not supported in DalveDex!")
        Return False
    End Function

    Private Function SetDefaultAccount(ByVal sAccountName As String) As Boolean Implements ZenveLor.IBrokerClient.SetDefaultAccount
        ' An unknown account name, or no session at all, returns False and leaves the current
        ' default unchanged.
        If mcolAccounts Is Nothing OrElse Not mcolAccounts.ContainsAccount(sAccountName) Then Return False
        Return mcolAccounts.SetDefaultAccount(sAccountName)
    End Function

    Private Function DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.DeleteAccount
        sError = TL("Account deletion is not supported in DalveDex.")
        Return False
    End Function

    Private Function DeleteAllAccounts(ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.DeleteAllAccounts
        sError = TL("Account deletion is not supported in DalveDex.")
        Return False
    End Function

    ''' <summary>
    ''' Sends the order as FIXML to the account's orders; the service's order ID comes back in
    ''' sOrderToken, and the order is added to the open orders. A refusal (here or by the service)
    ''' returns False with the reason in sOrderToken.
    ''' </summary>
    Private Function PlaceOrder(ByVal oOrderDetails As ZenveLor.CTypePlaceOrderDetails, ByRef sOrderToken As String, ByRef aoOrdersToSubmit As List(Of ZenveLor.ITradePlanOrder)) As Boolean Implements ZenveLor.IBrokerClient.PlaceOrder
        ' These first checks return False without writing a reason into sOrderToken.
        If String.IsNullOrEmpty(oOrderDetails.sSymbol) OrElse oOrderDetails.sOrderRoute Is Nothing OrElse oOrderDetails.sAccountName Is Nothing Then Return False
        ' mcolRoutes holds only the default route, so any other route name is refused here.
        If mcolAccounts Is Nothing OrElse Not mcolAccounts.ContainsAccount(oOrderDetails.sAccountName) OrElse Not mcolRoutes.ContainsRoute(oOrderDetails.sOrderRoute) Then Return False

        Dim sSymbol As String = oOrderDetails.sSymbol
        ' For an option, the symbol looked up and sent is the underlyer, and the symbol type is
        ' set to option whatever the caller gave.
        If oOrderDetails.OptionContract IsNot Nothing Then
            oOrderDetails.nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption
            sSymbol = oOrderDetails.OptionContract.UnderlyingSymbol
        End If
        Dim oSymbolDef As ZenveLor.INSSymbol = Nothing
        ' Every lookup uses the client's Country property, which is always "US".
        moOTUtility.GetSymbolInfo(sSymbol, Me.Country, oSymbolDef)
        If oSymbolDef Is Nothing Then
            sOrderToken = TL("The symbol information for '%1' could not be loaded.", oOrderDetails.sSymbol)
            Return False
        End If
        ' The looked-up type is used only when the caller left the type invalid, as the window's
        ' Place Order handler does.
        If oOrderDetails.nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeInvalid Then oOrderDetails.nSymbolType = oSymbolDef.SymbolType

        Dim oRoute As ZenveLor.IRoute = mcolRoutes.Route(oOrderDetails.sOrderRoute)
        If Not oRoute.IsAllowableOrderType(oOrderDetails.nOrderType) Then
            sOrderToken = TL("Route does not support given order type!")
            Return False
        End If
        If Not oRoute.IsAllowableTIF(oOrderDetails.nOrderTIF) Then
            sOrderToken = TL("Route does not support given order TIF!")
            Return False
        End If
        ' Checked before anything is sent. For example, a limit order with a limit price of 0 is
        ' refused, while a market order's prices are never examined.
        If Not ValidPrices(oOrderDetails.nOrderType, oOrderDetails.dLimitPrice, oOrderDetails.dStopPrice) Then
            sOrderToken = TL("Invalid order price(s) given or obtained for order.")
            Return False
        End If

        SyvaNo.CLogUtils.LogIt(String.Format("{0}, {1}: DalveDex Place Order (Order Type: {2}).", oOrderDetails.sSymbol, oSymbolDef.Exchange, VelnoMex.COrderUtils.OrderTypeToString(oOrderDetails.nOrderType)), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
        ' The FIXML carries the underlyer symbol together with the option contract's details, not
        ' the option's own symbol.
        Dim xOrder As XElement = FixmlOrder("Order", oOrderDetails.sAccountName, oOrderDetails.nOrderAction, oOrderDetails.nOrderType, oOrderDetails.nOrderTIF, oOrderDetails.fQuantity, oOrderDetails.dLimitPrice, oOrderDetails.dStopPrice, sSymbol, oOrderDetails.nSymbolType, oOrderDetails.OptionContract)
        Dim sError As String = String.Empty
        Dim sOrderID As String = String.Empty
        ' SendOrder also returns the service's client order ID, which becomes the order's number,
        ' its token and its key in mcolOpenOrders.
        Dim sStatus As String = SendOrder(oOrderDetails.sAccountName, xOrder, sError, sOrderID)
        If sStatus Is Nothing Then
            sOrderToken = sError
            Return False
        End If

        Dim oOrder As ZenveLor.IOrder = New SyvaNo.COrder
        With oOrder
            .AccountName = oOrderDetails.sAccountName
            .OrderNumber = sOrderID
            .Token = sOrderID
            ' The local order records the option's own symbol, while its underlyer fields come
            ' from the looked-up definition.
            .Symbol = If(oOrderDetails.OptionContract Is Nothing, oOrderDetails.sSymbol, oOrderDetails.OptionContract.Symbol)
            .Country = oSymbolDef.Country
            .Exchange = oSymbolDef.Exchange
            .SymbolType = oOrderDetails.nSymbolType
            .UnderlyerSymbol = sSymbol
            .UnderlyerCountry = oSymbolDef.Country
            .UnderlyerExchange = oSymbolDef.Exchange
            .UnderlyerSymbolType = oSymbolDef.SymbolType
            .OptionContract = oOrderDetails.OptionContract
            .Periodicity = oOrderDetails.nPeriodicity
            .Compression = oOrderDetails.nCompression
            .OrderAction = oOrderDetails.nOrderAction
            .OrderType = oOrderDetails.nOrderType
            .TimeInForce = oOrderDetails.nOrderTIF
            .Quantity = oOrderDetails.fQuantity
            .LimitPrice = oOrderDetails.dLimitPrice
            .StopPrice = oOrderDetails.dStopPrice
            .LastPrice = oOrderDetails.dLastPrice
            .Route = VelnoMex.COrderUtils.DefaultRoute
            ' The order date is the local time of placement, not a timestamp from the service.
            .OrderDate = Now
            .Replaceable = True
            .OrderEvent = CTKUtils.OrderEventFromString(sStatus)
            ' Acknowledged is set only when the immediate status maps to acknowledged; other
            ' statuses wait for ApplyOrders to change them.
            .Acknowledged = (.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged)
        End With
        ' Added before the notifications are raised, so the order is already in the open orders
        ' when listeners hear of it.
        mcolOpenOrders.AddOrder(sOrderID, oOrder)
        sOrderToken = sOrderID
        moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderSubmitted, oOrder)
        ' A second notification follows only when the immediate answer was an acknowledgement.
        If oOrder.Acknowledged Then moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderAcknowledged, oOrder)
        Return True
    End Function

    ''' <summary>The quantity stays the open order's: the service changes type, time in force and prices.</summary>
    Private Function ReplaceOrder(ByVal sOrderNumber As String, ByVal oOrderDetails As ZenveLor.CTypePlaceOrderDetails, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ReplaceOrder
        ' Only orders that are still open can be replaced.
        If mcolOpenOrders Is Nothing OrElse Not mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            sError = TL("Order number '%1' cannot be found!", sOrderNumber)
            Return False
        End If
        If Not ValidPrices(oOrderDetails.nOrderType, oOrderDetails.dLimitPrice, oOrderDetails.dStopPrice) Then
            sError = TL("Invalid order price(s) given or obtained for order.")
            Return False
        End If
        Dim oOrder As ZenveLor.IOrder = mcolOpenOrders.Order(sOrderNumber)
        ' Action, quantity, instrument and option come from the open order, and only type, time in
        ' force and prices come from oOrderDetails; UnderlyerSymbol is used because an option goes
        ' out as its underlyer plus the contract details.
        Dim xReplace As XElement = FixmlOrder("OrdCxlRplcReq", oOrder.AccountName, oOrder.OrderAction, oOrderDetails.nOrderType, oOrderDetails.nOrderTIF, oOrder.Quantity, oOrderDetails.dLimitPrice, oOrderDetails.dStopPrice, oOrder.UnderlyerSymbol, oOrder.SymbolType, oOrder.OptionContract)
        xReplace.Add(New XAttribute("OrigID", sOrderNumber))
        Dim sStatus As String = SendOrder(oOrder.AccountName, xReplace, sError)
        If sStatus Is Nothing Then
            ' A refusal is reported as replace-rejected, and the local order keeps its old values.
            moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderReplaceRejected, oOrder)
            Return False
        End If
        ' The local fields change only after the service has accepted the replacement, so they
        ' match what was sent.
        oOrder.OrderType = oOrderDetails.nOrderType
        oOrder.TimeInForce = oOrderDetails.nOrderTIF
        oOrder.LimitPrice = oOrderDetails.dLimitPrice
        oOrder.StopPrice = oOrderDetails.dStopPrice
        oOrder.OrderEvent = CTKUtils.OrderEventFromString(sStatus)
        moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderReplacePlaced, oOrder)
        Return True
    End Function

    ''' <summary>
    ''' The Advise and Unadvise members pass straight to the notification manager under this
    ''' broker's name; the handle written to sHandle is what the caller later passes to the matching
    ''' Unadvise.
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

    Private Sub ImportPortfolio(ByVal sDBPath As String) Implements ZenveLor.IBrokerClient.ImportPortfolio
    End Sub

    Private Function SupportedMode(ByVal nMode As ZenveLor.enuMode) As Boolean Implements ZenveLor.IBrokerClient.SupportedMode
        ' Auto, real and simulation modes are supported; any other mode returns False.
        Return (nMode = ZenveLor.enuMode.AUTO_MODE) Or (nMode = ZenveLor.enuMode.REAL_MODE) Or (nMode = ZenveLor.enuMode.SIMULATION_MODE)
    End Function

    Private Sub AddOpenNotification(ByVal oNotification As ZenveLor.IOrderNotification) Implements ZenveLor.IBrokerClient.AddOpenNotification
    End Sub

    Private Sub ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Implements ZenveLor.IBrokerClient.ClearOpenNotifications
    End Sub

    Private Function ValidateTradePlan(ByVal oTradePlan As ZenveLor.ITradePlan, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.ValidateTradePlan
        Return True
    End Function

    Private Sub ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements ZenveLor.IBrokerClient.ProcessSymbolPortfolio
    End Sub

    Private Sub ProcessEntirePortfolio(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements ZenveLor.IBrokerClient.ProcessEntirePortfolio
    End Sub

    Private Function SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.SafeToClosePosition
        Return True
    End Function

    Private Function GetBrokerSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As String Implements ZenveLor.IBrokerClient.GetBrokerSymbol
        Return sSymbol
    End Function

    Private Sub UpdateEquityCurve(ByVal sAccountName As String) Implements ZenveLor.IBrokerClient.UpdateEquityCurve
    End Sub

    ''' <summary>The broker entry's name given to Connect.</summary>
    Private ReadOnly Property Name() As String Implements ZenveLor.IBrokerClient.Name
        Get
            Return msAccountName
        End Get
    End Property

    Private ReadOnly Property Broker() As String Implements ZenveLor.IBrokerClient.Broker
        Get
            ' Key under which every notification is advised and raised, and the name passed to the
            ' settings store opened in Connect.
            Return "DalveDex"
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
            Return mcolHistOrders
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

    Private ReadOnly Property Country() As String Implements ZenveLor.IBrokerClient.Country
        Get
            ' Country used for every symbol lookup in PlaceOrder and NewReportedOrder.
            Return "US"
        End Get
    End Property

    ''' <summary>
    ''' No user ID or password is kept, because the service is reached with OAuth keys only; Connect
    ''' ignores sUserID and sPassword.
    ''' </summary>
    Private ReadOnly Property UserID() As String Implements ZenveLor.IBrokerClient.UserID
        Get
            Return String.Empty
        End Get
    End Property

    Private ReadOnly Property Password() As String Implements ZenveLor.IBrokerClient.Password
        Get
            Return String.Empty
        End Get
    End Property

    Private ReadOnly Property Timeout() As Integer Implements ZenveLor.IBrokerClient.Timeout
        Get
            Return mnTimeout
        End Get
    End Property

    Private ReadOnly Property Host() As String Implements ZenveLor.IBrokerClient.Host
        Get
            ' Connect also ignores the host, port and client ID it receives, so these members
            ' return empty values.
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
            Return False
        End Get
    End Property

    Private ReadOnly Property MaxLeverage() As Single Implements ZenveLor.IBrokerClient.MaxLeverage
        Get
            Return mfMaxLeverage
        End Get
    End Property

    Private ReadOnly Property ForexSpotCode() As String Implements ZenveLor.IBrokerClient.ForexSpotCode
        Get
            Return String.Empty
        End Get
    End Property

    Private ReadOnly Property ForexContributor() As String Implements ZenveLor.IBrokerClient.ForexContributor
        Get
            Return String.Empty
        End Get
    End Property

#End Region

#Region "The DalveDex service"

    ''' <summary>A key saved by Broker Settings for this entry: Base64 of the TripleDES-encrypted text.</summary>
    Private Function LoadKey(ByVal oIni As VelnoMex.CIni, ByVal sItem As String) As String
        ' Reads from the section named by msAccountName; a missing item comes back as an empty
        ' string and skips decryption.
        Dim sKey As String = oIni.LoadData(msAccountName, sItem, "")
        ' Convert.FromBase64String throws FormatException for text that is not Base64; nothing
        ' here catches it, so Connect would throw instead of returning False.
        If sKey.Length > 0 Then sKey = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(sKey))
        Return sKey
    End Function

    ''' <summary>
    ''' One call of the service, signed with OAuth 1.0 (HMAC-SHA1). Returns the answer, or Nothing
    ''' with the service's reason (or the failure) in sError and the HTTP status in nStatus.
    ''' </summary>
    Private Function Request(ByVal sMethod As String, ByVal sPath As String, ByVal xBody As XElement, ByRef sError As String, Optional ByRef nStatus As Integer = 0) As XDocument
        Dim sURL As String = msAPIURL & sPath
        Try
            ' A new HttpWebRequest is created for each call; this class keeps no connection state
            ' between calls.
            Dim oRequest As Net.HttpWebRequest = CType(Net.WebRequest.Create(sURL), Net.HttpWebRequest)
            oRequest.Method = sMethod
            oRequest.Timeout = mnTimeout * 1000
            ' The header is signed over the method and the full URL; OAuthHeader covers no query
            ' string, and none of the paths used here has one.
            oRequest.Headers.Add("Authorization", OAuthHeader(sMethod, sURL))
            If xBody IsNot Nothing Then
                ' The body is sent unindented as UTF-8, and ContentLength is its byte count rather
                ' than its character count.
                Dim abBody() As Byte = Text.Encoding.UTF8.GetBytes(xBody.ToString(SaveOptions.DisableFormatting))
                oRequest.ContentType = "text/xml"
                oRequest.ContentLength = abBody.Length
                Using oStream As IO.Stream = oRequest.GetRequestStream()
                    oStream.Write(abBody, 0, abBody.Length)
                End Using
            End If
            ' GetResponse throws WebException for HTTP error statuses, so only success responses
            ' reach this point; a success body that is not XML raises XmlException, which is not
            ' caught here.
            Using oResponse As Net.HttpWebResponse = CType(oRequest.GetResponse(), Net.HttpWebResponse)
                nStatus = oResponse.StatusCode
                Using oReader As New IO.StreamReader(oResponse.GetResponseStream())
                    Return XDocument.Parse(oReader.ReadToEnd())
                End Using
            End Using
        Catch ex As Net.WebException
            sError = ex.Message
            ' Without an HTTP response (timeout, name lookup or refused connection), nStatus keeps
            ' the value it came in with and sError is the exception message.
            If TypeOf ex.Response Is Net.HttpWebResponse Then
                nStatus = CType(ex.Response, Net.HttpWebResponse).StatusCode
                Try
                    Using oReader As New IO.StreamReader(ex.Response.GetResponseStream())
                        ' When the error body is XML with an error element under its root, that
                        ' text replaces the exception message; a body that is not XML leaves the
                        ' message as it was.
                        Dim xError As XElement = XDocument.Parse(oReader.ReadToEnd()).Root.Element("error")
                        If xError IsNot Nothing Then sError = xError.Value
                    End Using
                Catch exBody As Xml.XmlException
                End Try
            End If
            ' Every failed call is logged with its method, path and reason before Nothing is
            ' returned.
            SyvaNo.CLogUtils.LogIt(String.Format("DalveDex {0} {1} failed: {2}", sMethod, sPath, sError), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
            Return Nothing
        End Try
    End Function

    ''' <summary>The OAuth 1.0 Authorization header of a call without query parameters.</summary>
    Private Function OAuthHeader(ByVal sMethod As String, ByVal sURL As String) As String
        ' A SortedDictionary with ordinal comparison puts the parameters in byte order by name, as
        ' the signature base string requires. Each call gets a new nonce (32 hex digits from the
        ' GUID) and the current Unix time in seconds.
        Dim colParams As New SortedDictionary(Of String, String)(StringComparer.Ordinal) From {
            {"oauth_consumer_key", msConsumerKey},
            {"oauth_nonce", Guid.NewGuid().ToString("N")},
            {"oauth_signature_method", "HMAC-SHA1"},
            {"oauth_timestamp", CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds).ToString()},
            {"oauth_token", msOAuthToken},
            {"oauth_version", "1.0"}}
        ' The base string is the upper-case method, the encoded URL and the encoded join of
        ' encoded pairs. The '=' and '&' inside the parameter list are therefore encoded a second
        ' time: 'a=b&c=d' becomes 'a%3Db%26c%3Dd'.
        Dim sBase As String = sMethod.ToUpperInvariant() & "&" & Uri.EscapeDataString(sURL) & "&" &
            Uri.EscapeDataString(String.Join("&", colParams.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value))))
        ' The key is the encoded consumer secret, '&' and the encoded token secret. The signature
        ' is added only after the base string is built, so it is not part of what it signs.
        Using oHMAC As New Security.Cryptography.HMACSHA1(Text.Encoding.ASCII.GetBytes(Uri.EscapeDataString(msConsumerSecret) & "&" & Uri.EscapeDataString(msOAuthTokenSecret)))
            colParams.Add("oauth_signature", Convert.ToBase64String(oHMAC.ComputeHash(Text.Encoding.ASCII.GetBytes(sBase))))
        End Using
        ' The header lists all seven parameters, signature included, each value encoded and quoted
        ' and separated by ', '.
        Return "OAuth " & String.Join(", ", colParams.Select(Function(p) Uri.EscapeDataString(p.Key) & "=""" & Uri.EscapeDataString(p.Value) & """"))
    End Function

    ''' <summary>
    ''' A FIXML request (Order, OrdCxlReq or OrdCxlRplcReq) in the service's codes; an option goes
    ''' out as its underlyer with the contract's call or put, expiry and strike.
    ''' </summary>
    Private Function FixmlOrder(ByVal sRequest As String, ByVal sAccount As String, ByVal nAction As ZenveLor.IOrder.enuOrderAction, ByVal nType As ZenveLor.IOrder.enuOrderType, ByVal nTIF As ZenveLor.IOrder.enuTimeInForce,
                                ByVal fQuantity As Double, ByVal dLimitPrice As Double, ByVal dStopPrice As Double, ByVal sSymbol As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oOption As ZenveLor.IOption) As XElement
        Dim ns As XNamespace = FIXML_NAMESPACE
        ' The time in force, type and side use the codes from CTKUtils; the account travels as the
        ' Acct attribute.
        Dim xOrder As New XElement(ns + sRequest,
            New XAttribute("TmInForce", CTKUtils.OrderTIFToChar(nTIF)),
            New XAttribute("Typ", CTKUtils.OrderTypeToChar(nType)),
            New XAttribute("Side", CTKUtils.OrderActionToInt(nAction)),
            New XAttribute("Acct", sAccount))
        ' Prices are written only for the types that the COrderUtils checks accept. Prices,
        ' strike, expiry and quantity are all formatted with goUSCulture rather than the thread's
        ' culture.
        If VelnoMex.COrderUtils.IsLimitOrder(nType) Then xOrder.Add(New XAttribute("Px", dLimitPrice.ToString(goUSCulture)))
        If VelnoMex.COrderUtils.IsStopOrder(nType) Then xOrder.Add(New XAttribute("StopPx", dStopPrice.ToString(goUSCulture)))
        Dim xInstrument As New XElement(ns + "Instrmt", New XAttribute("SecTyp", CTKUtils.SymbolTypeToString(nSymbolType)), New XAttribute("Sym", sSymbol))
        If oOption IsNot Nothing Then
            ' CFI is OC for a call and OP for a put; the expiry goes out as year-month-day.
            xInstrument.Add(New XAttribute("CFI", If(oOption.Call, "OC", "OP")), New XAttribute("MatDt", oOption.ExpirationDate.ToString("yyyy-MM-dd", goUSCulture)),
                            New XAttribute("StrkPx", oOption.StrikePrice.ToString(goUSCulture)))
        End If
        ' The instrument and then the quantity are appended as child elements after the
        ' attributes.
        xOrder.Add(xInstrument, New XElement(ns + "OrdQty", New XAttribute("Qty", fQuantity.ToString(goUSCulture))))
        Return xOrder
    End Function

    ''' <summary>Posts a FIXML request to the account's orders; returns the order's status code, or Nothing with the reason in sError.</summary>
    Private Function SendOrder(ByVal sAccount As String, ByVal xRequest As XElement, ByRef sError As String, Optional ByRef sOrderID As String = Nothing) As String
        ' The request is wrapped in a FIXML root element in the same namespace before it is
        ' posted.
        Dim xFixml As New XElement(XName.Get("FIXML", FIXML_NAMESPACE), xRequest)
        Dim oAnswer As XDocument = Request("POST", "accounts/" & sAccount & "/orders.xml", xFixml, sError)
        If oAnswer Is Nothing Then Return Nothing
        ' CStr of a missing element gives Nothing. An answer without clientorderid leaves sOrderID
        ' Nothing, and one without orderstatus returns Nothing, which callers treat as a failure
        ' while sError stays empty.
        sOrderID = CStr(oAnswer.Root.Element("clientorderid"))
        Return CStr(oAnswer.Root.Element("orderstatus"))
    End Function

    ''' <summary>
    ''' A zero or negative price fails only for the kind of price the order type uses: a stop order
    ''' with a stop price of 0 fails, while a market order with both prices 0 passes.
    ''' </summary>
    Private Function ValidPrices(ByVal nType As ZenveLor.IOrder.enuOrderType, ByVal dLimitPrice As Double, ByVal dStopPrice As Double) As Boolean
        If VelnoMex.COrderUtils.IsLimitOrder(nType) AndAlso dLimitPrice <= 0 Then Return False
        If VelnoMex.COrderUtils.IsStopOrder(nType) AndAlso dStopPrice <= 0 Then Return False
        Return True
    End Function

    ''' <summary>An account summary of the service: its number, value, cash and stock buying power.</summary>
    Private Sub SetAccountDetails(ByVal oAccount As ZenveLor.IAccount, ByVal xSummary As XElement)
        Dim xBalance As XElement = xSummary.Element("accountbalance")
        ' The account element's text is used as both name and number; it is also the key in
        ' mcolAccounts and the path segment of the account's order URLs.
        oAccount.AccountName = CStr(xSummary.Element("account"))
        oAccount.AccountNumber = oAccount.AccountName
        oAccount.AccountType = ZenveLor.IAccount.enuAccountType.enuLive
        oAccount.PermedForEquities = True
        oAccount.PermedForOptions = True
        ' Val returns 0 for missing or non-numeric text, so an absent figure reads as 0; a missing
        ' accountbalance, money or buyingpower element throws instead.
        oAccount.CurrentEquity = Val(CStr(xBalance.Element("accountvalue")))
        oAccount.CurrentCash = Val(CStr(xBalance.Element("money").Element("cash")))
        oAccount.CurrentBP = Val(CStr(xBalance.Element("buyingpower").Element("stock")))
        ' Margin is equity divided by buying power when buying power exceeds equity, and 1
        ' otherwise: equity 10000 with buying power 20000 gives 0.5, and buying power 5000 gives
        ' 1.
        oAccount.Margin = If(oAccount.CurrentBP > oAccount.CurrentEquity AndAlso oAccount.CurrentBP > 0, oAccount.CurrentEquity / oAccount.CurrentBP, 1)
        ' The positions value is whatever equity is not cash: 10000 of equity with 4000 of cash
        ' gives 6000.
        oAccount.TotalPositionsValue = oAccount.CurrentEquity - oAccount.CurrentCash
    End Sub

    ''' <summary>
    ''' Applies the service's execution reports (the account's orders): an order not yet known is
    ''' added, a change of status is told to the program, and an order that is done (filled,
    ''' cancelled, expired or rejected) moves to the history.
    ''' </summary>
    Private Sub ApplyOrders(ByVal oOrders As XDocument)
        Dim ns As XNamespace = FIXML_NAMESPACE
        ' Returns when the session is gone, because a poll result queued just before Disconnect
        ' can arrive after the collections have been cleared.
        If mcolOpenOrders Is Nothing Then Exit Sub
        For Each xMessage As XElement In oOrders.Descendants("fixmlmessage")
            ' Each fixmlmessage holds FIXML as text, so its Value is parsed a second time; only an
            ' ExecRpt child in the FIXML namespace is used.
            Dim xReport As XElement = XElement.Parse(xMessage.Value).Element(ns + "ExecRpt")
            If xReport Is Nothing Then Continue For
            Dim sOrderID As String = CStr(xReport.Attribute("ID"))
            ' Orders already in the history are finished, so repeated reports about them have no
            ' effect.
            If mcolHistOrders.ContainsOrder(sOrderID) Then Continue For
            Dim nEvent As ZenveLor.IOrder.enuOrderEvent = CTKUtils.OrderEventFromString(CStr(xReport.Attribute("Stat")))
            Dim oOrder As ZenveLor.IOrder
            If mcolOpenOrders.ContainsOrder(sOrderID) Then
                oOrder = mcolOpenOrders.Order(sOrderID)
                ' Nothing happens when both the status and the cumulative quantity match what is
                ' held, so each poll acts only on changes. For example, a CumQty of 100 followed
                ' by 100 again is skipped, while 100 followed by 150 goes on.
                If oOrder.OrderEvent = nEvent AndAlso oOrder.QuantityFilled = Val(CStr(xReport.Attribute("CumQty"))) Then Continue For
            Else
                ' An order unknown here is built from its report; when its symbol cannot be looked
                ' up, the report is skipped and tried again on the next poll.
                oOrder = NewReportedOrder(xReport, sOrderID)
                If oOrder Is Nothing Then Continue For
                mcolOpenOrders.AddOrder(sOrderID, oOrder)
            End If
            oOrder.OrderEvent = nEvent
            oOrder.QuantityFilled = Val(CStr(xReport.Attribute("CumQty")))
            ' The average price and the transaction time are applied only once something has
            ' filled.
            If xReport.Attribute("AvgPx") IsNot Nothing AndAlso oOrder.QuantityFilled > 0 Then oOrder.LastPrice = Val(CStr(xReport.Attribute("AvgPx")))
            If xReport.Attribute("TxnTm") IsNot Nothing AndAlso oOrder.QuantityFilled > 0 Then oOrder.ExecutionDate = CTKUtils.DateTimeFromStringEST(CStr(xReport.Attribute("TxnTm")))
            ' Statuses not listed here update the fields but raise no notification; the four done
            ' statuses move the order to the history through CloseOrder.
            Select Case nEvent
                Case ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged
                    oOrder.Acknowledged = True
                    moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderAcknowledged, oOrder)
                Case ZenveLor.IOrder.enuOrderEvent.enuOrderExecuting
                    moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderExecuting, oOrder)
                Case ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted, ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled,
                     ZenveLor.IOrder.enuOrderEvent.enuOrderExpired, ZenveLor.IOrder.enuOrderEvent.enuOrderRejected
                    CloseOrder(oOrder)
            End Select
        Next
    End Sub

    ''' <summary>An order of the account that this client did not place, as its execution report describes it.</summary>
    Private Function NewReportedOrder(ByVal xReport As XElement, ByVal sOrderID As String) As ZenveLor.IOrder
        Dim ns As XNamespace = FIXML_NAMESPACE
        Dim xInstrument As XElement = xReport.Element(ns + "Instrmt")
        Dim sSymbol As String = CStr(xInstrument.Attribute("Sym"))
        Dim oSymbolDef As ZenveLor.INSSymbol = Nothing
        moOTUtility.GetSymbolInfo(sSymbol, Me.Country, oSymbolDef)
        If oSymbolDef Is Nothing Then Return Nothing

        Dim oOrder As ZenveLor.IOrder = New SyvaNo.COrder
        With oOrder
            .AccountName = CStr(xReport.Attribute("Acct"))
            .OrderNumber = sOrderID
            .Token = sOrderID
            .Symbol = sSymbol
            .SymbolType = CTKUtils.SymbolTypeFromString(CStr(xInstrument.Attribute("SecTyp")))
            ' For an option, the report's Sym is the underlyer. The contract is built from CFI,
            ' MatDt and StrkPx, and the order's symbol becomes the option symbol that
            ' GetTKOptionContract returns.
            If .SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                Dim sOSISymbol As String = String.Empty
                .OptionContract = CTKUtils.GetTKOptionContract(sSymbol, oSymbolDef.Country, oSymbolDef.Exchange, oSymbolDef.SymbolType, CStr(xInstrument.Attribute("CFI")) = "OC",
                                                               CDate(CStr(xInstrument.Attribute("MatDt"))), CSng(Val(CStr(xInstrument.Attribute("StrkPx")))), sOSISymbol)
                .Symbol = sOSISymbol
            End If
            .Country = oSymbolDef.Country
            .Exchange = oSymbolDef.Exchange
            .UnderlyerSymbol = sSymbol
            .UnderlyerCountry = oSymbolDef.Country
            .UnderlyerExchange = oSymbolDef.Exchange
            .UnderlyerSymbolType = oSymbolDef.SymbolType
            ' The report carries no periodicity or compression, so such orders get tick
            ' periodicity with a compression of 1.
            .Periodicity = ZenveLor.enuPeriodicity.enuPeriodTicks
            .Compression = 1
            .OrderAction = CTKUtils.OrderActionFromSide(CInt(Val(CStr(xReport.Attribute("Side")))))
            .OrderType = CTKUtils.OrderTypeFromString(CStr(xReport.Attribute("Typ")))
            .TimeInForce = CTKUtils.OrderTIFFromString(CStr(xReport.Attribute("TmInForce")))
            .Quantity = CSng(Val(CStr(xReport.Element(ns + "OrdQty").Attribute("Qty"))))
            ' A missing Px or StopPx attribute gives 0 through Val.
            .LimitPrice = Val(CStr(xReport.Attribute("Px")))
            .StopPrice = Val(CStr(xReport.Attribute("StopPx")))
            .Route = VelnoMex.COrderUtils.DefaultRoute
            ' The trade date comes from the report when it has one, and otherwise from the local
            ' time the order was first seen.
            .OrderDate = If(xReport.Attribute("TrdDt") Is Nothing, Now, CTKUtils.DateTimeFromStringEST(CStr(xReport.Attribute("TrdDt"))))
            .Replaceable = True
        End With
        Return oOrder
    End Function

    ''' <summary>Moves a finished order from the open orders to the history and tells the program.</summary>
    Private Sub CloseOrder(ByVal oOrder As ZenveLor.IOrder)
        ' The order is marked not replaceable before it leaves the open orders.
        oOrder.Replaceable = False
        mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)
        ' An order that is already in the history is not added a second time.
        If Not mcolHistOrders.ContainsOrder(oOrder.OrderNumber) Then mcolHistOrders.AddOrder(oOrder.OrderNumber, oOrder)
        ' An executed order gets its own notification before the removal notification; cancelled,
        ' expired and rejected orders get only the removal.
        If oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted Then
            moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderExecuted, oOrder)
        End If
        moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderRemoved, oOrder)
    End Sub

    ''' <summary>
    ''' BeginInvoke takes a Delegate and an argument array, so this delegate type carries
    ''' ApplyOrders with its XDocument.
    ''' </summary>
    Private Delegate Sub del_ApplyOrders(ByVal oOrders As XDocument)

    ''' <summary>
    ''' Reads each account's orders from the service on the timer's thread and hands them to the
    ''' program's thread (ApplyOrders), as the other clients hand on their brokers' events.
    ''' </summary>
    Private Sub PollOrders(ByVal oState As Object)
        Dim sStackTrace As String = String.Empty
        Try
            ' Exits on ticks that arrive after Disconnect has started or finished, or when no
            ' thread-synch form exists.
            If Not mbConnected OrElse mbDisconnecting OrElse moThreadSynch Is Nothing Then Exit Sub
            ' Copied to a local so that Disconnect clearing the field during the loop does not
            ' leave the loop working from Nothing.
            Dim colAccounts As ZenveLor.IAccountCollection = mcolAccounts
            If colAccounts Is Nothing Then Exit Sub
            For Each oAccount As ZenveLor.IAccount In colAccounts.Accounts
                Dim sError As String = String.Empty
                ' The poll's network calls run on the timer thread rather than the program's
                ' thread; a failed read has already been logged by Request, and that account is
                ' skipped for this tick.
                Dim oOrders As XDocument = Request("GET", "accounts/" & oAccount.AccountName & "/orders.xml", Nothing, sError)
                If oOrders IsNot Nothing AndAlso mbConnected Then
                    ' BeginInvoke queues ApplyOrders on the thread that owns the control and
                    ' returns at once, so ApplyOrders' changes to the collections happen on that
                    ' thread.
                    moThreadSynch.ctlThreadSynchronization.BeginInvoke(New del_ApplyOrders(AddressOf ApplyOrders), oOrders)
                End If
            Next
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            ' Reached only for exceptions that the FilterNativeException filter accepts; any other
            ' exception is not caught here and leaves the timer callback.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Sub

#End Region

End Class
