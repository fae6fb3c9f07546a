Imports Xunit
Imports ZenveLor
Imports VTDalveDex110

''' <summary>The DalveDex translation rules (CTKUtils) between the service's codes and the program's values.</summary>
Public Class DalveDexTests

    <Fact>
    Public Sub OrdersTranslateToTheServiceCodesAndBack()
        ' Sides: cover goes out as a buy and comes back as one.
        Assert.Equal(5, CTKUtils.OrderActionToInt(IOrder.enuOrderAction.enuSellShort))
        Assert.Equal(IOrder.enuOrderAction.enuSellShort, CTKUtils.OrderActionFromSide(5))
        Assert.Equal(IOrder.enuOrderAction.enuBuy, CTKUtils.OrderActionFromSide(CTKUtils.OrderActionToInt(IOrder.enuOrderAction.enuCover)))
        Assert.Equal(IOrder.enuOrderAction.enuCover, CTKUtils.OrderActionFromString(CTKUtils.OrderActionToString(IOrder.enuOrderAction.enuCover)))
        ' Types: an unknown code is no type as a character, a market order as a string.
        Assert.Equal(IOrder.enuOrderType.enuStopLimit, CTKUtils.OrderTypeFromChar(CTKUtils.OrderTypeToChar(IOrder.enuOrderType.enuStopLimit)))
        Assert.Equal(" "c, CTKUtils.OrderTypeToChar(IOrder.enuOrderType.enuTrailingStop))
        Assert.Equal(IOrder.enuOrderType.enuNoOrder, CTKUtils.OrderTypeFromChar("x"c))
        Assert.Equal(IOrder.enuOrderType.enuMarket, CTKUtils.OrderTypeFromString("x"))
        ' Times in force: good-till-date comes in but is not sent.
        Assert.Equal("1"c, CTKUtils.OrderTIFToChar(IOrder.enuTimeInForce.enuGTC))
        Assert.Equal(IOrder.enuTimeInForce.enuGTD, CTKUtils.OrderTIFFromString("2"))
        Assert.Equal(" "c, CTKUtils.OrderTIFToChar(IOrder.enuTimeInForce.enuGTD))
        ' Statuses: filled twice over, and a partial fill, a cancel and a reject each their own.
        Assert.Equal(IOrder.enuOrderEvent.enuOrderExecuted, CTKUtils.OrderEventFromString("7"))
        Assert.Equal(IOrder.enuOrderEvent.enuOrderExecuting, CTKUtils.OrderEventFromString("6"))
        Assert.Equal(IOrder.enuOrderEvent.enuOrderCanceled, CTKUtils.OrderEventFromString("8"))
        Assert.Equal(IOrder.enuOrderEvent.enuOrderRejected, CTKUtils.OrderEventFromString("s"))
        Assert.Equal(IOrder.enuOrderEvent.enuOrderNotSubmitted, CTKUtils.OrderEventFromString("3"))
    End Sub

    <Fact>
    Public Sub SecuritiesAndTransactionsAreKeyedBySymbolTypeAndTradeDate()
        Assert.Equal("OPT", CTKUtils.SymbolTypeToString(enuSymbolType.enuSymbolTypeOption))
        Assert.Equal("CS", CTKUtils.SymbolTypeToString(enuSymbolType.enuSymbolTypeFuture))
        Assert.Equal(enuSymbolType.enuSymbolTypeFuture, CTKUtils.SymbolTypeFromString("fut"))
        Assert.Equal(enuSymbolType.enuSymbolTypeStock, CTKUtils.SymbolTypeFromString("CS"))
        Dim oTransaction As New transaction With {.Detail = New transactionDetail With {
            .Security = New transactionSecurity With {.Symbol = "IBM", .SecurityType = "CS"}, .TradeDate = "2024-03-15"}}
        Assert.Equal("IBM;CS;2024-03-15", CTKUtils.TransactionKey(oTransaction))
    End Sub

    <Fact>
    Public Sub TimesAreReadAsUTCStampsAndOnTheEasternClock()
        Assert.Equal(New Date(1970, 1, 2, 0, 0, 0, DateTimeKind.Utc), CTKUtils.DateTimeFromUnixStamp(86400).ToUniversalTime())
        ' Noon UTC in July is 8:00 on the Eastern (daylight) clock, on any machine.
        Assert.Equal(New Date(2024, 7, 1, 8, 0, 0), CTKUtils.DateTimeFromStringEST("2024-07-01T12:00:00Z"))
        Assert.Equal(New Date(2024, 1, 2, 7, 0, 0), CTKUtils.DateTimeFromStringEST("2024-01-02T12:00:00Z"))
        ' An unreadable date is the service's own "no date".
        Assert.Equal(New Date(621356832000000000L), CTKUtils.DateTimeFromStringEST("soon"))
    End Sub

End Class
