' Simulates a paper broker's order handling: it validates and checks support for new orders, binds
' each order to a bar series, and walks the bars to decide when and at what price the order fills.
' SetOrder resolves the symbol and data series, sets the order's dates, and stamps it as
' acknowledged and submitted. ProcessLiveOrder scans bars from the submission bar to the given end
' record, rebuilding per-leg open/high/low/close on every bar. It asks IsOrderWithinTIF and
' IsOrderReady whether to act, then ExecuteOrder prices each leg and runs the entry or exit. Every
' final outcome moves the order from the open stores to history, and confirmation records are
' moved too for single-leg orders on accounts that require notification confirmation.
' moOTUtility.SimMode changes the behaviour throughout: time-in-force checks, same-bar fills, and
' out-of-range fill fallbacks.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTBrokerageUI110
Imports SyvaNo
Imports VelnoMex
Imports VTTradePlanEngine110

Partial Public Class CPaperClient
    Implements IBrokerClient
    Implements IOTDataNotifyTicks
    Implements INSAnalyzeNotify

#Region "Member Variables"


#End Region

#Region "Process"

    ''' <summary>
    ''' Returns False when the submission bar cannot be found, when an option leg has no contract,
    ''' or when execution fails; the last two also reject the order. True means the order filled,
    ''' was cancelled for time in force, or is still waiting after nEndRec. True therefore does not
    ''' imply a fill.
    ''' </summary>
    Private Function ProcessLiveOrder(ByVal oOrder As IOrder,
                                      ByVal oDP As CNSDPBase,
                                      ByVal nEndRec As Integer,
                                      ByVal dCurrentDate As Date) As Boolean
        Dim oMultiLeg As IMultiLeg
        Dim nNumMultiLeg As Integer
        Dim nIndex As Integer
        Dim asSymbols() As String
        Dim anSymbolType() As enuSymbolType
        Dim anOrderAction() As IOrder.enuOrderAction
        Dim afOrderQuantity() As Single
        Dim aoOptionContracts() As IOptionContract
        Dim nRec As Integer
        Dim nOptionRec As Integer
        Dim oAccount As IAccount
        Dim adClosePrice() As Double
        Dim dDate As Date
        Dim nRec2 As Integer
        Dim oTradePeriod As INSTradePeriodPC
        Dim adOpenPrice() As Double
        Dim adLowPrice() As Double
        Dim adHighPrice() As Double
        Dim oConfirmOrder As IOrder
        Dim dEstimatedClosePrice As Double
        Dim dEstimatedLowPrice As Double
        Dim dEstimatedHighPrice As Double
        Dim dEstimatedOpenPrice As Double

        ' Looked up by name once and reused for every confirmation and reject decision below.
        oAccount = mcolAccounts.Account(oOrder.AccountName)

        ' nRec is both the first bar scanned and the "order bar" that IsOrderReady and
        ' ExecuteOrder compare against the bar being tested.
        nRec = oDP.FindRecordByDate(oOrder.BarSubmittedDate)

        ' Leaves the order untouched, with no reject and no move to history, so it stays open.
        If nRec < 0 Then
            Return False
        End If

        ' Legs are flattened into parallel arrays indexed by leg number; every per-bar and
        ' execution step below walks these arrays, never the legs themselves.
        If oOrder.MultiLeg Then
            nNumMultiLeg = oOrder.NumMultiLegs

            ReDim asSymbols(nNumMultiLeg - 1)
            ReDim anSymbolType(nNumMultiLeg - 1)
            ReDim anOrderAction(nNumMultiLeg - 1)
            ReDim afOrderQuantity(nNumMultiLeg - 1)
            ReDim aoOptionContracts(nNumMultiLeg - 1)

            For nIndex = 0 To nNumMultiLeg - 1
                oMultiLeg = oOrder.MultiLegs(nIndex)
                asSymbols(nIndex) = oMultiLeg.Symbol
                anSymbolType(nIndex) = oMultiLeg.SymbolType
                anOrderAction(nIndex) = oMultiLeg.OrderAction
                afOrderQuantity(nIndex) = oMultiLeg.Quantity

                ' Only option legs get a contract; other slots stay Nothing, which ExecuteOrder
                ' uses to decide whether to set OptionContract.
                If anSymbolType(nIndex) = enuSymbolType.enuSymbolTypeOption Then aoOptionContracts(nIndex) = oDP.OptionData.GetOptionContract(oMultiLeg.Symbol)

                oMultiLeg = Nothing
            Next nIndex
        Else
            ' A plain order becomes a one-element "leg" set, so the bar loop and ExecuteOrder
            ' handle both shapes with the same code.
            nNumMultiLeg = 1

            ReDim asSymbols(0)
            ReDim anSymbolType(0)
            ReDim anOrderAction(0)
            ReDim afOrderQuantity(0)
            ReDim aoOptionContracts(0)

            asSymbols(0) = oOrder.Symbol
            anSymbolType(0) = oOrder.SymbolType
            anOrderAction(0) = oOrder.OrderAction
            afOrderQuantity(0) = oOrder.Quantity

            If oOrder.SymbolType = enuSymbolType.enuSymbolTypeOption Then _
                aoOptionContracts(0) = oDP.OptionData.GetOptionContract(oOrder.Symbol)
        End If

        ' Checked before any bar is read, so a missing contract rejects the whole order instead of
        ' failing partway through pricing.
        For nIndex = 0 To nNumMultiLeg - 1
            If anSymbolType(nIndex) = enuSymbolType.enuSymbolTypeOption AndAlso aoOptionContracts(nIndex) Is Nothing Then
                RejectOrder(oOrder, oAccount, TL("Could not obtain option contract data."))
                Return False
            End If
        Next nIndex

        ' Bars are scanned in order, inclusive of nEndRec; the first bar where the order is ready
        ' and executes ends the method.
        For nRec2 = nRec To nEndRec
            dDate = oDP.Date(nRec2)
            dEstimatedClosePrice = 0.0#
            dEstimatedLowPrice = 0.0#
            dEstimatedHighPrice = 0.0#
            dEstimatedOpenPrice = 0.0#

            ' Recreated per bar so an option leg whose price lookup finds no record starts at 0
            ' (later floored to 0.01) rather than keeping the previous bar's value.
            ReDim adOpenPrice(nNumMultiLeg - 1)
            ReDim adClosePrice(nNumMultiLeg - 1)
            ReDim adHighPrice(nNumMultiLeg - 1)
            ReDim adLowPrice(nNumMultiLeg - 1)

            For nIndex = 0 To nNumMultiLeg - 1
                ' Every non-option leg takes its prices from oDP's bar, whatever that leg's symbol
                ' is.
                If anSymbolType(nIndex) <> enuSymbolType.enuSymbolTypeOption Then
                    adOpenPrice(nIndex) = oDP.Open(nRec2)
                    adClosePrice(nIndex) = oDP.Close(nRec2)
                    adHighPrice(nIndex) = oDP.High(nRec2)
                    adLowPrice(nIndex) = oDP.Low(nRec2)
                Else
                    ' Contracts from a real chain are priced through COrderUtils.GetOptionPrice,
                    ' with the side flag True for buy and cover legs and False for sell and short
                    ' legs.
                    If aoOptionContracts(nIndex).Contract.IsFromRealChain Then
                        Dim bBuyOption As Boolean

                        If anOrderAction(nIndex) = IOrder.enuOrderAction.enuBuy OrElse anOrderAction(nIndex) = IOrder.enuOrderAction.enuCover Then
                            bBuyOption = True
                        Else
                            bBuyOption = False
                        End If

                        COrderUtils.GetOptionPrice(bBuyOption,
                                                   asSymbols(nIndex),
                                                   oOrder.Country,
                                                   oOrder.Exchange,
                                                   anSymbolType(nIndex),
                                                   aoOptionContracts(nIndex),
                                                   adOpenPrice(nIndex),
                                                   adHighPrice(nIndex),
                                                   adLowPrice(nIndex),
                                                   adClosePrice(nIndex),
                                                   moDataManager)
                    Else
                        ' Contracts not from a real chain use their own historical series, read at
                        ' a record of oDP.
                        oTradePeriod = oDP.TradePeriod(oDP.Periodicity, oDP.Compression)

                        ' Guards the oDP.Date read; if nRec2 is out of range, the leg's prices
                        ' stay 0 and are floored below.
                        If nRec2 >= 0 AndAlso nRec2 < oDP.NumRec Then
                            If oDP.Date(nRec2) >= aoOptionContracts(nIndex).Contract.ExpirationDate Then
                                'pick the close from Friday price if the exact date does not exist.
                                nOptionRec = oDP.FindRecordByDate(oTradePeriod.MakeOpenDate(aoOptionContracts(nIndex).Contract.ExpirationDate))
                            Else
                                nOptionRec = nRec2
                            End If

                            ' A negative record, for example when no bar matches the expiration
                            ' period's open date, leaves the four prices at 0.
                            If nOptionRec >= 0 Then
                                adOpenPrice(nIndex) = aoOptionContracts(nIndex).HistOpen(oDP, nOptionRec)
                                adClosePrice(nIndex) = aoOptionContracts(nIndex).HistClose(oDP, nOptionRec)
                                adHighPrice(nIndex) = aoOptionContracts(nIndex).HistHigh(oDP, nOptionRec)
                                adLowPrice(nIndex) = aoOptionContracts(nIndex).HistLow(oDP, nOptionRec)
                            End If
                        End If
                    End If

                    ' Applies only to option legs: any zero or negative price becomes 0.01, so an
                    ' expired or unpriced option still has a positive value; for example, 0 or
                    ' -0.2 both become 0.01.
                    adOpenPrice(nIndex) = TIIf((adOpenPrice(nIndex) <= 0.0#), 0.01, adOpenPrice(nIndex))
                    adClosePrice(nIndex) = TIIf((adClosePrice(nIndex) <= 0.0#), 0.01, adClosePrice(nIndex))
                    adHighPrice(nIndex) = TIIf((adHighPrice(nIndex) <= 0.0#), 0.01, adHighPrice(nIndex))
                    adLowPrice(nIndex) = TIIf((adLowPrice(nIndex) <= 0.0#), 0.01, adLowPrice(nIndex))
                End If

                ' Multi-leg estimates are a net debit. Buy and cover legs add quantity × price,
                ' and sell and short legs subtract it, using the absolute quantity so the action
                ' alone sets the sign.
                If oOrder.MultiLeg Then
                    If anOrderAction(nIndex) = IOrder.enuOrderAction.enuBuy OrElse anOrderAction(nIndex) = IOrder.enuOrderAction.enuCover Then
                        dEstimatedClosePrice += Math.Abs(afOrderQuantity(nIndex)) * adClosePrice(nIndex)
                        dEstimatedOpenPrice += Math.Abs(afOrderQuantity(nIndex)) * adOpenPrice(nIndex)
                        dEstimatedLowPrice += Math.Abs(afOrderQuantity(nIndex)) * adLowPrice(nIndex)
                        dEstimatedHighPrice += Math.Abs(afOrderQuantity(nIndex)) * adHighPrice(nIndex)
                    Else
                        dEstimatedClosePrice -= Math.Abs(afOrderQuantity(nIndex)) * adClosePrice(nIndex)
                        dEstimatedOpenPrice -= Math.Abs(afOrderQuantity(nIndex)) * adOpenPrice(nIndex)
                        ' Low and high are swapped for selling legs so the net range stays
                        ' ordered. Example: buy 1 at low 2 / high 3 and sell 1 at low 1 / high 1.5
                        ' give a net low of 2 − 1.5 = 0.5 and a net high of 3 − 1 = 2.
                        dEstimatedLowPrice -= Math.Abs(afOrderQuantity(nIndex)) * adHighPrice(nIndex)
                        dEstimatedHighPrice -= Math.Abs(afOrderQuantity(nIndex)) * adLowPrice(nIndex)
                    End If
                Else
                    ' With a single leg the loop runs once, and the estimates are simply that
                    ' leg's bar prices.
                    dEstimatedClosePrice = adClosePrice(nIndex)
                    dEstimatedOpenPrice = adOpenPrice(nIndex)
                    dEstimatedLowPrice = adLowPrice(nIndex)
                    dEstimatedHighPrice = adHighPrice(nIndex)
                End If
            Next nIndex

            ' Taken before IsOrderReady, which can rewrite the order, for example turning a
            ' triggered stop-limit into a limit. The CompareTo calls below use this copy to detect
            ' that change and persist it.
            oConfirmOrder = oOrder.Clone

            ' Time in force is always judged on a daily, compression-1 trade period, whatever the
            ' series' own periodicity.
            If IsOrderWithinTIF(oOrder, oDP.TradePeriod(enuPeriodicity.enuPeriodDaily, CShort(1))) Then
                ' Receives the order bar (nRec) and the bar under test (nRec2), so same-bar rules
                ' can differ from later-bar rules; the estimates are the net values for multi-leg
                ' orders.
                If IsOrderReady(oOrder, oDP.TradePeriod(oDP.Periodicity, oDP.Compression), dDate, nRec, nRec2, dEstimatedClosePrice, dEstimatedLowPrice, dEstimatedHighPrice) Then
                    ' The line is made before the order runs: the fill that closes a position can
                    ' release the symbol's data, whose bars then read as empty.
                    Dim sExecuted As String = String.Format("{0} {1}/{2}: Order executed. CurrentDate={3}, RecDate={4}, LastDPDate={5}, Open={6}, DPOpen={7}, Close={8}, DPClose={9}, Volume={10}, nRec={11}, OrderRec={12}, EndRec={13}, NumRec={14}",
                                   COrderUtils.MultiLegOrderDescription(oOrder),
                                   CInt(oDP.Periodicity),
                                   oDP.Compression,
                                   dCurrentDate,
                                   dDate,
                                   oDP.Date(oDP.NumRec - 1),
                                   Math.Round(dEstimatedOpenPrice, 3),
                                   Math.Round(oDP.Open(oDP.NumRec - 1), 3),
                                   Math.Round(dEstimatedClosePrice, 3),
                                   Math.Round(oDP.Close(oDP.NumRec - 1), 3),
                                   oDP.Volume(oDP.NumRec - 1),
                                   nRec2,
                                   nRec,
                                   nEndRec,
                                   oDP.NumRec)
                    If ExecuteOrder(oOrder, asSymbols, anSymbolType, anOrderAction, afOrderQuantity, aoOptionContracts, oDP, nRec, dCurrentDate, dDate, adOpenPrice, adClosePrice, adLowPrice, adHighPrice) Then
                        modOTError.Log("{0}", sExecuted)

                        ' On a fill, the order records the estimated close as both its last and
                        ' execution price. For a multi-leg order this is the net close, not any
                        ' per-leg fill price from ExecuteOrder.
                        oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted
                        ' Fills are all-or-nothing: the filled quantity is set to the whole order
                        ' quantity.
                        oOrder.QuantityFilled = oOrder.Quantity
                        oOrder.LastPrice = dEstimatedClosePrice
                        oOrder.ExecutionPrice = dEstimatedClosePrice

                        ' Confirmation records are only kept for single-leg orders on accounts
                        ' that require confirmation; the order itself always moves from open to
                        ' history.
                        If oAccount.RequireNotificationConfirmation AndAlso Not oOrder.MultiLeg Then
                            AddHistConfirmation(oOrder)
                            RemoveOpenConfirmation(oOrder)
                        End If
                        AddHistOrder(oOrder)
                        RemoveOpenOrder(oOrder)
                        Return True
                    Else
                        ' ExecuteOrder copies the leg's failure reason into oOrder.Message, so
                        ' that reason becomes the reject text.
                        RejectOrder(oOrder, oAccount, oOrder.Message)
                        Return False
                    End If
                Else
                    ' Not ready on this bar: any change IsOrderReady made is saved, to the
                    ' confirmation store while a confirmation is still pending and to the order
                    ' store otherwise. The scan then moves on to the next bar.
                    If oAccount.RequireNotificationConfirmation AndAlso Not oOrder.Submitted AndAlso Not oOrder.MultiLeg Then
                        If CType(oOrder, IComparable).CompareTo(oConfirmOrder) <> 0 Then moConfirmationData.Update(oOrder, False)
                    Else
                        If CType(oOrder, IComparable).CompareTo(oConfirmOrder) <> 0 Then moOrderData.Update(oOrder, False)
                    End If
                End If
            Else
                ' IsOrderWithinTIF has already marked the order cancelled; here it is archived
                ' without a reject, and scanning stops.
                If oAccount.RequireNotificationConfirmation AndAlso Not oOrder.Submitted AndAlso Not oOrder.MultiLeg Then
                    AddHistConfirmation(oOrder)
                    RemoveOpenConfirmation(oOrder)
                Else
                    AddHistOrder(oOrder)
                    RemoveOpenOrder(oOrder)
                End If

                Exit For
            End If

            oConfirmOrder = Nothing
        Next nRec2

        ' Reached after a time-in-force cancellation or when no bar up to nEndRec filled the
        ' order, which then stays open.
        Return True
    End Function

    ''' <summary>
    ''' Marks the order rejected with the reason and archives it the same way a fill does, including
    ''' the confirmation move for single-leg orders on confirming accounts.
    ''' </summary>
    Private Sub RejectOrder(ByVal oOrder As IOrder, ByVal oAccount As IAccount, ByVal sReason As String)
        oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderRejected
        oOrder.Message = sReason

        If oAccount.RequireNotificationConfirmation AndAlso Not oOrder.MultiLeg Then
            AddHistConfirmation(oOrder)
            RemoveOpenConfirmation(oOrder)
        End If

        AddHistOrder(oOrder)
        RemoveOpenOrder(oOrder)
    End Sub

    ''' <summary>
    ''' Only live Day orders can fail. In SimMode, or for any other time in force, the result is
    ''' always True. The method sets the cancelled event and message but leaves archiving to the
    ''' caller.
    ''' </summary>
    Private Function IsOrderWithinTIF(ByVal oOrder As IOrder, ByVal oDailyTP As INSTradePeriodPC) As Boolean
        If Not moOTUtility.SimMode AndAlso oOrder.TimeInForce = IOrder.enuTimeInForce.enuDay Then
            ' Compares the close of the session containing the order date against the wall clock,
            ' so a Day order placed in a session that has already ended is cancelled.
            If oDailyTP.SessionClose(oOrder.OrderDate, oDailyTP.SessionNumber(oOrder.OrderDate)) < Now Then
                oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderCanceled
                oOrder.Message = TL("Order cancelled due to expired or out of session time in force '%1'.", "Day")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Decides whether the order may fill on the bar at dCurrentDate. A pending confirmation always
    ''' says no, then date rules apply, then a price test chosen by order type. Prices are compared
    ''' by the sign of CompareDoubles with a 0.00001 tolerance, and stop-limit orders may be
    ''' rewritten to limit orders here.
    ''' </summary>
    Private Function IsOrderReady(ByVal oOrder As IOrder, _
                        ByVal oTradePeriod As INSTradePeriodPC, _
                        ByVal dCurrentDate As Date, _
                        ByVal nOrderRec As Integer, _
                        ByVal nCurrentRec As Integer, _
                        ByVal dClosePrice As Double, _
                        ByVal dLowPrice As Double, _
                        ByVal dHighPrice As Double) As Boolean
        Dim oAccount As IAccount
        Dim dCloseDate As Date
        Dim bReady As Boolean


        oAccount = mcolAccounts.Account(oOrder.AccountName)
        ' dCloseDate is the end of the trade period containing the tested bar, used only by the
        ' limit-close rule.
        dCloseDate = oTradePeriod.MakeCloseDate(dCurrentDate)

        'don't fill now.
        If oAccount.RequireNotificationConfirmation AndAlso Not oOrder.Submitted AndAlso Not oOrder.MultiLeg Then Return False

        ' Limit-close orders are ready once their submission date is neither after the tested
        ' bar's period close nor after the current wall-clock time.
        If oOrder.OrderType = IOrder.enuOrderType.enuLimitClose Then
            If oOrder.BarSubmittedDate > dCloseDate Then
                Return False
            End If

            ' Other order types are not ready on bars earlier than their submission date.
            If oOrder.BarSubmittedDate > Now Then Return False
        Else
            'submitted after the order has been placed.
            If oOrder.BarSubmittedDate > dCurrentDate Then
                'special case for stop order placed with estimated stop price for
                'daily order, we simulate first fill right after order placed.
                If moOTUtility.SimMode AndAlso _
                    oOrder.OrderType = IOrder.enuOrderType.enuThru AndAlso oOrder.StopPrice > 0 Then
                    If oOrder.BarSubmittedDate >= dCurrentDate Then
                        Return False
                    Else
                        Return True
                    End If
                End If

                Return False
            End If
        End If

        'multi leg order can only be LO or Market orders and no FAK or FOK restriction
        If oOrder.MultiLeg Then
            ' Multi-leg orders: market and thru orders are ready at once, and limit orders test
            ' the net limit against the net estimate. Any other type leaves bReady False.
            Select Case True
                Case oOrder.OrderType = IOrder.enuOrderType.enuMarket, oOrder.OrderType = IOrder.enuOrderType.enuThru
                    bReady = True
                ' On the order's own bar in live mode, only the net close can trigger; on later
                ' bars, or in SimMode, the net low is used, so the limit must be at or above it to
                ' fill.
                Case oOrder.OrderType = IOrder.enuOrderType.enuLimit
                    'can not be filled until next price comes out
                    'since we are rejecting order not within session time beforehand.
                    'we don't check trade period here.
                    If nOrderRec = nCurrentRec AndAlso Not moOTUtility.SimMode Then
                        bReady = CompareDoubles(oOrder.LimitPrice, dClosePrice, 0.00001) >= 0
                    Else
                        bReady = CompareDoubles(oOrder.LimitPrice, dLowPrice, 0.00001) >= 0
                    End If
            End Select
        Else
            ' Single-leg market, thru, limit-close, bar-open and market-open orders need no price
            ' test once the date rules have passed.
            Select Case True
                Case oOrder.OrderType = IOrder.enuOrderType.enuMarket, oOrder.OrderType = IOrder.enuOrderType.enuThru, _
                        oOrder.OrderType = IOrder.enuOrderType.enuLimitClose, oOrder.OrderType = IOrder.enuOrderType.enuBarOpen, _
                        oOrder.OrderType = IOrder.enuOrderType.enuMarketOpen
                    bReady = True
                ' Buy and cover limits fill when the limit reaches the low (or the close on the
                ' live order bar); sell and short limits fill when the limit is at or below the
                ' high (or the close). Example: a buy limit of 10 on a bar with low 9.8 is ready.
                Case oOrder.OrderType = IOrder.enuOrderType.enuLimit
                    'can not be filled until next price comes out
                    'since we are rejecting order not within session time beforehand.
                    'we don't check trade period here.
                    If oOrder.OrderAction = IOrder.enuOrderAction.enuBuy Or oOrder.OrderAction = IOrder.enuOrderAction.enuCover Then
                        If nOrderRec = nCurrentRec AndAlso Not moOTUtility.SimMode Then
                            bReady = CompareDoubles(oOrder.LimitPrice, dClosePrice, 0.00001) >= 0
                        Else
                            bReady = CompareDoubles(oOrder.LimitPrice, dLowPrice, 0.00001) >= 0
                        End If
                    Else
                        If nOrderRec = nCurrentRec AndAlso Not moOTUtility.SimMode Then
                            bReady = CompareDoubles(oOrder.LimitPrice, dClosePrice, 0.00001) <= 0
                        Else
                            bReady = CompareDoubles(oOrder.LimitPrice, dHighPrice, 0.00001) <= 0
                        End If
                    End If
                ' Stop orders trigger against the bar extreme the stop sits on: sell-side stops
                ' against the low, all other actions against the high, and the close alone on the
                ' live order bar.
                Case oOrder.OrderType = IOrder.enuOrderType.enuStopLimit OrElse oOrder.OrderType = IOrder.enuOrderType.enuStopMarket
                    If oOrder.OrderAction = IOrder.enuOrderAction.enuSell Or oOrder.OrderAction = IOrder.enuOrderAction.enuSellShort Then
                        If nOrderRec = nCurrentRec AndAlso Not moOTUtility.SimMode Then
                            bReady = CompareDoubles(oOrder.StopPrice, dClosePrice, 0.00001) >= 0
                        Else
                            bReady = CompareDoubles(oOrder.StopPrice, dLowPrice, 0.00001) >= 0
                        End If
                    Else
                        If nOrderRec = nCurrentRec AndAlso Not moOTUtility.SimMode Then
                            bReady = CompareDoubles(oOrder.StopPrice, dClosePrice, 0.00001) <= 0
                        Else
                            bReady = CompareDoubles(oOrder.StopPrice, dHighPrice, 0.00001) <= 0
                        End If
                    End If
            End Select

            ' A triggered stop-limit is permanently turned into a limit on the order object, and
            ' the same bar is re-tested as a limit. The recursion cannot repeat because the type
            ' is no longer stop-limit.
            If oOrder.OrderType = IOrder.enuOrderType.enuStopLimit AndAlso bReady Then
                oOrder.OrderType = IOrder.enuOrderType.enuLimit
                Return IsOrderReady(oOrder, oTradePeriod, dCurrentDate, nOrderRec, nCurrentRec, dClosePrice, dLowPrice, dHighPrice)
            End If
        End If

        Return bReady
    End Function

    ''' <summary>
    ''' Works in two passes over the legs. It first fixes every leg's fill price, then, after a
    ''' funds check for multi-leg orders, runs an entry or exit per leg. Returns False when the
    ''' funds check or any entry or exit fails.
    ''' </summary>
    Private Function ExecuteOrder(ByVal oOrder As IOrder, _
                                  ByVal asSymbols() As String, _
                                  ByVal anSymbolTypes() As enuSymbolType, _
                                  ByVal anOrderActions() As IOrder.enuOrderAction, _
                                  ByVal afQuantities() As Single, _
                                  ByVal aoContracts() As IOptionContract, _
                                  ByVal oDP As CNSDPBase, _
                                  ByVal nRec As Integer, _
                                  ByVal dCurrentDate As Date, _
                                  ByVal dBarDate As Date, _
                                  ByVal adOpenPrice() As Double, _
                                  ByVal adClosePrice() As Double, _
                                  ByVal adLowPrice() As Double, _
                                  ByVal adHighPrice() As Double) As Boolean
        Dim dFillPrice As Double
        Dim fPositionQty As Single
        Dim oPosition As IPosition
        Dim nIndex As Integer
        Dim oOriginalOrder As IOrder
        Dim oPositionManager As IPositionManager
        Dim bSucceed As Boolean
        Dim adFillPrice() As Double
        Dim adFillPrice2() As Double

        ' Positions are looked up under the order's underlyer, which SetOrder sets to the order's
        ' own symbol.
        oPositionManager = mcolOpenPositions.Position(oOrder.AccountName, oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType)
        ' This clone is overwritten with each leg's symbol, action, quantity and contract in
        ' turn; the caller's order takes only the reason of a refusal from it.
        oOriginalOrder = oOrder.Clone

        ReDim adFillPrice(adClosePrice.Length - 1)
        For nIndex = 0 To adClosePrice.Length - 1
            oOriginalOrder.Symbol = asSymbols(nIndex)
            oOriginalOrder.SymbolType = anSymbolTypes(nIndex)
            oOriginalOrder.OrderAction = anOrderActions(nIndex)
            oOriginalOrder.Quantity = afQuantities(nIndex)

            If Not aoContracts(nIndex) Is Nothing Then _
                oOriginalOrder.OptionContract = aoContracts(nIndex).Contract

            ' The existing position quantity, 0 when there is no manager or position, is passed to
            ' GetFillPrice for each leg.
            fPositionQty = 0.0#

            If Not oPositionManager Is Nothing Then
                oPosition = oPositionManager.Position(oOriginalOrder.Symbol, oOriginalOrder.SymbolType)

                If Not oPosition Is Nothing Then
                    fPositionQty = oPosition.AggregateQuantity
                End If
            End If

            ' A live thru order filling on its own submission bar fills at its stop price when one
            ' is set, otherwise at the bar close, bypassing GetFillPrice.
            If oOriginalOrder.BarSubmittedDate = dBarDate AndAlso _
                Not moOTUtility.SimMode AndAlso oOriginalOrder.OrderType = IOrder.enuOrderType.enuThru Then
                If oOriginalOrder.StopPrice <> 0.0# Then
                    dFillPrice = oOriginalOrder.StopPrice
                Else
                    dFillPrice = adClosePrice(nIndex)
                End If
            Else
                dFillPrice = COrderUtils.GetFillPrice(oOriginalOrder.OrderType, _
                                     oOriginalOrder.OrderAction, _
                                     Not oOriginalOrder.StopLossType, _
                                     oOriginalOrder.StopPrice, _
                                     oOriginalOrder.LimitPrice, _
                                     fPositionQty, _
                                     adOpenPrice(nIndex), _
                                     adHighPrice(nIndex), _
                                     adLowPrice(nIndex), _
                                     adClosePrice(nIndex), _
                                     False)
            End If

            ' A computed fill outside the bar's low-high range is replaced by the open in SimMode
            ' or the close in live mode. Example: 10.5 on a 9–10 bar becomes the open or the
            ' close.
            If Not ((CompareDoubles(dFillPrice, adLowPrice(nIndex), 0.00001) >= 0) And _
                (CompareDoubles(dFillPrice, adHighPrice(nIndex), 0.00001) <= 0)) Then
                If moOTUtility.SimMode Then
                    dFillPrice = adOpenPrice(nIndex)
                Else
                    dFillPrice = adClosePrice(nIndex)
                End If
            End If

            'daily orders can't fill until next day in live trading
            If Not moOTUtility.SimMode Then
                ' This overrides every earlier choice for live limit and stop orders on their
                ' submission bar, whatever the range check produced.
                If oOriginalOrder.OrderType = IOrder.enuOrderType.enuLimit OrElse _
                    oOriginalOrder.OrderType = IOrder.enuOrderType.enuStopLimit OrElse _
                    oOriginalOrder.OrderType = IOrder.enuOrderType.enuStopMarket Then
                    If oOriginalOrder.BarSubmittedDate = dBarDate Then
                        dFillPrice = adClosePrice(nIndex)
                    End If
                End If
            End If

            'for underlyer, we use the tick size.
            '2 decimal places for option price
            If oOriginalOrder.SymbolType = oOriginalOrder.UnderlyerSymbolType Then
                dFillPrice = COrderUtils.RoundPrice(dFillPrice, oDP.TickSize)
            Else
                dFillPrice = COrderUtils.RoundPrice(dFillPrice, 0.01)
            End If

            ' After rounding, no fill may be below one tick of oDP. For example, a 0.01 option
            ' price rises to 0.05 when the tick size is 0.05.
            If dFillPrice < oDP.TickSize Then dFillPrice = oDP.TickSize

            adFillPrice(nIndex) = dFillPrice
        Next nIndex

        'remember which bar we executed the order on.
        If moOTUtility.SimMode Then
            ' SimMode stamps the bar's date as the execution date; live mode stamps the
            ' dCurrentDate the caller passed in. Both modes record the bar date separately.
            oOriginalOrder.ExecutionDate = dBarDate
        Else
            oOriginalOrder.ExecutionDate = dCurrentDate
        End If

        oOriginalOrder.BarExecutedDate = dBarDate

        ' Funds are checked across all legs before any leg is processed, so a shortfall refuses
        ' the multi-leg order with nothing executed.
        If oOrder.MultiLeg Then
            If Not CheckSufficientFunds(oOriginalOrder, asSymbols, anSymbolTypes, anOrderActions, _
                oDP, nRec, adFillPrice, adFillPrice2) Then
                oOrder.Message = oOriginalOrder.Message
                Return False
            End If
        End If

        ' bSucceed starts True so the first leg always runs; AndAlso skips the remaining legs once
        ' one fails, and legs already processed are not undone here.
        bSucceed = True

        For nIndex = 0 To adClosePrice.Length - 1
            'begin the execution procedure.
            oOriginalOrder.Symbol = asSymbols(nIndex)
            oOriginalOrder.SymbolType = anSymbolTypes(nIndex)
            oOriginalOrder.OrderAction = anOrderActions(nIndex)
            oOriginalOrder.Quantity = afQuantities(nIndex)

            If Not aoContracts(nIndex) Is Nothing Then _
                oOriginalOrder.OptionContract = aoContracts(nIndex).Contract

            ' Buy and sell-short open or add to a position and go to ProcessEntry; sell and cover
            ' go to ProcessExit. The last ProcessEntry argument is True only for single-leg
            ' orders.
            If oOriginalOrder.OrderAction = IOrder.enuOrderAction.enuBuy Or oOriginalOrder.OrderAction = IOrder.enuOrderAction.enuSellShort Then
                'simulate entry order.
                bSucceed = bSucceed AndAlso _
                    ProcessEntry(oOriginalOrder, _
                    oDP.ProfitData, _
                    oDP, _
                    nRec, _
                    adFillPrice(nIndex), _
                    Not oOriginalOrder.MultiLeg)
            Else
                'simulate exit order.
                bSucceed = bSucceed AndAlso _
                    ProcessExit(oOriginalOrder, _
                    oDP.ProfitData, _
                    oDP, _
                    nRec, _
                    adFillPrice(nIndex))
            End If
        Next nIndex

        ' Only the reason is passed back to the caller's order; all other changes stay on the
        ' clone.
        If Not bSucceed Then oOrder.Message = oOriginalOrder.Message
        Return bSucceed
    End Function

    ''' <summary>
    ''' Checks the order against the broker's OrderSupport capabilities. For multi-leg orders each
    ''' leg's symbol type is paired with the order-level type, time in force and route, and every
    ''' leg must pass. On failure sError gets one message, chosen in a fixed priority order.
    ''' </summary>
    Private Function IsOrderSupported(ByVal oOrder As IOrder, _
                           ByRef sError As String) As Boolean
        Dim i As Integer
        Dim oMultiLeg As IMultiLeg
        Dim bAcctSupported As Boolean
        Dim bOrderTypeSupported As Boolean
        Dim bOrderActionSupported As Boolean
        Dim bOrderTIFSupported As Boolean
        Dim bOrderRouteSupported As Boolean
        Dim bBreadthSupported As Boolean
        Dim osOrderSupport As IOrderSupport

        osOrderSupport = OrderSupport()
        bAcctSupported = osOrderSupport.IsAccountSupported(oOrder.AccountName)

        ' Flags start True and are combined across legs with AndAlso, so one unsupported leg fails
        ' the order.
        If oOrder.MultiLeg Then
            bOrderTypeSupported = True
            bOrderActionSupported = True
            bOrderTIFSupported = True
            bOrderRouteSupported = True
            bBreadthSupported = True

            For i = 0 To oOrder.NumMultiLegs - 1
                oMultiLeg = oOrder.MultiLegs(i)
                bOrderTypeSupported = bOrderTypeSupported AndAlso osOrderSupport.IsOrderTypeSupported(oMultiLeg.SymbolType, oOrder.OrderType)
                bOrderActionSupported = bOrderActionSupported AndAlso osOrderSupport.IsOrderActionSupported(oMultiLeg.SymbolType, oOrder.OrderType, oMultiLeg.OrderAction)
                bOrderTIFSupported = bOrderTIFSupported AndAlso osOrderSupport.IsOrderTIFSupported(oMultiLeg.SymbolType, oOrder.OrderType, oOrder.TimeInForce)
                bOrderRouteSupported = bOrderRouteSupported AndAlso osOrderSupport.IsOrderRouteSupported(oMultiLeg.SymbolType, oOrder.OrderType, oOrder.Route)
                ' Breadth symbols are index symbols longer than two characters ending in ".N",
                ' compared case-insensitively; "ABC.n" counts, while ".N" alone does not.
                bBreadthSupported = bBreadthSupported AndAlso Not (oMultiLeg.SymbolType = enuSymbolType.enuSymbolTypeIndex AndAlso Len(oMultiLeg.Symbol) > 2 AndAlso StrComp(Right(oMultiLeg.Symbol, 2), ".N", CompareMethod.Text) = 0)
                oMultiLeg = Nothing
            Next i
        Else
            bOrderTypeSupported = osOrderSupport.IsOrderTypeSupported(oOrder.SymbolType, oOrder.OrderType)
            bOrderActionSupported = osOrderSupport.IsOrderActionSupported(oOrder.SymbolType, oOrder.OrderType, oOrder.OrderAction)
            bOrderTIFSupported = osOrderSupport.IsOrderTIFSupported(oOrder.SymbolType, oOrder.OrderType, oOrder.TimeInForce)
            bOrderRouteSupported = osOrderSupport.IsOrderRouteSupported(oOrder.SymbolType, oOrder.OrderType, oOrder.Route)
            bBreadthSupported = Not (oOrder.SymbolType = enuSymbolType.enuSymbolTypeIndex AndAlso Len(oOrder.Symbol) > 2 AndAlso StrComp(Right(oOrder.Symbol, 2), ".N", CompareMethod.Text) = 0)
        End If

        ' Reported in this order: breadth, action, type, time in force, route; only the first
        ' failure reaches sError.
        If Not bBreadthSupported Then
            sError = TL("Paper trading market breadth symbols is not supported.")
            Return False
        End If

        If Not bOrderActionSupported Then
            sError = TL("The given order action is not supported.")
            Return False
        End If

        If Not bOrderTypeSupported Then
            sError = TL("The given order type is not supported.")
            Return False
        End If

        If Not bOrderTIFSupported Then
            sError = TL("The given order time in force is not supported.")
            Return False
        End If

        If Not bOrderRouteSupported Then
            sError = TL("The given order route is not supported.")
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Checks the fields a fill needs: a non-empty account name, positive finite quantities, and a
    ''' positive last price. Limit and stop prices are checked only for single-leg orders. The first
    ''' failure sets sError and returns False.
    ''' </summary>
    Private Function IsOrderValid(ByVal oOrder As IOrder, _
                           ByRef sError As String) As Boolean
        Dim i As Integer
        Dim oMultiLeg As IMultiLeg

        ' A Nothing name and an empty name are both refused.
        If oOrder.AccountName Is Nothing OrElse oOrder.AccountName.Length = 0 Then
            sError = TL("The Account Name given is invalid.")
            Return False
        End If

        If oOrder.MultiLeg Then
            For i = 0 To oOrder.NumMultiLegs - 1
                oMultiLeg = oOrder.MultiLegs(i)
                ' Each leg's quantity must be finite and above zero, and the message names the leg
                ' counting from 1.
                If Single.IsInfinity(oMultiLeg.Quantity) OrElse oMultiLeg.Quantity <= 0 Then
                    sError = TL("The quantity for leg %1 is invalid, must be greater than 0.", (i + 1).ToString)
                    Return False
                End If
                oMultiLeg = Nothing
            Next i
        Else
            '# of shares
            If Single.IsInfinity(oOrder.Quantity) OrElse oOrder.Quantity <= 0 Then
                sError = TL("The given quantity is invalid, must be greater than 0.")
                Return False
            End If

            ' Only order types that COrderUtils classes as limit or stop must carry a positive
            ' price of that kind.
            If COrderUtils.IsLimitOrder(oOrder.OrderType) AndAlso oOrder.LimitPrice <= 0 Then
                sError = TL("The given limit price is invalid.")
                Return False
            End If

            If COrderUtils.IsStopOrder(oOrder.OrderType) AndAlso oOrder.StopPrice <= 0 Then
                sError = TL("The given stop price is invalid.")
                Return False
            End If
        End If

        ' Every leg needs its own positive last price; multi-leg orders do not use an order-level
        ' last price here.
        If oOrder.MultiLeg Then
            For i = 0 To oOrder.NumMultiLegs - 1
                If oOrder.MultiLegs(i).LastPrice <= 0.0# Then
                    sError = TL("No last price for the order was given for leg %1!", (i + 1).ToString)
                    Return False
                End If
            Next i
        Else
            If oOrder.LastPrice <= 0 Then
                sError = TL("No last price for the order was given!")
                Return False
            End If
        End If

        Return True
    End Function

#End Region

#Region "IOrder"

    ''' <summary>
    ''' Prepares an order for placement or replacement. Errors are shown through
    ''' moNSManager.ShowError and return False. oDP and nEndRec are returned ByRef as the series and
    ''' last record the order is bound to. New orders get fresh dates and identity; existing orders
    ''' keep theirs and only have their submission bar re-derived.
    ''' </summary>
    Private Function SetOrder(ByRef oOrder As IOrder, ByRef oDP As CNSDPBase, ByRef nEndRec As Integer, ByVal bNewOrder As Boolean) As Boolean
        Dim dBarSubmittedDate As Date
        Dim dBarSubmittedPrice As Double
        Dim dLastBarDate As Date
        Dim nLastClosePrice As Double
        Dim nLastOpenPrice As Double
        Dim nTmpPeriodicity As Short
        Dim nPeriodicity As enuPeriodicity
        Dim nRec As Integer
        Dim nSymbolType As enuSymbolType
        Dim oTradePeriod As INSTradePeriodPC
        Dim sCountry As String
        Dim sExchange As String
        Dim sError As String

        'set the symbol country and exchange
        If Not GetSymbolDetails(oOrder.Symbol, sCountry, sExchange, nSymbolType, _
            nLastOpenPrice, nLastClosePrice, -1) Then

            moNSManager.ShowError(TL("Symbol Not found."))
            Return False
        End If

        ' The order is bound to whatever periodicity and compression are current, and new orders
        ' record them.
        moOTUtility.GetCurrentPC(nPeriodicity, nTmpPeriodicity)

        ' Tick notifications for the symbol are directed to this client before its data series is
        ' fetched.
        moDataManager.NotifyTicks(oOrder.Symbol, sCountry, sExchange, nSymbolType, Me)
        oDP = moDataManager.GetDP(oOrder.Symbol, sCountry, sExchange, nSymbolType, nPeriodicity, nTmpPeriodicity)

        If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
            moNSManager.ShowError(TL("No data is currently available."))
            Return False
        End If

        ' nEndRec and the last bar's date come from the data manager's view of the last bar of
        ' this series.
        moDataManager.GetLastBarInfo(oDP, True, nEndRec, dLastBarDate, dBarSubmittedPrice)

        ' DetermineDates fills both the submission date and the order's BarSubmittedDate from the
        ' last bar, order type and stop price.
        If bNewOrder Then
            oTradePeriod = oDP.TradePeriod(nPeriodicity, nTmpPeriodicity)

            If Not DetermineDates(oTradePeriod, dLastBarDate, oOrder.OrderType, oOrder.StopPrice, _
                oOrder.OrderDate, dBarSubmittedDate, oOrder.BarSubmittedDate, sError) Then
                moNSManager.ShowError(sError)
                Return False
            End If

            ' The submission bar must exist at an index above 0, so an order falling on the very
            ' first bar is refused as well as one with no matching bar.
            nRec = oDP.FindRecordByDate(oTradePeriod.MakeTradeDate(oOrder.BarSubmittedDate))

            If nRec > 0 Then
                ' Each new order gets a fresh GUID as its order number, the default route, no
                ' token, and the submission bar's close as its last price.
                oOrder.OrderNumber = System.Guid.NewGuid.ToString
                oOrder.Acknowledged = True
                oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderAcknowleged
                oOrder.Periodicity = nPeriodicity
                oOrder.Compression = nTmpPeriodicity
                oOrder.Token = ""
                oOrder.Route = DEFAULT_ROUTE
                oOrder.LastPrice = oDP.Close(nRec)
            Else
                moNSManager.ShowError(TL("No data is currently available to place this order on '%1'.", oOrder.OrderDate))
                Return False
            End If
        End If

        oOrder.Country = sCountry
        oOrder.Exchange = sExchange
        oOrder.SymbolType = nSymbolType
        ' The order is its own underlyer. ExecuteOrder relies on this for the position lookup and
        ' for rounding the fill to the series tick size.
        oOrder.UnderlyerSymbol = oOrder.Symbol
        oOrder.UnderlyerCountry = oOrder.Country
        oOrder.UnderlyerExchange = oOrder.Exchange
        oOrder.UnderlyerSymbolType = oOrder.SymbolType

        ' For an existing order, the submission bar is the record RecordForOrder finds; if that is
        ' -1, the last bar date is used instead.
        If Not bNewOrder Then
            nRec = oDP.RecordForOrder(oOrder)

            If nRec <> -1 Then
                oOrder.BarSubmittedDate = oDP.Date(nRec)
            Else
                oOrder.BarSubmittedDate = dLastBarDate
            End If
        End If

        ' Set for both new and existing orders; IsOrderReady withholds fills from
        ' confirmation-gated orders until this is True.
        oOrder.Submitted = True
        Return True
    End Function

    ''' <summary>
    ''' Saves the changed order in the open order store and raises a submitted event for it.
    ''' </summary>
    Private Sub EditOrder(ByVal oOrder As IOrder)
        moOrderData.Update(oOrder, False)

        moNotifyManager.NotifyOrderEvent(Broker,
                                         CNotificationManager.enuOrderEvent.enuOrderSubmitted,
                                         oOrder)
    End Sub

    ''' <summary>
    ''' Saves the change in the confirmation store and raises an acknowledged notification event
    ''' rather than an order event.
    ''' </summary>
    Private Sub EditNotification(ByVal oOrder As IOrder)
        'orders we are going to edit
        moConfirmationData.Update(oOrder, False)

        moNotifyManager.NotifyOrderNotificationEvent(Broker,
                                         CNotificationManager.enuOrderNotificationEvent.enuOrderAcknowledged,
                                         oOrder)
    End Sub

    'add order to order database
    Private Sub AddOpenOrder(ByVal oOrder As IOrder)
        ' Stored with the flag False here and True in AddHistOrder, and kept in the open
        ' collection under its order number.
        moOrderData.Insert(oOrder, False)
        mcolOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)

        'fire new order event through notification manager
        moNotifyManager.NotifyOrderEvent(Broker, _
                                         CNotificationManager.enuOrderEvent.enuOrderAcknowledged, _
                                         oOrder)
    End Sub

    ''' <summary>
    ''' Records a pending confirmation in the confirmation store and its open collection, announces
    ''' it as acknowledged, and raises the notifications alert.
    ''' </summary>
    Private Sub AddOpenConfirmation(ByVal oOrder As IOrder)
        moConfirmationData.Insert(oOrder, False)
        mcolOpenConfirmations.AddOrder(oOrder.OrderNumber, oOrder)

        moNotifyManager.NotifyOrderNotificationEvent(Broker, _
                                         CNotificationManager.enuOrderNotificationEvent.enuOrderAcknowledged, _
                                         oOrder)
        moOTUtility.NotificationsAlert(True)
    End Sub

    'add order to order database
    Private Sub AddHistOrder(ByVal oOrder As IOrder)
        Dim oNewOrder As IOrder

        ' The clone, not oOrder itself, is what enters the history store and collection and is
        ' sent with the history-added event.
        oNewOrder = oOrder.Clone

        moOrderData.Insert(oNewOrder, True)
        mcolHistOrders.AddOrder(oNewOrder.OrderNumber, oNewOrder)

        moNotifyManager.NotifyOrderEvent(Broker, _
                                         CNotificationManager.enuOrderEvent.enuOrderHistoryAdded, _
                                         oNewOrder)
    End Sub

#End Region

End Class
