' Fills open orders locally against price bars and keeps positions, account cash and notifications
' in step with each fill. ProcessEntirePortfolio and the two ProcessOrders overloads walk every
' account's open orders and fetch each order's data series from moDataManager. Single-leg orders
' that are not yet submitted, in accounts that require notification confirmation, are queued with
' AddOpenConfirmation; all others go to ProcessOrder, which makes them live and passes them to
' ProcessLiveOrder. ProcessEntry and ProcessExit apply a fill to a position, record it as a
' transaction, settle commission and cash, and close the position once its aggregate quantity
' reaches zero. CreateOrder builds a new order and prices it from the series' last bar or its
' option contract.
Imports ZenveLor
Imports SyvaNo
Imports VTBrokerageUI110

Imports VelnoMex

Partial Public Class CPaperClient
    Implements ZenveLor.IBrokerClient, ZenveLor.IOTDataNotifyTicks, ZenveLor.INSAnalyzeNotify

#Region "Member variables"
#End Region
#Region "Member variables"
#End Region


    ''' <summary>
    ''' Only orders whose periodicity and compression both match the arguments are handled; orders
    ''' on other series wait for a call with their own settings. After an account's orders are
    ''' handled, P/L is refreshed for every open position in that account, whether or not anything
    ''' filled.
    ''' </summary>
    Private Sub ProcessEntirePortfolio(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements IBrokerClient.ProcessEntirePortfolio

        Dim dCurrentDate As Date
        Dim dBarDate As Date
        Dim dFillPrice As Double
        Dim nEndRec As Integer
        Dim oAccount As IAccount
        Dim oDP As CNSDPBase
        Dim oOrder As IOrder
        Dim oPosition As IPositionManager

        ' Read once, so every order handled in this pass gets the same current date.
        dCurrentDate = Now

        ' When the utility's mode is not supported, the method returns before touching any order,
        ' position or account.
        If Not SupportedMode(moOTUtility.Mode) Then Exit Sub

        For Each oAccount In mcolAccounts.Accounts
            For Each oOrder In mcolOpenOrders.OrdersByAccount(oAccount.AccountName)
                If (oOrder.Periodicity = nPeriodicity And oOrder.Compression = nCompression) Then
                    ' The series is looked up by the order's own symbol at this pass's
                    ' periodicity, not by the underlyer.
                    oDP = moDataManager.GetDP(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, nPeriodicity, nCompression)
                    ' A missing or empty series skips only this order, which stays open for a
                    ' later pass.
                    If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                        Continue For
                    End If
                    ' GetLastBarInfo fills nEndRec, dBarDate and dFillPrice by reference; only
                    ' nEndRec is passed on to ProcessOrder.
                    moDataManager.GetLastBarInfo(oDP, True, nEndRec, dBarDate, dFillPrice)
                    If oAccount.RequireNotificationConfirmation AndAlso Not oOrder.Submitted AndAlso Not oOrder.MultiLeg Then
                        AddOpenConfirmation(oOrder)
                    Else
                        ProcessOrder(oOrder, oDP, nEndRec, dCurrentDate)
                    End If
                End If
            Next
            ' UpdatePositionsPL is keyed by the position's own symbol, country, exchange and
            ' symbol type.
            For Each oPosition In mcolOpenPositions.PositionsByAccount(oAccount.AccountName)
                UpdatePositionsPL(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType)
            Next
        Next

        ' Runs once, after every account has been processed.
        UpdateAllAccounts()

    End Sub

    ''' <summary>
    ''' Tests whether the account can pay for all legs of an order combined. Each leg is priced as
    ''' if entered, using the same steps as ProcessEntry. The per-leg cash need is returned through
    ''' adInvestments, and their signed sum is compared with buying power. An empty or Nothing
    ''' symbol list passes without any work.
    ''' </summary>
    Private Function CheckSufficientFunds(ByVal oOrder As IOrder, ByVal asSymbols() As String, ByVal anSymbolTypes() As enuSymbolType, ByVal anOrderAction() As IOrder.enuOrderAction, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal adFillPrices() As Double, ByRef adInvestments() As Double) As Boolean

        Dim oAccount As IAccount
        Dim oPositions() As IPosition
        Dim dFillPrice As Double
        Dim dInvestment As Double
        Dim dTotalInvestments As Double
        Dim fOrderQuantity As Single
        Dim i As Integer
        Dim nNumSymbols As Integer

        ' Run through each underlyer to see if there is
        ' sufficient funds to cover this trade.
        If asSymbols IsNot Nothing Then nNumSymbols = asSymbols.Length
        ' When asSymbols is Nothing, nNumSymbols keeps its default of 0, so Nothing and an empty
        ' array both return True and leave adInvestments untouched.
        If nNumSymbols = 0 Then Return True

        ReDim oPositions(nNumSymbols - 1)
        ' The ByRef array is reallocated, so anything the caller held in it is discarded;
        ' afterwards index i matches asSymbols(i).
        ReDim adInvestments(nNumSymbols - 1)

        For i = 0 To nNumSymbols - 1
            ' The one order object is rewritten for each leg before InitPosition reads it, so
            ' after the loop it holds the last leg's symbol, type and action.
            oOrder.Symbol = asSymbols(i)
            oOrder.SymbolType = anSymbolTypes(i)
            oOrder.OrderAction = anOrderAction(i)
            dFillPrice = adFillPrices(i)
            oPositions(i) = InitPosition(oOrder, dFillPrice)
            oAccount = mcolAccounts.Account(oOrder.AccountName)
            ' Buys give a positive quantity; every other action gives the negated pending sell
            ' quantity, so a pending sell of 100 becomes -100.
            If oOrder.OrderAction = IOrder.enuOrderAction.enuBuy Then
                fOrderQuantity = oPositions(i).PendingBuyQuantity
            Else
                fOrderQuantity = -oPositions(i).PendingSellQuantity
            End If

            ' Only an option position with no transactions yet gets its margin and price factor
            ' set from its contract.
            If oPositions(i).NumTransactions = 0 AndAlso oPositions(i).SymbolType = enuSymbolType.enuSymbolTypeOption Then
                oPositions(i).Margin = modCalculations.CalcOptionsMargin(oPositions(i).OptionContract, oDP, nRec, fOrderQuantity, dFillPrice)
                oPositions(i).PriceFactor = oPositions(i).OptionContract.Unit
            End If

            '****************************************************************************************************
            '                                  1. Calculate the cash needed.
            '****************************************************************************************************
            If oPositions(i).SymbolType = enuSymbolType.enuSymbolTypeFutureOption OrElse oPositions(i).SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPositions(i).SymbolType = enuSymbolType.enuSymbolTypeOption Then
                ' Futures, future options and options use margin; all other types use the fill
                ' price. In both cases the quantity is negated first, as in ProcessEntry.
                dInvestment = modCalculations.CalcMarginBasedInvestment(-fOrderQuantity, oPositions(i).Margin)
            Else
                dInvestment = modCalculations.CalcStocksOpenPL(-fOrderQuantity, dFillPrice)
            End If

            adInvestments(i) = dInvestment
            ' The total is signed, so legs in opposite directions offset before the absolute value
            ' is tested; legs of +500 and -300 are compared as 200.
            dTotalInvestments += dInvestment
        Next i

        ' Last, remove any positions that have a 0 aggregate quantity
        ' due to closing directional positions.
        For i = 0 To nNumSymbols - 1
            ' This cleanup runs before the funds test, so it happens whether the check passes or
            ' fails.
            If oPositions(i).AggregateQuantity = 0 Then
                RemoveOpenPositionEx(oPositions(i), False)
            End If
        Next i

        '****************************************************************************************************
        '                                  2. See if there is enough cash to cover it.
        '****************************************************************************************************
        If VelnoMex.modMathUtils.CompareDoubles(oAccount.CurrentBP, Math.Abs(dTotalInvestments), 0.00001) < 0 Then
            ' Reached when CompareDoubles ranks CurrentBP below the absolute total under a 0.00001
            ' tolerance. oAccount here is the account looked up for the last leg.
            oOrder.Message = TL("Insufficent funds to execute order.")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Applies an opening fill. It sizes the signed quantity, computes the cash needed, and
    ''' optionally checks buying power. On success it updates the position, order, commission,
    ''' transaction, P/L, cash and account, then announces the execution and returns True. On
    ''' failure it drops a zero-quantity position, sets the order message and returns False.
    ''' bCheckInsufficientFunds = False lets a caller skip the buying-power test.
    ''' </summary>
    Private Function ProcessEntry(ByVal oOrder As IOrder, ByVal oProfitData As ZenveLor.IProfitData, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal dFillPrice As Double, ByVal bCheckInsufficientFunds As Boolean) As Boolean

        Dim dInvestment As Double
        Dim fOrderQuantity As Single
        Dim i As Integer
        Dim oAccount As IAccount
        Dim oPosition As IPosition
        Dim bFundsSufficient As Boolean

        oPosition = InitPosition(oOrder, dFillPrice)
        oAccount = mcolAccounts.Account(oOrder.AccountName)
        If oOrder.OrderAction = IOrder.enuOrderAction.enuBuy Then
            ' Buys add; any other action subtracts the pending sell quantity, as in
            ' CheckSufficientFunds.
            fOrderQuantity = oPosition.PendingBuyQuantity
        Else
            fOrderQuantity = -oPosition.PendingSellQuantity
        End If

        If oPosition.NumTransactions = 0 AndAlso oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oPosition.Margin = modCalculations.CalcOptionsMargin(oPosition.OptionContract, oDP, nRec, fOrderQuantity, dFillPrice)
            oPosition.PriceFactor = oPosition.OptionContract.Unit
        End If

        '****************************************************************************************************
        '                                  1. Calculate the cash needed.
        '****************************************************************************************************
        If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
            dInvestment = modCalculations.CalcMarginBasedInvestment(-fOrderQuantity, oPosition.Margin)
        Else
            dInvestment = modCalculations.CalcStocksOpenPL(-fOrderQuantity, dFillPrice)
        End If

        '****************************************************************************************************
        '                                  2. See if there is enough cash to cover it.
        '****************************************************************************************************
        If bCheckInsufficientFunds Then
            ' Sufficient when buying power is not ranked below the absolute investment, which is
            ' the same test CheckSufficientFunds uses for a whole order.
            bFundsSufficient = VelnoMex.modMathUtils.CompareDoubles(oAccount.CurrentBP, Math.Abs(dInvestment), 0.00001) >= 0
        Else
            bFundsSufficient = True
        End If

        If bFundsSufficient Then

            '****************************************************************************************************
            '                                  3. Update position.
            '****************************************************************************************************
            oPosition.PendingBuyQuantity = 0
            ' Pending quantities can be cleared here because fOrderQuantity has already captured
            ' them.
            oPosition.PendingSellQuantity = 0

            Dim oPositionManager As ZenveLor.IPositionManager

            ' Signed addition: a buy of 100 on a flat position gives 100, and a short entry of 100
            ' gives -100.
            oPosition.AggregateQuantity += fOrderQuantity
            ' CloseableQuantity is reset to the full aggregate after every fill.
            oPosition.CloseableQuantity = oPosition.AggregateQuantity

            '****************************************************************************************************
            '                                  4. Update order.
            '****************************************************************************************************
            oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted
            ' QuantityFilled carries the sign, so sells are recorded as negative.
            oOrder.QuantityFilled = fOrderQuantity
            oOrder.LastPrice = dFillPrice
            oOrder.ExecutionPrice = dFillPrice
            oPosition.LastPrice = dFillPrice

            ' Passes True as the last argument, where ProcessExit passes False.
            oOrder.Commission = oAccount.Commissions.CalculateCommissions(oProfitData, oPosition.SymbolType, fOrderQuantity, dFillPrice, True)
            ' Commission accumulates on the position across all of its fills.
            oPosition.CurrentCommission += oOrder.Commission

            ' The transaction amount is the investment net of commission; these amounts are summed
            ' into RealizedPL once the position is flat.
            oPosition.AddTransaction(oOrder.OrderNumber, oOrder.ExecutionDate, oOrder.OrderAction, oOrder.OrderType, oOrder.MultiLeg, fOrderQuantity, dFillPrice, oOrder.Commission, 0, dInvestment - oOrder.Commission)

            ' P/L is recalculated after the fill is recorded as a transaction, so that it counts
            ' the fill's cost as well as its quantity.
            CalculatePositionsPL(oDP, nRec, dFillPrice)

            ' A flat position's realized P/L is the sum of every transaction amount; for example,
            ' entry -1000 plus exit +1100 gives 100.
            If oPosition.AggregateQuantity = 0 Then
                oPosition.RealizedPL = 0
                For i = 0 To oPosition.Transactions.Length - 1
                    oPosition.RealizedPL += oPosition.Transactions(i).dAmount
                Next i

                '****************************************************************************************************
                ' Temp, needed for back testing probablity to find forced liquidations to exit on opposite bar.
                ' If we have an original expiration day exit where prices go the wrong way WRT long/short, there
                ' is no way to predict the outcome of the trade so it will show up as an outlier. These are fictitious
                ' trades that should not be included in the total trades. Long term we probably want to do something
                ' different with these trades. This is just a stopgap.
                '****************************************************************************************************
                oPosition.BarExitDate = oOrder.BarExecutedDate
                ' Exit fields are taken from the order, so the position records the same dates and
                ' price as the fill.
                oPosition.ExitDate = oOrder.ExecutionDate
                oPosition.ExitPrice = dFillPrice

                ' The position is published with its exit fields before RemoveOpenPositionEx(True)
                ' removes it.
                UpdateOpenPosition(oPosition, CNotificationManager.enuPositionEvent.enuPositionUpdated)
                RemoveOpenPositionEx(oPosition, True)
            Else
                ' The manager is found through the underlyer, and ContainsPosition decides whether
                ' this fill updates an existing position or adds a new one.
                oPositionManager = mcolOpenPositions.Position(oPosition.AccountName, oPosition.UnderlyerSymbol, oPosition.UnderlyerCountry, oPosition.UnderlyerExchange, oPosition.UnderlyerSymbolType)
                If oPositionManager.ContainsPosition(oPosition.Symbol, oPosition.SymbolType) Then
                    UpdateOpenPosition(oPosition, CNotificationManager.enuPositionEvent.enuPositionUpdated)
                Else
                    AddOpenPosition(oPosition)
                End If
            End If

            ' Called after the position has been added, updated or closed, so it sees the final
            ' quantity.
            moOTUtility.SetFLPositionValue(oPosition)

            ' Cash moves by the same net amount recorded in the transaction.
            oAccount.CurrentCash = oAccount.CurrentCash + dInvestment - oOrder.Commission
            UpdateAccount(oAccount, False)
            ' The executed notification goes out only after the account update.
            moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderExecuted, oOrder)
            Return True
        Else
            ' On a failed check, a position left at zero quantity is removed with False, the same
            ' flag CheckSufficientFunds uses.
            If oPosition.AggregateQuantity = 0 Then
                RemoveOpenPositionEx(oPosition, False)
            End If
            oOrder.Message = TL("Insufficent funds to execute order.")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Applies a closing fill. Unlike ProcessEntry it has no funds check, and it computes
    ''' commission and recalculates P/L before the quantity and transaction change. Afterwards it
    ''' closes, updates or adds the position the same way, adjusts cash and always returns True.
    ''' </summary>
    Private Function ProcessExit(ByVal oOrder As IOrder, ByVal oProfitData As ZenveLor.IProfitData, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal dFillPrice As Double) As Boolean

        Dim dAmount As Double
        Dim fOrderQuantity As Single
        Dim i As Integer
        Dim oAccount As IAccount
        Dim oPosition As IPosition

        oPosition = InitPosition(oOrder, dFillPrice)
        oAccount = mcolAccounts.Account(oOrder.AccountName)
        ' A cover buys back and adds the pending buy quantity; any other exit subtracts the
        ' pending sell quantity. A sell of 50 against a long of 50 gives -50, and the aggregate
        ' becomes 0.
        If oOrder.OrderAction = IOrder.enuOrderAction.enuCover Then
            fOrderQuantity = oPosition.PendingBuyQuantity
        Else
            fOrderQuantity = -oPosition.PendingSellQuantity
        End If

        If oPosition.NumTransactions = 0 AndAlso oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oPosition.Margin = modCalculations.CalcOptionsMargin(oPosition.OptionContract, oDP, nRec, fOrderQuantity, dFillPrice)
            oPosition.PriceFactor = oPosition.OptionContract.Unit
        End If

        If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
            ' Margin-based types value the exit through CalcMarginBasedOpenPL with the position
            ' itself, while all other types use the same price-based call as entries.
            dAmount = modCalculations.CalcMarginBasedOpenPL(oPosition, dFillPrice, -fOrderQuantity, moOTUtility, moDataManager)
        Else
            dAmount = modCalculations.CalcStocksOpenPL(-fOrderQuantity, dFillPrice)
        End If

        ' Passes False as the last argument, where ProcessEntry passes True.
        oOrder.Commission = oAccount.Commissions.CalculateCommissions(oProfitData, oPosition.SymbolType, fOrderQuantity, dFillPrice, False)

        Dim oPositionManager As ZenveLor.IPositionManager

        oPosition.CurrentCommission += oOrder.Commission

        ' P/L is recalculated here before the fill changes the aggregate quantity and
        ' transactions, the reverse of the order in ProcessEntry.
        CalculatePositionsPL(oDP, nRec, dFillPrice)

        '****************************************************************************************************
        '                                  4. Update order.
        '****************************************************************************************************
        oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted
        oOrder.QuantityFilled = fOrderQuantity
        oOrder.LastPrice = dFillPrice
        oOrder.ExecutionPrice = dFillPrice

        oPosition.LastPrice = dFillPrice
        oPosition.PendingBuyQuantity = 0
        oPosition.PendingSellQuantity = 0

        ' Adds the signed exit quantity; the position closes when this brings the aggregate to
        ' exactly zero.
        oPosition.AggregateQuantity += fOrderQuantity
        oPosition.CloseableQuantity = oPosition.AggregateQuantity

        ' The transaction amount is the exit value net of commission, and it feeds the RealizedPL
        ' sum below.
        oPosition.AddTransaction(oOrder.OrderNumber, oOrder.ExecutionDate, oOrder.OrderAction, oOrder.OrderType, oOrder.MultiLeg, fOrderQuantity, dFillPrice, oOrder.Commission, 0, dAmount - oOrder.Commission)

        If oPosition.AggregateQuantity = 0 Then
            oPosition.RealizedPL = 0
            For i = 0 To oPosition.Transactions.Length - 1
                oPosition.RealizedPL += oPosition.Transactions(i).dAmount
            Next i

            '****************************************************************************************************
            ' Temp, needed for back testing probablity to find forced liquidations to exit on opposite bar.
            ' If we have an original expiration day exit where prices go the wrong way WRT long/short, there
            ' is no way to predict the outcome of the trade so it will show up as an outlier. These are fictitious
            ' trades that should not be included in the total trades. Long term we probably want to do something
            ' different with these trades. This is just a stopgap.
            '****************************************************************************************************
            oPosition.BarExitDate = oOrder.BarExecutedDate
            oPosition.ExitDate = oOrder.ExecutionDate
            oPosition.ExitPrice = dFillPrice

            UpdateOpenPosition(oPosition, CNotificationManager.enuPositionEvent.enuPositionUpdated)
            RemoveOpenPositionEx(oPosition, True)
        Else
            oPositionManager = mcolOpenPositions.Position(oPosition.AccountName, oPosition.UnderlyerSymbol, oPosition.UnderlyerCountry, oPosition.UnderlyerExchange, oPosition.UnderlyerSymbolType)
            If oPositionManager.ContainsPosition(oPosition.Symbol, oPosition.SymbolType) Then
                UpdateOpenPosition(oPosition, CNotificationManager.enuPositionEvent.enuPositionUpdated)
            Else
                AddOpenPosition(oPosition)
            End If
        End If

        moOTUtility.SetFLPositionValue(oPosition)

        ' Cash moves by the same net amount that was recorded in the transaction.
        oAccount.CurrentCash = oAccount.CurrentCash + dAmount - oOrder.Commission
        UpdateAccount(oAccount, False)
        moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderExecuted, oOrder)

        ' No check can fail on this path, so every exit reports success.
        Return True

    End Function

    ''' <summary>
    ''' Builds a new order in the not-submitted state from the placement details and the data
    ''' series. Symbol, market and pricing fields come from oDP, and each leg is taken from the
    ''' detail arrays. LastPrice is set from a real-chain option quote, an option's historical
    ''' close, or the bar close at nRec, and is floored at the series' tick size.
    ''' </summary>
    Private Function CreateOrder(ByVal oOrderDetails As CTypePlaceOrderDetails, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal dBarDate As Date, ByVal dCurrentDate As Date) As IOrder

        Dim dOptionPrice As Double
        Dim i As Integer
        Dim oMultiLeg As IMultiLeg
        Dim oOrder As IOrder
        Dim oOptionContract As ZenveLor.IOptionContract
        Dim bIsMultiLegBuyOrder As Boolean

        oOrder = New COrder
        oOrder.Acknowledged = True
        ' A new GUID gives each order a distinct number; the token appends the account name to
        ' that number.
        oOrder.OrderNumber = Guid.NewGuid.ToString
        oOrder.Token = oOrder.OrderNumber & "-" & oOrderDetails.sAccountName
        oOrder.BarSubmittedDate = dBarDate
        oOrder.OrderDate = dCurrentDate
        oOrder.MultiLeg = oOrderDetails.bMultiLeg
        ' nNumLegs drives both leg loops, so each multi-leg detail array needs at least that many
        ' entries.
        oOrder.NumMultiLegs = oOrderDetails.nNumLegs
        If oOrderDetails.bMultiLeg Then
            oOrder.Symbol = oOrderDetails.sSymbol
            oOrder.SymbolType = oOrderDetails.nSymbolType
            For i = 0 To oOrderDetails.nNumLegs - 1
                oMultiLeg = New CMultiLeg
                ' A leg with an option contract becomes an option leg; otherwise it trades sSymbol
                ' using the series' symbol type.
                If oOrderDetails.aoMultiLegOptionContracts(i) IsNot Nothing Then
                    oMultiLeg.Symbol = oOrderDetails.aoMultiLegOptionContracts(i).Symbol
                    ' The order's country, exchange and underlyer symbol are rewritten for every
                    ' leg, so the last leg's values remain.
                    oOrder.Country = oDP.Country
                    oOrder.Exchange = oDP.Exchange
                    oMultiLeg.SymbolType = enuSymbolType.enuSymbolTypeOption
                    oMultiLeg.OptionContract = oOrderDetails.aoMultiLegOptionContracts(i)

                    oOrder.UnderlyerSymbol = oDP.Symbol
                Else
                    oMultiLeg.Symbol = oOrderDetails.sSymbol
                    oOrder.Country = oDP.Country
                    oOrder.Exchange = oDP.Exchange
                    oMultiLeg.SymbolType = oDP.SymbolType

                    oOrder.UnderlyerSymbol = oOrderDetails.sSymbol
                End If

                oMultiLeg.OrderAction = oOrderDetails.anMultiLegOrderActions(i)
                oMultiLeg.Quantity = oOrderDetails.afMultiLegQuantities(i)

                oOrder.MultiLegs.Add(oMultiLeg)
            Next i
        Else
            If oOrderDetails.OptionContract IsNot Nothing Then
                oOrder.Symbol = oOrderDetails.OptionContract.Symbol
                oOrder.Country = oDP.Country
                oOrder.Exchange = oDP.Exchange
                oOrder.SymbolType = enuSymbolType.enuSymbolTypeOption
                oOrder.OptionContract = oOrderDetails.OptionContract

                oOrder.UnderlyerSymbol = oDP.Symbol
            Else
                oOrder.Symbol = oOrderDetails.sSymbol
                oOrder.Country = oDP.Country
                oOrder.Exchange = oDP.Exchange
                oOrder.SymbolType = oDP.SymbolType

                oOrder.UnderlyerSymbol = oOrderDetails.sSymbol
            End If
            ' Only single-leg orders get an order-level action; multi-leg orders carry one action
            ' per leg.
            oOrder.OrderAction = oOrderDetails.nOrderAction
        End If
        oOrder.Quantity = oOrderDetails.fQuantity
        oOrder.UnderlyerCountry = oDP.Country
        oOrder.UnderlyerExchange = oDP.Exchange
        oOrder.UnderlyerSymbolType = oDP.SymbolType
        oOrder.Periodicity = oOrderDetails.nPeriodicity
        oOrder.Compression = oOrderDetails.nCompression

        ' Price factor and margin come from the series' profit data, not from the option contract.
        oOrder.PriceFactor = oDP.ProfitData.PriceFactor
        oOrder.Margin = oDP.ProfitData.Margin
        oOrder.AccountName = oOrderDetails.sAccountName
        oOrder.OrderType = oOrderDetails.nOrderType
        ' ProcessOrder later moves orders in this state to live and sends the acknowledgement.
        oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderNotSubmitted
        oOrder.TimeInForce = oOrderDetails.nOrderTIF
        oOrder.Route = oOrderDetails.sOrderRoute
        oOrder.LimitPrice = oOrderDetails.dLimitPrice
        oOrder.StopPrice = oOrderDetails.dStopPrice
        If oOrderDetails.bMultiLeg Then
            ' The multi-leg price is built up as a net figure from zero.
            oOrder.LastPrice = 0
            For i = 0 To oOrderDetails.nNumLegs - 1
                oMultiLeg = oOrder.MultiLegs(i)
                ' Buy and cover count as the buying side, both for the option quote and for the
                ' sign of the leg's price in the total.
                If oMultiLeg.OrderAction = IOrder.enuOrderAction.enuBuy OrElse oMultiLeg.OrderAction = IOrder.enuOrderAction.enuCover Then
                    bIsMultiLegBuyOrder = True
                Else
                    bIsMultiLegBuyOrder = False
                End If

                If oMultiLeg.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                    oOptionContract = oDP.OptionData.GetOptionContract(oMultiLeg.Symbol)
                    ' When no contract is found, no price is set here and only the tick-size floor
                    ' below applies.
                    If oOptionContract IsNot Nothing Then
                        ' Real-chain contracts are quoted through GetOptionPrice, which returns
                        ' the price in dOptionPrice by reference; other contracts use the
                        ' historical close at nRec, but only when the series has records.
                        If oOptionContract.Contract.IsFromRealChain Then
                            COrderUtils.GetOptionPrice(bIsMultiLegBuyOrder, oMultiLeg.Symbol, oOrder.Country, oOrder.Exchange, oMultiLeg.SymbolType, oOptionContract, 0, 0, 0, dOptionPrice, moDataManager)
                            oMultiLeg.LastPrice = dOptionPrice
                        Else
                            If oDP.NumRec > 0 Then
                                oMultiLeg.LastPrice = oOptionContract.HistClose(oDP, nRec)
                            End If
                        End If
                    End If
                Else
                    If oDP.NumRec > 0 Then
                        oMultiLeg.LastPrice = oDP.Close(nRec)
                    End If
                End If

                ' Each leg is floored at the tick size, so a price of 0 becomes TickSize.
                If oMultiLeg.LastPrice < oDP.TickSize Then oMultiLeg.LastPrice = oDP.TickSize

                If bIsMultiLegBuyOrder Then
                    ' Net price: buying a leg at 2.50 and selling one at 1.00 gives 1.50, and
                    ' reversing the sides gives -1.50. The net itself is not floored.
                    oOrder.LastPrice += oMultiLeg.LastPrice
                Else
                    oOrder.LastPrice -= oMultiLeg.LastPrice
                End If
            Next i
        Else
            If oOrder.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                oOptionContract = oDP.OptionData.GetOptionContract(oOrder.Symbol)
                If oOptionContract IsNot Nothing Then
                    If oOptionContract.Contract.IsFromRealChain Then
                        ' The buy flag is true for buy or cover, the same rule the multi-leg path
                        ' uses.
                        COrderUtils.GetOptionPrice((oOrder.OrderAction = IOrder.enuOrderAction.enuBuy OrElse oOrder.OrderAction = IOrder.enuOrderAction.enuCover), oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, oOptionContract, 0, 0, 0, dOptionPrice, moDataManager)
                        oOrder.LastPrice = dOptionPrice
                    Else
                        If oDP.NumRec > 0 Then
                            oOrder.LastPrice = oOptionContract.HistClose(oDP, nRec)
                        End If
                    End If
                End If
            Else
                If oDP.NumRec > 0 Then
                    oOrder.LastPrice = oDP.Close(nRec)
                End If
            End If
            ' Single-leg orders are floored at the tick size just as each leg is.
            If oOrder.LastPrice < oDP.TickSize Then oOrder.LastPrice = oDP.TickSize
        End If
        oOrder.StopPrice = oOrderDetails.dStopPrice
        oOrder.StopLossType = oOrderDetails.bStopLoss

        Return oOrder

    End Function

    ''' <summary>
    ''' Handles the orders on one underlyer. The series is fetched with the given symbol at each
    ''' order's own periodicity and compression. It applies the same confirmation rule as
    ''' ProcessEntirePortfolio and passes the last bar's date to ProcessOrder as its current date.
    ''' </summary>
    Private Sub ProcessOrders(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

        Dim dBarDate As Date
        Dim dFillPrice As Double
        Dim nEndRec As Integer
        Dim oAccount As IAccount
        Dim oDP As CNSDPBase
        Dim oOrder As IOrder

        For Each oAccount In mcolAccounts.Accounts
            For Each oOrder In mcolOpenOrders.OrdersByUnderlyer(oAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolType)
                ' Orders without a usable series are skipped and stay open.
                oDP = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, oOrder.Periodicity, oOrder.Compression)
                If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then
                    moDataManager.GetLastBarInfo(oDP, True, nEndRec, dBarDate, dFillPrice)
                    If oAccount.RequireNotificationConfirmation AndAlso Not oOrder.Submitted AndAlso Not oOrder.MultiLeg Then
                        AddOpenConfirmation(oOrder)
                    Else
                        ' Here the last bar's date, not the clock, is passed as ProcessOrder's
                        ' current date.
                        ProcessOrder(oOrder, oDP, nEndRec, dBarDate)
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Processes the open orders whose underlyer matches an incoming real-time update, and uses the
    ''' clock time as the current date.
    ''' </summary>
    Private Sub ProcessOrders(ByVal oRTData As IOTRTData)

        Dim dCurrentDate As Date
        Dim dBarDate As Date
        Dim dFillPrice As Double
        Dim nEndRec As Integer
        Dim oAccount As IAccount
        Dim oDP As CNSDPBase
        Dim oOrder As IOrder

        dCurrentDate = Now

        ' A Nothing update returns before any account is visited.
        If oRTData Is Nothing Then Exit Sub

        For Each oAccount In mcolAccounts.Accounts
            For Each oOrder In mcolOpenOrders.OrdersByUnderlyer(oAccount.AccountName, oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
                ' The series is chosen by the order's underlyer fields and its own periodicity and
                ' compression.
                oDP = moDataManager.GetDP(oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType, oOrder.Periodicity, oOrder.Compression)
                If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then
                    If oAccount.RequireNotificationConfirmation AndAlso Not oOrder.Submitted AndAlso Not oOrder.MultiLeg Then
                        AddOpenConfirmation(oOrder)
                    Else
                        ' Bar info is fetched only on the processing branch, and only nEndRec is
                        ' passed on.
                        moDataManager.GetLastBarInfo(oDP, True, nEndRec, dBarDate, dFillPrice)
                        ProcessOrder(oOrder, oDP, nEndRec, dCurrentDate)
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Returns False for a missing or empty series. The first time a not-submitted order arrives,
    ''' it is switched to live, stored, and acknowledged. Live orders are passed to
    ''' ProcessLiveOrder, whose result is returned. Orders in any other state return False, the
    ''' default value of bSuccess.
    ''' </summary>
    Private Function ProcessOrder(ByVal oOrder As IOrder, ByVal oDP As CNSDPBase, ByVal nEndRec As Integer, ByVal dCurrentDate As Date) As Boolean

        Dim oAccount As IAccount
        Dim bSuccess As Boolean
        Dim sMessage As String

        If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Return False

        oAccount = mcolAccounts.Account(oOrder.AccountName)

        ' Because Or does not short-circuit, both IsOrderSupported and IsOrderValid are called
        ' every time.
        If Not IsOrderSupported(oOrder, sMessage) Or Not IsOrderValid(oOrder, sMessage) Then
            RejectOrder(oOrder, oAccount, sMessage)
        End If

        ' The state change means the acknowledgement is sent only once per order.
        If oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderNotSubmitted Then
            oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderLive
            moOrderData.Update(oOrder, False)
            moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderAcknowledged, oOrder)
        End If

        If oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderLive Then
            ' The result comes entirely from ProcessLiveOrder.
            Return ProcessLiveOrder(oOrder, oDP, nEndRec, dCurrentDate)
        Else
            Return bSuccess
        End If

    End Function

End Class
