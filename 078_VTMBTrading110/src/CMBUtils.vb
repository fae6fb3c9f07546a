''' <summary>
''' Translates between the MBTORDERSLib broker objects and codes and the ZenveLor account, order,
''' position and route interfaces, in both directions. The Set*Details methods copy fields from a
''' broker account, open order, history record, position or route onto a ZenveLor object the caller
''' supplies. Along the way they call the GetNS* converters to turn the broker's numeric codes and
''' event strings into ZenveLor enums. The GetMB* functions go the other way, turning ZenveLor enums
''' back into the numeric codes declared at the top of the class. Every member is Shared and the
''' constructor is private, so the class keeps no state beyond its constants. Any code or enum value
''' missing from a Select falls through and the function returns its type's default value, which is
''' zero.
''' </summary>
Friend Class CMBUtils

    ''' <summary>
    ''' Zero sentinel that is shared by the order-type map (enuNoOrder) and the time-in-force map
    ''' (enuNone) in both directions.
    ''' </summary>
    Private Const VALUE_NONE = 0
    Private Const VOLUME_TYPE_DISABLED = 0


    ' Begin ORD Defines
    Private Const VALUE_BUY = 10000
    Private Const VALUE_SELL = 10001
    Private Const VALUE_SELLSHT = 10002
    Private Const VALUE_DAY = 10011
    Private Const VALUE_DAYNB = 10013
    Private Const VALUE_DAYPLUS = 10009
    Private Const VALUE_GTC = 10008
    Private Const VALUE_IOC = 10010
    ''' <summary>
    ''' Friend rather than Private, so other code in the same assembly can read these two codes
    ''' directly.
    ''' </summary>
    Friend Const VALUE_AGENCY = 10020
    Friend Const VALUE_PRINCIPAL = 10021
    Private Const VALUE_AON = 10047
    Private Const VALUE_COND_ORD_LMT = 10036
    Private Const VALUE_COND_ORD_MKT = 10035
    Private Const VALUE_DISCRETIONARY = 10043
    Private Const VALUE_HIDDEN = 10041
    Private Const VALUE_LIMIT = 10030
    Private Const VALUE_LIMIT_CLOSE = 10057
    Private Const VALUE_LIMIT_OPEN = 10056
    Private Const VALUE_LIMIT_TRAIL = 10054
    Private Const VALUE_LIMIT_TTO = 10050
    Private Const VALUE_MARKET = 10031
    Private Const VALUE_MARKET_CLOSE = 10039
    Private Const VALUE_MARKET_OPEN = 10038
    Private Const VALUE_MARKET_TRAIL = 10055
    Private Const VALUE_MARKET_TTO = 10051
    Private Const VALUE_NORMAL = 10042
    Private Const VALUE_NOW = 10048
    Private Const VALUE_PART = 10046
    Private Const VALUE_PNP = 10045
    Private Const VALUE_RESERVE = 10040
    Private Const VALUE_RSV_DISC = 10044
    Private Const VALUE_RSV_TTO = 10052
    Private Const VALUE_STOP_LIMIT = 10033
    Private Const VALUE_STOP_MARKET = 10032
    Private Const VALUE_STOP_TTO = 10053
    Private Const VALUE_THRU = 10049
    Private Const VALUE_TRAILING_STOP = 10034
    Private Const VALUE_TTO_ORDER = 10037
    Private Const VALUE_LIMIT_STOPMKT = 10064
    Private Const VALUE_STOP_TRAIL = 10065
    Private Const VALUE_RSV_PEGGED = 10066
    Private Const VALUE_STOPLMT_TTO = 10067
    ' End ORD

    ' Begin STS
    Private Const ALERT_VAL_CRIT = 30001
    Private Const ALERT_VAL_NORMAL = 30000
    Private Const ALERT_VAL_REINSTATE = 30002
    Private Const ALERT_TYPE_ACCT = 30010
    Private Const ALERT_TYPE_INTERNAL = 30014
    Private Const ALERT_TYPE_LOGOFF = 30013
    Private Const ALERT_TYPE_ORDSRV = 30012
    Private Const ALERT_TYPE_USER = 30011
    Private Const VALUE_MARGINABLE = 2
    Private Const VALUE_SHORTABLE = 1
    ' End STS

    ' Begin combo
    Private Const ACO_AUTOAPPEND = &H2
    Private Const ACO_AUTOSUGGEST = &H1
    Private Const ACO_NONE = &H0
    Private Const ACO_UPDOWNKEYDROPSLIST = &H20
    Private Const ACO_USETAB = &H10
    ' End combo

    Private Const ORDER_EVENT_ACK As String = "ACKNOWLEDGED"
    Private Const ORDER_EVENT_ACCEPTED As String = "ACCEPTED"
    Private Const ORDER_EVENT_CANCEL As String = "CANCEL"
    Private Const ORDER_EVENT_CANCELLED As String = "CANCELLED"
    Private Const ORDER_EVENT_ORDER_CANCELLED As String = "ORDER CANCELLED"
    Private Const ORDER_EVENT_EXECUTED As String = "EXECUTED"
    Private Const ORDER_EVENT_LIVE As String = "LIVE"
    Private Const ORDER_EVENT_PRICE_UPDATE As String = "PRICE UPDATE"
    Private Const ORDER_EVENT_REJECTED As String = "ORDER REJECT"
    Private Const ORDER_EVENT_CANCEL_REJECTED As String = "CANCEL REJECT"
    Private Const ORDER_EVENT_ENTER As String = "ENTER"
    Private Const ORDER_EVENT_SUSPENDED As String = "SUSPENDED"
    Private Const ORDER_EVENT_SESSION_CLOSED As String = "SESSION CLOSED"
    Private Const ORDER_EVENT_SESSION_OPEN As String = "SESSION OPEN"
    Private Const ORDER_EVENT_REPLACE As String = "REPLACE"
    Private Const ORDER_EVENT_REPLACED As String = "SUCCESSFULLY REPLACED"
    Private Const ORDER_EVENT_REPLACE_REJECT As String = "REPLACE REJECT"

    Private Const VENDORS_INDEXTRANSLATIONID As String = "MBTrading"
    Private Const VENDORS_FUTURESTRANSLATIONID As String = "12"

    ''' <summary>
    ''' The private constructor prevents instances; callers use only the Shared members.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

#Region " MB -> NS conversions "

    ''' <summary>
    ''' Copies a broker account onto oAccount. Margin is computed first because the two buying-power
    ''' lines divide by it.
    ''' </summary>
    Friend Shared Sub SetAccountDetails(ByVal oAccount As ZenveLor.IAccount, ByVal oMBAccount As MBTORDERSLib.MbtAccount)
        ' Margin is 100 / MMRMultiplier rounded to a whole percent, then scaled back to a
        ' fraction. Multiplier 4 gives 100/4 = 25, so 0.25; multiplier 3 gives 33.33, rounded to
        ' 33, so 0.33. Math.Round rounds halves to even, so multiplier 8 gives 12.5, rounded to
        ' 12, so 0.12.
        If oMBAccount.MMRMultiplier > 0 Then
            oAccount.Margin = Math.Round(100 / oMBAccount.MMRMultiplier) / 100
        Else
            ' A zero or negative multiplier gives margin 1, so buying power equals excess and the
            ' divisions below never divide by zero.
            oAccount.Margin = 1
        End If
        oAccount.AccountName = oMBAccount.Account
        oAccount.AccountNumber = oMBAccount.SemiDelimited
        ' Demo accounts are reported as paper-live; all others are reported as live.
        oAccount.AccountType = IIf(oMBAccount.IsDemoAccount, ZenveLor.IAccount.enuAccountType.enuPaperLive, ZenveLor.IAccount.enuAccountType.enuLive)
        oAccount.PermedForEquities = oMBAccount.PermedForEquities
        oAccount.PermedForForex = oMBAccount.PermedForForex
        oAccount.PermedForFutures = oMBAccount.PermedForFutures
        oAccount.PermedForOptions = oMBAccount.PermedForOptions

        oAccount.Bank = oMBAccount.Bank
        oAccount.Branch = oMBAccount.Branch
        oAccount.Credit = oMBAccount.Credit
        ' Buying power is excess divided by margin; for example, excess 10000 at margin 0.25 gives
        ' 40000. The morning figure below uses the same rule with MorningExcess.
        oAccount.CurrentBP = oMBAccount.CurrentExcess / oAccount.Margin
        oAccount.CurrentEquity = oMBAccount.CurrentEquity
        oAccount.CurrentExcess = oMBAccount.CurrentExcess
        ' Cash is taken from the current excess, not from a separate cash field, so CurrentCash
        ' and CurrentExcess always match after this call.
        oAccount.CurrentCash = oMBAccount.CurrentExcess
        ' Positions value is derived as excess minus equity rather than read from the broker.
        oAccount.TotalPositionsValue = oMBAccount.CurrentExcess - oMBAccount.CurrentEquity
        oAccount.CustomerInfo = oMBAccount.Customer
        oAccount.RealizedPL = oMBAccount.DailyRealizedPL
        oAccount.MorningBP = oMBAccount.MorningExcess / oAccount.Margin
        oAccount.MorningCash = oMBAccount.MorningCash
        oAccount.MorningEquity = oMBAccount.MorningEquity
        oAccount.MorningExcess = oMBAccount.MorningExcess
        oAccount.MorningOvernightBP = oMBAccount.OvernightExcess
        oAccount.QuantityToday = oMBAccount.SharesToday()
        oAccount.TradesToday = oMBAccount.TradesToday()

    End Sub

    ''' <summary>
    ''' Copies a live broker order onto oOpenOrder. OrderType must be converted before the limit and
    ''' stop checks, because those checks read the converted ZenveLor type.
    ''' </summary>
    Friend Shared Sub SetOpenOrderDetails(ByVal oOpenOrder As ZenveLor.IOrder, ByVal oMBOpenOrder As MBTORDERSLib.MbtOpenOrder)
        oOpenOrder.Acknowledged = oMBOpenOrder.Acknowledged
        ' ExecutionDate and OrderDate both come from the same UTC timestamp, converted to local
        ' time.
        oOpenOrder.ExecutionDate = oMBOpenOrder.UTCDateTime.ToLocalTime()
        ' The sign of the quantity matters here: a buy with negative quantity is reported as a
        ' cover.
        oOpenOrder.OrderAction = GetNSOrderAction(oMBOpenOrder.BuySell, oMBOpenOrder.Quantity)
        ' CDate parses the broker's time text with the current culture and throws
        ' InvalidCastException if the text cannot be read as a date.
        oOpenOrder.OrderAtTime = CDate(oMBOpenOrder.Time)
        oOpenOrder.OrderDate = oMBOpenOrder.UTCDateTime.ToLocalTime()
        oOpenOrder.OrderEvent = GetNSOrderEvent(oMBOpenOrder.CurrentEvent)
        oOpenOrder.OrderNumber = oMBOpenOrder.OrderNumber
        oOpenOrder.OrderType = GetNSOrderType(oMBOpenOrder.OrderType)
        oOpenOrder.LastPrice = oMBOpenOrder.Price
        oOpenOrder.Quantity = oMBOpenOrder.Quantity
        oOpenOrder.QuantityFilled = oMBOpenOrder.SharesFilled
        oOpenOrder.Replaceable = oMBOpenOrder.Replaceable
        oOpenOrder.Route = oMBOpenOrder.Route
        ' Price fills LimitPrice only for limit types and StopPrice only for stop types; for other
        ' types the existing values stay as they are.
        If VelnoMex.COrderUtils.IsLimitOrder(oOpenOrder.OrderType) Then oOpenOrder.LimitPrice = oMBOpenOrder.Price
        If VelnoMex.COrderUtils.IsStopOrder(oOpenOrder.OrderType) Then oOpenOrder.StopPrice = oMBOpenOrder.StopPrice
        oOpenOrder.TimeInForce = GetNSTimeInForce(oMBOpenOrder.TimeInForce)
        oOpenOrder.Token = oMBOpenOrder.Token
        oOpenOrder.TrailOffset = oMBOpenOrder.TrailingOffset

        ' An open order whose latest event is a rejected replace is reported as live.
        If oOpenOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderReplaceRejected Then oOpenOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderLive
    End Sub

    ''' <summary>
    ''' Merges one broker history record into oHistOrder; it can be called repeatedly on the same
    ''' order. OrderType is never set in this method, so the limit and stop checks rely on the type
    ''' the order already carries.
    ''' </summary>
    Friend Shared Sub SetHisoOrderDetails(ByVal oHistOrder As ZenveLor.IOrder, ByVal oMBHistOrder As MBTORDERSLib.MbtOrderHistory)

        oHistOrder.Acknowledged = True
        oHistOrder.ExecutionDate = oMBHistOrder.UTCDateTime.ToLocalTime()
        oHistOrder.OrderAction = GetNSOrderAction(oMBHistOrder.BuySell, oMBHistOrder.Quantity)

        ' OrderAtTime is set first because the OrderDate line below takes its time of day from it.
        oHistOrder.OrderAtTime = CDate(oMBHistOrder.Time)
        ' Only an order date still at its default (before 1900) is filled in, so the first record
        ' processed sets it and later records leave it alone. The date comes from the record's
        ' Date text plus OrderAtTime's time of day.
        If oHistOrder.OrderDate < #1/1/1900# Then
            oHistOrder.OrderDate = CDate(oMBHistOrder.Date).Add(oHistOrder.OrderAtTime.TimeOfDay)
        End If
        oHistOrder.OrderEvent = GetNSOrderEvent(oMBHistOrder.Event)
        oHistOrder.OrderNumber = oMBHistOrder.OrderNumber
        oHistOrder.LastPrice = oMBHistOrder.Price
        ' Quantity is taken only while it is still zero, so the first record with a quantity sets
        ' it.
        If oHistOrder.Quantity = 0 Then oHistOrder.Quantity = oMBHistOrder.Quantity
        oHistOrder.QuantityFilled += oMBHistOrder.SharesFilled
        oHistOrder.QuantityFilled = oMBHistOrder.SharesFilled
        ' History records are never treated as replaceable.
        oHistOrder.Replaceable = False
        oHistOrder.Route = oMBHistOrder.Route
        If VelnoMex.COrderUtils.IsLimitOrder(oHistOrder.OrderType) Then
            ' A zero or negative price does not overwrite a limit price already set by an earlier
            ' record.
            If oMBHistOrder.Price > 0 Then
                oHistOrder.LimitPrice = oMBHistOrder.Price
            End If
        End If
        ' Trailing types are included with stop types, so their stop price is also kept.
        If VelnoMex.COrderUtils.IsStopOrder(oHistOrder.OrderType) OrElse _
               VelnoMex.COrderUtils.IsTrailingOrder(oHistOrder.OrderType) Then
            If oMBHistOrder.StopPrice > 0 Then
                oHistOrder.StopPrice = oMBHistOrder.StopPrice
            End If
        End If
        oHistOrder.Token = oMBHistOrder.Token
        oHistOrder.Message = oMBHistOrder.Message

        ' ExecutionPrice is set only when this record's event maps to executed; other events leave
        ' it unchanged.
        If oHistOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted Then
            oHistOrder.ExecutionPrice = oMBHistOrder.Price
        End If

    End Sub

    ''' <summary>
    ''' Copies a broker position onto oPosition, with a fallback for futures positions the broker
    ''' reports as not closeable.
    ''' </summary>
    Friend Shared Sub SetPositionDetails(ByVal oPosition As ZenveLor.IPosition, ByVal oMBPosition As MBTORDERSLib.MbtPosition)

        oPosition.AggregateQuantity = oMBPosition.AggregatePosition
        oPosition.CloseableQuantity = oMBPosition.CloseableShares
        ' always log when closeable quantity is zero for futures (this likely means we can't close)
        If oMBPosition.Symbol.StartsWith("+") AndAlso oPosition.CloseableQuantity = 0 AndAlso oPosition.AggregateQuantity <> 0 Then
            ' The log message uses oPosition.Symbol, so the caller needs to have set it before
            ' this call for the message to name the position.
            SyvaNo.CLogUtils.LogIt(String.Format("{0}: Closeable quantity is zero, setting to aggregate quantity from MB position ({1}).", oPosition.Symbol, oMBPosition.AggregatePosition), SyvaNo.CLogUtils.enuLogFrequency.enuHigh)
            oPosition.CloseableQuantity = oMBPosition.AggregatePosition
        End If
        oPosition.PendingBuyQuantity = oMBPosition.PendingBuyShares
        oPosition.PendingSellQuantity = oMBPosition.PendingSellShares
        oPosition.RealizedPL = oMBPosition.RealizedPNL

        oPosition.LastPrice = oMBPosition.IntradayPrice

    End Sub

    ''' <summary>
    ''' Copies a broker route's permission flags and name onto oRoute.
    ''' </summary>
    Friend Shared Sub SetRouteDetails(ByVal oRoute As ZenveLor.IRoute, ByVal oMBRoute As MBTORDERSLib.MbtRoute)
        oRoute.AllowDay = oMBRoute.AllowDay
        oRoute.AllowDayPlus = oMBRoute.AllowDayPlus
        oRoute.AllowGTC = oMBRoute.AllowGTC
        oRoute.AllowIOC = oMBRoute.AllowIOC
        oRoute.AllowMarket = oMBRoute.AllowMarket
        oRoute.AllowMOC = oMBRoute.AllowMOC
        oRoute.AllowMOO = oMBRoute.AllowMOO
        ' The broker has one combined flag for options and futures, so AllowOptions and
        ' AllowFutures always receive the same value.
        oRoute.AllowOptions = oMBRoute.AllowOptionsFutures
        oRoute.AllowFutures = oMBRoute.AllowOptionsFutures
        oRoute.AllowPref = oMBRoute.AllowPref
        oRoute.AllowReplace = oMBRoute.AllowReplace
        oRoute.AllowStop = oMBRoute.AllowStop
        oRoute.AllowStopLimit = oMBRoute.AllowStopLimit
        oRoute.AllowTimeTriggered = oMBRoute.AllowTimeTriggered
        oRoute.AllowTrailingStop = oMBRoute.AllowTrailingStop
        oRoute.Name = oMBRoute.Name

    End Sub

    ''' <summary>
    ''' Classification by account: any symbol on a forex-permitted account is forex, even an empty
    ''' one. Otherwise, Nothing or empty returns enuSymbolTypeInvalid (-1). "/" is tested before "+", so a
    ''' "+" symbol containing "/" is a futures option.
    ''' </summary>
    Friend Shared Function GetSymbolType(ByVal oMBTAccount As MBTORDERSLib.MbtAccount, ByVal sMBSymbol As String) As ZenveLor.enuSymbolType
        If oMBTAccount.PermedForForex Then Return ZenveLor.enuSymbolType.enuSymbolTypeForex
        If sMBSymbol Is Nothing OrElse sMBSymbol.Length = 0 Then
            Return ZenveLor.enuSymbolType.enuSymbolTypeInvalid
        ElseIf InStr(sMBSymbol, "/", CompareMethod.Text) > 0 Then
            Return ZenveLor.enuSymbolType.enuSymbolTypeFutureOption
        ElseIf sMBSymbol.StartsWith("+") Then
            Return ZenveLor.enuSymbolType.enuSymbolTypeFuture
        Else
            Return ZenveLor.enuSymbolType.enuSymbolTypeStock   ' handles every other case currently
        End If
    End Function

    ''' <summary>
    ''' Classifies a quote symbol by its exchange first: an exchange name containing "Forex" in any
    ''' case returns forex before the symbol is even checked. After that, a Nothing or empty symbol
    ''' is invalid and one containing "/" is a futures option. Unlike GetSymbolType, there is no "+"
    ''' branch, so "+ES" returns stock here.
    ''' </summary>
    Friend Shared Function GetQuoteSymbolType(ByVal sExchange As String, ByVal sMBSymbol As String) As ZenveLor.enuSymbolType
        If sExchange IsNot Nothing AndAlso InStr(sExchange, "Forex", CompareMethod.Text) > 0 Then
            Return ZenveLor.enuSymbolType.enuSymbolTypeForex
        ElseIf sMBSymbol Is Nothing OrElse sMBSymbol.Length = 0 Then
            Return ZenveLor.enuSymbolType.enuSymbolTypeInvalid
        ElseIf InStr(sMBSymbol, "/", CompareMethod.Text) > 0 Then
            Return ZenveLor.enuSymbolType.enuSymbolTypeFutureOption
        Else
            Return ZenveLor.enuSymbolType.enuSymbolTypeStock   ' handles every other case currently
        End If
    End Function

    Friend Shared Function GetNSAccountType(ByVal nAccountType As Integer) As ZenveLor.IAccount.enuAccountType
        Select Case nAccountType


        End Select
    End Function

    ''' <summary>
    ''' Maps a broker buy/sell code to a ZenveLor action; the quantity sign splits buy from cover.
    ''' For example, code 10000 with quantity 100 gives enuBuy, and with quantity -100 gives
    ''' enuCover. Sell and short-sell ignore the quantity.
    ''' </summary>
    Friend Shared Function GetNSOrderAction(ByVal nOrderAction As Integer, ByVal nShares As Integer) As ZenveLor.IOrder.enuOrderAction
        Select Case nOrderAction
            Case VALUE_BUY
                If nShares >= 0 Then Return ZenveLor.IOrder.enuOrderAction.enuBuy Else Return ZenveLor.IOrder.enuOrderAction.enuCover
            Case VALUE_SELL
                Return ZenveLor.IOrder.enuOrderAction.enuSell
            Case VALUE_SELLSHT
                Return ZenveLor.IOrder.enuOrderAction.enuSellShort
        End Select
    End Function

    ''' <summary>
    ''' Maps a broker order-type code to the ZenveLor enum by exact value. Some codes share a
    ''' target, for example both VALUE_STOP_LIMIT and VALUE_LIMIT_STOPMKT become enuStopLimit, so
    ''' converting back through GetMBOrderType gives VALUE_STOP_LIMIT for both.
    ''' </summary>
    Friend Shared Function GetNSOrderType(ByVal nOrderType As Integer) As ZenveLor.IOrder.enuOrderType
        Select Case nOrderType
            Case VALUE_AON
                Return ZenveLor.IOrder.enuOrderType.enuAON
            Case VALUE_COND_ORD_LMT
                Return ZenveLor.IOrder.enuOrderType.enuCondOrdLimit
            Case VALUE_COND_ORD_MKT
                Return ZenveLor.IOrder.enuOrderType.enuCondOrdMarket
            Case VALUE_DISCRETIONARY
                Return ZenveLor.IOrder.enuOrderType.enuDiscretionary
            Case VALUE_HIDDEN
                Return ZenveLor.IOrder.enuOrderType.enuHidden
            Case VALUE_LIMIT
                Return ZenveLor.IOrder.enuOrderType.enuLimit
            Case VALUE_LIMIT_CLOSE
                Return ZenveLor.IOrder.enuOrderType.enuLimitClose
            Case VALUE_LIMIT_OPEN
                Return ZenveLor.IOrder.enuOrderType.enuLimitOpen
            Case VALUE_LIMIT_TRAIL
                Return ZenveLor.IOrder.enuOrderType.enuLimitTrail
            Case VALUE_LIMIT_TTO
                Return ZenveLor.IOrder.enuOrderType.enuLimitTTO
            Case VALUE_MARKET
                Return ZenveLor.IOrder.enuOrderType.enuMarket
            Case VALUE_MARKET_CLOSE
                Return ZenveLor.IOrder.enuOrderType.enuMarketClose
            Case VALUE_MARKET_OPEN
                Return ZenveLor.IOrder.enuOrderType.enuMarketOpen
            Case VALUE_MARKET_TRAIL
                Return ZenveLor.IOrder.enuOrderType.enuMarketTrail
            Case VALUE_MARKET_TTO
                Return ZenveLor.IOrder.enuOrderType.enuMarketTTO
            Case VALUE_NORMAL
                Return ZenveLor.IOrder.enuOrderType.enuNormal
            Case VALUE_NOW
                Return ZenveLor.IOrder.enuOrderType.enuNOW
            Case VALUE_PART
                Return ZenveLor.IOrder.enuOrderType.enuPartial
            Case VALUE_PNP
                Return ZenveLor.IOrder.enuOrderType.enuPNP
            Case VALUE_RESERVE
                Return ZenveLor.IOrder.enuOrderType.enuReserve
            Case VALUE_RSV_DISC
                Return ZenveLor.IOrder.enuOrderType.enuReserveDisc
            Case VALUE_RSV_TTO
                Return ZenveLor.IOrder.enuOrderType.enuReserveTTO
            Case VALUE_RSV_PEGGED
                Return ZenveLor.IOrder.enuOrderType.enuReserveTTO
            Case VALUE_STOP_LIMIT
                Return ZenveLor.IOrder.enuOrderType.enuStopLimit
            Case VALUE_LIMIT_STOPMKT
                Return ZenveLor.IOrder.enuOrderType.enuStopLimit
            Case VALUE_STOP_MARKET
                Return ZenveLor.IOrder.enuOrderType.enuStopMarket
            Case VALUE_STOP_TTO
                Return ZenveLor.IOrder.enuOrderType.enuStopTTO
            Case VALUE_STOPLMT_TTO
                Return ZenveLor.IOrder.enuOrderType.enuStopTTO
            Case VALUE_STOP_TRAIL
                Return ZenveLor.IOrder.enuOrderType.enuStopTrail
            Case VALUE_THRU
                Return ZenveLor.IOrder.enuOrderType.enuThru
            Case VALUE_TRAILING_STOP
                Return ZenveLor.IOrder.enuOrderType.enuTrailingStop
            Case VALUE_TTO_ORDER
                Return ZenveLor.IOrder.enuOrderType.enuTTOOrder
            ' The zero code maps to enuNoOrder; any other unlisted code falls through to the
            ' enum's default value.
            Case VALUE_NONE
                Return ZenveLor.IOrder.enuOrderType.enuNoOrder
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetMBTimeInForce over the same six codes; zero maps to enuNone, and an unlisted
    ''' code returns the enum default.
    ''' </summary>
    Friend Shared Function GetNSTimeInForce(ByVal nTIF As Integer) As ZenveLor.IOrder.enuTimeInForce
        Select Case nTIF
            Case VALUE_DAY
                Return ZenveLor.IOrder.enuTimeInForce.enuDay
            Case VALUE_DAYNB
                Return ZenveLor.IOrder.enuTimeInForce.enuDayNB
            Case VALUE_DAYPLUS
                Return ZenveLor.IOrder.enuTimeInForce.enuDayPlus
            Case VALUE_GTC
                Return ZenveLor.IOrder.enuTimeInForce.enuGTC
            Case VALUE_IOC
                Return ZenveLor.IOrder.enuTimeInForce.enuIOC
            Case VALUE_NONE
                Return ZenveLor.IOrder.enuTimeInForce.enuNone
        End Select
    End Function


