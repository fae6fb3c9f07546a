' Maintains open and historical positions, each grouped under a per-account position manager keyed
' by account and underlyer, and keeps them in step with orders, prices and account balances.
' InitPosition and RemoveOpenOrder set pending and closeable quantities from order events.
' UpdatePositionsPL and CalculatePositionsPL rebuild profit and loss as the sum of transaction
' amounts plus open profit at a current price. EnsureOptions places closing orders for option
' positions that expire before the next trade date. Closed positions move into history through
' RemoveOpenPositionEx. Every change goes to the in-memory collections (mcolOpenPositions,
' mcolHistPositions), to the moPositionData store and to moNotifyManager.
Imports ZenveLor
Imports SyvaNo
Imports VelnoMex

Partial Public Class CPaperClient
    Implements IBrokerClient, IOTDataNotifyTicks, INSAnalyzeNotify

    ''' <summary>
    ''' Stores a clone of the order in the confirmation store on every call. The in-memory history
    ''' add and the history-added notification happen only the first time an order number is seen,
    ''' so repeating a call with the same order number sends no second notification.
    ''' </summary>
    Private Sub AddHistConfirmation(ByVal oOrder As IOrder)

        Dim oHistConfirmation As IOrder = oOrder.Clone

        ' True is the same flag this file passes when inserting or updating historical records.
        moConfirmationData.Insert(oHistConfirmation, True)
        If Not mcolHistConfirmations.ContainsOrder(oHistConfirmation.OrderNumber) Then
            mcolHistConfirmations.AddOrder(oHistConfirmation.OrderNumber, oHistConfirmation)
            moNotifyManager.NotifyOrderNotificationEvent(Broker, CNotificationManager.enuOrderNotificationEvent.enuOrderHistoryAdded, oHistConfirmation)
        End If

    End Sub

    ''' <summary>
    ''' Only a removed or canceled order changes its position. Any other order event skips straight
    ''' to dropping the order from the store, the open-order collection and the listeners.
    ''' </summary>
    Private Sub RemoveOpenOrder(ByVal oOrder As IOrder)

        Dim oPositionManager As IPositionManager
        Dim oPosition As IPosition

        If oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderRemoved Or oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderCanceled Then
            oPositionManager = mcolOpenPositions.Position(oOrder.AccountName, oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType)
            If Not oPositionManager Is Nothing Then
                ' NumActive is checked first, so a manager with no active positions is left alone.
                If oPositionManager.NumActive > 0 Then
                    oPosition = oPositionManager.Position(oOrder.Symbol, oOrder.SymbolType)
                    If Not oPosition Is Nothing Then
                        ' A position that still holds shares loses its pending amounts, and all of
                        ' it becomes closeable again. Example: aggregate 100 with a pending sell
                        ' of 40 and closeable 60 becomes pending 0 and closeable 100.
                        If oPosition.AggregateQuantity <> 0 Then
                            oPosition.PendingBuyQuantity = 0
                            oPosition.PendingSellQuantity = 0
                            oPosition.CloseableQuantity = oPosition.AggregateQuantity
                            UpdateOpenPosition(oPosition, CNotificationManager.enuPositionEvent.enuPositionUpdated)
                        Else
                            ' A flat position that only had pending quantity never filled. It is
                            ' closed at its own entry date and price, so it shows no gain or loss,
                            ' and it is removed with notifications.
                            If oPosition.PendingBuyQuantity <> 0 OrElse oPosition.PendingSellQuantity <> 0 Then
                                oPosition.ExitDate = oPosition.EntryDate
                                oPosition.ExitPrice = oPosition.EntryPrice
                                RemoveOpenPositionEx(oPosition, True)
                            End If
                        End If
                        ' Runs for any position that was found, whichever branch was taken above.
                        moOTUtility.SetFLPositionValue(oPosition)
                    End If
                End If
            End If
        End If
        moOrderData.Remove(oOrder, False)
        mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)
        moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderRemoved, oOrder)

    End Sub

    ''' <summary>
    ''' Removes the confirmation from the store and the collection, then notifies.
    ''' </summary>
    Private Sub RemoveOpenConfirmation(ByVal oOrder As IOrder)

        moConfirmationData.Remove(oOrder, False)
        mcolOpenConfirmations.RemoveOrder(oOrder.OrderNumber)
        moNotifyManager.NotifyOrderNotificationEvent(Broker, CNotificationManager.enuOrderNotificationEvent.enuOrderRemoved, oOrder)
        ' The alert is switched off only once there are no open confirmations and no open
        ' notifications left.
        If mcolOpenConfirmations.NumOrders = 0 AndAlso mcolOpenNotifications.NumNotifications = 0 Then
            moOTUtility.NotificationsAlert(False)
        End If

    End Sub

    ''' <summary>
    ''' Makes sure the underlyer's position manager exists before the sub-position lookup. It
    ''' creates, persists and registers the manager if needed, because CreatePosition dereferences
    ''' that manager without a null check. A newly created sub-position is not added to the manager
    ''' here. Only its ManagerID, pending quantity and grouping are set.
    ''' </summary>
    Private Function InitPosition(ByVal oOrder As IOrder, ByVal dLastPrice As Double) As IPosition

        Dim oPositionManager As IPositionManager
        Dim oPosition As IPosition

        oPositionManager = mcolOpenPositions.Position(oOrder.AccountName, oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType)
        If oPositionManager Is Nothing Then
            oPositionManager = CBrokerUtils.CreatePosition(oOrder)
            moPositionData.Insert(oPositionManager, False)
            mcolOpenPositions.AddPosition(oPositionManager)
        End If
        oPosition = oPositionManager.Position(oOrder.Symbol, oOrder.SymbolType)
        If oPosition Is Nothing Then
            oPosition = CreatePosition(oOrder, dLastPrice)
        End If
        oPosition.ManagerID = oPositionManager.ID

        ' Buy and Cover set the pending buy quantity and every other action sets the pending sell
        ' quantity. Either one is overwritten with this order's quantity, not added to what was
        ' pending before.
        If oOrder.OrderAction = IOrder.enuOrderAction.enuBuy Or oOrder.OrderAction = IOrder.enuOrderAction.enuCover Then
            oPosition.PendingBuyQuantity = oOrder.Quantity
        Else
            oPosition.PendingSellQuantity = oOrder.Quantity
        End If

        ' Closeable quantity changes only when it is already positive. Cover adds the order
        ' quantity and Sell subtracts it, for example closeable 100 with a sell of 30 gives 70.
        ' Buy and any other action leave it unchanged.
        If oPosition.CloseableQuantity > 0 Then
            If oOrder.OrderAction = IOrder.enuOrderAction.enuCover Then
                oPosition.CloseableQuantity += oOrder.Quantity
            ElseIf oOrder.OrderAction = IOrder.enuOrderAction.enuSell Then
                oPosition.CloseableQuantity -= oOrder.Quantity
            End If
        End If

        moPositionData.SetAndSaveGrouping(Broker, moTradePlanManager, oPositionManager, oPosition)
        Return oPosition
    End Function

    ''' <summary>
    ''' Builds a new sub-position from the order's symbol, underlyer, bar settings and option
    ''' contract. It returns Nothing when the manager already holds a position for that symbol and
    ''' type. Entry price and last price both start at dLastPrice. The entry date comes from the
    ''' order's execution date and the bar entry date from its bar-executed date.
    ''' </summary>
    Private Function CreatePosition(ByVal oOrder As IOrder, ByVal dLastPrice As Double) As IPosition
        Dim oSubPosition As IPosition = Nothing
        Dim oPositionManager As IPositionManager

        oPositionManager = mcolOpenPositions.Position(oOrder.AccountName, oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType)
        If Not oPositionManager.ContainsPosition(oOrder.Symbol, oOrder.SymbolType) Then
            'Create Sub position.
            oSubPosition = New CPosition
            oSubPosition.AccountName = oOrder.AccountName
            oSubPosition.Symbol = oOrder.Symbol
            oSubPosition.Country = oOrder.Country
            oSubPosition.Exchange = oOrder.Exchange
            oSubPosition.SymbolType = oOrder.SymbolType
            oSubPosition.UnderlyerSymbol = oOrder.UnderlyerSymbol
            oSubPosition.UnderlyerCountry = oOrder.UnderlyerCountry
            oSubPosition.UnderlyerExchange = oOrder.UnderlyerExchange
            oSubPosition.UnderlyerSymbolType = oOrder.UnderlyerSymbolType
            oSubPosition.Periodicity = oOrder.Periodicity
            oSubPosition.Compression = oOrder.Compression
            oSubPosition.PriceFactor = oOrder.PriceFactor
            oSubPosition.Margin = oOrder.Margin
            oSubPosition.OptionContract = oOrder.OptionContract
            oSubPosition.BarEntryDate = oOrder.BarExecutedDate
            oSubPosition.EntryDate = oOrder.ExecutionDate
            oSubPosition.EntryPrice = dLastPrice
            oSubPosition.LastPrice = dLastPrice
        End If
        Return oSubPosition
    End Function

    ''' <summary>
    ''' Recomputes profit and loss from a price update for the data object's symbol. That symbol is
    ''' used as the underlyer key of each account's position manager. A price of zero or below is
    ''' ignored.
    ''' </summary>
    Private Sub CalculatePositionsPL(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal dPrice As Double)
        Dim i As Integer
        Dim oAccount As IAccount
        Dim oPositionManager As IPositionManager
        Dim oPosition As IPosition

        If dPrice <= 0 Then Exit Sub
        For Each oAccount In mcolAccounts.Accounts
            oPositionManager = mcolOpenPositions.Position(oAccount.AccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
            If Not oPositionManager Is Nothing Then
                For Each oPosition In oPositionManager.Positions
                    ' Only positions that are not flat are repriced. They must also have been
                    ' entered on or before the date of bar nRec, unless the data object has no
                    ' records, in which case the date check is skipped.
                    If oPosition.AggregateQuantity <> 0 Then
                        If oDP.NumRec = 0 OrElse Date.Compare(oPosition.EntryDate, oDP.Date(nRec)) <= 0 Then
                            ' Profit and loss is rebuilt from zero as the sum of every transaction
                            ' amount plus the open profit at dPrice. Example: transactions of
                            ' -1000 and +400 give -600 before the open part is added.
                            oPosition.CurrentPL = 0
                            For i = 0 To oPosition.Transactions.Length() - 1
                                oPosition.CurrentPL += oPosition.Transactions(i).dAmount
                            Next i
                            ' Future options, forex and options go through the margin-based
                            ' calculation. Every other symbol type uses the stock calculation on
                            ' the aggregate quantity.
                            If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeForex OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                                oPosition.CurrentPL += CalcMarginBasedOpenPL(oPosition, dPrice, oPosition.AggregateQuantity, moOTUtility, moDataManager)
                            Else
                                oPosition.CurrentPL += CalcStocksOpenPL(oPosition.AggregateQuantity, dPrice)
                            End If
                            UpdateOpenPosition(oPosition, CNotificationManager.enuPositionEvent.enuPositionUpdatedPL)
                        End If
                    End If
                Next
            End If
        Next oAccount
    End Sub

    ''' <summary>
    ''' Scans each account's positions under the given underlyer and closes option positions whose
    ''' contract expires before the next trade date after the last bar. It does this by placing a
    ''' day market-close order for the full quantity.
    ''' </summary>
    Private Sub EnsureOptions(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim sError As String
        Dim oAccount As IAccount
        Dim oPosMgr As IPositionManager
        Dim oPosition As IPosition
        Dim oOptionContract As IOptionContract
        Dim oPlaceOrderDetails As New CTypePlaceOrderDetails
        Dim oOrders As List(Of IOrder)

        Dim oDP As CNSDPBase
        Dim dBarDateTime As Date
        Dim dPrice As Double
        Dim nBarNum As Integer

        For Each oAccount In mcolAccounts.Accounts

            If mcolOpenPositions.ContainsPosition(oAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolType) Then
                oPosMgr = mcolOpenPositions.Position(oAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolType)
                For Each oPosition In oPosMgr.Positions

                    ' The data object and its last-bar info are fetched once per call, using the
                    ' periodicity and compression of the first position reached. They are then
                    ' reused for every later position and account. Exit For ends only the current
                    ' account's position loop.
                    If oDP Is Nothing Then
                        oDP = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, oPosition.Periodicity, oPosition.Compression)
                        If oDP Is Nothing Then Exit For
                        If oDP.NumRec <= 0 Then Exit For
                        moDataManager.GetLastBarInfo(oDP, True, nBarNum, dBarDateTime, dPrice)
                    End If

                    ' Not applies to the equality alone, and And evaluates both sides. A position
                    ' qualifies when it is not flat and its bar entry date is on or before the
                    ' last bar's date.
                    If Not oPosition.AggregateQuantity = 0 And Date.Compare(oPosition.BarEntryDate, dBarDateTime) <= 0 Then

                        If oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                            'check if the symbol is expired
                            oOptionContract = oDP.OptionData.GetOptionContract(oPosition.OptionContract.Symbol)

                            If Not oOptionContract Is Nothing Then
                                Dim oTradePeriod As INSTradePeriodPC = oDP.TradePeriod(oPosition.Periodicity, oPosition.Compression)
                                Dim dtNextTradeDate As Date
                                ' The time of day is dropped so that whole dates are compared.
                                ' Example: last bar on a Friday, next trade date Monday,
                                ' expiration that Friday. Monday is later than Friday, so the
                                ' position is closed now.
                                dtNextTradeDate = oTradePeriod.NextTradeDate(oDP.Date(nBarNum)).Date
                                If Date.Compare(dtNextTradeDate, oOptionContract.Contract.ExpirationDate) > 0 Then

                                    oOrders = mcolOpenOrders.OrdersBySymbol(oPosition.AccountName, oPosition.OptionContract.Symbol, sCountry, sExchange, enuSymbolType.enuSymbolTypeOption)
                                    ' An order is placed unless exactly one open order exists for
                                    ' this option and it is already a market-close order. This
                                    ' keeps repeated scans from stacking duplicate closing orders.
                                    If oOrders Is Nothing OrElse oOrders.Count <> 1 OrElse oOrders.Item(0).OrderType <> IOrder.enuOrderType.enuMarketClose Then
                                        ' The trade plan is unapplied before the order is placed.
                                        ' If that fails, the whole scan stops, so remaining
                                        ' positions and accounts are not checked.
                                        If Not moTradePlanManager Is Nothing AndAlso Not moTradePlanManager.UnapplyTradePlan(oPosition.AccountName, sSymbol, sCountry, sExchange, nSymbolType, sError) Then
                                            Exit Sub
                                        End If

                                        With oPosition
                                            oPlaceOrderDetails.sAccountName = .AccountName
                                            oPlaceOrderDetails.sSymbol = sSymbol
                                            oPlaceOrderDetails.OptionContract = oOptionContract.Contract
                                            oPlaceOrderDetails.nPeriodicity = .Periodicity
                                            oPlaceOrderDetails.nCompression = .Compression
                                            oPlaceOrderDetails.nOrderType = IOrder.enuOrderType.enuMarketClose
                                            oPlaceOrderDetails.nOrderTIF = IOrder.enuTimeInForce.enuDay
                                            oPlaceOrderDetails.sOrderRoute = COrderUtils.DefaultRoute

                                            ' A long position is closed with a sell and a short
                                            ' with a cover, using the absolute quantity. Example:
                                            ' aggregate -5 gives a cover for 5.
                                            If .AggregateQuantity > 0 Then
                                                oPlaceOrderDetails.nOrderAction = IOrder.enuOrderAction.enuSell
                                            Else
                                                oPlaceOrderDetails.nOrderAction = IOrder.enuOrderAction.enuCover
                                            End If
                                            oPlaceOrderDetails.fQuantity = Math.Abs(.AggregateQuantity)

                                            ' A failed placement is only logged, and the scan
                                            ' carries on with the next position.
                                            If Not PlaceOrder(oPlaceOrderDetails, sError, Nothing) Then
                                                CLogUtils.LogIt(String.Format("The option position for '{0}' could not be closed for the following reason: '{1}'.", .Symbol, sError), CLogUtils.enuLogFrequency.enuNormal)
                                            End If
                                        End With
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next oPosition
            End If
        Next oAccount

    End Sub

    ''' <summary>
    ''' Refreshes last price and current profit and loss for every open sub-position under the given
    ''' underlyer, across all accounts. It persists and notifies only for positions whose manager
    ''' changed.
    ''' </summary>
    Private Sub UpdatePositionsPL(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim oDP As CNSDPBase
        Dim oOptionContract As IOptionContract
        Dim oAccount As IAccount
        Dim oOptionable As IOptionable
        Dim oCurrentPositionManager As IPositionManager
        Dim oOTDataStruct As IOTRTData
        Dim oSubPosition As IPosition
        Dim oPositionManager As IPositionManager
        Dim dPrice As Double
        Dim dBarPrice As Double
        Dim nBarNum As Integer
        Dim dBarDateTime As Date
        Dim dRTDateTime As Date

        Dim dOptionOutrightPrice As Double = 0.0

        For Each oAccount In mcolAccounts.Accounts

            If mcolOpenPositions.ContainsPosition(oAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolType) Then

                oCurrentPositionManager = mcolOpenPositions.Position(oAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolType)
                For Each oSubPosition In oCurrentPositionManager.Positions

                    ' As in EnsureOptions, one data object and one set of last-bar values serve
                    ' every position and account in this call. Exit For leaves only the current
                    ' account's loop.
                    If oDP Is Nothing Then
                        oDP = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, oSubPosition.Periodicity, oSubPosition.Compression)
                        moDataManager.GetLastBarInfo(oDP, True, nBarNum, dBarDateTime, dBarPrice)
                        If oDP Is Nothing Then Exit For
                        If oDP.NumRec <= 0 Then Exit For
                    End If

                    ' Same filter as EnsureOptions: skip flat positions and positions entered
                    ' after the last bar.
                    If Not oSubPosition.AggregateQuantity = 0 And Date.Compare(oSubPosition.BarEntryDate, dBarDateTime) <= 0 Then

                        'Update Last Price.
                        oPositionManager = oCurrentPositionManager.Clone
                        If oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                            ' Options are priced from their own real-time data object. If none
                            ' exists, one is obtained first so later calls find it already
                            ' present.
                            oOTDataStruct = moDataManager.GetDataObject(OptionSymbolOSIToDalriza(oSubPosition.Symbol), oSubPosition.Country, oSubPosition.Exchange, enuSymbolType.enuSymbolTypeOption)
                            'if we dont have an OT data object, obtain one - this option is no longer on anyones watch list...
                            If oOTDataStruct Is Nothing Then
                                moDataManager.ObtainDataObject(OptionSymbolOSIToDalriza(oSubPosition.Symbol), oSubPosition.Country, oSubPosition.Exchange, enuSymbolType.enuSymbolTypeOption)
                                oOTDataStruct = moDataManager.GetDataObject(OptionSymbolOSIToDalriza(oSubPosition.Symbol), oSubPosition.Country, oSubPosition.Exchange, enuSymbolType.enuSymbolTypeOption)
                            End If

                            If Not oOTDataStruct Is Nothing Then
                                ' A long option is marked at the bid and a short option at the
                                ' ask, the side it would be closed against.
                                If oSubPosition.AggregateQuantity > 0 Then
                                    oSubPosition.LastPrice = oOTDataStruct.GetRTFieldDouble(enuField.enuFieldBid)
                                Else
                                    oSubPosition.LastPrice = oOTDataStruct.GetRTFieldDouble(enuField.enuFieldAsk)
                                End If
                            End If

                            ' With no data object or a zero price, the option is priced from the
                            ' underlyer's option chain, which in real mode is refreshed under a
                            ' throttle.
                            If oOTDataStruct Is Nothing OrElse oSubPosition.LastPrice = 0 Then
                                'update the underlyer
                                Try
                                    With oSubPosition
                                        oOptionable = goOptionsDataManager.LoadOptionable(.UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType)

                                        If goGlobals.Mode = enuMode.REAL_MODE Then
                                            ' When the optionable cannot be loaded, a synchronous
                                            ' chain update is tried. On success, Exit Try jumps to
                                            ' the pricing below. On failure, the position is
                                            ' time-stamped and Exit For abandons this account's
                                            ' remaining positions.
                                            If oOptionable Is Nothing Then
                                                'if we've not been able to load in the optionable (e.g. UA which does not have option symbol in SN)
                                                'and we've not got it already, get a REAL chain from MDA
                                                If goOptionsDataManager.UpdateOptionable(.UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType, True, True, True) Then
                                                    CType(oSubPosition, CPosition).OptionChainLastUpdated = Now
                                                    Exit Try
                                                End If
                                                CType(oSubPosition, CPosition).OptionChainLastUpdated = Now
                                                Exit For
                                            Else
                                                ' A refresh starts only when both the position's own
                                                ' chain stamp and the optionable are older than the
                                                ' threshold. The threshold is 60 seconds when there
                                                ' is no last price and 5 seconds otherwise. Stamping
                                                ' first keeps the next ticks from starting another
                                                ' refresh.
                                                If Now.Subtract(CType(oSubPosition, CPosition).OptionChainLastUpdated) > TimeSpan.FromSeconds(If(oSubPosition.LastPrice = 0, 60, 5)) Then
                                                    If Now.Subtract(oOptionable.LastUpdated) > TimeSpan.FromSeconds(If(oSubPosition.LastPrice = 0, 60, 5)) Then
                                                        'if our optionable and the chain are out of date, update it...
                                                        CType(oSubPosition, CPosition).OptionChainLastUpdated = Now
                                                        ' The update call is passed Nothing for its last two
                                                        ' arguments.
                                                        goOptionsDataManager.BeginUpdateOptionable(.UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType, True, True, Nothing, Nothing)
                                                    End If
                                                End If
                                            End If
                                        End If

                                    End With
                                Catch ex As Exception
                                    'just swallow the exception - we just want to update the option chains
                                    LogException(ex, False)
                                End Try

                                'now get the pricing away...
                                oOptionContract = oDP.OptionData.GetOptionContract(oSubPosition.OptionContract.Symbol)
                                ' A contract from a real chain is priced through GetOptionPrice on
                                ' the side that matches the position. Any other contract uses its
                                ' historical close at the last bar, rounded to 0.01.
                                If Not oOptionContract Is Nothing Then
                                    If oOptionContract.Contract.IsFromRealChain Then
                                        Dim blIsBUy As Boolean = oSubPosition.AggregateQuantity > 0
                                        COrderUtils.GetOptionPrice(blIsBUy, oSubPosition.Symbol, oSubPosition.Country, oSubPosition.Exchange, oSubPosition.SymbolType, oOptionContract, 0, 0, 0, dOptionOutrightPrice, moDataManager)
                                        oSubPosition.LastPrice = dOptionOutrightPrice
                                    Else
                                        oSubPosition.LastPrice = COrderUtils.RoundPrice(oOptionContract.HistClose(oDP, nBarNum), 0.01)
                                    End If
                                End If

                            End If
                        ElseIf oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                            ' Forex is rounded to 0.00001, and every other non-option type to the
                            ' data object's tick size.
                            oSubPosition.LastPrice = COrderUtils.RoundPrice(dBarPrice, 0.00001)
                        Else
                            oSubPosition.LastPrice = COrderUtils.RoundPrice(dBarPrice, oDP.TickSize())
                        End If

                        ' Profit and loss restarts from the sum of transaction amounts, and the
                        ' open part is added below.
                        oSubPosition.CurrentPL = 0
                        Dim i As Integer
                        For i = 0 To oSubPosition.Transactions.Length() - 1
                            oSubPosition.CurrentPL += oSubPosition.Transactions(i).dAmount
                        Next i

                        ' Outside simulation mode, a live bid (long) or ask (short) replaces the
                        ' last price whenever it is nonzero. An option with no live quote falls
                        ' back to the contract's own bid or ask. In simulation mode the last price
                        ' set above is used.
                        If Not moOTUtility.SimMode Then
                            If oSubPosition.AggregateQuantity > 0 Then
                                'need to retest this because we might go through the interface
                                dPrice = moDataManager.GetRTFieldValue(oSubPosition.Symbol, oSubPosition.Country, oSubPosition.Exchange, oSubPosition.SymbolType, enuField.enuFieldBid, True, dRTDateTime)
                                If oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeOption AndAlso dPrice = 0 AndAlso Not oOptionContract Is Nothing Then dPrice = oOptionContract.Bid
                            Else
                                'need to retest this because we might go through the interface
                                dPrice = moDataManager.GetRTFieldValue(oSubPosition.Symbol, oSubPosition.Country, oSubPosition.Exchange, oSubPosition.SymbolType, enuField.enuFieldAsk, True, dRTDateTime)
                                If oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeOption AndAlso dPrice = 0 AndAlso Not oOptionContract Is Nothing Then dPrice = oOptionContract.Ask
                            End If
                            If dPrice <> 0 Then oSubPosition.LastPrice = dPrice

                        Else
                            dPrice = oSubPosition.LastPrice
                        End If

                        ' If no live price was found, open profit is computed at the last price.
                        If dPrice = 0 Then dPrice = oSubPosition.LastPrice

                        If oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption OrElse oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeForex OrElse oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then

                            oSubPosition.CurrentPL += CalcMarginBasedOpenPL(oSubPosition, dPrice, oSubPosition.AggregateQuantity, moOTUtility, moDataManager)
                        Else

                            oSubPosition.CurrentPL += CalcStocksOpenPL(oSubPosition.AggregateQuantity, dPrice)
                        End If
                        ' Saving and the profit-and-loss notification happen only when the manager
                        ' no longer compares equal to the snapshot taken before repricing.
                        If CType(oCurrentPositionManager, IComparable).CompareTo(oPositionManager) <> 0 Then
                            moPositionData.Update(oCurrentPositionManager, False)
                            UpdateOpenPosition(oSubPosition, CNotificationManager.enuPositionEvent.enuPositionUpdatedPL)
                        End If
                    End If
                Next oSubPosition

            End If

        Next oAccount

    End Sub

    ''' <summary>
    ''' Registers a sub-position under its underlyer's manager, creating and persisting the manager
    ''' first if there is none. A position whose symbol and type are already present is silently
    ''' ignored.
    ''' </summary>
    Private Sub AddOpenPosition(ByVal oSubPosition As IPosition)

        Dim oPositionManager As IPositionManager

        oPositionManager = mcolOpenPositions.Position(oSubPosition.AccountName, oSubPosition.UnderlyerSymbol, oSubPosition.UnderlyerCountry, oSubPosition.UnderlyerExchange, oSubPosition.UnderlyerSymbolType)

        'Create Position Manager if needed.
        If oPositionManager Is Nothing Then

            oPositionManager = CBrokerUtils.CreatePosition(oSubPosition)
            moPositionData.Insert(oPositionManager, False)
            mcolOpenPositions.AddPosition(oPositionManager)

        End If

        If Not oPositionManager.ContainsPosition(oSubPosition.Symbol, oSubPosition.SymbolType) Then
            oPositionManager.AddPosition(oSubPosition)
            ' An option position gets its own data object so that later repricing finds live
            ' quotes for it.
            If oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                moDataManager.ObtainDataObject(OptionSymbolOSIToDalriza(oSubPosition.Symbol), oSubPosition.Country, oSubPosition.Exchange, enuSymbolType.enuSymbolTypeOption)
            End If
            moPositionData.Update(oPositionManager, False)
            moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionAdded, oSubPosition)
        End If

    End Sub

    ''' <summary>
    ''' Replaces the stored sub-position with the given instance, persists the manager and raises
    ''' the given event. It does nothing, including no notification, when the manager or the
    ''' position is not found.
    ''' </summary>
    Private Sub UpdateOpenPosition(ByVal oSubPosition As IPosition, ByVal nPositionEvent As CNotificationManager.enuPositionEvent)
        Dim oPositionManager As IPositionManager

        oPositionManager = mcolOpenPositions.Position(oSubPosition.AccountName, oSubPosition.UnderlyerSymbol, oSubPosition.UnderlyerCountry, oSubPosition.UnderlyerExchange, oSubPosition.UnderlyerSymbolType)
        If Not oPositionManager Is Nothing Then
            If oPositionManager.ContainsPosition(oSubPosition.Symbol, oSubPosition.SymbolType) Then
                oPositionManager.Position(oSubPosition.Symbol, oSubPosition.SymbolType) = oSubPosition
                moPositionData.Update(oPositionManager, False)
                moNotifyManager.NotifyPositionEvent(Broker, nPositionEvent, oSubPosition)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Historical counterpart of UpdateOpenPosition. The manager is found by the position's
    ''' ManagerID, and the update is saved with the historical flag set.
    ''' </summary>
    Private Sub UpdateHistoricalPosition(ByVal oPosition As IPosition)
        Dim oPositionManager As IPositionManager

        oPositionManager = mcolHistPositions.Position(oPosition.ManagerID)
        If oPositionManager.ContainsPosition(oPosition.Symbol, oPosition.SymbolType) Then
            oPositionManager.Position(oPosition.Symbol, oPosition.SymbolType) = oPosition
            moPositionData.Update(oPositionManager, True)
            moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionHistoryUpdated, oPosition)
        End If
    End Sub

    ''' <summary>
    ''' Closes an open sub-position. One with no transactions never traded and is simply dropped.
    ''' One with transactions is archived to history only when bNotify is True, so with False it is
    ''' removed without a history record.
    ''' </summary>
    Private Sub RemoveOpenPositionEx(ByVal oPosition As IPosition, ByVal bNotify As Boolean)
        Dim oPositionManager As IPositionManager
        Dim oHistPositionManager As IPositionManager
        Dim oClosedPosition As IPosition

        oPositionManager = mcolOpenPositions.Position(oPosition.ManagerID)
        If oPositionManager Is Nothing Then Exit Sub

        If oPosition.NumTransactions <= 0 Then
            oPositionManager.RemovePosition(oPosition)
        Else
            If bNotify Then
                moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionHistoryAdded, oPosition)

                ' The history manager is a clone emptied of its positions and given a new GUID. It
                ' keeps the grouping fields, holds only this one position and stays distinct from
                ' the open manager.
                oHistPositionManager = oPositionManager.Clone
                For Each oClosedPosition In oHistPositionManager.Positions
                    oHistPositionManager.RemovePosition(oClosedPosition)
                Next oClosedPosition
                oHistPositionManager.ID = System.Guid.NewGuid.ToString
                oHistPositionManager.AddPosition(oPosition)
                moPositionData.Insert(oHistPositionManager, True)
                mcolHistPositions.AddPosition(oHistPositionManager)
            End If
        End If

        ' When no active positions remain, tick notifications for the underlyer stop and the
        ' manager is removed from the collection and the store. Otherwise only this position is
        ' removed, if it is still there.
        If oPositionManager.NumActive = 0 Then
            moDataManager.UnNotifyTicks(oPositionManager.Symbol, oPositionManager.Country, oPositionManager.Exchange, oPositionManager.SymbolType, Me)
            mcolOpenPositions.RemovePosition(oPositionManager)
            moPositionData.Remove(oPositionManager, False)
        Else
            If oPositionManager.ContainsPosition(oPosition.Symbol, oPosition.SymbolType) Then
                oPositionManager.RemovePosition(oPosition)
            End If
        End If

        moOTUtility.SetFLPositionValue(oPosition)

        If bNotify Then
            moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionRemoved, oPosition)
        End If
    End Sub

    ''' <summary>
    ''' Removes an open sub-position without archiving it, and optionally takes its value out of the
    ''' account. The manager is dropped once it holds no positions at all, a count that includes
    ''' inactive ones, unlike the NumActive check in RemoveOpenPositionEx.
    ''' </summary>
    Private Sub RemoveOpenPosition(ByVal oPosition As IPosition, ByVal bUpdateAccount As Boolean)
        Dim oPositionManager As IPositionManager
        Dim oSubPosition As IPosition
        Dim oAccount As IAccount

        oPositionManager = mcolOpenPositions.Position(oPosition.ManagerID)
        If oPositionManager Is Nothing Then Exit Sub

        oSubPosition = oPositionManager.Position(oPosition.Symbol, oPosition.SymbolType)
        If Not oSubPosition Is Nothing Then
            oPositionManager.RemovePosition(oSubPosition)

            If bUpdateAccount Then
                oAccount = mcolAccounts.Account(oPositionManager.AccountName)
                RemovePositionValueFromAccount(oSubPosition, oAccount)
                UpdateAccount(oAccount, False)
            End If

            moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionRemoved, oSubPosition)

            If oPositionManager.NumPositions = 0 Then
                moPositionData.Remove(oPositionManager, False)
                mcolOpenPositions.RemovePosition(oPositionManager)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a position to the open or historical set. Positions for unknown accounts are ignored,
    ''' and a duplicate symbol and type is reported in a message box before anything is changed. A
    ''' clone is stored, and the caller's object receives the computed profit and loss.
    ''' </summary>
    Private Sub AddPosition(ByVal oPosition As IPosition, ByVal bUpdateAccount As Boolean, ByVal bHistorical As Boolean)
        Dim oPositionManager As IPositionManager
        Dim oSubPosition As IPosition
        Dim oAccount As IAccount
        Dim i As Integer

        If Not mcolAccounts.ContainsAccount(oPosition.AccountName) Then Exit Sub

        If bHistorical Then
            oPositionManager = mcolHistPositions.Position(oPosition.ManagerID)
        Else
            oPositionManager = mcolOpenPositions.Position(oPosition.ManagerID)
        End If
        ' A newly created manager is only added to the collection here. It is written to the store
        ' at the end of the method.
        If oPositionManager Is Nothing Then
            oPositionManager = CBrokerUtils.CreatePosition(oPosition)
            If bHistorical Then
                mcolHistPositions.AddPosition(oPositionManager)
            Else
                mcolOpenPositions.AddPosition(oPositionManager)
            End If
        End If

        If oPositionManager.ContainsPosition(oPosition.Symbol, oPosition.SymbolType) Then
            MsgBox(TL("A position for '%1' in account '%2' already exists!", oPosition.Symbol, oPosition.AccountName), MsgBoxStyle.OkOnly, TL("Open Position Failure"))
            Exit Sub
        End If

        oSubPosition = oPosition.Clone
        oPositionManager.AddPosition(oSubPosition)

        ' For history, realized profit on the caller's object is the sum of its transaction
        ' amounts. For open positions, option data is obtained and the underlyer is repriced, so
        ' the stored clone gets current values, which are then copied back.
        If bHistorical Then
            oPosition.RealizedPL = 0
            For i = 0 To oPosition.Transactions.Length() - 1
                oPosition.RealizedPL += oPosition.Transactions(i).dAmount
            Next i
        Else
            If oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                moDataManager.ObtainDataObject(OptionSymbolOSIToDalriza(oPosition.Symbol), oPosition.Country, oPosition.Exchange, enuSymbolType.enuSymbolTypeOption)
            End If
            UpdatePositionsPL(oPositionManager.Symbol, oPositionManager.Country, oPositionManager.Exchange, oPositionManager.SymbolType)
            oPosition.RealizedPL = oSubPosition.RealizedPL
            oPosition.CurrentPL = oSubPosition.CurrentPL
        End If

        If bUpdateAccount Then
            oAccount = mcolAccounts.Account(oSubPosition.AccountName)
            ' A historical position adds its realized profit to cash, and an open position adds
            ' its value to the account. RemoveHistPosition and RemoveOpenPosition reverse these.
            If bHistorical Then
                oAccount.CurrentCash += oSubPosition.RealizedPL
            Else
                Call AddPositionValueToAccount(oSubPosition, oAccount)
            End If
            UpdateAccount(oAccount, False)
        End If

        ' The store insert uses bHistorical to choose the open or historical set, matching the
        ' collection chosen above.
        moPositionData.Insert(oPositionManager, bHistorical)
        If bHistorical Then
            moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionHistoryAdded, oSubPosition)
        Else
            moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionAdded, oSubPosition)
        End If

    End Sub

    ''' <summary>
    ''' Removes a historical sub-position. When bUpdateAccount is True, it takes its realized profit
    ''' back out of cash, reversing AddPosition. The manager is removed from the store and
    ''' collection once empty.
    ''' </summary>
    Private Sub RemoveHistPosition(ByVal oPosition As IPosition, ByVal bUpdateAccount As Boolean)
        Dim oPositionManager As IPositionManager
        Dim oSubPosition As IPosition
        Dim oAccount As IAccount

        oPositionManager = mcolHistPositions.Position(oPosition.ManagerID)
        If oPositionManager Is Nothing Then Exit Sub

        oSubPosition = oPositionManager.Position(oPosition.Symbol, oPosition.SymbolType)
        If oSubPosition Is Nothing Then Exit Sub

        oAccount = mcolAccounts.Account(oSubPosition.AccountName)
        If bUpdateAccount Then
            oAccount.CurrentCash -= oSubPosition.RealizedPL
            UpdateAccount(oAccount, False)
        End If

        oPositionManager.RemovePosition(oSubPosition)

        If oPositionManager.NumPositions = 0 Then
            moPositionData.Remove(oPositionManager, True)
            mcolHistPositions.RemovePosition(oPositionManager)
        End If

        moNotifyManager.NotifyPositionEvent(Broker, CNotificationManager.enuPositionEvent.enuPositionHistoryRemoved, oSubPosition)
    End Sub

    ''' <summary>
    ''' Calls UpdateAccount with False for every account in turn.
    ''' </summary>
    Private Sub UpdateAllAccounts()
        Dim oAccount As IAccount

        For Each oAccount In mcolAccounts.Accounts
            UpdateAccount(oAccount, False)
        Next oAccount
    End Sub

End Class
