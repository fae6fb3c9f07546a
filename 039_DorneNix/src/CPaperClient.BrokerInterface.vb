' Implements the broker-facing side of a paper broker that simulates trading against local market
' data instead of a live connection. ReplaceOrder edits an open order from its last data bar.
' AddOpenNotification and ClearOpenNotifications move order notifications between an open set and
' a history set, keeping the collections, the data store and the confirmation list in step.
' UpdateEquityCurve rebuilds an account's daily equity series and statistics from its transactions
' and positions. Trade ticks, analysis votes and ProcessSymbolPortfolio all run the same cycle:
' process orders, then refresh position PL, then recompute all accounts.
#Region "Imports..."

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor
Imports SyvaNo
Imports VTBrokerageUI110
Imports VelnoMex
Imports ZenveLor.modLocalize
Imports VelnoMex.modUtility
Imports ZenveLor.modCollection
Imports ZenveLor.modEnums
Imports SyvaNo.CNotificationManager
Imports ZenveLor.modDefaults
Imports ZenveLor.modSymbolTypeInfo
Imports SyvaNo.CSymbolUtils
Imports VelnoMex.modUtilityMain
Imports ZenveLor.CTradingDay
Imports VTBrokerageUI110.frmManageTradePlans
Imports ZenveLor.modOTError
Imports ZenveLor.sTypeStatistics
Imports ZenveLor.sTypeDivergeInfo
Imports ZenveLor.sTypePatternInfo
Imports ZenveLor.CNSTradePeriodPC
Imports ZenveLor.CEarningData
Imports ZenveLor.CTradePeriod
Imports ZenveLor.CImportManager
Imports SyvaNo.CSymbolDetailCollection
Imports SyvaNo.CSymbolDetail
Imports ZenveLor.CPosition
Imports ZenveLor.COrderCancelRequest
Imports SyvaNo.COrderDatabase
Imports SyvaNo.CBaseNSSymbolAssignmentData
Imports ZenveLor.CBaseNSSymbolAssignment
Imports ZenveLor.CCostData
Imports ZenveLor.CBrokerCostManager
Imports ZenveLor.CCost
Imports ZenveLor.CTradingCosts
Imports ZenveLor.CBrokerEvent
Imports ZenveLor.CImportItem
Imports ZenveLor.CGroupItemFilter
Imports ZenveLor.modValidation
Imports SyvaNo.CPortfolioNavigator
Imports ZenveLor.CQueueManager
Imports ZenveLor.CQueueData
Imports ZenveLor.CActionQueue
Imports ZenveLor.CWorkspace

#End Region

Partial Public Class CPaperClient
    Implements IBrokerClient
    Implements IOTDataNotifyTicks
    Implements INSAnalyzeNotify

#Region "Class Variables..."

#End Region

