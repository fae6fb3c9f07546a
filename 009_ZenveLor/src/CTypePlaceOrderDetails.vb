''' <summary>
''' Holds the details of one order as public fields, with no methods or checks of its own: the
''' symbol and its type, periodicity and compression, an option contract, the order action, type,
''' time in force and route, quantity, stop, limit, trail and last prices, a time trigger, the
''' account, and flags. For multi-leg orders, bMultiLeg and nNumLegs sit beside arrays of leg
''' symbols, symbol types, actions, quantities, option contracts and last prices.
''' </summary>
Public Class CTypePlaceOrderDetails
    Public sSymbol As String
    Public nSymbolType As enuSymbolType
    Public nPeriodicity As enuPeriodicity
    Public nCompression As Short
    Public OptionContract As IOption
    Public nOrderAction As IOrder.enuOrderAction
    Public nOrderType As IOrder.enuOrderType
    Public nOrderTIF As IOrder.enuTimeInForce
    Public sOrderRoute As String
    Public fQuantity As Single
    Public dStopPrice As Double
    Public dLimitPrice As Double
    Public dTrailOffset As Double
    Public dLastPrice As Double
    Public bTimeTrigger As Boolean
    Public dTriggerTime As Date
    Public sAccountName As String
    Public bAllOrNone As Boolean
    Public bStopLoss As Boolean
    Public bPctChange As Boolean
    Public bFuturesAutoTrade As Boolean
    Public bMultiLeg As Boolean
    Public nNumLegs As Integer
    Public asMultiLegSymbols() As String
    Public anMutliLegSymbolTypes() As enuSymbolType
    Public anMultiLegOrderActions() As IOrder.enuOrderAction
    Public afMultiLegQuantities() As Single
    Public aoMultiLegOptionContracts() As IOption
    Public adMultiLegLastPrices() As Double
End Class
