Option Strict Off
Option Explicit On

Imports dao
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The simulation run itself: the engine starts here with its results database and its
''' money-management methods, sorts the orders, and for each parameter pass of a method walks the
''' simulation dates, opening, scaling and closing positions as the orders say and marking the open
''' ones to each date's close. Every transaction and every day goes into the run's log
''' (aoEntryDetails), which the statistics, the trade tables and the reports read.
''' </summary>
Partial Public Class CEquity

    ''' <summary>
    ''' Finds the built-in methods in this library and the plug-in methods in the program's Plugins
    ''' folder; the stored results and the orders the runs use are in oDBResults.
    ''' </summary>
    Public Sub New(ByVal oDBResults As Database)
        MyBase.New()

        moDBResults = oDBResults
        mcolMethods = New List(Of CSimulationMethodBase)
        moSymInTrade = New Hashtable
        moTrades = New SortedList(Of String, CTradeInfo())
        moAllTrades = New SortedList(Of Integer, CTradeInfo)
        mcolDPs = New SortedList(Of String, CNSDPBase)
        mtsOptimize = New TraceSwitch("PortfolioSimulation", "Portfolio simulation optimization passes")

        InitializeMethodsByPath(System.Reflection.Assembly.GetExecutingAssembly.Location)
        InitializeMethodsByDirectory(AppPath() & "\Plugins\", "*.nsl*")
    End Sub

    ''' <summary>
    ''' Orders by date, then by the intraday-money rule and the user's sort fields (CEquityComparer);
    ''' FixSort then puts a same-day re-entry ahead of the exit it follows.
    ''' </summary>
    Private Sub SortEquityOrders(ByVal aoEquityOrders() As CEquityOrder, ByVal atSortOrder() As typePortSimCompareField, ByVal bReuseIntradayMoney As Boolean)
        If aoEquityOrders Is Nothing Then Exit Sub

        Array.Sort(aoEquityOrders, New CEquityComparer(atSortOrder, bReuseIntradayMoney))
        FixSort(aoEquityOrders)
    End Sub

    ''' <summary>
    ''' Sets the method (oListArgs "Method") to the parameter values of this optimization pass.
    ''' </summary>
    Private Function MethodOptimizator(ByVal oListArgs As SortedList, ByVal afParams() As Single) As Boolean
        Dim oMethod As CSimulationMethodBase = DirectCast(oListArgs.Item("Method"), CSimulationMethodBase)
        Dim i As Integer

        For i = 0 To oMethod.NumParameters - 1
            oMethod.ParameterValue(i) = afParams(i)
        Next i

        Return True
    End Function

    ''' <summary>
    ''' Runs the method once with its current parameters. The run becomes the best one when there is
    ''' none yet, when this is no optimization, when it meets the constraints and the best does not,
    ''' or when the method's Optimized rule prefers it; only then is True returned.
    ''' </summary>
    Private Function OptimizeMethod(ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByVal colDPs As SortedList(Of String, CNSDPBase), _
                                    ByVal oSimulation As CSimulationMethodBase, ByVal oParameters As CEquityParameters, ByVal adSimDates() As Date, _
                                    ByVal atEquityOrders() As CEquityOrder, ByVal dOptimalF As Double, ByVal bOptimize As Boolean, ByVal sParamList As String, _
                                    ByRef oBestEquity As CEquityRunDetails, ByRef oBestStats As CEquityStatistics) As Boolean
        Dim oEquity As CEquityRunDetails
        Dim oStat As New CEquityStatistics
        Dim aoTrades() As CTradeInfo = Nothing
        Dim bBest As Boolean

        oEquity = RunMethod(oDPManager, oSignalWatch, colDPs, oSimulation, oParameters, adSimDates, atEquityOrders, dOptimalF)
        If oEquity Is Nothing Then Return False

        CalculateStat(oEquity, oSimulation, oParameters, oStat, aoTrades)
        oEquity.bConstraintsMet = ConstraintsMet(oParameters, oStat) AndAlso oSimulation.ConstraintsMet(oEquity, oStat)

        If mtsOptimize.TraceVerbose Then
            Trace.WriteLine(oSimulation.Name & "(" & sParamList & "): equity " & oEquity.dCurrentEquity & ", constraints met " & oEquity.bConstraintsMet)
        End If

        If (oBestEquity Is Nothing) OrElse (oBestEquity.afEquity Is Nothing) OrElse (Not bOptimize) Then
            bBest = True
        ElseIf oEquity.bConstraintsMet <> oBestEquity.bConstraintsMet Then
            bBest = oEquity.bConstraintsMet
        Else
            bBest = oSimulation.Optimized(oEquity, oStat, oBestEquity, oBestStats)
        End If

        If bBest Then
            oBestEquity = oEquity
            oBestStats = oStat
        End If

        Return bBest
    End Function

    ''' <summary>
    ''' The user's limits on a run (percent values for the drawdown and the worst trade).
    ''' </summary>
    Private Shared Function ConstraintsMet(ByVal oParameters As CEquityParameters, ByVal oStat As CEquityStatistics) As Boolean
        If oParameters.bWorstDrawdown AndAlso (oStat.fMaxDrawDownPercent * 100 > oParameters.fWorstDrawdown) Then Return False
        If oParameters.bWorstTrade AndAlso (oStat.fLargestLossPercent * 100 > oParameters.fWorstTrade) Then Return False
        If oParameters.bProfitFactor AndAlso (oStat.fProfitFactor < oParameters.fProfitFactor) Then Return False
        If oParameters.bReturnDrawdownRatio AndAlso (oStat.fReturnDrawDownRatio < oParameters.fReturnDrawdownRatio) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' One simulation of the method over adSimDates: the orders of each date (those before the next
    ''' date) are carried out in their sorted order, then every open position is marked to the date's
    ''' close. Positions are valued as CalculateCashValue does: the margin put up plus the profit or
    ''' loss, so a short takes in its proceeds. Returns Nothing when canceled.
    ''' </summary>
    Private Function RunMethod(ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByVal colDPs As SortedList(Of String, CNSDPBase), _
                               ByVal oSimulation As CSimulationMethodBase, ByVal oParameters As CEquityParameters, ByVal adSimDates() As Date, _
                               ByVal atEquityOrders() As CEquityOrder, ByVal dOptimalF As Double) As CEquityRunDetails
        Dim oEquity As New CEquityRunDetails
        Dim colEntriesBySymbol As New SortedList(Of String, CEntryDetails)
        Dim colEntriesByDate As New SortedList(Of Date, SortedList(Of String, CEntryDetails))
        Dim colDPKeys As New Dictionary(Of String, String)
        Dim colMultipliers As New Dictionary(Of Integer, Double)
        Dim colLegs As New Dictionary(Of String, List(Of CEquityOrder))
        Dim nLogRecord As Integer
        Dim nOrder As Integer
        Dim nDate As Integer
        Dim sLegKey As String

        If adSimDates Is Nothing OrElse adSimDates.Length = 0 Then Return Nothing

        oEquity.dCurrentEquity = oParameters.dblStartingBalance
        oEquity.dCurrentCash = oParameters.dblStartingBalance
        oEquity.dCurrentBP = oParameters.dblStartingBalance
        oEquity.dOptimalF = dOptimalF
        If oParameters.nLeverage > 0 Then oEquity.dMargin = 1.0# / oParameters.nLeverage
        oEquity.adSimDates = adSimDates
        ReDim oEquity.afEquity(adSimDates.Length - 1)
        ReDim oEquity.afPercentInvested(adSimDates.Length - 1)
        ReDim oEquity.aoEntryDetails(LOG_INC_SIZE)

        ' The entry legs of each trade and date are sized together.
        If atEquityOrders IsNot Nothing Then
            For Each oOrder As CEquityOrder In atEquityOrders
                If oOrder.bNewPosition AndAlso Not oOrder.bCash Then
                    sLegKey = oOrder.nTradeID & "|" & oOrder.dDate.ToOADate
                    If Not colLegs.ContainsKey(sLegKey) Then colLegs.Add(sLegKey, New List(Of CEquityOrder))
                    colLegs(sLegKey).Add(oOrder)
                End If
            Next oOrder
        End If

        oSimulation.PositionReset()

        For nDate = 0 To adSimDates.Length - 1
            If goProcess.ProcessIsCanceled Then Return Nothing

            Do While (atEquityOrders IsNot Nothing) AndAlso (nOrder < atEquityOrders.Length)
                If (nDate < adSimDates.Length - 1) AndAlso (atEquityOrders(nOrder).dDate >= adSimDates(nDate + 1)) Then Exit Do

                ProcessOrder(oDPManager, oSignalWatch, colDPs, colDPKeys, oSimulation, oParameters, atEquityOrders(nOrder), atEquityOrders, _
                             colLegs, colMultipliers, colEntriesBySymbol, colEntriesByDate, oEquity, nLogRecord)
                nOrder += 1
            Loop

            MarkToMarket(adSimDates(nDate), colDPs, colDPKeys, colEntriesBySymbol, oEquity, nLogRecord)
            oSimulation.AdjustEquity(oEquity)
            oEquity.afEquity(nDate) = CSng(oEquity.dCurrentEquity)
            If oEquity.dCurrentEquity > 0 Then
                oEquity.afPercentInvested(nDate) = CSng(oEquity.dABSInvested / oEquity.dCurrentEquity * 100)
            End If
        Next nDate

        ReDim Preserve oEquity.aoEntryDetails(nLogRecord - 1)
        Return oEquity
    End Function

    ''' <summary>
    ''' Carries out one order: a cash order moves cash; an entry leg opens (or adds to) a position of
    ''' the size the method and the parameters' limits give; any other order of an open position
    ''' scales it, and an exit closes it. Orders of positions that were never opened are skipped.
    ''' </summary>
    Private Sub ProcessOrder(ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByVal colDPs As SortedList(Of String, CNSDPBase), _
                             ByVal colDPKeys As Dictionary(Of String, String), ByVal oSimulation As CSimulationMethodBase, ByVal oParameters As CEquityParameters, _
                             ByVal oOrder As CEquityOrder, ByVal aoAllEquityOrders() As CEquityOrder, ByVal colLegs As Dictionary(Of String, List(Of CEquityOrder)), _
                             ByVal colMultipliers As Dictionary(Of Integer, Double), ByVal colEntriesBySymbol As SortedList(Of String, CEntryDetails), _
                             ByVal colEntriesByDate As SortedList(Of Date, SortedList(Of String, CEntryDetails)), ByVal oEquity As CEquityRunDetails, ByRef nLogRecord As Integer)
        Dim sKey As String = GetKey(oOrder, True)
        Dim oDP As CNSDPBase
        Dim oEntry As CEntryDetails = Nothing
        Dim aoLegs() As CEquityOrder
        Dim dMultiplier As Double
        Dim dInvestment As Double
        Dim dShares As Double
        Dim dValue As Double
        Dim dCommissions As Double
        Dim sAction As String

        If oOrder.bCash Then
            oEquity.dCurrentCash += oOrder.fInvestment
            UpdateEquity(colEntriesBySymbol, oEquity)
            SaveEquityDetails(oOrder.dDate, oOrder.nTradeID, oOrder.sSymbol, oOrder.sCountry, oOrder.sExchange, oOrder.nSymbolType, oOrder.oTradeOnSymbolX, oOrder.sStrategy, oOrder.dDate, Nothing, "Cash", oOrder.bLong, 0, 0, 0, 1, 1, 0, 0, oOrder.fInvestment, 0, 0, 0, 0, nLogRecord, oEquity)
            Exit Sub
        End If

        oDP = GetOrderDP(oOrder, colDPs, colDPKeys, oDPManager, oSignalWatch, oParameters)
        If colEntriesBySymbol.ContainsKey(sKey) Then oEntry = colEntriesBySymbol(sKey)
        ' A new trade on a symbol whose earlier position is still open closes that one first.
        If (oEntry IsNot Nothing) AndAlso oOrder.bNewPosition AndAlso (oEntry.nTradeID <> oOrder.nTradeID) Then
            ClosePosition(oSimulation, oParameters, oDP, oOrder, sKey, oEntry, oEntry.Shares, colEntriesBySymbol, colEntriesByDate, oEquity, nLogRecord)
            oEntry = Nothing
        End If

        If oEntry Is Nothing Then
            If Not oOrder.bNewPosition Then Exit Sub

            ' Size the trade once, on its first leg, from all its entry legs of this date.
            If Not colMultipliers.ContainsKey(oOrder.nTradeID) Then
                UpdateEquity(colEntriesBySymbol, oEquity)
                aoLegs = colLegs(oOrder.nTradeID & "|" & oOrder.dDate.ToOADate).ToArray
                dInvestment = PerformInvestmentMethod(oSimulation, oDP, oParameters, oEquity, oOrder, aoLegs, aoAllEquityOrders)
                dValue = CTradeStats.Margin(aoLegs, 1.0!)
                If dValue > 0 Then dMultiplier = dInvestment / dValue
                colMultipliers.Add(oOrder.nTradeID, dMultiplier)
            End If
            dMultiplier = colMultipliers(oOrder.nTradeID)
            dShares = dMultiplier * oOrder.fQuantity
            If dShares = 0 Then Exit Sub

            oEntry = New CEntryDetails
            oEntry.nTradeID = oOrder.nTradeID
            oEntry.oTradeOnSymbolX = oOrder.oTradeOnSymbolX
            oEntry.sStrategy = oOrder.sStrategy
            oEntry.Symbol = oOrder.sSymbol
            oEntry.Country = oOrder.sCountry
            oEntry.Exchange = oOrder.sExchange
            oEntry.SymbolType = oOrder.nSymbolType
            oEntry.BaseSymbol = oOrder.sBaseSymbol
            oEntry.BaseSymbolType = oOrder.nBaseSymbolType
            oEntry.EntryDate = oOrder.dDate
            oEntry.TransDate = oOrder.dDate
            oEntry.IsLong = (dShares > 0)
            oEntry.EntryPrice = oOrder.fCurrentPrice
            oEntry.LastStockPrice = oOrder.fCurrentPrice
            oEntry.ExchangeRate = TIIf(oOrder.fCurrentExchangeRate > 0, CDbl(oOrder.fCurrentExchangeRate), 1.0#)
            oEntry.PriceFactor = oOrder.dPriceFactor
            oEntry.Margin = CTradeStats.Margin(New CEquityOrder() {oOrder}, CSng(oParameters.nLeverage)) / Math.Abs(oOrder.fQuantity)
            oEntry.Investment = Math.Abs(dShares) * CTradeStats.Margin(New CEquityOrder() {oOrder}, 1.0!) / Math.Abs(oOrder.fQuantity)

            dCommissions = oSimulation.CalculateCommissions(If(oDP Is Nothing, Nothing, oDP.ProfitData), oParameters.oCommissions, oEntry, dShares, oOrder.fCurrentPrice, True, oDP)
            dValue = CalculateCashValue(oEntry, dShares, oOrder.fCurrentPrice)
            oEntry.Shares = dShares
            oEntry.Commissions = dCommissions
            oEntry.NetProfit = -dCommissions
            oEntry.CurrentValue = dValue

            oEquity.dCurrentCash -= dValue + dCommissions
            colEntriesBySymbol.Add(sKey, oEntry)
            If Not colEntriesByDate.ContainsKey(oEntry.EntryDate) Then colEntriesByDate.Add(oEntry.EntryDate, New SortedList(Of String, CEntryDetails))
            colEntriesByDate(oEntry.EntryDate).Add(sKey, oEntry)
            oEquity.nNumPositionsOpened += 1
            oEquity.nNumOpenPositions += 1
            UpdateEquity(colEntriesBySymbol, oEquity)
            oEquity.dEquityAtLastOrder = oEquity.dCurrentEquity

            sAction = If(oEntry.IsLong, "Buy", "Short")
            SaveEquityDetails(oOrder.dDate, oOrder.nTradeID, oOrder.sSymbol, oOrder.sCountry, oOrder.sExchange, oOrder.nSymbolType, oOrder.oTradeOnSymbolX, oOrder.sStrategy, oOrder.dDate, Nothing, sAction, oEntry.IsLong, dShares, oOrder.fCurrentPrice, oOrder.fCurrentPrice, _
                              oEntry.ExchangeRate, oEntry.PriceFactor, oEntry.Margin, oEntry.Investment, -dValue - dCommissions, dCommissions, 0, -dCommissions, dValue, nLogRecord, oEquity)
            oSimulation.PositionEntered(oParameters, oDP, oEntry, oOrder)
            Exit Sub
        End If

        ' An order of the open position: the exit closes it, the others scale it by the trade's size.
        If oOrder.bExit Then
            dShares = -oEntry.Shares
        ElseIf colMultipliers.ContainsKey(oOrder.nTradeID) Then
            dShares = colMultipliers(oOrder.nTradeID) * oOrder.fQuantity
        End If
        If dShares = 0 Then Exit Sub

        If Math.Sign(dShares) = Math.Sign(oEntry.Shares) Then
            ' Adding to the position.
            dCommissions = oSimulation.CalculateCommissions(If(oDP Is Nothing, Nothing, oDP.ProfitData), oParameters.oCommissions, oEntry, dShares, oOrder.fCurrentPrice, True, oDP)
            dValue = CalculateCashValue(oEntry, dShares, oOrder.fCurrentPrice)
            oEquity.dCurrentCash -= dValue + dCommissions
            oEntry.Investment += Math.Abs(dShares) * CTradeStats.Margin(New CEquityOrder() {oOrder}, 1.0!) / Math.Abs(oOrder.fQuantity)
            oEntry.Shares += dShares
            oEntry.Commissions += dCommissions
            oEntry.NetProfit -= dCommissions
            oEntry.LastStockPrice = oOrder.fCurrentPrice
            UpdateEquity(colEntriesBySymbol, oEquity)
            sAction = If(oEntry.IsLong, "Buy", "Short")
            SaveEquityDetails(oOrder.dDate, oOrder.nTradeID, oOrder.sSymbol, oOrder.sCountry, oOrder.sExchange, oOrder.nSymbolType, oOrder.oTradeOnSymbolX, oOrder.sStrategy, oOrder.dDate, oEntry.EntryDate, sAction, oEntry.IsLong, oEntry.Shares, oOrder.fCurrentPrice, oOrder.fCurrentPrice, _
                              oEntry.ExchangeRate, oEntry.PriceFactor, oEntry.Margin, oEntry.Investment, -dValue - dCommissions, dCommissions, 0, oEntry.NetProfit, CalculateCashValue(oEntry, oEntry.Shares, oOrder.fCurrentPrice), nLogRecord, oEquity)
        Else
            ' Reducing or closing it; an order for more than is held closes it.
            If Math.Abs(dShares) > Math.Abs(oEntry.Shares) Then dShares = -oEntry.Shares
            ClosePosition(oSimulation, oParameters, oDP, oOrder, sKey, oEntry, -dShares, colEntriesBySymbol, colEntriesByDate, oEquity, nLogRecord)
        End If
    End Sub

    ''' <summary>
    ''' Closes dShares (with the position's sign) of the position at the order's price. When nothing
    ''' is left, the trade's net profit counts it as a winner or a loser (as a fraction of what was
    ''' invested) and the position is removed.
    ''' </summary>
    Private Sub ClosePosition(ByVal oSimulation As CSimulationMethodBase, ByVal oParameters As CEquityParameters, ByVal oDP As CNSDPBase, _
                              ByVal oOrder As CEquityOrder, ByVal sKey As String, ByVal oEntry As CEntryDetails, ByVal dShares As Double, _
                              ByVal colEntriesBySymbol As SortedList(Of String, CEntryDetails), _
                              ByVal colEntriesByDate As SortedList(Of Date, SortedList(Of String, CEntryDetails)), _
                              ByVal oEquity As CEquityRunDetails, ByRef nLogRecord As Integer)
        Dim dValue As Double
        Dim dCommissions As Double
        Dim dProfit As Double
        Dim dPercent As Double
        Dim sAction As String

        dCommissions = oSimulation.CalculateCommissions(If(oDP Is Nothing, Nothing, oDP.ProfitData), oParameters.oCommissions, oEntry, dShares, oOrder.fCurrentPrice, False, oDP)
        dValue = CalculateCashValue(oEntry, dShares, oOrder.fCurrentPrice)
        dProfit = dValue - CalculateCashValue(oEntry, dShares, oEntry.EntryPrice)
        oEquity.dCurrentCash += dValue - dCommissions
        oEntry.Shares -= dShares
        oEntry.Profit += dProfit
        oEntry.Commissions += dCommissions
        oEntry.NetProfit += dProfit - dCommissions
        oEntry.LastStockPrice = oOrder.fCurrentPrice
        If Math.Abs(oEntry.Shares) < 0.000001 Then
            oEntry.Shares = 0
            RemoveEntry(colEntriesBySymbol, colEntriesByDate, sKey, oEntry.EntryDate)
            oEquity.nNumOpenPositions -= 1
            oEquity.nNumPositionsClosed += 1
            If oEntry.Investment > 0 Then dPercent = oEntry.NetProfit / oEntry.Investment
            If oEntry.NetProfit >= 0 Then
                oEquity.dAvgProfit = (oEquity.dAvgProfit * oEquity.nNumWinners + dPercent) / (oEquity.nNumWinners + 1)
                oEquity.nNumWinners += 1
            Else
                oEquity.dAvgLoss = (oEquity.dAvgLoss * oEquity.nNumLosers + dPercent) / (oEquity.nNumLosers + 1)
                oEquity.nNumLosers += 1
            End If
            If dPercent < oEquity.dMaximumLoss Then oEquity.dMaximumLoss = dPercent
        End If
        UpdateEquity(colEntriesBySymbol, oEquity)

        sAction = If(oEntry.IsLong, "Sell", "Cover")
        SaveEquityDetails(oOrder.dDate, oEntry.nTradeID, oEntry.Symbol, oEntry.Country, oEntry.Exchange, oEntry.SymbolType, oEntry.oTradeOnSymbolX, oEntry.sStrategy, oOrder.dDate, oEntry.EntryDate, sAction, oEntry.IsLong, oEntry.Shares, oOrder.fCurrentPrice, oOrder.fCurrentPrice, _
                          oEntry.ExchangeRate, oEntry.PriceFactor, oEntry.Margin, oEntry.Investment, dValue - dCommissions, dCommissions, oEntry.Profit, oEntry.NetProfit, CalculateCashValue(oEntry, oEntry.Shares, oOrder.fCurrentPrice), nLogRecord, oEquity)
        If oEntry.Shares = 0 Then oSimulation.PositionClosed(oParameters, oDP, oEntry, oOrder)
    End Sub

    ''' <summary>
    ''' Values every open position at its last price and sets equity, the amount invested and the
    ''' buying power (equity not tied up in positions).
    ''' </summary>
    Private Shared Sub UpdateEquity(ByVal colEntriesBySymbol As SortedList(Of String, CEntryDetails), ByVal oEquity As CEquityRunDetails)
        Dim dValue As Double
        Dim dInvested As Double

        For Each oEntry As CEntryDetails In colEntriesBySymbol.Values
            oEntry.CurrentValue = CalculateCashValue(oEntry, oEntry.Shares, oEntry.LastStockPrice)
            dValue += oEntry.CurrentValue
            dInvested += Math.Abs(CalculateCashValue(oEntry, oEntry.Shares, oEntry.EntryPrice))
        Next oEntry

        oEquity.dCurrentEquity = oEquity.dCurrentCash + dValue
        oEquity.dABSInvested = dInvested
        oEquity.dCurrentBP = oEquity.dCurrentEquity - dInvested
    End Sub

    ''' <summary>
    ''' Marks the open positions to the date's close and logs the day: an Update line per position,
    ''' or one No Positions line.
    ''' </summary>
    Private Sub MarkToMarket(ByVal dDate As Date, ByVal colDPs As SortedList(Of String, CNSDPBase), ByVal colDPKeys As Dictionary(Of String, String), _
                             ByVal colEntriesBySymbol As SortedList(Of String, CEntryDetails), ByVal oEquity As CEquityRunDetails, ByRef nLogRecord As Integer)
        Dim oDP As CNSDPBase
        Dim nRec As Integer

        For Each sKey As String In colEntriesBySymbol.Keys
            oDP = Nothing
            If colDPKeys.ContainsKey(sKey) AndAlso colDPs.ContainsKey(colDPKeys(sKey)) Then oDP = colDPs(colDPKeys(sKey))
            If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then
                nRec = FindDate(dDate, oDP.ArrDate())
                If nRec >= 0 Then colEntriesBySymbol(sKey).LastStockPrice = oDP.Close(nRec)
            End If
        Next sKey
        UpdateEquity(colEntriesBySymbol, oEquity)

        If colEntriesBySymbol.Count = 0 Then
            SaveEquityDetails(dDate, 0, String.Empty, String.Empty, String.Empty, enuSymbolType.enuSymbolTypeInvalid, Nothing, String.Empty, dDate, Nothing, "No Positions", False, 0, 0, 0, 1, 1, 0, 0, 0, 0, 0, 0, 0, nLogRecord, oEquity)
        Else
            For Each oEntry As CEntryDetails In colEntriesBySymbol.Values
                SaveEquityDetails(dDate, oEntry.nTradeID, oEntry.Symbol, oEntry.Country, oEntry.Exchange, oEntry.SymbolType, oEntry.oTradeOnSymbolX, oEntry.sStrategy, dDate, oEntry.EntryDate, "Update", oEntry.IsLong, oEntry.Shares, oEntry.LastStockPrice, oEntry.LastStockPrice, _
                                  oEntry.ExchangeRate, oEntry.PriceFactor, oEntry.Margin, oEntry.Investment, 0, 0, oEntry.Profit, oEntry.NetProfit, oEntry.CurrentValue, nLogRecord, oEquity)
            Next oEntry
        End If
    End Sub

    ''' <summary>
    ''' The price data of the order's symbol, loaded once per run and remembered under the order's
    ''' position key for the daily marks.
    ''' </summary>
    Private Function GetOrderDP(ByVal oOrder As CEquityOrder, ByVal colDPs As SortedList(Of String, CNSDPBase), ByVal colDPKeys As Dictionary(Of String, String), _
                                ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByVal oParameters As CEquityParameters) As CNSDPBase
        Dim sDPKey As String = GetKey(oOrder, False) & "-" & CInt(oParameters.nPeriodicity) & "-" & oParameters.nCompression

        colDPKeys(GetKey(oOrder, True)) = sDPKey
        Return GetDP(oOrder.sSymbol, oOrder.sCountry, oOrder.sExchange, oOrder.nSymbolType, oOrder.oTradeOnSymbolX, oParameters.nPeriodicity, oParameters.nCompression, sDPKey, oDPManager, oSignalWatch, colDPs)
    End Function

End Class