#Region "IBrokerClient..."

    ''' <summary>
    ''' Changes an open order's time in force, type and prices, then runs it through ProcessOrder
    ''' against the last bar so it can fill at once. Returns False without change if the order's
    ''' data has no bars. If DetermineDates rejects the new values, the edited fields are rolled
    ''' back and the function returns False.
    ''' </summary>
    Private Function ReplaceOrder(ByVal sOrderNumber As String, ByVal oOrderDetails As CTypePlaceOrderDetails, ByRef sError As String) As Boolean Implements IBrokerClient.ReplaceOrder
        Dim dBarSubmittedDate As Date
        Dim dOrderDate As Date
        Dim dLastDate As Date
        Dim dLastClose As Double
        Dim nLastRec As Integer
        Dim oDP As CNSDPBase
        Dim oOrder As IOrder
        Dim oTradePeriod As INSTradePeriodPC

        If mcolOpenOrders.ContainsOrder(sOrderNumber) Then
            oOrder = mcolOpenOrders.Order(sOrderNumber)
            ' The clone keeps the pre-edit values, both for the rollback below and for listeners
            ' of the replace event; it is taken before any field is changed.
            oOrder.OrderBeingReplaced = oOrder.Clone()
            oOrder.OrderBeingReplaced.OrderEvent = IOrder.enuOrderEvent.enuOrderReplacePlaced
            oDP = moDataManager.GetDP(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, oOrder.Periodicity, oOrder.Compression)
            ' No field has been edited yet at this point, so returning here needs no rollback.
            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                Return False
            End If
            ' Fills nLastRec, dLastDate and dLastClose through ByRef arguments; dLastDate feeds
            ' DetermineDates and nLastRec feeds ProcessOrder.
            moDataManager.GetLastBarInfo(oDP, True, nLastRec, dLastDate, dLastClose)
            oOrder.TimeInForce = oOrderDetails.nOrderTIF
            oOrder.OrderType = oOrderDetails.nOrderType
            ' Only the prices the new type uses are copied. Switching to Limit leaves the old
            ' StopPrice on the order, and a Market type copies neither price.
            Select Case oOrder.OrderType
                Case IOrder.enuOrderType.enuLimit
                    oOrder.LimitPrice = oOrderDetails.dLimitPrice
                Case IOrder.enuOrderType.enuStopMarket
                    oOrder.StopPrice = oOrderDetails.dStopPrice
                Case IOrder.enuOrderType.enuStopLimit
                    oOrder.StopPrice = oOrderDetails.dStopPrice
                    oOrder.LimitPrice = oOrderDetails.dLimitPrice
            End Select
            oTradePeriod = oDP.TradePeriod(oOrder.Periodicity, oOrder.Compression)
            ' sError is passed through so DetermineDates can report why the dates could not be
            ' set; on success its outputs become the order's order date and bar-submitted date.
            If DetermineDates(oTradePeriod, dLastDate, oOrderDetails.nOrderType, oOrderDetails.dStopPrice, Now, dOrderDate, dBarSubmittedDate, sError) Then
                oOrder.OrderDate = dOrderDate
                oOrder.BarSubmittedDate = dBarSubmittedDate
                ' The order is saved and the replace event is raised before ProcessOrder runs, so
                ' listeners see the replacement before any fill it may cause.
                moOrderData.Update(oOrder, False)
                moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderReplacePlaced, oOrder)
                Return ProcessOrder(oOrder, oDP, nLastRec, dOrderDate)
            End If
            ' Restores exactly the four fields edited above; OrderDate and BarSubmittedDate were
            ' not touched on this path.
            oOrder.TimeInForce = oOrder.OrderBeingReplaced.TimeInForce
            oOrder.OrderType = oOrder.OrderBeingReplaced.OrderType
            oOrder.LimitPrice = oOrder.OrderBeingReplaced.LimitPrice
            oOrder.StopPrice = oOrder.OrderBeingReplaced.StopPrice
            Return False
        End If
        ' Reached only when the order number is not among the open orders.
        sError = TL("Could not locate order with order number: '%1'.", sOrderNumber)
        Return False
    End Function

    ''' <summary>
    ''' Every Advise/Unadvise pair below forwards to moNotifyManager keyed by this broker's name;
    ''' Advise returns a handle through sHandle, and that handle is what the matching Unadvise
    ''' needs.
    ''' </summary>
    Private Sub AdviseBrokerEvents(ByVal oNotify As IBrokerEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseBrokerEvents
        moNotifyManager.AdviseBrokerEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadviseBrokerEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseBrokerEvents
        moNotifyManager.UnadviseBrokerEvents(Broker, sHandle)
    End Sub

    Private Sub AdviseAccountEvents(ByVal oNotify As IAccountEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseAccountEvents
        moNotifyManager.AdviseAccountEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadviseAccountEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseAccountEvents
        moNotifyManager.UnadviseAccountEvents(Broker, sHandle)
    End Sub

    Private Sub AdviseOrderEvents(ByVal oNotify As IOrderEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseOrderEvents
        moNotifyManager.AdviseOrderEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadviseOrderEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseOrderEvents
        moNotifyManager.UnadviseOrderEvents(Broker, sHandle)
    End Sub

    Private Sub AdviseOrderNotificationEvents(ByVal oNotify As IOrderNotificationEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdviseOrderNotificationEvents
        moNotifyManager.AdviseOrderNotificationEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadviseOrderNotificationEvents(ByVal sHandle As String) Implements IBrokerClient.UnadviseOrderNotificationEvents
        moNotifyManager.UnadviseOrderNotificationEvents(Broker, sHandle)
    End Sub

    Private Sub AdvisePositionEvents(ByVal oNotify As IPositionEventsNotify, ByRef sHandle As String) Implements IBrokerClient.AdvisePositionEvents
        moNotifyManager.AdvisePositionEvents(Broker, oNotify, sHandle)
    End Sub

    Private Sub UnadvisePositionEvents(ByVal sHandle As String) Implements IBrokerClient.UnadvisePositionEvents
        moNotifyManager.UnadvisePositionEvents(Broker, sHandle)
    End Sub

    ''' <summary>
    ''' Imports accounts, then open positions, then historical positions from a DAO database file;
    ''' the Finally closes the database even when an import throws.
    ''' </summary>
    Private Sub ImportPortfolio(ByVal sDBPath As String) Implements IBrokerClient.ImportPortfolio
        Dim oDB As dao.Database = goDBEngine().OpenDatabase(sDBPath)
        Try
            ImportAccountsPortfolio(oDB)
            ImportOpenPositionsPortfolio(oDB)
            ImportHistPositionsPortfolio(oDB)
        Finally
            oDB.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Only these five modes are accepted. Any other mode, such as HOT_STRATEGY_FINDER_MODE, makes
    ''' ProcessSymbolPortfolio, NotifyTrades and the non-spread path of NotifyVote return without
    ''' doing anything.
    ''' </summary>
    Private Function SupportedMode(ByVal nMode As enuMode) As Boolean Implements IBrokerClient.SupportedMode
        Return nMode = enuMode.REAL_MODE Or nMode = enuMode.AUTO_MODE Or nMode = enuMode.LAB_MODE Or nMode = enuMode.SIMULATION_MODE Or nMode = enuMode.GAME_MODE
    End Function

    ''' <summary>
    ''' Notifications are keyed by account, symbol, country, exchange, symbol type and date. A new
    ''' one is dropped if a historical or open notification with the same key has identical loss and
    ''' profit stop levels. Otherwise any open one with that key is moved to history and the new one
    ''' becomes open.
    ''' </summary>
    Private Sub AddOpenNotification(ByVal oNotification As IOrderNotification) Implements IBrokerClient.AddOpenNotification
        Dim oOpenNotification As IOrderNotification
        Dim oHistNotification As IOrderNotification

        With oNotification
            If mcolHistNotifications.ContainsNotification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date) Then
                oHistNotification = mcolHistNotifications.Notification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date)
                ' CompareTo equal to 0 means equal levels. For example, history holding 95/110
                ' with an incoming 95/110 exits here; an incoming 95/112 goes on.
                If oNotification.LossStopLevel.CompareTo(oHistNotification.LossStopLevel) = 0 And oNotification.ProfitStopLevel.CompareTo(oHistNotification.ProfitStopLevel) = 0 Then
                    Exit Sub
                End If
            End If
            If mcolOpenNotifications.ContainsNotification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date) Then
                oOpenNotification = mcolOpenNotifications.Notification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date)
                If oNotification.LossStopLevel.CompareTo(oOpenNotification.LossStopLevel) = 0 And oNotification.ProfitStopLevel.CompareTo(oOpenNotification.ProfitStopLevel) = 0 Then
                    Exit Sub
                End If
                ' Moves the old open notification to history. moNotificationData is given False
                ' for the open store and True for history, while moNotifyConfirm is given True for
                ' open and False for history.
                moNotificationData.Remove(oOpenNotification, False)
                mcolOpenNotifications.RemoveNotification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date)
                moNotifyConfirm.RemoveNotification(oOpenNotification, True)
                moNotificationData.Insert(oOpenNotification, True)
                mcolHistNotifications.AddNotification(oOpenNotification)
                moNotifyConfirm.AddNotification(oOpenNotification, False)
            End If
        End With
        moNotificationData.Insert(oNotification, False)
        mcolOpenNotifications.AddNotification(oNotification)
        moNotifyConfirm.AddNotification(oNotification, True)
        ' The alert is raised only when a notification was actually added; both early exits above
        ' skip it.
        moOTUtility.NotificationsAlert(True)
    End Sub

    Private Sub ClearOpenNotifications(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IBrokerClient.ClearOpenNotifications
        ' The lookup uses the fixed date 1/1/1970, but removal uses the found notification's own
        ' Date. At most one notification is moved to history per call, following the same steps as
        ' AddOpenNotification.
        If mcolOpenNotifications.ContainsNotification(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, #1/1/1970#) Then
            Dim oNotification As IOrderNotification = mcolOpenNotifications.Notification(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, #1/1/1970#)
            moNotificationData.Remove(oNotification, False)
            mcolOpenNotifications.RemoveNotification(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, oNotification.Date)
            moNotifyConfirm.RemoveNotification(oNotification, True)
            moNotificationData.Insert(oNotification, True)
            mcolHistNotifications.AddNotification(oNotification)
            moNotifyConfirm.AddNotification(oNotification, False)
        End If
    End Sub

    ''' <summary>
    ''' Every trade plan is accepted, and sError is never set.
    ''' </summary>
    Private Function ValidateTradePlan(ByVal oTradePlan As ITradePlan, ByRef sError As String) As Boolean Implements IBrokerClient.ValidateTradePlan
        Return True
    End Function

    ''' <summary>
    ''' Always reports that closing is allowed.
    ''' </summary>
    Private Function SafeToClosePosition(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef sError As String) As Boolean Implements IBrokerClient.SafeToClosePosition
        Return True
    End Function

    ''' <summary>
    ''' The broker symbol is the platform symbol unchanged.
    ''' </summary>
    Private Function GetBrokerSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String Implements IBrokerClient.GetBrokerSymbol
        Return sSymbol
    End Function

    ''' <summary>
    ''' Rebuilds an account's statistics and its day-by-day equity curve from the first dated event
    ''' to today, then raises enuEquityCurveUpdated. The account must exist and have at least one
    ''' transaction; otherwise, or when the first date lies after today, it returns without
    ''' notifying.
    ''' </summary>
    Public Sub UpdateEquityCurve(ByVal sAccountName As String) Implements IBrokerClient.UpdateEquityCurve
        Dim bStartSet As Boolean
        Dim dMaxDrawdown As Double
        Dim dMaxDrawdownPct As Double
        Dim dPeak As Double
        Dim dCash As Double
        Dim fWins As Single
        Dim nDay As Integer
        Dim nIndex As Integer
        Dim nTrades As Integer
        Dim adDates() As Date
        Dim adEquityDates() As Date
        Dim adEquity() As Double
        Dim atTrans() As IAccount.TypeAccountTransaction
        Dim dAvgProfit As Double = 0
        Dim dDate As Date
        Dim dToday As Date
        Dim dPctProfit As Double = 0
        Dim dInvested As Double
        Dim dOpenPL As Double
        Dim dPosValue As Double
        Dim dFirstDate As Date
        Dim dPL As Double
        Dim fPctInvested As Single = 0
        Dim fClose As Single
        Dim fQuantity As Single
        Dim nPos As Integer
        Dim nTrans As Integer
        Dim colManagers As List(Of IPositionManager)
        Dim colPositions As List(Of IPosition)
        Dim nCount As Integer = 0
        Dim nRec As Integer
        Dim oDP As CNSDPBase
        Dim oPosition As IPosition
        Dim oManager As IPositionManager
        Dim tTrans As IAccount.TypeAccountTransaction
        Dim bToday As Boolean

        Dim oAccount As IAccount = mcolAccounts.Account(sAccountName)
        If oAccount Is Nothing Then
            Exit Sub
        End If
        ' Historical positions are gathered before open ones; both feed the trade count and the
        ' hit rate.
        colManagers = mcolHistPositions.PositionsByAccount(sAccountName)
        atTrans = mcolAccounts.Account(sAccountName).Transactions
        ' A Nothing transaction array skips the whole block, so neither statistics nor the
        ' notification are produced.
        If atTrans IsNot Nothing Then
            If atTrans.Length = 0 Then
                Exit Sub
            End If
            colPositions = New List(Of IPosition)
            For Each oManager In colManagers
                For Each oPosition In oManager.Positions
                    colPositions.Add(oPosition)
                    nTrades += 1
                    ' A zero PL counts as a win. Closed positions are judged on RealizedPL, and
                    ' open ones on CurrentPL below.
                    If oPosition.RealizedPL >= 0 Then
                        fWins += 1
                    End If
                Next
            Next
            colManagers = mcolOpenPositions.PositionsByAccount(sAccountName)
            If colManagers IsNot Nothing Then
                For Each oManager In colManagers
                    For Each oPosition In oManager.Positions
                        colPositions.Add(oPosition)
                        nTrades += 1
                        If oPosition.CurrentPL >= 0 Then
                            fWins += 1
                        End If
                    Next
                Next
            End If
            ' One slot per position and per transaction, used only to find the earliest date;
            ' adEquity is re-sized again once the day count is known.
            ReDim adDates(atTrans.Length + colPositions.Count - 1)
            ReDim adEquity(atTrans.Length + colPositions.Count - 1)
            For Each oPosition In colPositions
                ' A position with no real exit date contributes the current date and time, which
                ' keeps it from pulling the earliest date back.
                If oPosition.ExitDate = Date.MinValue OrElse oPosition.ExitDate < #1/2/1970# Then
                    adDates(nIndex) = goGlobals.OT_Now()
                Else
                    adDates(nIndex) = oPosition.ExitDate.Date
                End If
                nIndex += 1
                dPosValue = 0
                fQuantity = 0
                dInvested = 0
                ' Only Buy and SellShort transactions count, so fQuantity is the entered size, not
                ' the quantity still held.
                For nTrans = 0 To oPosition.Transactions.Count - 1
                    If oPosition.Transactions(nTrans).nOrderAction = IOrder.enuOrderAction.enuBuy OrElse oPosition.Transactions(nTrans).nOrderAction = IOrder.enuOrderAction.enuSellShort Then
                        fQuantity += oPosition.Transactions(nTrans).fQuantity
                    End If
                Next
                ' Capital at risk depends on the symbol type: options use quantity × entry ×
                ' PriceFactor, futures, forex and future spreads use quantity × margin, and
                ' everything else uses quantity × entry.
                If oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                    dInvested = Math.Abs(fQuantity) * oPosition.EntryPrice * oPosition.PriceFactor
                ElseIf oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeForex OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureSpread Then
                    dInvested = Math.Abs(fQuantity) * oPosition.Margin
                Else
                    dInvested = Math.Abs(fQuantity) * oPosition.EntryPrice
                End If
                If dInvested <> 0 Then
                    ' Positions that still have closeable quantity are measured by CurrentPL,
                    ' fully closed ones by RealizedPL.
                    dPL = If(oPosition.CloseableQuantity <> 0, oPosition.CurrentPL, oPosition.RealizedPL)
                    dPctProfit = dPL / dInvested
                    nCount += 1
                    ' A running mean of percentage profit. For example, a prior average of 0.10
                    ' over one trade plus 50 PL on 1000 invested (0.05) gives (0.10×1+0.05)/2 =
                    ' 0.075. Positions with zero invested are left out of the mean.
                    dAvgProfit = (dAvgProfit * (nCount - 1) + dPctProfit) / nCount
                End If
            Next
            oAccount.ProfitPerTrade = CSng(dAvgProfit)
            oAccount.NumberOfTrades = nTrades
            If nTrades > 0 Then
                oAccount.HitRate = fWins / nTrades
            End If
            ' Transaction dates are appended after the position dates, and nIndex continues from
            ' where the position loop stopped.
            For Each tTrans In atTrans
                adDates(nIndex) = tTrans.dTransDate.Date
                nIndex += 1
            Next
            dFirstDate = adDates.Min()
            dToday = goGlobals.OT_Now().Date
            ' Whole days from the first date to today, rounded up. First date Jan 1 and today Jan
            ' 11 gives 10, so the arrays below hold 11 days.
            nIndex = CInt(Math.Ceiling(dToday.Subtract(dFirstDate).TotalDays))
            If nIndex < 0 Then
                Exit Sub
            End If
            ReDim adEquity(nIndex)
            ReDim adEquityDates(nIndex)
            dDate = dFirstDate
            ' On the last pass dDate becomes the current time; adding a day then moves it past
            ' dToday, which ends the loop.
            Do While dDate <= dToday
                dOpenPL = 0
                For Each tTrans In atTrans
                    If tTrans.dTransDate.Date = dDate Then
                        ' StartingBalance is the amount of the first transaction on the earliest
                        ' day that has any transaction; later transactions only add to cash.
                        If Not bStartSet Then
                            oAccount.StartingBalance = tTrans.dAmount
                        End If
                        dCash += tTrans.dAmount
                        bStartSet = True
                    End If
                Next
                nPos = 0
                dInvested = 0
                bToday = (dDate = dToday)
                ' On the last day the date carries the current time. The last-day check below
                ' values positions with their own periodicity's data instead of daily bars.
                If bToday Then
                    dDate = goGlobals.OT_Now()
                End If
                ' nPos is not advanced after a removal, because List.Remove shifts the next
                ' position into the same index.
                Do While nPos < colPositions.Count
                    oPosition = colPositions(nPos)
                    ' A position that exited on or before this day adds its RealizedPL to cash
                    ' once and leaves the local list, so later days do not count it again. The
                    ' managers' collections are not touched.
                    If oPosition.ExitDate >= #1/2/1970# AndAlso oPosition.ExitDate.Date <= dDate Then
                        dCash += oPosition.RealizedPL
                        colPositions.Remove(oPosition)
                    ElseIf oPosition.EntryDate.Date <= dDate Then
                        ' Options are never marked to market in LAB, SIMULATION or
                        ' HOT_STRATEGY_FINDER mode; there they only add to cash once they exit.
                        If oPosition.SymbolType <> enuSymbolType.enuSymbolTypeOption OrElse (goGlobals.Mode <> enuMode.LAB_MODE AndAlso goGlobals.Mode <> enuMode.SIMULATION_MODE AndAlso goGlobals.Mode <> enuMode.HOT_STRATEGY_FINDER_MODE) Then
                            If bToday Then
                                oDP = moDataManager.GetDP(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, oPosition.Periodicity, oPosition.Compression)
                            Else
                                oDP = moDataManager.GetDP(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, enuPeriodicity.enuPeriodDaily, 1)
                            End If
                            If oDP IsNot Nothing Then
                                nRec = oDP.FindRecordByDate(dDate)
                                ' On past days the bar after the one FindRecordByDate returns is
                                ' used. Today's lookup uses the returned record as it is.
                                If Not bToday Then
                                    nRec += 1
                                End If
                                ' If the index falls outside the data or the close is 0, the
                                ' position adds nothing that day, neither value nor invested
                                ' amount.
                                If nRec >= 0 AndAlso nRec < oDP.NumRec AndAlso oDP.Close(nRec) <> 0 Then
                                    fClose = oDP.Close(nRec)
                                    dPosValue = 0
                                    fQuantity = 0
                                    ' Only transactions dated up to the current day are summed, so
                                    ' size and cost build up day by day as the position is scaled
                                    ' in or out.
                                    For nTrans = 0 To oPosition.Transactions.Count - 1
                                        If oPosition.Transactions(nTrans).dTransDate.Date <= dDate Then
                                            dPosValue += oPosition.Transactions(nTrans).dAmount
                                            fQuantity += oPosition.Transactions(nTrans).fQuantity
                                        End If
                                    Next
                                    ' The absolute net transaction amount is taken before the
                                    ' mark-to-market term is added, so dInvested measures cost,
                                    ' not current value.
                                    dInvested += Math.Abs(dPosValue)
                                    ' Unrealized gain by type. For example, a future with entry
                                    ' 100, close 102, PriceFactor 50 and quantity 2 adds
                                    ' (102−100)×50×2 = 200. Forex also divides by the exchange
                                    ' rate, and stocks defer to CalcStocksOpenPL.
                                    If oPosition.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                                        dPosValue += (fClose - oPosition.EntryPrice) / oDP.ProfitData.ExchangeRate * oDP.ProfitData.PriceFactor * fQuantity
                                    ElseIf oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                                        dPosValue += (fClose - oPosition.EntryPrice) * oDP.ProfitData.PriceFactor * fQuantity
                                    Else
                                        dPosValue += CalcStocksOpenPL(fQuantity, fClose)
                                    End If
                                    dOpenPL += dPosValue
                                End If
                            End If
                        End If
                        nPos += 1
                    Else
                        nPos += 1
                    End If
                    ' Lets the UI process pending messages, because this loop runs for every
                    ' position on every day of the curve.
                    Application.DoEvents()
                Loop
                ' Equity is cash plus the open positions' value. For example, a peak of 12000
                ' followed by 10800 gives a drawdown of 1200, or 0.10 as a percentage.
                adEquity(nDay) = dCash + dOpenPL
                dPeak = Math.Max(dPeak, adEquity(nDay))
                dMaxDrawdown = Math.Max(dMaxDrawdown, dPeak - adEquity(nDay))
                If adEquity(nDay) <> 0 Then
                    ' The percentage drawdown is computed only for non-zero equity and a non-zero
                    ' peak, which avoids dividing by zero.
                    If dPeak <> 0 Then dMaxDrawdownPct = Math.Max(dMaxDrawdownPct, (dPeak - adEquity(nDay)) / dPeak)
                    If dInvested <> 0 Then
                        ' Each day adds invested ÷ equity ÷ total days, so the sum ends as the
                        ' daily average. Over 11 days at 50% invested each, it comes to 0.5.
                        fPctInvested += CSng(dInvested / adEquity(nDay) / (nIndex + 1))
                    End If
                End If
                adEquityDates(nDay) = dDate
                dDate = dDate.AddDays(1)
                nDay += 1
            Loop
            oAccount.AveragePercentInvested = fPctInvested
            If adEquity IsNot Nothing AndAlso adEquity.Length > 0 Then
                oAccount.EndingBalance = adEquity(adEquity.Length - 1)
                oAccount.NetProfit = oAccount.EndingBalance - oAccount.StartingBalance
                If oAccount.StartingBalance <> 0 Then
                    oAccount.PercentReturn = CSng(oAccount.NetProfit / oAccount.StartingBalance)
                    ' The annualized figure is (End/Start)^(365/nIndex) − 1. Start 10000, end
                    ' 11000 and nIndex 730 gives about 0.0488. The guard skips it when the curve
                    ' begins today, where nIndex would be 0.
                    If dFirstDate <> dToday Then
                        oAccount.AnnualPercentReturn = CSng((oAccount.EndingBalance / oAccount.StartingBalance) ^ (1 / (nIndex / 365)) - 1)
                    End If
                End If
                oAccount.MaxDrawdown = CSng(dMaxDrawdown)
                oAccount.MaxDrawdownPercent = CSng(dMaxDrawdownPct)
                If oAccount.MaxDrawdownPercent <> 0 Then
                    ' Left unchanged when there was no drawdown.
                    oAccount.ReturnvsDrawdown = oAccount.PercentReturn / oAccount.MaxDrawdownPercent
                End If
            End If
            ' The equity arrays are published even when no statistics were computed, and listeners
            ' are notified only after every account field above is set.
            oAccount.EquityDates = adEquityDates
            oAccount.EquityValues = adEquity
            moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuEquityCurveUpdated, oAccount)
        End If
    End Sub

    ''' <summary>
    ''' Name and Broker both return msName; Broker is the key used with moNotifyManager.
    ''' </summary>
    Private ReadOnly Property Name As String Implements IBrokerClient.Name
        Get
            Return msName
        End Get
    End Property

    Private ReadOnly Property Broker As String Implements IBrokerClient.Broker
        Get
            Return msName
        End Get
    End Property

    Private ReadOnly Property PaperBased As Boolean Implements IBrokerClient.PaperBased
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property AllowNaked As Boolean Implements IBrokerClient.AllowNaked
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property AllowMultiLegOrders As Boolean Implements IBrokerClient.AllowMultiLegOrders
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reflects mbConnected.
    ''' </summary>
    Private ReadOnly Property Connected As Boolean Implements IBrokerClient.Connected
        Get
            Return mbConnected
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until the account collection has been created.
    ''' </summary>
    Private ReadOnly Property DefaultAccount As IAccount Implements IBrokerClient.DefaultAccount
        Get
            If mcolAccounts IsNot Nothing Then
                Return mcolAccounts.DefaultAccount
            End If
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property AccountCollection As IAccountCollection Implements IBrokerClient.AccountCollection
        Get
            Return mcolAccounts
        End Get
    End Property

    Private ReadOnly Property OpenConfirmationCollection As IOrderCollection Implements IBrokerClient.OpenConfirmationCollection
        Get
            Return mcolOpenConfirmations
        End Get
    End Property

    Private ReadOnly Property OpenOrderCollection As IOrderCollection Implements IBrokerClient.OpenOrderCollection
        Get
            Return mcolOpenOrders
        End Get
    End Property

    Private ReadOnly Property HistConfirmationCollection As IOrderCollection Implements IBrokerClient.HistConfirmationCollection
        Get
            Return mcolHistConfirmations
        End Get
    End Property

    Private ReadOnly Property HistOrderCollection As IOrderCollection Implements IBrokerClient.HistOrderCollection
        Get
            Return mcolHistOrders
        End Get
    End Property

    Private ReadOnly Property OpenPositionCollection As IPositionCollection Implements IBrokerClient.OpenPositionCollection
        Get
            Return mcolOpenPositions
        End Get
    End Property

    Private ReadOnly Property HistPositionCollection As IPositionHistCollection Implements IBrokerClient.HistPositionCollection
        Get
            Return mcolHistPositions
        End Get
    End Property

    Private ReadOnly Property TradePlanManager As ITradePlanManager Implements IBrokerClient.TradePlanManager
        Get
            Return moTradePlanManager
        End Get
    End Property

    ''' <summary>
    ''' The connection settings that follow are fixed values: a US country, empty credentials, host
    ''' and forex codes, and zero timeout, port, client ID and leverage.
    ''' </summary>
    Private ReadOnly Property Country As String Implements IBrokerClient.Country
        Get
            Return "US"
        End Get
    End Property

    Private ReadOnly Property UserID As String Implements IBrokerClient.UserID
        Get
            Return ""
        End Get
    End Property

    Private ReadOnly Property Password As String Implements IBrokerClient.Password
        Get
            Return ""
        End Get
    End Property

    Private ReadOnly Property Timeout As Integer Implements IBrokerClient.Timeout
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property Host As String Implements IBrokerClient.Host
        Get
            Return ""
        End Get
    End Property

    Private ReadOnly Property Port As Integer Implements IBrokerClient.Port
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property ClientID As Integer Implements IBrokerClient.ClientID
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property UsesSeperateHost As Boolean Implements IBrokerClient.UsesSeperateHost
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property UsesForexTranslation As Boolean Implements IBrokerClient.UsesForexTranslation
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property MaxLeverage As Single Implements IBrokerClient.MaxLeverage
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property ForexSpotCode As String Implements IBrokerClient.ForexSpotCode
        Get
            Return ""
        End Get
    End Property

    Private ReadOnly Property ForexContributor As String Implements IBrokerClient.ForexContributor
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Applies the standard cycle to one symbol, but only in a supported mode while its market is
    ''' open. Orders are processed first, so PL is refreshed after any fills, and all accounts are
    ''' recomputed last. The periodicity and compression are not used, and unlike the tick and vote
    ''' paths this one does not call EnsureOptions.
    ''' </summary>
    Private Sub ProcessSymbolPortfolio(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IBrokerClient.ProcessSymbolPortfolio
        If Not SupportedMode(moOTUtility.Mode) Then
            Exit Sub
        End If
        If Not CurrentlyOpen(sSymbol, sCountry, sExchange, nSymbolType) Then
            Exit Sub
        End If
        ProcessOrders(sSymbol, sCountry, sExchange, nSymbolType)
        UpdatePositionsPL(sSymbol, sCountry, sExchange, nSymbolType)
        UpdateAllAccounts()
    End Sub

#End Region

#Region "IOTDataNotifyTicks..."

    ''' <summary>
    ''' The exception filter runs FilterNativeException before the stack unwinds, so native
    ''' exception details can be gathered for the log. Nothing is returned only when a filtered
    ''' exception is caught; unfiltered ones propagate.
    ''' </summary>
    Private ReadOnly Property IOTDataNotifyTicks_Name As String Implements IOTDataNotifyTicks.Name
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return Broker
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Runs the full cycle once per in-session tick, not once per batch: five in-session ticks mean
    ''' five passes. Ticks outside the daily session are skipped, and adTimes must be at least as
    ''' long as afTicks.
    ''' </summary>
    Public Sub NotifyTrades(ByVal oRTData As IOTRTData, ByRef afTicks() As Single, ByRef adTimes() As Date) Implements IOTDataNotifyTicks.NotifyTrades
        Dim sNativeInfo As String = String.Empty
        Try
            If Not SupportedMode(moOTUtility.Mode) Then
                Exit Sub
            End If
            If Not CurrentlyOpen(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType) Then
                Exit Sub
            End If
            Dim nTick As Integer
            For nTick = 0 To afTicks.Length - 1
                ' Session membership is checked against the daily trade period with compression 1
                ' for every tick.
                If Not oRTData.TradePeriodPC(enuPeriodicity.enuPeriodDaily, 1).InSession(adTimes(nTick)) Then
                    Continue For
                End If
                ' This overload takes the real-time data itself rather than the symbol key fields.
                ProcessOrders(oRTData)
                EnsureOptions(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
                UpdatePositionsPL(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
                UpdateAllAccounts()
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#Region "INSAnalyzeNotify..."

    ''' <summary>
    ''' Identifies this client to the analysis notifier by the broker name.
    ''' </summary>
    Private ReadOnly Property INSAnalyzeNotify_Name As String Implements INSAnalyzeNotify.Name
        Get
            Return Broker
        End Get
    End Property

    ''' <summary>
    ''' Pattern notifications are ignored.
    ''' </summary>
    Private Sub INSAnalyzeNotify_NotifyPattern(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByRef tPatternInfo() As TypePatternInfo) Implements INSAnalyzeNotify.NotifyPattern
    End Sub

    ''' <summary>
    ''' Throttle notifications are ignored.
    ''' </summary>
    Private Sub INSAnalyzeNotify_NotifyThrottle() Implements INSAnalyzeNotify.NotifyThrottle
    End Sub

    ''' <summary>
    ''' Votes on periodicities ordered below daily are ignored unless the simulation mode is on. A
    ''' spread vote is split into its first two leg symbols, and each leg found is re-entered with
    ''' its own symbol, country, exchange and type. Any other symbol runs the standard cycle after
    ''' the mode and market-open checks.
    ''' </summary>
    Private Sub INSAnalyzeNotify_NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalOP As Integer, ByVal nPreviousSignalOP As Integer, ByVal nCurrentSignalEnum As enuSignals, ByVal nPrevSignalEnum As enuSignals) Implements INSAnalyzeNotify.NotifyVote
        If nPeriodicity < enuPeriodicity.enuPeriodDaily AndAlso Not moOTUtility.SimMode() Then
            Exit Sub
        End If
        Dim colSymbols As List(Of String)
        Dim oLeg1 As INSSymbol = Nothing
        Dim oLeg2 As INSSymbol = Nothing
        ' The spread itself is not checked with SupportedMode or CurrentlyOpen; those checks run
        ' in the recursive per-leg calls.
        If nSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse nSymbolType = enuSymbolType.enuSymbolTypeFutureSpread Then
            colSymbols = CSymbolUtils.GetSpreadSymbols(sSymbol, nSymbolType)
            If colSymbols.Count > 0 Then
                ' Legs are looked up with the spread's country; a leg that cannot be resolved
                ' stays Nothing and is skipped.
                moOTUtility.GetSymbolInfo(colSymbols(0), sCountry, oLeg1)
                moOTUtility.GetSymbolInfo(colSymbols(1), sCountry, oLeg2)
                If oLeg1 IsNot Nothing Then
                    With oLeg1
                        INSAnalyzeNotify_NotifyVote(.Symbol, .Country, .Exchange, .SymbolType, nPeriodicity, nCompression, sProfile, sStrategy, nCurrentSignal, nCurrentAdv, nPreviousSignal, nPreviousAdv, nCurrentSignalOP, nPreviousSignalOP, nCurrentSignalEnum, nPrevSignalEnum)
                    End With
                End If
                If oLeg2 IsNot Nothing Then
                    With oLeg2
                        INSAnalyzeNotify_NotifyVote(.Symbol, .Country, .Exchange, .SymbolType, nPeriodicity, nCompression, sProfile, sStrategy, nCurrentSignal, nCurrentAdv, nPreviousSignal, nPreviousAdv, nCurrentSignalOP, nPreviousSignalOP, nCurrentSignalEnum, nPrevSignalEnum)
                    End With
                End If
            End If
        Else
            If Not SupportedMode(moOTUtility.Mode) Then
                Exit Sub
            End If
            If Not CurrentlyOpen(sSymbol, sCountry, sExchange, nSymbolType) Then
                Exit Sub
            End If
            ' Same order as NotifyTrades: orders, options, position PL, then every account.
            ProcessOrders(sSymbol, sCountry, sExchange, nSymbolType)
            EnsureOptions(sSymbol, sCountry, sExchange, nSymbolType)
            UpdatePositionsPL(sSymbol, sCountry, sExchange, nSymbolType)
            UpdateAllAccounts()
        End If
    End Sub

#End Region

End Class
