' Acts as a simulated broker. It keeps accounts, orders, positions, notifications and
' confirmations in local databases and in-memory collections, and exposes them through the broker
' client interface. Connect rebuilds every collection from the brokerage database and subscribes
' to ticks for open orders, confirmations and positions. It then builds the trade plan manager and
' two manager forms, and subscribes those forms to account, order, position and notification
' events. Disconnect undoes these steps and also runs at the start of each Connect, so a reconnect
' begins from an empty state. The Show and cancel methods rely on fields that Connect fills in.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Imports VelnoMex.modOptionsUtils
Imports VelnoMex.COrderUtils
Imports VelnoMex.CDBUtils
Imports VTTradePlanEngine110.CAnalyzer
Imports VTTradePlanEngine110.CAccountManager
Imports VTTradePlanEngine110.CFulcrumManager

Partial Public Class CPaperClient
    Implements ZenveLor.IBrokerClient  'IBrokerServer
    Implements ZenveLor.IOTDataNotifyTicks 'IStreamObjects
    Implements ZenveLor.INSAnalyzeNotify

    ''' <summary>
    ''' Section and key in the brokerage database INI table from which the default account name is
    ''' read at connect time.
    ''' </summary>
    Private Const INI_SECTION As String = "Paper"
    Private Const INI_ITEM_DEFAULT_ACCOUNT As String = "DefaultAccount"
    Private Const DEFAULT_ROUTE As String = "Default"
    Private Const BROKER_NAME As String = "Paper"
    Private Const OPTIONS_UPDATE_INTERVAL As Short = 5

    ''' <summary>
    ''' Each Connect creates these collections fresh and fills them from the database, and
    ''' Disconnect sets them to Nothing; orders, positions, notifications and confirmations each
    ''' keep open and historical sets apart.
    ''' </summary>
    Private mcolAccounts As ZenveLor.IAccountCollection
    Private mcolOpenOrders As ZenveLor.IOrderCollection
    Private mcolHistOrders As ZenveLor.IOrderCollection
    Private mcolOpenPositions As ZenveLor.IPositionCollection
    Private mcolHistPositions As ZenveLor.IPositionHistCollection
    Private mcolOpenNotifications As ZenveLor.IOrderNotificationCollection
    Private mcolHistNotifications As ZenveLor.IOrderNotificationCollection
    Private mcolOpenConfirmations As ZenveLor.IOrderCollection
    Private mcolHistConfirmations As ZenveLor.IOrderCollection
    Private mcolRoutes As ZenveLor.IRouteCollection

    ''' <summary>
    ''' Database wrappers bound to this broker's name and the brokerage database; Disconnect
    ''' disposes each one before dropping its reference.
    ''' </summary>
    Private moAccountData As SyvaNo.CAccountDatabase
    Private moOrderData As SyvaNo.COrderDatabase
    Private moPositionData As SyvaNo.CPositionDatabase
    Private moConfirmationData As SyvaNo.CConfirmationData
    Private moNotificationData As SyvaNo.CNotificationData

    Private moOTUtility As ZenveLor.IOTUtility
    Private moSWLiveTradeServer As SyvaNo.CSWLiveTradeServerAPI
    Private moBrokerageDB As dao.Database
    Private moDataManager As ZenveLor.IDataManager
    Private moAnalyzeManager As ZenveLor.IAnalyzeManager
    Private moTradePlanManager As ZenveLor.ITradePlanManager

    ''' <summary>
    ''' Connect and Disconnect use moNotifyManager without a Nothing check, so it must be assigned
    ''' before either runs; the two WithEvents forms are created in Connect.
    ''' </summary>
    Private moNotifyManager As SyvaNo.CNotificationManager
    Private WithEvents moNSManager As VTBrokerageUI110.frmBrokerManager
    Private WithEvents moNotifyConfirm As VTBrokerageUI110.frmNotifyConfirm

    ''' <summary>
    ''' Subscription handles passed to the Advise calls in Connect and given back to the matching
    ''' Unadvise calls in Disconnect; account events use two handles because both manager forms
    ''' subscribe to them.
    ''' </summary>
    Private msAccountHandle As String
    Private msOrderHandle As String
    Private msPositionHandle As String
    Private msOrderNotifyAccountHandle As String
    Private msOrderNotifyOrderHandle As String
    Private msName As String
    ''' <summary>
    ''' Set True partway through Connect and False in Disconnect; the account, position and order
    ''' windows open only while it is True.
    ''' </summary>
    Private mbConnected As Boolean
    Private mbVirtualMode As Boolean
    Private moThreadSynch As VelnoMex.frmThreadSynch

    '======================================================
    '=== Destructor method
    '======================================================
    Private Sub IDisposable_Dispose() Implements System.IDisposable.Dispose

        ' Disconnect shuts down the forms, trade plan manager and databases first; the references
        ' below are cleared only afterwards because Disconnect still uses moOTUtility and
        ' moNotifyManager.
        Disconnect()
        moBrokerageDB = Nothing
        moOTUtility = Nothing
        moNotifyManager = Nothing
        moDataManager = Nothing
        moAnalyzeManager = Nothing

        GC.SuppressFinalize(Me)

    End Sub

    '======================================================
    '=== Broker Client interface method
    '======================================================
    Private Function IBrokerClient_Connect(ByVal sUserID As String, ByVal sPassword As String, ByVal sAccountName As String, ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, ByVal sToken As String, ByVal sTokenSecret As String, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, ByVal sForexSpotCode As String, ByVal sForexContributor As String, ByVal sPrimaryExchange As String, ByVal sDefaultCurrency As String, ByRef bUnrecoverableError As Boolean, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.Connect

        Dim oRoute As ZenveLor.IRoute
        Dim oOrder As ZenveLor.IOrder
        Dim oPositionMgr As ZenveLor.IPositionManager
        Dim oPosition As ZenveLor.IPosition
        Dim oIni As VelnoMex.CIni
        Dim sDefaultAccount As String
        Dim muiWindowInfo As ZenveLor.IWindowInfo

        ' The INI value is only a fallback: if the loaded account collection already has a
        ' default, that name replaces it further down.
        oIni = New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath(), VelnoMex.CDBUtils.INITableName())
        sDefaultAccount = oIni.LoadData(INI_SECTION, INI_ITEM_DEFAULT_ACCOUNT, "")
        oIni.Dispose()

        ' Clears any earlier session, so reconnecting does not leave old collections, forms or
        ' event subscriptions alive.
        Me.Disconnect()
        moOTUtility.ResetOpenPositions()

        'Load all persistent data for this broker
        moAccountData = New SyvaNo.CAccountDatabase(Name, moBrokerageDB)
        moOrderData = New SyvaNo.COrderDatabase(Name, moBrokerageDB)
        moPositionData = New SyvaNo.CPositionDatabase(Name, moBrokerageDB)
        moConfirmationData = New SyvaNo.CConfirmationData(Name, moBrokerageDB)
        moNotificationData = New SyvaNo.CNotificationData(Name, moBrokerageDB)

        ' Empty collections are created before loading; the notification collections take False
        ' for open and True for historical, matching the flags passed to LoadNotifications.
        mcolAccounts = New SyvaNo.CAccountCollection
        mcolOpenOrders = New SyvaNo.COrderCollection
        mcolHistOrders = New SyvaNo.COrderCollection
        mcolOpenPositions = New SyvaNo.CPositionCollection
        mcolHistPositions = New SyvaNo.CPositionHistCollection
        mcolOpenNotifications = New SyvaNo.COrderNotificationCollection(False)
        mcolHistNotifications = New SyvaNo.COrderNotificationCollection(True)
        mcolOpenConfirmations = New SyvaNo.COrderCollection
        mcolHistConfirmations = New SyvaNo.COrderCollection
        mcolRoutes = New SyvaNo.CRouteCollection

        'Load persistent data for this broker into the collections
        moAccountData.Load(mcolAccounts)
        moOrderData.LoadOpenOrders(mcolOpenOrders)
        moOrderData.LoadHistOrders(mcolHistOrders)
        moPositionData.LoadOpenPositions(mcolOpenPositions)
        moPositionData.LoadHistPositions(mcolHistPositions)
        moNotificationData.LoadNotifications(mcolOpenNotifications, False)
        moNotificationData.LoadNotifications(mcolHistNotifications, True)
        moConfirmationData.LoadOpenConfirmations(mcolOpenConfirmations)
        moConfirmationData.LoadHistConfirmations(mcolHistConfirmations)

        'Add the Dalriza route to the collection
        oRoute = New CDalrizaRoute
        ' The route is stored under its own Name; after Connect, mcolRoutes holds only this route.
        mcolRoutes.AddRoute((oRoute.Name), oRoute)

        ' Registers this object as a tick listener, then requests ticks for the underlyer of each
        ' open order and open confirmation, and for the symbol of each position group.
        moDataManager.AddNotifyTicks(Me)
        For Each oOrder In mcolOpenOrders.Orders
            moDataManager.NotifyTicks(oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType, Me)
        Next

        For Each oOrder In mcolOpenConfirmations.Orders
            moDataManager.NotifyTicks(oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType, Me)
        Next

        For Each oPositionMgr In Me.mcolOpenPositions.Positions

            moDataManager.NotifyTicks(oPositionMgr.Symbol, oPositionMgr.Country, oPositionMgr.Exchange, oPositionMgr.SymbolType, Me)

            ' Option legs also get a data object requested under the symbol converted by
            ' OptionSymbolOSIToDalriza; every leg, option or not, is passed to SetFLPositionValue.
            For Each oPosition In oPositionMgr.Positions
                If oPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                    moDataManager.ObtainDataObject(OptionSymbolOSIToDalriza(oPosition.Symbol), oPosition.Country, oPosition.Exchange, ZenveLor.enuSymbolType.enuSymbolTypeOption)
                End If
                moOTUtility.SetFLPositionValue(oPosition)
            Next
        Next

        ' Nothing later in Connect resets this flag, so Connect returns True once this point is
        ' reached.
        mbConnected = True

        moAnalyzeManager.Notify(Me)

        ' muiWindowInfo is not assigned anywhere else in Connect, and both manager forms later
        ' read its Handle, so this call must supply it.
        moOTUtility.MainWindowDetails(muiWindowInfo)

        ' The trade plan manager receives this client and the shared managers, and the With
        ' initializer hands it the notification manager; Disconnect disposes it.
        moTradePlanManager = New VTTradePlanEngine110.CTradePlanManager(Me, moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moThreadSynch, moBrokerageDB, True) With {.NotifyManager = moNotifyManager}

        moTradePlanManager.SetGroupings(Me.Broker, mcolOpenPositions)


        'Build the broker manager
        moNSManager = New VTBrokerageUI110.frmBrokerManager
        moNSManager.Initialize(mbVirtualMode, False, False, False, Me, moTradePlanManager, moOTUtility, muiWindowInfo.Handle)

        ' When nPort is 1, every account is deleted and all fulcrums are cleared after loading but
        ' before the forms receive any data.
        If nPort = 1 Then
            Me.DeleteAllAccounts(Nothing)
            moTradePlanManager.FulcrumManager.ClearFulcrums()
        End If

        'Load the default account
        If mcolAccounts.DefaultAccount IsNot Nothing Then
            ' A default already stored in the account collection overrides the INI value read at
            ' the top.
            sDefaultAccount = mcolAccounts.DefaultAccount.AccountName
        End If

        'Send Initial data to the manager
        moNSManager.AccountsAdded(mcolAccounts)
        ' The collection's default is set right after the accounts reach the broker manager and
        ' before orders and positions are sent.
        mcolAccounts.SetDefaultAccount(sDefaultAccount)
        moNSManager.OpenOrdersAdded(mcolOpenOrders)
        moNSManager.HistOrdersAdded(mcolHistOrders)
        moNSManager.OpenPositionsAdded(mcolOpenPositions)
        moNSManager.HistPositionsAdded(mcolHistPositions)

        'Build the order/notify/confirm manager
        moNotifyConfirm = New VTBrokerageUI110.frmNotifyConfirm
        ' The notify/confirm form gets the collection's default account as it stands after the
        ' SetDefaultAccount call above.
        moNotifyConfirm.Initialize(mcolAccounts.DefaultAccount, muiWindowInfo.Handle)
        ' Open items are added with True and historical ones with False, the reverse of the flags
        ' given to the collection constructors.
        moNotifyConfirm.AddNotifications(mcolOpenNotifications, True)
        moNotifyConfirm.AddNotifications(mcolHistNotifications, False)

        moNotifyConfirm.AddConfirmations(mcolOpenConfirmations, mcolAccounts, True)
        moNotifyConfirm.AddConfirmations(mcolHistConfirmations, mcolAccounts, False)

        'Advise of Account Events
        moNotifyManager.AdviseAccountEvents(Broker, moNSManager, msAccountHandle)
        ' The notify/confirm form gets account events under its own handle and order notification
        ' events below; order and position events go only to the broker manager.
        moNotifyManager.AdviseAccountEvents(Broker, moNotifyConfirm, msOrderNotifyAccountHandle)
        'Advise of the Order Events
        moNotifyManager.AdviseOrderEvents(Broker, moNSManager, msOrderHandle)
        'Advise of the Position Events
        moNotifyManager.AdvisePositionEvents(Broker, moNSManager, msPositionHandle)
        'Advise of the Order Notification Events
        moNotifyManager.AdviseOrderNotificationEvents(Broker, moNotifyConfirm, msOrderNotifyOrderHandle)

        ' The connect and logon events carry mbConnected, which is True at this point.
        moNotifyManager.NotifyBrokerEvent(Broker, Broker, SyvaNo.CNotificationManager.enuBrokerEvent.enuConnect, mbConnected, False)
        moNotifyManager.NotifyBrokerEvent(Broker, Broker, SyvaNo.CNotificationManager.enuBrokerEvent.enuLogon, mbConnected, False)

        'Set the current Account
        If mcolAccounts.NumAccounts > 0 Then
            ' Example: the INI gives 'A', the collection has no default, and the accounts are 'B'
            ' and 'C'. 'A' is not contained, so the first account, 'B', becomes the default. An
            ' empty name skips both branches, so only the earlier collection call applies.
            If (sDefaultAccount IsNot Nothing) AndAlso (sDefaultAccount.Length > 0) Then
                If (sDefaultAccount.Length > 0) AndAlso (mcolAccounts.ContainsAccount(sDefaultAccount)) Then
                    SetDefaultAccount(sDefaultAccount)
                ElseIf mcolAccounts.NumAccounts > 0 Then
                    SetDefaultAccount(mcolAccounts.Accounts(0).AccountName)
                End If
            End If
        End If

        'Enable/Disable the blinking notification light
        If (mcolOpenConfirmations.NumOrders > 0) Or (mcolOpenNotifications.NumNotifications > 0) Then
            ' The alert lights when any open confirmation or open notification exists;
            ' ShowNotifications and Disconnect switch it off.
            moOTUtility.NotificationsAlert(True)
        End If

        Return mbConnected
    End Function

    ''' <summary>
    ''' Each owned object is checked for Nothing before shutdown because Connect calls this before
    ''' anything has been created; moOTUtility and moNotifyManager are used unchecked, so both must
    ''' already be set.
    ''' </summary>
    Private Function Disconnect() As Boolean Implements ZenveLor.IBrokerClient.Disconnect

        moOTUtility.NotificationsAlert(False)

        If moNSManager IsNot Nothing Then
            moNSManager.Shutdown()
        End If

        If moNotifyConfirm IsNot Nothing Then
            moNotifyConfirm.Shutdown()
        End If


        ' The forms are shut down before the trade plan manager and the databases are disposed.
        If moTradePlanManager IsNot Nothing Then
            moTradePlanManager.Dispose()
        End If

        If moAccountData IsNot Nothing Then
            moAccountData.Dispose()
        End If
        If moPositionData IsNot Nothing Then
            moPositionData.Dispose()
        End If
        If moOrderData IsNot Nothing Then
            moOrderData.Dispose()
        End If
        If moConfirmationData IsNot Nothing Then
            moConfirmationData.Dispose()
        End If
        If moNotificationData IsNot Nothing Then
            moNotificationData.Dispose()
        End If

        ' Removes the tick listener and the analyzer notification that Connect registered.
        If moDataManager IsNot Nothing Then
            moDataManager.RemoveNotifyTicks(Me)
        End If

        If moAnalyzeManager IsNot Nothing Then
            moAnalyzeManager.UnNotify(Me)
        End If

        moAccountData = Nothing
        moPositionData = Nothing
        moOrderData = Nothing
        moConfirmationData = Nothing
        moNotificationData = Nothing
        mcolAccounts = Nothing

        mcolOpenPositions = Nothing
        mcolHistPositions = Nothing

        mcolOpenOrders = Nothing
        mcolHistOrders = Nothing

        mcolRoutes = Nothing
        mcolOpenNotifications = Nothing
        mcolHistNotifications = Nothing
        mcolOpenConfirmations = Nothing
        mcolHistConfirmations = Nothing
        moTradePlanManager = Nothing

        moNSManager = Nothing
        moNotifyConfirm = Nothing

        ' Unadvise uses the handles Connect stored for each subscription.
        moNotifyManager.UnadviseAccountEvents(Me.Broker, msAccountHandle)
        moNotifyManager.UnadviseAccountEvents(Me.Broker, msOrderNotifyAccountHandle)
        moNotifyManager.UnadviseOrderEvents(Me.Broker, msOrderHandle)
        moNotifyManager.UnadvisePositionEvents(Me.Broker, msPositionHandle)
        moNotifyManager.UnadviseOrderNotificationEvents(Me.Broker, msOrderNotifyOrderHandle)

        mbConnected = False

        ' The disconnect event is always sent with True, while the connect events pass
        ' mbConnected.
        moNotifyManager.NotifyBrokerEvent(Broker, Broker, SyvaNo.CNotificationManager.enuBrokerEvent.enuDisconnect, True, False)
        ' Reports success on every path.
        Return True
    End Function

    ''' <summary>
    ''' Only hides the forms, so a later Show call can bring them back without rebuilding them.
    ''' </summary>
    Private Sub IBrokerClient_CloseManagers() Implements ZenveLor.IBrokerClient.CloseManagers
        If moNSManager IsNot Nothing Then
            moNSManager.Hide()
        End If

        If moNotifyConfirm IsNot Nothing Then
            moNotifyConfirm.Hide()
        End If
    End Sub

    Private Sub ShowAccountInfo() Implements ZenveLor.IBrokerClient.ShowAccountInfo

        ' moNSManager exists only after Connect, so the window is shown only while connected.
        If Not mbConnected Then Exit Sub

        moNSManager.WindowState = System.Windows.Forms.FormWindowState.Normal
        moNSManager.ShowAccountInfo()
        moNSManager.BringToFront()
    End Sub

    Private Sub ShowPositionInfo() Implements ZenveLor.IBrokerClient.ShowPositionInfo

        If Not mbConnected Then Exit Sub

        moNSManager.WindowState = System.Windows.Forms.FormWindowState.Normal
        moNSManager.ShowPositionInfo()
        moNSManager.BringToFront()
    End Sub

    Private Sub ShowOrderInfo() Implements ZenveLor.IBrokerClient.ShowOrderInfo

        If Not mbConnected Then Exit Sub

        moNSManager.WindowState = System.Windows.Forms.FormWindowState.Normal
        moNSManager.ShowOrderInfo()
        moNSManager.BringToFront()
    End Sub

    Private Sub ShowNotifications() Implements ZenveLor.IBrokerClient.ShowNotifications

        ' Checks the form itself instead of mbConnected; opening the window also clears the
        ' notification alert.
        If moNotifyConfirm Is Nothing Then Exit Sub

        moOTUtility.NotificationsAlert(False)
        moNotifyConfirm.WindowState = System.Windows.Forms.FormWindowState.Normal
        moNotifyConfirm.Show()
        moNotifyConfirm.BringToFront()
    End Sub

    Private Function IBrokerClient_EditSettings() As Boolean Implements ZenveLor.IBrokerClient.EditSettings

    End Function

    ''' <summary>
    ''' Starts from the base order support and adds one entry for each account with at least one
    ''' transaction. Each entry uses that account's first transaction dAmount and its
    ''' AllPositionsValue total. With no accounts loaded, only the base support is returned.
    ''' </summary>
    Private Function OrderSupport() As ZenveLor.IOrderSupport Implements ZenveLor.IBrokerClient.OrderSupport
        Dim oOrderSupport As ZenveLor.IOrderSupport
        Dim oAccount As ZenveLor.IAccount

        oOrderSupport = VelnoMex.COrderUtils.GetBaseOrderSupport()

        If mcolAccounts IsNot Nothing Then
            For Each oAccount In mcolAccounts.Accounts
                If oAccount.NumTransactions > 0 Then
                    'marginPct,equity,BP, , open pos value
                    oOrderSupport.AddAccountSupport(oAccount.AccountName, oAccount.Margin, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Transactions(0).dAmount, AllPositionsValue(oAccount.AccountName))
                End If
            Next
        End If

        Return oOrderSupport
    End Function

    ''' <summary>
    ''' Looks in open orders first, then in open confirmations, and leaves an order that is already
    ''' executed, canceled or rejected untouched. A cancelled order is marked canceled, added to
    ''' history and removed from its open collection. Only the confirmation path also sends an
    ''' order-removed event. An unknown number sets sError, and the function returns True on every
    ''' path.
    ''' </summary>
    Private Function CancelOrder(ByVal sOrderNumber As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrder
        Dim oOrder As ZenveLor.IOrder

        If mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            oOrder = mcolOpenOrders.Order(sOrderNumber)
            If Not oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted And Not oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled And Not oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderRejected Then
                oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled
                AddHistOrder(oOrder)
                RemoveOpenOrder(oOrder)
            End If
        ElseIf mcolOpenConfirmations.ContainsOrder(sOrderNumber) Then
            oOrder = mcolOpenConfirmations.Order(sOrderNumber)
            If Not oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted And Not oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled And Not oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderRejected Then
                oOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled
                AddHistOrder(oOrder)
                RemoveOpenConfirmation(oOrder)
                moNotifyManager.NotifyOrderEvent(Broker, SyvaNo.CNotificationManager.enuOrderEvent.enuOrderRemoved, oOrder)

            End If
        Else
            sError = TL("The given order number does not exist: '%1'", sOrderNumber)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Cancels each matching open order, then each matching open confirmation, and returns False as
    ''' soon as a CancelOrder call reports failure.
    ''' </summary>
    Private Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrders

        Dim oTest As ZenveLor.IOrder
        Dim bSuccess As Boolean = True

        For Each oTest In mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            ' The <= test relies on the numeric order of enuOrderEvent values, so any event ranked
            ' above enuOrderLive is skipped.
            If oTest.OrderEvent <= ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then
                bSuccess = bSuccess And CancelOrder(oTest.OrderNumber, sError)
                If Not bSuccess Then
                    Return False
                End If
            End If
        Next

        For Each oTest In mcolOpenConfirmations.OrdersBySymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            If oTest.OrderEvent <= ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then
                bSuccess = bSuccess And CancelOrder(oTest.OrderNumber, sError)
                If Not bSuccess Then
                    Return False
                End If
            End If
        Next
        'Send a cancel event for all open orders which match the given parms
        Return bSuccess
    End Function

    ''' <summary>
    ''' Same as the overload above, but passes only account, symbol and country to OrdersBySymbol.
    ''' </summary>
    Private Function CancelOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByRef sError As String) As Boolean Implements ZenveLor.IBrokerClient.CancelOrders

        Dim oTest As ZenveLor.IOrder
        Dim bSuccess As Boolean = True

        For Each oTest In mcolOpenOrders.OrdersBySymbol(sAccountName, sSymbol, sCountry)
            If oTest.OrderEvent <= ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then
                bSuccess = bSuccess And CancelOrder(oTest.OrderNumber, sError)
                If Not bSuccess Then
                    Return False
                End If
            End If
        Next

        For Each oTest In mcolOpenConfirmations.OrdersBySymbol(sAccountName, sSymbol, sCountry)
            If oTest.OrderEvent <= ZenveLor.IOrder.enuOrderEvent.enuOrderLive Then
                bSuccess = bSuccess And CancelOrder(oTest.OrderNumber, sError)
                If Not bSuccess Then
                    Return False
                End If
            End If
        Next

        'Send a cancel event for all open orders which match the given parms
        Return bSuccess
    End Function

End Class
