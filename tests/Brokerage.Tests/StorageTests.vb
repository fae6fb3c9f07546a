' Stores accounts, positions, orders and confirmations through the engine's database classes into
' a fresh copy of the shipped database. A newly built store then reads them back, so each value
' compared has passed through the tables. Every store takes a broker name and the open database.
' The reads check that records stay under the name they were stored with, and that removals take
' only what they should. Each test also checks that the error log stayed empty.
Imports Xunit
Imports ZenveLor
Imports SyvaNo

''' <summary>Accounts, positions and orders stored in the brokerage database and read back.</summary>
Public Class StorageTests

    <Fact>
    Public Sub AccountIsStoredAndReadBack()
        ' Each test gets its own copy of the shipped database, which already holds a default paper
        ' account.
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oAccount As IAccount = New CAccount
        oAccount.AccountName = "Growth"
        oAccount.AccountNumber = "G-1"
        oAccount.TaxType = IAccount.enuTaxType.enuTaxDeferred
        oAccount.OpeningBalance = 25000
        oAccount.CurrentCash = 25000
        ' The commission and the two transactions are read back below to show that the nested data
        ' is stored as well.
        oAccount.Commissions.CommissionStocks = 4.95
        oAccount.AddTransaction(#1/2/2025#, IAccount.enuTransactionType.enuDeposit, 25000, "opening")
        oAccount.AddTransaction(#2/3/2025#, IAccount.enuTransactionType.enuWithdrawal, 1000, "rent")

        Dim oStore As New CAccountDatabase("Paper", oDB)
        oStore.Add(oAccount)
        ' Storing it again replaces the stored account.
        oAccount.CurrentCash = 24000
        oStore.Add(oAccount)
        Dim colAccounts As IAccountCollection = New CAccountCollection
        ' A new CAccountDatabase does the reading, so nothing comes from oStore's own state.
        Call New CAccountDatabase("Paper", oDB).Load(colAccounts)
        Dim colOther As IAccountCollection = New CAccountCollection
        ' Loading under another broker name must find none of the accounts stored under "Paper".
        Call New CAccountDatabase("GXTrader", oDB).Load(colOther)

        Assert.Equal("", ErrorLog())
        Assert.Equal(0, colOther.NumAccounts)
        ' Beside the shipped database's default paper account.
        Assert.Equal({"Growth", "Paper Account"}, colAccounts.Accounts.Select(Function(a) a.AccountName).OrderBy(Function(s) s).ToArray())
        Dim oRead As IAccount = colAccounts("Growth")
        Assert.Equal("G-1", oRead.AccountNumber)
        Assert.Equal(IAccount.enuTaxType.enuTaxDeferred, oRead.TaxType)
        ' 24000 shows that the second Add replaced the first, since Growth appears once with the
        ' later cash.
        Assert.Equal(24000.0, oRead.CurrentCash)
        Assert.Equal(4.95, oRead.Commissions.CommissionStocks)
        Assert.Equal(2, oRead.NumTransactions)
        ' Transactions are indexed from 0, so index 1 is the withdrawal that was added second.
        Assert.Equal(IAccount.enuTransactionType.enuWithdrawal, oRead.Transaction(1).nTransType)
        Assert.Equal("rent", oRead.Transaction(1).sMemo)
        ' The account read back compares equal to the object that was stored.
        Assert.Equal(0, oRead.CompareTo(oAccount))
    End Sub

    <Fact>
    Public Sub PositionIsStoredAndReadBack()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oManager As IPositionManager = MadePositions.Manager("Growth", "MSFT")
        MadePositions.AddStock(oManager, 100, 410.5)

        Call New CPositionDatabase("Paper", oDB).Insert(oManager, False)
        Dim colPositions As IPositionCollection = New CPositionCollection
        Call New CPositionDatabase("Paper", oDB).LoadOpenPositions(colPositions)

        Assert.Equal("", ErrorLog())
        ' The lookup uses account, symbol, country, exchange and type, the fields that Manager
        ' set.
        Dim oRead As IPositionManager = colPositions.Position("Growth", "MSFT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)
        Assert.Equal(1, oRead.NumPositions)
        Dim oPosition As IPosition = oRead.Positions(0)
        Assert.Equal(100.0F, oPosition.AggregateQuantity)
        Assert.Equal(1, oPosition.NumTransactions)
        Assert.Equal(410.5, oPosition.Transaction(0).dPrice)
        ' The stored link back to the manager must equal its ID, "Growth-MSFT".
        Assert.Equal(oManager.ID, oPosition.ManagerID)
    End Sub

    <Fact>
    Public Sub AnEditedMultiLegFillKeepsItsFeesAndIsStoredAsMultiLeg()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oManager As IPositionManager = MadePositions.Manager("Growth", "MSFT")
        Dim oPosition As IPosition = MadePositions.AddStock(oManager, 100, 410.5)
        ' The second fill's amount is -50 times 412 = -20600, and its fees are 1.25.
        oPosition.AddTransaction("O-2", #3/5/2025#, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuMarket, True, 50, 412, 0, 1.25, -20600)
        ' The position window edits the price of the second fill.
        oPosition.EditTransaction(1, "O-2", #3/5/2025#, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuMarket, 50, 411, 0, -20550)

        ' EditTransaction takes no fees argument, yet the fee must survive the edit; the new
        ' amount is -50 times 411 = -20550.
        Assert.Equal(1.25, oPosition.Transaction(1).dFees)
        Call New CPositionDatabase("Paper", oDB).Insert(oManager, False)
        Dim colPositions As IPositionCollection = New CPositionCollection
        Call New CPositionDatabase("Paper", oDB).LoadOpenPositions(colPositions)

        Assert.Equal("", ErrorLog())
        Dim oRead As IPosition = colPositions.Position("Growth", "MSFT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock).Positions(0)
        Assert.Equal(411.0, oRead.Transaction(1).dPrice)
        ' The multi-leg flag of the edited fill must survive both the edit and the round trip
        ' through the table.
        Assert.True(oRead.Transaction(1).bMultiLeg)
    End Sub

    <Fact>
    Public Sub OrderIsStoredAndReadBack()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oOrder As IOrder = New COrder
        oOrder.AccountName = "Growth"
        oOrder.OrderNumber = "P-17"
        oOrder.Symbol = "MSFT"
        oOrder.Country = "US"
        oOrder.Exchange = "NASDAQ"
        oOrder.SymbolType = enuSymbolType.enuSymbolTypeStock
        oOrder.OrderAction = IOrder.enuOrderAction.enuBuy
        oOrder.OrderType = IOrder.enuOrderType.enuLimit
        oOrder.LimitPrice = 400.25
        oOrder.Quantity = 50
        oOrder.OrderDate = #3/4/2025 10:15#
        Dim oLeg As IMultiLeg = New CMultiLeg
        oLeg.Symbol = "MSFT"
        oLeg.SymbolType = enuSymbolType.enuSymbolTypeStock
        oLeg.Quantity = 50
        oOrder.MultiLegs.Add(oLeg)

        ' The order is stored as open, with its one leg.
        Call New COrderDatabase("Paper", oDB).Insert(oOrder, False)
        Dim colOrders As IOrderCollection = New COrderCollection
        Call New COrderDatabase("Paper", oDB).LoadOpenOrders(colOrders)
        Dim colHistory As IOrderCollection = New COrderCollection
        ' A newly inserted open order must not appear in the history.
        Call New COrderDatabase("Paper", oDB).LoadHistOrders(colHistory)

        Assert.Equal("", ErrorLog())
        Assert.Equal(0, colHistory.NumOrders)
        Dim oRead As IOrder = colOrders.Order("P-17")
        Assert.Equal(IOrder.enuOrderType.enuLimit, oRead.OrderType)
        Assert.Equal(400.25, oRead.LimitPrice)
        Assert.Equal(50.0F, oRead.Quantity)
        ' The order date is read back with its time of day.
        Assert.Equal(#3/4/2025 10:15#, oRead.OrderDate)
        Assert.Equal("MSFT", oRead.MultiLegs(0).Symbol)
        ' The order read back compares equal to the object that was stored.
        Assert.Equal(0, oRead.CompareTo(oOrder))
    End Sub

    <Fact>
    Public Sub OpenConfirmationWhoseNumberIsStoredForAnotherAccountIsStored()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oStore As New CConfirmationData("Paper", oDB)
        Dim oGrowth As IOrder = New COrder
        oGrowth.AccountName = "Growth"
        oGrowth.OrderNumber = "C-5"
        oGrowth.Symbol = "MSFT"
        oGrowth.OrderDate = #3/4/2025 10:15#
        ' The clone keeps the order number "C-5", so two accounts share one number.
        Dim oIncome As IOrder = oGrowth.Clone
        oIncome.AccountName = "Income"

        oStore.Insert(oGrowth, False)
        oStore.Insert(oIncome, False)
        ' Removing Growth's confirmations must leave Income's, even though both have the same
        ' number.
        oStore.RemoveAllByAccount("Growth")
        Dim colOpen As IOrderCollection = New COrderCollection
        oStore.LoadOpenConfirmations(colOpen)

        Assert.Equal("", ErrorLog())
        Assert.Equal(1, colOpen.NumOrders)
        Assert.Equal("Income", colOpen.Order("C-5").AccountName)
    End Sub

    <Fact>
    Public Sub AnOpenConfirmationRemovedByItsOrderIsGone()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oStore As New CConfirmationData("Paper", oDB)
        Dim oOrder As IOrder = New COrder
        oOrder.AccountName = "Growth"
        oOrder.OrderNumber = "C-6"
        oOrder.Symbol = "MSFT"
        oOrder.OrderDate = #3/4/2025 10:15#

        oStore.Insert(oOrder, False)
        ' Remove gets the same order that was inserted, and it must take that order's open
        ' confirmation away.
        oStore.Remove(oOrder, False)
        Dim colOpen As IOrderCollection = New COrderCollection
        oStore.LoadOpenConfirmations(colOpen)

        Assert.Equal("", ErrorLog())
        Assert.Equal(0, colOpen.NumOrders)
    End Sub

End Class
