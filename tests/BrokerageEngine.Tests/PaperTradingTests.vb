' Supplies the setup the other test classes reuse, ConnectedPaperBroker and OpenAccount, and
' checks the paper broker's fills, positions, cash and account reset against a made market. With
' the plain made market, an order placed while the market is closed stays open until a tick or bar
' after oMarket.Opening arrives, and it fills at that price. The market built with Date.Today and
' True fills orders as soon as they are placed. Cash is checked to 6 decimal places against worked
' sums.
Imports Xunit
Imports ZenveLor
Imports SyvaNo
Imports DorneNix

''' <summary>The paper broker: an account opened, an order placed before the open and filled from the first trade.</summary>
Public Class PaperTradingTests

    ''' <summary>The Paper broker as the brokerage engine makes it, connected to the made market.</summary>
    Friend Shared Function ConnectedPaperBroker(ByVal oDB As DAO.Database, ByVal oMarket As CMadeMarket) As IBrokerClient
        ' Connect writes its error into sError, which is passed as the assert's message so a
        ' failed connection shows why it failed.
        Dim sError As String = ""
        ' The analysis manager is a MadeObject with no answers, so each of its members returns its
        ' type's default: Nothing for reference types and a zeroed value for value types.
        Dim oClient As IBrokerClient = New CPaperClient(oMarket.DataManager, MadeObject(Of IAnalyzeManager).Make(), oMarket.Utility(enuMode.REAL_MODE), Nothing,
                                                        New CNotificationManager, oDB, New VelnoMex.frmThreadSynch, "", enuMode.REAL_MODE, False)
        Assert.True(oClient.Connect("", "", "", "", 0, 0, "", "", 0, 0, "", "", "", "", False, sError), sError)
        Return oClient
    End Function

    ''' <summary>A paper account with 50,000 and no commissions, the default one.</summary>
    Friend Shared Sub OpenAccount(ByVal oClient As IBrokerClient, ByVal sName As String)
        Dim sError As String = ""
        Dim oCommissions As ICommissions = New VelnoMex.CCommissions
        ' The 50,000 passed here is the opening cash that the cash assertions in these tests start
        ' from.
        Assert.True(oClient.AddAccount("", sName, 50000, oCommissions, 0.5, True, Now, sError), sError)
    End Sub

    <Fact>
    Public Sub AMarketOrderPlacedBeforeTheOpenIsFilledByTheFirstTrade()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("IBM", 100, 101, 102)
        Dim oClient As IBrokerClient = ConnectedPaperBroker(oDB, oMarket)
        OpenAccount(oClient, "Practice")
        Assert.Equal("Practice", oClient.DefaultAccount.AccountName)

        Dim oDetails As New CTypePlaceOrderDetails With {.sSymbol = "IBM", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
            .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = IOrder.enuOrderType.enuMarket, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
            .sOrderRoute = "Default", .fQuantity = 100, .dLastPrice = 102, .sAccountName = "Practice"}
        Dim sToken As String = ""
        Assert.True(oClient.PlaceOrder(oDetails, sToken, Nothing), sToken)
        ' The market is closed: the order waits for the opening.
        Assert.Equal(1, oClient.OpenOrderCollection.NumOrders)
        Assert.False(oClient.OpenPositionCollection.ContainsPosition("Practice", "IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock))

        ' The tick is one minute after the opening at 105, so the fill takes the tick's price and
        ' not the order's dLastPrice of 102.
        oMarket.DataManager.Tick("IBM", 105, oMarket.Opening.AddMinutes(1))

        Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
        Dim oOrder As IOrder = oClient.HistOrderCollection.Orders(0)
        Assert.Equal(IOrder.enuOrderEvent.enuOrderExecuted, oOrder.OrderEvent)
        Assert.Equal(105.0, oOrder.ExecutionPrice)
        Dim oPosition As IPositionManager = oClient.OpenPositionCollection.Position("Practice", "IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        Assert.NotNull(oPosition)
        Assert.Equal(100.0F, oPosition.Positions(0).AggregateQuantity)
        Assert.Equal(105.0, oPosition.Positions(0).EntryPrice)
        ' The expected cash is 50,000 − 100 × 105 = 39,500; no commission is taken from the
        ' default commissions.
        Assert.Equal(50000.0 - 100 * 105.0, oClient.AccountCollection.Account("Practice").CurrentCash, 6)
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>A market buy of 100 before the open, as the order window places it.</summary>
    Private Shared Sub PlaceBuy(ByVal oClient As IBrokerClient, ByVal sSymbol As String)
        ' dLastPrice is left at its default of 0; the tests read the fill price from the position
        ' or from the market's tick, never from this field.
        Dim oDetails As New CTypePlaceOrderDetails With {.sSymbol = sSymbol, .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
            .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = IOrder.enuOrderType.enuMarket, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
            .sOrderRoute = "Default", .fQuantity = 100, .sAccountName = "Practice"}
        Dim sToken As String = ""
        Assert.True(oClient.PlaceOrder(oDetails, sToken, Nothing), sToken)
    End Sub

    ''' <summary>
    ''' The pass at a bar's close fills IBM's order although the order placed before it, for AAA,
    ''' finds no data at that moment.
    ''' </summary>
    <Fact>
    Public Sub ABarClosePassFillsTheNextOrderWhenAnEarlierOrdersSymbolHasNoData()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("AAA", 20, 21, 22)
        Dim oIBM As CMadeDP = oMarket.AddStock("IBM", 100, 101, 102)
        Dim oClient As IBrokerClient = ConnectedPaperBroker(oDB, oMarket)
        OpenAccount(oClient, "Practice")
        PlaceBuy(oClient, "AAA")
        PlaceBuy(oClient, "IBM")
        Assert.Equal(2, oClient.OpenOrderCollection.NumOrders)

        ' With AAA's data removed, the pass meets an open order whose symbol has no series; the
        ' assertions below check that the pass still reaches the next order.
        oMarket.DataManager.Remove("AAA")
        ' The bar is appended at index NumRec, after IBM's existing records, one minute past the
        ' opening, with open, high, low and close all 105 and a volume of 100.
        oIBM.AddBar(oMarket.Opening.AddMinutes(1), oIBM.NumRec, 105, 105, 105, 105, 100, 0, True)
        oClient.ProcessEntirePortfolio(enuPeriodicity.enuPeriodDaily, 1)

        ' Only AAA's order is left open; IBM's order was filled from the new bar at 105.
        Assert.Equal(1, oClient.OpenOrderCollection.NumOrders)
        Dim oPosition As IPositionManager = oClient.OpenPositionCollection.Position("Practice", "IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        Assert.NotNull(oPosition)
        Assert.Equal(105.0, oPosition.Positions(0).EntryPrice)
    End Sub

    ''' <summary>
    ''' After the price rose 3, 100 more bought at once and then 50 sold at once: the position's
    ''' profit and loss stays its gain so far, the first 100 shares up 3.
    ''' </summary>
    <Fact>
    Public Sub AddingToAndSellingPartOfAHeldLongKeepsItsProfitAndLoss()
        Dim oMarket As New CMadeMarket(Date.Today, True)
        oMarket.AddStock("ACME", 20, 21, 22)
        Dim oClient As IBrokerClient = ConnectedPaperBroker(NewBrokerageDB(), oMarket)
        OpenAccount(oClient, "Practice")
        PlaceBuy(oClient, "ACME")
        Dim oPosition As IPosition = oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0)
        Assert.Equal(100.0F, oPosition.AggregateQuantity)
        ' The entry price is read back rather than assumed, because the round-the-clock market
        ' fills this buy at once at its current price.
        Dim dEntry As Double = oPosition.EntryPrice

        oMarket.DataManager.Tick("ACME", CSng(dEntry + 3), Now.AddMinutes(1))
        PlaceBuy(oClient, "ACME")
        oPosition = oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0)
        Assert.Equal(200.0F, oPosition.AggregateQuantity)
        ' The first 100 shares are up 3 each, which gives 300; the second 100 were bought at the
        ' new price, so they add nothing yet.
        Assert.Equal(300.0, oPosition.CurrentPL, 6)

        Dim oDetails As New CTypePlaceOrderDetails With {.sSymbol = "ACME", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
            .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuSell, .nOrderType = IOrder.enuOrderType.enuMarket, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
            .sOrderRoute = "Default", .fQuantity = 50, .sAccountName = "Practice"}
        Dim sToken As String = ""
        Assert.True(oClient.PlaceOrder(oDetails, sToken, Nothing), sToken)

        oPosition = oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0)
        Assert.Equal(150.0F, oPosition.AggregateQuantity)
        ' Selling 50 leaves 150 shares, and the expected profit and loss is still 300.
        Assert.Equal(300.0, oPosition.CurrentPL, 6)
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>Resetting the only account reopens it with 50,000 and nothing held.</summary>
    <Fact>
    Public Sub ResettingTheOnlyAccountReopensIt()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("IBM", 100, 101, 102)
        Dim oClient As IBrokerClient = ConnectedPaperBroker(oDB, oMarket)
        OpenAccount(oClient, "Practice")
        Dim sError As String = ""
        For Each oAccount As IAccount In oClient.AccountCollection.Accounts
            ' Any other accounts are deleted so that "Practice" is the only one, which is the case
            ' this test covers.
            If oAccount.AccountName <> "Practice" Then Assert.True(oClient.DeleteAccount(oAccount.AccountName, sError), sError)
        Next
        Assert.Equal(1, oClient.AccountCollection.NumAccounts)
        PlaceBuy(oClient, "IBM")
        oMarket.DataManager.Tick("IBM", 105, oMarket.Opening.AddMinutes(1))
        ' After the fill at 105, cash is 50,000 − 10,500 = 39,500, which the reset must bring back
        ' to 50,000.
        Assert.Equal(50000.0 - 100 * 105.0, oClient.AccountCollection.Account("Practice").CurrentCash, 6)

        Assert.True(oClient.ResetAccount("Practice", sError), sError)

        Assert.Equal(1, oClient.AccountCollection.NumAccounts)
        Assert.Equal(50000.0, oClient.AccountCollection.Account("Practice").CurrentCash, 6)
        Assert.False(oClient.OpenPositionCollection.ContainsPosition("Practice", "IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock))
    End Sub

End Class
