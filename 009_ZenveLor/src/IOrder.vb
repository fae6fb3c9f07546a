' Declares an order for a stock or future, call, put or spread. It carries the order's action,
' type, time in force, prices, quantities, execution status, route details and, for spreads, a
' list of IMultiLeg legs. It inherits IComparable and offers Clone, CopyProperties and binary
' serialization. Nested enums give the actions, order types, events and offset choices an order
' can take.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.IO

''' <summary>
''' The Guid attribute fixes the COM identifier of this interface; changing it breaks COM clients
''' bound to it.
''' </summary>
<System.Runtime.InteropServices.Guid("9D870FDD-95A0-4324-AE64-10A56003446D")> _
Public Interface IOrder
   Inherits IComparable

    Function Clone() As IOrder
    Sub CopyProperties(ByVal oOrderSource As IOrder)
    Sub ToBinary(ByVal oWriter As BinaryWriter)
    Sub FromBinary(ByVal oReader As BinaryReader)

#Region " Enums "
    ''' <summary>
    ''' Enum members take numeric values from declaration order starting at 0, so enuNoAction is 0
    ''' and enuCover 4. Any number stored or passed for these depends on that order.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("85535E2D-856D-4596-B80D-703E6EAF6EFC")> Enum enuOrderAction
        enuNoAction
        enuBuy
        enuSell
        enuSellShort
        enuCover
    End Enum

    ''' <summary>
    ''' enuNoOrder is 0 and enuBarOpen 33, with enuMarketToLimit, enuCancelAll and enuCancelReplace
    ''' at 34, 35 and 36.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("4BA4614B-F271-4F97-8C67-0ABDDE9AFF31")> Enum enuOrderType
        enuNoOrder
        enuAON
        enuCondOrdLimit
        enuCondOrdMarket
        enuDiscretionary
        enuHidden
        enuLimit
        enuLimitClose
        enuLimitOpen
        enuLimitTrail
        enuLimitTTO
        enuMarket
        enuMarketClose
        enuMarketOpen
        enuMarketTrail
        enuMarketTTO
        enuNormal
        enuNOW
        enuPartial
        enuPNP
        enuReserve
        enuReserveDisc
        enuReserveTTO
        enuReservePEG
        enuStopLimit
        enuStopMarket
        enuStopTTO
        enuStopLimitTTO
        enuStopTrail
        enuThru
        enuTrailingStop
        enuTTOOrder
        enuLimitStop
        enuBarOpen
        ' Market-to-limit, and the two cancel requests of the order dialog (005 frmOrderSetup).
        enuMarketToLimit
        enuCancelAll
        enuCancelReplace
    End Enum

    ''' <summary>
    ''' enuNone is 0 and enuGTD 7.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("D5491863-1063-4134-A49E-F4A5D4C65A0D")> Enum enuTimeInForce
        enuNone
        enuDay
        enuDayNB
        enuDayPlus
        enuGTC
        enuIOC
        enuOPG
        ' Good till a date (099 CTKUtils reads the DalveDex code "2" as it).
        enuGTD
    End Enum

    ''' <summary>
    ''' enuStockFuture is 0, the default value of the enum type, so an unset order class reads as
    ''' stock or future.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("145030AD-9D9B-482F-9F5A-E617FAC18D67")> Enum enuOrderClass
        enuStockFuture
        enuCall
        enuPut
        enuSpread
        enuSpreadA
        enuSpreadB
    End Enum

    ''' <summary>
    ''' enuOrderNotSubmitted is 0, the enum's default value. enuOrderExpired is 16, the three alert
    ''' members 17 to 19, and enuOrderTrailingEnter 20.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("C83B6BBD-7274-4E72-9283-873896B23ABC")> Enum enuOrderEvent
        enuOrderNotSubmitted
        enuOrderAcknowleged
        enuOrderLive
        enuOrderExecuted
        enuOrderCanceled
        enuOrderRejected
        enuOrderEnter
        enuOrderRemoved
        enuOrderPriceUpdate
        enuOrderCancelRejected
        enuOrderReplacePlaced
        enuOrderReplaceRejected
        enuOrderExecuting
        enuOrderStopped
        enuOrderSubmitted
        enuOrderPendingCancel
        enuOrderExpired
        ' The alert events that the history grid shows without an action colour (005 ctlHistOrders).
        enuOrderAsOfClosePrice
        enuOrderCloseAlertExceeded
        enuOrderPriceAlertExceeded
        ' An entry on a trailing order, as the signals server reports opening orders (004
        ' CStrategyRunnerManager tells it from a plain enuOrderEnter).
        enuOrderTrailingEnter
    End Enum
    ''' <summary>
    ''' enuAboveClose is 0 and enuBidAskSpread 12.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("59AB519C-13A2-470F-93A5-66FE5FFD76BF")> Enum enuOffsetDirection
        enuAboveClose
        enuAboveHigh
        enuBelowClose
        enuBelowLow
        enuAbovePriorFill
        enuBelowPriorFill
        enuAboveClosePrior
        enuAboveHighPrior
        enuBelowClosePrior
        enuBelowLowPrior
        enuBelowOpen
        enuAboveOpen
        enuBidAskSpread
    End Enum

    ''' <summary>
    ''' enuOffsetUnitNone is 0 and enuOffsetUnitPip 5.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("EC983AD4-EB2C-4940-906B-B4C062D44230")> Enum enuOffsetUnit
        enuOffsetUnitNone
        enuOffsetUnitATR
        enuOffsetUnitPercent
        enuOffsetUnitPoints
        enuOffsetVirtualLevel
        enuOffsetUnitPip
    End Enum
