' Each test makes a CMBClient on its own new brokerage folder, with IBM as the only known symbol,
' and logs in as trader1 with or without a password. The main test follows one limit order through
' submission, acknowledgement, replacement and cancellation, waiting with PumpUntil for each
' change that arrives through posted events. The other tests check a limit order sent without a
' price, the order type read back for a market time-triggered order, and a login with an empty
' password.
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTMBTrading110

''' <summary>The MB Trading client as the brokerage engine makes it, on the MB Trading Desktop stand-in.</summary>
Public Class MBTradingTests

    ''' <summary>
    ''' NewBrokerageDB is called for each client, so every test gets a fresh temporary folder and
    ''' log, and ErrorLog reads only that test's entries.
    ''' </summary>
    Private Function NewClient() As IBrokerClient
        Return New CMBClient(Nothing, MadeObject(Of IAnalyzeManager).Make(), Utility("IBM"), Nothing, New SyvaNo.CNotificationManager, NewBrokerageDB(), ThreadSynch())
    End Function

    <Fact>
    Public Sub TheClientLogsInAndAnOrderIsAcknowledged()
        Dim oClient As IBrokerClient = NewClient()
        Dim colEvents As New List(Of String), sHandle As String = ""
        oClient.AdviseOrderEvents(OrderListener(colEvents), sHandle)
        Dim sError As String = "", bUnrecoverable As Boolean
        ' A user name and password are the only login details given; host and key arguments stay
        ' empty.
        Assert.True(oClient.Connect("trader1", "secret", "", "", 0, 0, "", "", 10, 0, "", "", "", "", bUnrecoverable, sError), sError)
        ' The user's account, with its figures, and the broker's default route.
        Assert.Equal("trader1", oClient.DefaultAccount.AccountName)
        Assert.Equal(100000.0, oClient.DefaultAccount.CurrentEquity)
        ' No margin is set by the test, so the client reports 0.25 for this account.
        Assert.Equal(0.25, oClient.DefaultAccount.Margin)

        Dim oDetails As CTypePlaceOrderDetails = StockOrder("IBM", "trader1", IOrder.enuOrderType.enuLimit, 101.5)
        ' The order is sent as good-till-cancelled so that the assertion below can see the broker
        ' turn it into a day order.
        oDetails.nOrderTIF = IOrder.enuTimeInForce.enuGTC
        Dim sToken As String = ""
        Assert.True(oClient.PlaceOrder(oDetails, sToken, Nothing), sToken)
        ' Acknowledgement arrives later than submission, so the test pumps until it is seen and
        ' only then checks the earlier Submitted entry.
        Assert.True(PumpUntil(Function() colEvents.Contains("Acknowledged " & sToken)), String.Join(", ", colEvents))
        Assert.Contains("Submitted " & sToken, colEvents)
        Dim oOrder As IOrder = oClient.OpenOrderCollection.Order(sToken)
        Assert.Equal(IOrder.enuOrderEvent.enuOrderAcknowleged, oOrder.OrderEvent)
        Assert.Equal("IBM", oOrder.Symbol)
        Assert.Equal(101.5, oOrder.LimitPrice)
        ' The default route's broker name, and a GTC order there turned into a day order.
        Assert.Equal("MBTX", oOrder.Route)
        Assert.Equal(IOrder.enuTimeInForce.enuDay, oOrder.TimeInForce)

        ' Replaced at the broker, the order takes the new limit.
        Assert.True(oClient.ReplaceOrder(sToken, StockOrder("IBM", "trader1", IOrder.enuOrderType.enuLimit, 100.25), sError), sError)
        Assert.True(PumpUntil(Function() oOrder.LimitPrice = 100.25))

        Assert.True(oClient.CancelOrder(sToken, sError), sError)
        ' Unlike the DalveDex client, the removal here is only awaited, not checked right after
        ' CancelOrder returns.
        Assert.True(PumpUntil(Function() Not oClient.OpenOrderCollection.ContainsOrder(sToken)))
        oClient.Disconnect()
        Assert.False(oClient.Connected)
        Assert.Equal("", ErrorLog())
    End Sub

    <Fact>
    Public Sub ALimitOrderWithoutItsPriceIsRefusedBeforeItReachesTheBroker()
        Dim oClient As IBrokerClient = NewClient()
        Dim sError As String = "", bUnrecoverable As Boolean
        Assert.True(oClient.Connect("trader1", "secret", "", "", 0, 0, "", "", 10, 0, "", "", "", "", bUnrecoverable, sError), sError)
        Dim sToken As String = ""
        Assert.False(oClient.PlaceOrder(StockOrder("IBM", "trader1", IOrder.enuOrderType.enuLimit, 0), sToken, Nothing))
        ' On refusal, the error text comes back in the token argument instead of an order number,
        ' and no open order is created.
        Assert.Equal("Invalid order price(s) given or obtained for order.", sToken)
        Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
        oClient.Disconnect()
    End Sub

    ''' <summary>The broker's code for a market time-triggered order reads back as that type, not as a limit one.</summary>
    <Fact>
    Public Sub AMarketTimeTriggeredOrderReadsBackAsMarketTTO()
        Dim oClient As IBrokerClient = NewClient()
        Dim sError As String = "", bUnrecoverable As Boolean
        Assert.True(oClient.Connect("trader1", "secret", "", "", 0, 0, "", "", 10, 0, "", "", "", "", bUnrecoverable, sError), sError)
        Dim sToken As String = ""
        ' A market time-triggered order carries no limit, so a price of 0 is accepted here, while
        ' the same price on a limit order is refused.
        Assert.True(oClient.PlaceOrder(StockOrder("IBM", "trader1", IOrder.enuOrderType.enuMarketTTO, 0), sToken, Nothing), sToken)
        Assert.True(PumpUntil(Function() oClient.OpenOrderCollection.ContainsOrder(sToken)))
        Assert.Equal(IOrder.enuOrderType.enuMarketTTO, oClient.OpenOrderCollection.Order(sToken).OrderType)
        oClient.Disconnect()
    End Sub

    <Fact>
    Public Sub WithoutAPasswordTheLoginFails()
        Dim oClient As IBrokerClient = NewClient()
        Dim sError As String = "", bUnrecoverable As Boolean
        ' With an empty password, Connect fails, the broker's login failure text is passed back in
        ' sError, and the client stays disconnected.
        Assert.False(oClient.Connect("trader1", "", "", "", 0, 0, "", "", 1, 0, "", "", "", "", bUnrecoverable, sError))
        Assert.Contains("Login failure", sError)
        Assert.False(oClient.Connected)
    End Sub

End Class
