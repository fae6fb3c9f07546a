' Builds position managers and their legs in memory for the tests, the way the broker clients
' shape them. Manager makes a stock manager for one account and symbol. AddLeg copies that
' manager's account, market and underlyer onto a new position, books one opening fill and adds the
' position to the manager. AddStock is AddLeg for the manager's own symbol at price factor 1. Call
' Manager first, since every leg reads its fields.
Imports ZenveLor
Imports SyvaNo

''' <summary>Positions made as the broker clients make them: a manager per underlyer, a position per leg.</summary>
Friend Module MadePositions
    Friend Function Manager(ByVal sAccount As String, ByVal sSymbol As String) As IPositionManager
        Dim oManager As IPositionManager = New CPositionManager
        ' The ID joins account and symbol, e.g. "Growth-MSFT"; tests that need two managers for
        ' one symbol overwrite it.
        oManager.ID = sAccount & "-" & sSymbol
        oManager.AccountName = sAccount
        oManager.Symbol = sSymbol
        oManager.Country = "US"
        oManager.Exchange = "NASDAQ"
        oManager.SymbolType = enuSymbolType.enuSymbolTypeStock
        Return oManager
    End Function

    Friend Function AddStock(ByVal oManager As IPositionManager, ByVal fQuantity As Single, ByVal dPrice As Double) As IPosition
        Return AddLeg(oManager, oManager.Symbol, enuSymbolType.enuSymbolTypeStock, fQuantity, dPrice, 1)
    End Function

    Friend Function AddLeg(ByVal oManager As IPositionManager, ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType,
                           ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dPriceFactor As Double) As IPosition
        Dim oPosition As IPosition = New CPosition
        oPosition.AccountName = oManager.AccountName
        oPosition.Symbol = sSymbol
        oPosition.Country = oManager.Country
        oPosition.Exchange = oManager.Exchange
        oPosition.SymbolType = nSymbolType
        oPosition.UnderlyerSymbol = oManager.Symbol
        oPosition.UnderlyerCountry = oManager.Country
        oPosition.UnderlyerExchange = oManager.Exchange
        oPosition.UnderlyerSymbolType = oManager.SymbolType
        oPosition.PriceFactor = dPriceFactor
        oPosition.EntryDate = #3/4/2025#
        ' A positive quantity opens with a buy; any other, zero included, opens with a sell short.
        ' The last argument is -quantity times price: 100 at 410.5 gives -41050, and -2 at 3.5
        ' gives 7.
        oPosition.AddTransaction("O-" & sSymbol, #3/4/2025#, If(fQuantity > 0, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSellShort),
                                 IOrder.enuOrderType.enuMarket, False, fQuantity, dPrice, 0, 0, -fQuantity * dPrice)
        ' Both quantities and the last price are set to the single fill's values, e.g. 100 and
        ' 410.5.
        oPosition.CloseableQuantity = fQuantity
        oPosition.AggregateQuantity = fQuantity
        oPosition.LastPrice = dPrice
        oManager.AddPosition(oPosition)
        Return oPosition
    End Function
End Module