#End Region

#Region " Properties "

    Property AccountName() As String

    ''' <summary>
    ''' The instrument and its underlyer each have their own symbol, country, exchange and symbol
    ''' type properties.
    ''' </summary>
    Property Symbol() As String
    Property Country() As String
    Property Exchange() As String
    Property SymbolType() As enuSymbolType
    Property UnderlyerSymbol() As String
    Property UnderlyerCountry() As String
    Property UnderlyerExchange() As String
    Property UnderlyerSymbolType() As enuSymbolType
    Property OptionContract() As IOption
    Property Periodicity() As enuPeriodicity
    Property Compression() As Short
    ''' <summary>
    ''' Prices, margin, commission and offsets are Double, while quantities below are Single.
    ''' </summary>
    Property PriceFactor() As Double
    Property Margin() As Double


    Property Acknowledged() As Boolean
    Property Submitted() As Boolean
    Property BarSubmittedDate() As Date
    Property BarExecutedDate() As Date
    Property OrderClass() As enuOrderClass
    Property OrderAction() As enuOrderAction
    Property ExecutionDate() As Date
    Property ExecutionPrice() As Double
    Property OrderEvent() As enuOrderEvent
    Property OrderDate() As Date
    Property OrderBeingReplaced() As IOrder
    Property OrderNumber() As String
    Property OrderType() As enuOrderType
    Property LastPrice() As Double
    Property Commission() As Double
    Property TrailOffset() As Double
    ''' <summary>
    ''' Quantity values are Single, so counts beyond about seven significant digits lose precision.
    ''' </summary>
    Property Quantity() As Single
    Property QuantityFilledLast() As Single
    Property QuantityFilled() As Single
    Property QuantityRemaining() As Single
    Property QuantityInPosition() As Single


    Property Replaceable() As Boolean

    'Route Specific
    Property Route() As String
    Property LimitPrice() As Double
    Property StopPrice() As Double
    Property StopLossType() As Boolean
    Property TimeInForce() As enuTimeInForce
    Property TimeLimit() As Integer
    Property OrderAtTime() As Date
    Property Token() As String
    Property Message() As String

    'Spread Orders
    Property MultiLeg() As Boolean
    Property NumMultiLegs() As Integer
    Property MultiLegs() As List(Of IMultiLeg)
    Property MultiLegDescription() As String
#End Region

End Interface