#End Region

#Region " NS -> MB conversions "

    Friend Shared Function GetMBAccountType(ByVal nAccountType As ZenveLor.IAccount.enuAccountType) As Integer
        Select Case nAccountType


        End Select
    End Function

    ''' <summary>
    ''' Cover has no broker code of its own and is sent as a buy, so it only comes back as a cover
    ''' through GetNSOrderAction when the quantity is negative.
    ''' </summary>
    Friend Shared Function GetMBOrderAction(ByVal nOrderAction As ZenveLor.IOrder.enuOrderAction) As Integer
        Select Case nOrderAction
            Case ZenveLor.IOrder.enuOrderAction.enuBuy
                Return VALUE_BUY
            Case ZenveLor.IOrder.enuOrderAction.enuSell
                Return VALUE_SELL
            Case ZenveLor.IOrder.enuOrderAction.enuSellShort
                Return VALUE_SELLSHT
            Case ZenveLor.IOrder.enuOrderAction.enuCover
                Return VALUE_BUY
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetNSOrderType for most types. The ZenveLor values with no case here return 0,
    ''' which is the same as VALUE_NONE.
    ''' </summary>
    Friend Shared Function GetMBOrderType(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As Integer
        Select Case nOrderType
            Case ZenveLor.IOrder.enuOrderType.enuAON
                Return VALUE_AON
            Case ZenveLor.IOrder.enuOrderType.enuCondOrdLimit
                Return VALUE_COND_ORD_LMT
            Case ZenveLor.IOrder.enuOrderType.enuCondOrdMarket
                Return VALUE_COND_ORD_MKT
            Case ZenveLor.IOrder.enuOrderType.enuDiscretionary
                Return VALUE_DISCRETIONARY
            Case ZenveLor.IOrder.enuOrderType.enuHidden
                Return VALUE_HIDDEN
            Case ZenveLor.IOrder.enuOrderType.enuLimit
                Return VALUE_LIMIT
            Case ZenveLor.IOrder.enuOrderType.enuLimitClose
                Return VALUE_LIMIT_CLOSE
            Case ZenveLor.IOrder.enuOrderType.enuLimitOpen
                Return VALUE_LIMIT_OPEN
            Case ZenveLor.IOrder.enuOrderType.enuLimitTrail
                Return VALUE_LIMIT_TRAIL
            Case ZenveLor.IOrder.enuOrderType.enuLimitTTO
                Return VALUE_LIMIT_TTO
            Case ZenveLor.IOrder.enuOrderType.enuMarket
                Return VALUE_MARKET
            Case ZenveLor.IOrder.enuOrderType.enuMarketClose
                Return VALUE_MARKET_CLOSE
            Case ZenveLor.IOrder.enuOrderType.enuMarketOpen
                Return VALUE_MARKET_OPEN
            Case ZenveLor.IOrder.enuOrderType.enuMarketTrail
                Return VALUE_MARKET_TRAIL
            Case ZenveLor.IOrder.enuOrderType.enuMarketTTO
                Return VALUE_MARKET_TTO
            Case ZenveLor.IOrder.enuOrderType.enuNormal
                Return VALUE_NORMAL
            Case ZenveLor.IOrder.enuOrderType.enuNOW
                Return VALUE_NOW
            Case ZenveLor.IOrder.enuOrderType.enuPartial
                Return VALUE_PART
            Case ZenveLor.IOrder.enuOrderType.enuPNP
                Return VALUE_PNP
            Case ZenveLor.IOrder.enuOrderType.enuReserve
                Return VALUE_RESERVE
            Case ZenveLor.IOrder.enuOrderType.enuReserveDisc
                Return VALUE_RSV_DISC
            Case ZenveLor.IOrder.enuOrderType.enuReserveTTO
                Return VALUE_RSV_TTO
            Case ZenveLor.IOrder.enuOrderType.enuReservePEG
                Return VALUE_RSV_PEGGED
            Case ZenveLor.IOrder.enuOrderType.enuStopLimit
                Return VALUE_STOP_LIMIT
            Case ZenveLor.IOrder.enuOrderType.enuStopMarket
                Return VALUE_STOP_MARKET
            Case ZenveLor.IOrder.enuOrderType.enuStopTTO
                Return VALUE_STOP_TTO
            Case ZenveLor.IOrder.enuOrderType.enuStopLimitTTO
                Return VALUE_STOPLMT_TTO
            Case ZenveLor.IOrder.enuOrderType.enuStopTrail
                Return VALUE_STOP_TRAIL
            Case ZenveLor.IOrder.enuOrderType.enuThru
                Return VALUE_THRU
            Case ZenveLor.IOrder.enuOrderType.enuTrailingStop
                Return VALUE_TRAILING_STOP
            Case ZenveLor.IOrder.enuOrderType.enuTTOOrder
                Return VALUE_TTO_ORDER
            Case ZenveLor.IOrder.enuOrderType.enuNoOrder
                Return VALUE_NONE
        End Select
    End Function

    ''' <summary>
    ''' Select Case True tests each case in order and returns on the first StrComp that finds a
    ''' case-insensitive full-string match. Several broker texts collapse to one ZenveLor event:
    ''' ACKNOWLEDGED, ACCEPTED, SESSION OPEN and SUSPENDED all become acknowledged, and SESSION
    ''' CLOSED becomes rejected. A Nothing string compares as empty, matches no case, and returns
    ''' the enum default.
    ''' </summary>
    Friend Shared Function GetNSOrderEvent(ByVal sEvent As String) As ZenveLor.IOrder.enuOrderEvent
        Select Case True
            Case StrComp(sEvent, ORDER_EVENT_ACK, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged
            Case StrComp(sEvent, ORDER_EVENT_ACCEPTED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged
            Case StrComp(sEvent, ORDER_EVENT_SESSION_OPEN, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged
            Case StrComp(sEvent, ORDER_EVENT_SUSPENDED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderAcknowleged
            Case StrComp(sEvent, ORDER_EVENT_CANCELLED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled
            Case StrComp(sEvent, ORDER_EVENT_ORDER_CANCELLED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled
            Case StrComp(sEvent, ORDER_EVENT_CANCEL, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderCanceled
            Case StrComp(sEvent, ORDER_EVENT_EXECUTED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted
            Case StrComp(sEvent, ORDER_EVENT_LIVE, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderLive
            Case StrComp(sEvent, ORDER_EVENT_REJECTED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderRejected
            Case StrComp(sEvent, ORDER_EVENT_CANCEL_REJECTED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderCancelRejected
            Case StrComp(sEvent, ORDER_EVENT_ENTER, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderEnter
            Case StrComp(sEvent, ORDER_EVENT_SESSION_CLOSED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderRejected
            Case StrComp(sEvent, ORDER_EVENT_PRICE_UPDATE, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderPriceUpdate
            Case StrComp(sEvent, ORDER_EVENT_REPLACE, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderReplacePlaced
            ' Both the replace request and the successful-replace text map to
            ' enuOrderReplacePlaced, so the two cannot be told apart after conversion.
            Case StrComp(sEvent, ORDER_EVENT_REPLACED, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderReplacePlaced
            Case StrComp(sEvent, ORDER_EVENT_REPLACE_REJECT, CompareMethod.Text) = 0
                Return ZenveLor.IOrder.enuOrderEvent.enuOrderReplaceRejected
        End Select
    End Function

    ''' <summary>
    ''' Always returns the same code that GetMBOrderType gives for enuNormal, whatever the order.
    ''' </summary>
    Friend Shared Function GetMBVolumeType() As Integer
        Return VALUE_NORMAL
    End Function

    ''' <summary>
    ''' Converts ZenveLor time-in-force to the broker code; enuNone becomes 0, and values not listed
    ''' also return 0.
    ''' </summary>
    Friend Shared Function GetMBTimeInForce(ByVal nTIF As ZenveLor.IOrder.enuTimeInForce) As Integer
        Select Case nTIF
            Case ZenveLor.IOrder.enuTimeInForce.enuDay
                Return VALUE_DAY
            Case ZenveLor.IOrder.enuTimeInForce.enuDayNB
                Return VALUE_DAYNB
            Case ZenveLor.IOrder.enuTimeInForce.enuDayPlus
                Return VALUE_DAYPLUS
            Case ZenveLor.IOrder.enuTimeInForce.enuGTC
                Return VALUE_GTC
            Case ZenveLor.IOrder.enuTimeInForce.enuIOC
                Return VALUE_IOC
            Case ZenveLor.IOrder.enuTimeInForce.enuNone
                Return VALUE_NONE
        End Select
    End Function


#End Region

    ''' <summary>
    ''' Returns the fixed futures translation ID constant declared above.
    ''' </summary>
    Friend Shared ReadOnly Property FuturesTranslationID() As String
        Get
            Return VENDORS_FUTURESTRANSLATIONID
        End Get
    End Property

    ''' <summary>
    ''' Returns the fixed index translation ID constant declared above.
    ''' </summary>
    Friend Shared ReadOnly Property IndexTranslationID() As String
        Get
            Return VENDORS_INDEXTRANSLATIONID
        End Get
    End Property

    ''' <summary>
    ''' Returns a fixed country code.
    ''' </summary>
    Friend Shared ReadOnly Property DefaultCountry() As String
        Get
            Return "US"
        End Get
    End Property

End Class
