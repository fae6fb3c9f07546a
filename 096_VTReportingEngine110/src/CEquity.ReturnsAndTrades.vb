' Turns the per-method results of an equity simulation into statistics, periodic returns and trade
' tables for reporting. CalculateStats walks mcolMethods, and for each enabled method
' CalculateStat rebuilds the closed trades from the run's entry details through CollectInfo and
' InitTrades, which track open positions in moSymInTrade and moAllTrades, then fills the
' statistics record and its returns. Trade arrays are kept in moTrades by method name, so
' CalculateStats must run before either public CombineTrades, which reads them and builds trades,
' details and open-position tables linked on SymbolID.
Option Strict Off
Option Explicit On
Imports VTDataStoreAPI110.DataStore
Imports ZenveLor
Imports VTReportingEngine110.VTStatistics
Imports VTReportingEngine110.VTReports
Imports VelnoMex.modUtility
Imports VelnoMex.modStatistics
Imports VelnoMex.modListUtils
Imports VelnoMex.modOptionsUtils
Imports VelnoMex.CTradeStats
Imports VelnoMex.MySystemInfoWrapper

Partial Public Class CEquity

    ''' <summary>
    ''' mnLegID and mnPrevTradeID carry leg numbering from one InitTrades call to the next;
    ''' CollectInfo resets both before each pass over a run's entries.
    ''' </summary>
    Private mnLegID, mnTradeIndex, mnTradeID, mnPrevTradeID As Integer

    ''' <summary>
    ''' Values a holding at fCurrentPrice as the cash put up for it plus its open gain or loss, with
    ''' the gain scaled by the price factor and divided by the exchange rate. Example: 100 shares,
    ''' margin 10, entry 10, current 12, factor 1, rate 1 gives 100*10 + 100*(12-10)*1/1 = 1200.
    ''' </summary>
    Private Shared Function CalculateCashValue(ByVal oEntry As CEntryDetails, ByVal dShares As Double, ByVal fCurrentPrice As Single) As Double

        Dim dPriceFactor As Double
        Dim dExchangeRate As Double
        Dim dMargin As Double

        ' A zero or negative price factor counts as 1, so the gain term is not wiped out.
        dPriceFactor = TIIf(oEntry.PriceFactor > 0, oEntry.PriceFactor, 1.0#)
        dExchangeRate = TIIf(oEntry.ExchangeRate <> 1.0#, oEntry.ExchangeRate, 1.0#)
        ' Guards the division below, where a zero rate would give an infinite result.
        If dExchangeRate = 0 Then dExchangeRate = 1.0#
        ' Futures take the entry price as the per-share amount; other symbol types use Margin when
        ' it is positive and otherwise fall back to the entry price.
        If oEntry.SymbolType = enuSymbolType.enuSymbolTypeFuture Then
            dMargin = oEntry.EntryPrice
        Else
            dMargin = TIIf(oEntry.Margin > 0, oEntry.Margin, CDbl(oEntry.EntryPrice))
        End If
        ' Calculate profit/loss
        Return dShares * dMargin + dShares * (fCurrentPrice - oEntry.EntryPrice) * dPriceFactor / dExchangeRate

    End Function

    '-----------------------------------------------------------------------
    '   Calculate the maximum cash to invest in this position based on the
    '       parameters given that the Commission and Contingency fees are
    '       included in the dEquity amount.
    '   dMargin = Initial Investment per share
    '   dEquity = Equity after Commission and Contingency fees
    '-----------------------------------------------------------------------
    Private Function DetermineMaxInvestment(ByVal oParameters As CEquityParameters, _
                                            ByVal dMargin As Double, _
                                            ByVal dEquity As Double) As Double

        Dim dMaxShares As Double
        Dim dMax As Double

        ' Each enabled limit can only lower the running cap, and a cap of 0 or less means no limit
        ' has been set yet, so the smallest enabled limit wins; with none enabled the result is 0.
        ' Example: equity 100000 at 10% gives 10000, a 5000 amount lowers it to 5000, and 200
        ' shares at margin 30 (6000) leaves it at 5000.
        If oParameters.bMaxPercent Then dMax = dEquity * (oParameters.fMaxPercent / 100.0F)
        ' Also replaces a non-positive cap, so a percent limit that came out as 0 does not block
        ' the amount limit.
        If oParameters.bMaxAmount AndAlso (oParameters.dblMaxAmount < dMax Or dMax <= 0) Then dMax = oParameters.dblMaxAmount

        If oParameters.bMaxShares Then
            ' The share limit is turned into cash by multiplying it by the per-share margin.
            dMaxShares = oParameters.nMaxShares * dMargin
            If dMaxShares < dMax Or dMax <= 0 Then dMax = dMaxShares
        End If

        Return dMax

    End Function

    ''' <summary>
    ''' Returns the largest of the enabled minimums, or 0 when none is enabled. Example: equity
    ''' 50000 at 2% gives 1000, a 1500 amount raises it to 1500, and 10 shares at margin 20 (200)
    ''' leaves it at 1500.
    ''' </summary>
    Private Function DetermineMinInvestment(ByVal oParameters As CEquityParameters, _
                                            ByVal dMargin As Double, _
                                            ByVal dEquity As Double) As Double

        Dim dMinShares As Double
        Dim dMin As Double

        If oParameters.bMinPercent Then dMin = dEquity * (oParameters.fMinPercent / 100.0F)

        If oParameters.bMinAmount Then
            If oParameters.dblMinAmount > dMin Then dMin = oParameters.dblMinAmount
        End If

        If oParameters.bMinShares Then
            dMinShares = oParameters.nMinShares * dMargin
            If dMinShares > dMin Then dMin = dMinShares
        End If

        Return dMin

    End Function

    ''' <summary>
    ''' Fills one statistics record per entry in mcolMethods, so aoStats and aoBestEquity must
    ''' follow the same order and hold at least that many items. Disabled methods still get a name
    ''' and run date, but no stats and no moTrades entry, which is why the name-based CombineTrades
    ''' checks ContainsKey.
    ''' </summary>
    Private Function CalculateStats(ByVal aoBestEquity() As CEquityRunDetails, ByVal oParameters As CEquityParameters, ByRef aoStats() As CEquityStatistics) As CEquityStatistics()

        Dim nMethodIndex As Integer 'Equity 
        Dim aoTrades() As CTradeInfo
        Dim oSimulation As CSimulationMethodBase

        ' moTrades is rebuilt on every call, so it only holds the trades of the latest run.
        moTrades.Clear()

        '-- Loop through all the methods that were run during the simulation
        For nMethodIndex = 0 To mcolMethods.Count - 1

            ' Each method starts with an empty array; CollectInfo may replace it with Nothing when
            ' no trade closed, and that Nothing is what gets stored.
            ReDim aoTrades(-1)
            oSimulation = mcolMethods(nMethodIndex)
            aoStats(nMethodIndex).dRunDate = Now
            aoStats(nMethodIndex).sMethodName = oSimulation.Name
            '-- Only calculate stats/trades for enabled Methods.
            If oSimulation.Enabled Then
                CalculateStat(aoBestEquity(nMethodIndex), oSimulation, oParameters, aoStats(nMethodIndex), aoTrades)
                moTrades.Add(oSimulation.Name, aoTrades)
            End If
        Next

        Return aoStats

    End Function

    ''' <summary>
    ''' Copies the method name, position unit and starting balance into the record before
    ''' delegating, because the net profit and ROI steps read dblStartingEquity.
    ''' </summary>
    Private Sub CalculateStat(ByVal oEquity As CEquityRunDetails, ByVal oSimulation As CSimulationMethodBase, ByVal oParameters As CEquityParameters, ByRef oStat As CEquityStatistics, ByRef aoTrades() As CTradeInfo)

        oStat.sMethodName = oSimulation.Name
        oStat.nPositionUnits = oSimulation.PositionUnit
        oStat.dblStartingEquity = oParameters.dblStartingBalance
        CalculateStat(oEquity, oParameters, oStat, aoTrades)

    End Sub

    '**************************************************************
    '*   Subroutine to calculate trading statistics
    '*   Any comissions, etc., should have been deducted from
    '*   the equity curve.
    '*  Any interest on cash, dividends, etc., should
    '*  be added to the equity curve
    '*************************************************************/
    Private Sub CalculateStat(ByVal oEquity As CEquityRunDetails, _
                              ByVal oParameters As CEquityParameters, _
                              ByRef oStat As ZenveLor.CEquityStatistics, _
                              ByRef aoTrades() As CTradeInfo)

        Dim afEquity() As Single
        Dim dblEndEquity As Double

        ' Both maps hold the positions still open while InitTrades walks the entries; clearing
        ' them keeps the previous method's positions from leaking in.
        moSymInTrade.Clear()
        moAllTrades.Clear()

        '-- Initialize equity array
        afEquity = oEquity.afEquity
        ' With no equity curve the record keeps only what the caller set, and aoTrades is left as
        ' it was passed in.
        If afEquity Is Nothing Then Exit Sub
        If afEquity.Length = 0 Then Exit Sub

        ' Builds the closed-trade list first, because every step below that takes aoTrades depends
        ' on it.
        CollectInfo(oEquity, oParameters, aoTrades)

        '-- Calculate Ending Equity.
        dblEndEquity = afEquity(afEquity.Length - 1)
        ' The last point of the curve is taken as the ending equity.
        oStat.dblEndingEquity = dblEndEquity

        '-- Calculate number of trades.
        oStat.nNumberOfTrades = oEquity.nNumLosers + oEquity.nNumWinners

        EquityHighLow(afEquity, oStat.dblEquityHigh, oStat.dblEquityLow)
        '-- Calculate Net Profit, Profit Factor, ROI, Return on Invested Capital.
        CalculateProfitRelated(aoTrades, oEquity, oStat)

        '-- Calculate Standard Deviarion
        CalculateStandardDeviation(aoTrades, oEquity, oStat)

        CalculateLargestWinLossPercent(aoTrades, oStat)

        'Sizes
        CalculateSizes(aoTrades, oEquity, oStat)
        ' Must run before the With block, which divides ROI by the drawdown percent this sets.
        CalculateMaxDrawDown(afEquity, oEquity.adSimDates, oStat)
        With oStat
            ' Net profit and ROI come from the curve endpoints and are skipped for a zero start to
            ' avoid dividing by zero. Example: start 100000 and end 112000 give net 12000 and ROI
            ' 0.12, a fraction rather than a percent.
            If .dblStartingEquity <> 0 Then
                .dblNetProfit = .dblEndingEquity - .dblStartingEquity
                .fROI = .dblNetProfit / .dblStartingEquity
            End If

            ' The average loss is stored as a positive number so the win/loss ratio below comes
            ' out positive.
            .dblAvgLossPercent = Math.Abs(oEquity.dAvgLoss)
            .dblAvgWinPercent = oEquity.dAvgProfit

            '-- Calculate average gain in dollars.
            If .nNumberOfTrades <> 0 Then .dblAvgGainDollar = .dblNetProfit / .nNumberOfTrades

            ' Guarded on the raw average loss; an average win of 3 and an average loss of -1.5
            ' give 3 / 1.5 = 2.
            If oEquity.dAvgLoss <> 0 Then .fWinLossRatio = .dblAvgWinPercent / .dblAvgLossPercent

            'Return Draw Down Ratio
            If .fMaxDrawDownPercent Then
                ' The numeric drawdown is tested as a Boolean, so the ratio is only computed when
                ' the drawdown is nonzero.
                .fReturnDrawDownRatio = .fROI / .fMaxDrawDownPercent
            End If

            .fSharpeRatioModified = CalculateSharpRatio(aoTrades, oStat)
            .fAvgInvestedPercent = CalculateAvgInvestedPercent(oEquity)
        End With

        'Return Details
        CalculateReturn(oEquity, oStat)

    End Sub

    ''' <summary>
    ''' Splits the run into calendar periods and stores one labelled return per period. The span in
    ''' months picks the period size: 12 or more is yearly, 6 to 11 quarterly, fewer monthly. Each
    ''' return is the equity change from the last bar of the previous period to the last bar of this
    ''' one, so periods chain without gaps. adSimDates must be sorted ascending for the binary
    ''' searches and must line up with afEquity.
    ''' </summary>
    Private Sub CalculateReturn(ByVal oEquity As CEquityRunDetails, ByRef oStat As ZenveLor.CEquityStatistics)

        Dim nIndex As Integer
        Dim dtReturn As Date
        Dim dtStart As Date
        Dim dtEnd As Date
        Dim dtPeriodEnd As Date
        Dim nIndexStarting As Integer
        Dim nIndexEnding As Integer
        Dim nReturnCount As Integer
        Dim nPeriods As Integer
        Dim ePeriod As enuPeriodicity


        If oEquity.afEquity Is Nothing Then Exit Sub
        If oEquity.afEquity.Length = 0 Then Exit Sub

        dtStart = oEquity.adSimDates(0)
        dtEnd = oEquity.adSimDates(oEquity.adSimDates.Length - 1)
        ' Counts the calendar months crossed and ignores days. Example: from March of one year to
        ' February two years later gives 24 + 2 - 3 = 23, so the returns are yearly.
        nPeriods = ((dtEnd.Year * 12) + dtEnd.Month) - ((dtStart.Year * 12) + dtStart.Month)

        If nPeriods >= 12 Then
            'Yearly
            ePeriod = enuPeriodicity.enuPeriodYearly
            dtReturn = New Date(dtStart.Year, 1, 1)
            dtPeriodEnd = dtReturn.AddYears(1)
        ElseIf nPeriods >= 6 Then
            'Quarterly
            ePeriod = enuPeriodicity.enuPeriodQuarterly
            ' Snaps the start to the first month of its quarter. Example: May (5) gives 1 + ((4 \
            ' 3) * 3) = 4, which is April.
            dtReturn = New Date(dtStart.Year, 1 + (((dtStart.Month - 1) \ 3) * 3), 1)
            dtPeriodEnd = dtReturn.AddMonths(3)
        Else
            'Monthly
            ePeriod = enuPeriodicity.enuPeriodMonthly
            dtReturn = New Date(dtStart.Year, dtStart.Month, 1)
            dtPeriodEnd = dtReturn.AddMonths(1)
        End If

        nIndexStarting = 0
        nIndexEnding = Array.BinarySearch(oEquity.adSimDates, dtPeriodEnd)
        ' A miss returns the bitwise complement of the insertion point, so Not minus 1 yields the
        ' last bar dated before the boundary, or -1 if there is none.
        If nIndexEnding < 0 Then nIndexEnding = (Not nIndexEnding) - 1
        'If this is the end of the first period, then we want the first period to start on the following index
        If nIndexEnding = nIndexStarting Then
            dtStart = dtPeriodEnd
            dtReturn = dtPeriodEnd
        End If

        Select Case ePeriod
            Case enuPeriodicity.enuPeriodYearly
                ' The yearly count uses the possibly shifted start, while the quarterly and
                ' monthly counts use the unshifted month span. Example: monthly from the 10th of
                ' January to the 20th of April gives nPeriods 3 and 4 returns.
                nReturnCount = dtEnd.Year - dtStart.Year + 1
            Case enuPeriodicity.enuPeriodQuarterly
                nReturnCount = (nPeriods \ 3) + 1
            Case enuPeriodicity.enuPeriodMonthly
                nReturnCount = nPeriods + 1
        End Select

        oStat.nNumReturn = nReturnCount
        ' The new arrays start at 0, so a period whose indexes fall out of range or whose starting
        ' equity is not positive keeps a return of 0.
        ReDim oStat.afReturn(nReturnCount - 1)
        ReDim oStat.asReturnLabel(nReturnCount - 1)

        For nIndex = 0 To nReturnCount - 1
            Select Case ePeriod
                Case enuPeriodicity.enuPeriodYearly
                    oStat.asReturnLabel(nIndex) = dtReturn.Year.ToString
                    dtReturn = dtReturn.AddYears(1)
                Case enuPeriodicity.enuPeriodQuarterly
                    ' Example: a July date gives ((7 - 1) \ 3) + 1 = 3, so the label is Q3
                    ' followed by the year.
                    oStat.asReturnLabel(nIndex) = "Q" & ((dtReturn.Month - 1) \ 3) + 1 & " " & dtReturn.Year.ToString
                    dtReturn = dtReturn.AddMonths(3)

                Case enuPeriodicity.enuPeriodMonthly
                    ' Produces the abbreviated month name followed by the four-digit year.
                    oStat.asReturnLabel(nIndex) = Format(dtReturn, "MMM yyyy")
                    dtReturn = dtReturn.AddMonths(1)
            End Select

            ' dtReturn now holds the next boundary; an exact match returns the bar dated on the
            ' boundary, which then closes this period and also opens the next.
            nIndexEnding = Array.BinarySearch(oEquity.adSimDates, dtReturn)
            If nIndexEnding < 0 Then nIndexEnding = (Not nIndexEnding) - 1

            ' The indexes come from adSimDates but are used on afEquity, so they are checked
            ' against its length; a boundary past the last date maps to the final bar.
            If nIndexStarting >= 0 AndAlso nIndexEnding >= 0 AndAlso nIndexStarting < oEquity.afEquity.Length AndAlso nIndexEnding < oEquity.afEquity.Length Then
                If oEquity.afEquity(nIndexStarting) > 0 Then
                    oStat.afReturn(nIndex) = (oEquity.afEquity(nIndexEnding) - oEquity.afEquity(nIndexStarting)) / oEquity.afEquity(nIndexStarting)
                End If
            End If
            ' This period's end bar becomes the next period's start bar, which is how consecutive
            ' returns chain.
            nIndexStarting = nIndexEnding

        Next nIndex

    End Sub

    '**************************************************************
    '* Calculate the highest equity value up to the index
    '*************************************************************/
    Private Function CurrentHighestEquity(ByVal nIndex As Integer, ByVal aEquity() As Single) As Double
        Dim i As Integer
        Dim dblHighest As Single

        ' The running peak starts at 0, so a curve with only negative values returns 0; nIndex is
        ' inclusive and must be below the array length.
        dblHighest = 0
        For i = 0 To nIndex
            If dblHighest < aEquity(i) Then dblHighest = aEquity(i)
        Next i
        CurrentHighestEquity = dblHighest
    End Function

    '-----------------------------------------------------
    ' Collection all the trades that were successful and
    '   Collect orphans (if symbol not sold)
    '-----------------------------------------------------
    Private Sub CollectInfo(ByVal oEquity As CEquityRunDetails, ByVal oParameters As CEquityParameters, ByRef aoTrades() As CTradeInfo)

        Dim nTradeIndex As Integer
        Dim nNumTrades As Integer

        If Not oEquity.aoEntryDetails Is Nothing AndAlso oEquity.aoEntryDetails.Length > 0 Then
            ' Sized to the entry count because each entry closes at most one trade; the array is
            ' trimmed once the real count is known.
            ReDim aoTrades(oEquity.aoEntryDetails.Length - 1)
            ' Leg numbering restarts for each run.
            mnLegID = 0
            mnPrevTradeID = 0
            For nTradeIndex = 0 To oEquity.aoEntryDetails.Length - 1
                ' Only trading actions are passed on; the case-insensitive checks drop the
                ' no-positions, update and cash rows.
                If oEquity.aoEntryDetails(nTradeIndex).Action.ToUpper <> "NO POSITIONS" AndAlso oEquity.aoEntryDetails(nTradeIndex).Action.ToUpper <> "UPDATE" AndAlso oEquity.aoEntryDetails(nTradeIndex).Action.ToUpper <> "CASH" Then
                    InitTrades(oEquity.aoEntryDetails(nTradeIndex), nTradeIndex, oParameters, aoTrades, nNumTrades)
                End If

            Next nTradeIndex
        End If

        ' An empty result becomes Nothing rather than a zero-length array, so callers must test
        ' for Nothing.
        If nNumTrades > 0 Then
            ReDim Preserve aoTrades(nNumTrades - 1)
        Else
            aoTrades = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Rolls each multi-leg trade up from its legs: investment and net profit are added onto the
    ''' trade's own values, while equity, dates and margin are overwritten, so the last leg's values
    ''' remain. Example: legs with profits 200 and -50 add 150. Trades without legs are left
    ''' unchanged, and the array itself must not be Nothing.
    ''' </summary>
    Private Sub CalculateLegsForWholeTrade(ByRef aoTrades() As CTradeInfo)

        Dim nIndexTrade As Integer
        Dim oTrade As CTradeInfo
        Dim nIndexLeg As Integer

        '-- Loop though all the trades.
        For nIndexTrade = 0 To aoTrades.Length - 1
            oTrade = aoTrades(nIndexTrade)

            '-- A trade can have multiple legs
            If Not oTrade.aoLegs Is Nothing Then

                '-- Loop through all the legs for the trade.
                For nIndexLeg = 0 To oTrade.aoLegs.Length - 1
                    oTrade.dblEquity = oTrade.aoLegs(nIndexLeg).dblEquity
                    oTrade.dblTotalInvest += oTrade.aoLegs(nIndexLeg).dblTotalInvest
                    oTrade.dEntryDate = oTrade.aoLegs(nIndexLeg).dEntryDate
                    oTrade.dExitDate = oTrade.aoLegs(nIndexLeg).dExitDate
                    oTrade.dblNetProfit += oTrade.aoLegs(nIndexLeg).dblNetProfit
                    oTrade.dMargin = oTrade.aoLegs(nIndexLeg).dMargin

                Next nIndexLeg
            End If

        Next nIndexTrade

    End Sub

    ''' <summary>
    ''' Groups runs of adjacent trades that share nTradeID. A run of one is kept as it is; a longer
    ''' run becomes a new record whose aoLegs hold copies made by CopyTradeIntoLeg. Trace with IDs
    ''' 5,5,7,8,8,8: at i=2 the two 5s become slot 0, at i=3 the 7 becomes slot 1, and after the
    ''' loop the three 8s become slot 2. Equal IDs that are not adjacent form separate groups, and
    ''' at least one trade is required.
    ''' </summary>
    Private Function CompactTradesForMultipleLegs(ByVal aoTrades() As CTradeInfo) As CTradeInfo()

        Dim aoTradesCompact() As CTradeInfo
        Dim i, j, nTrades As Integer
        Dim nTradeIDPrevious As Integer

        ' Skip over legs of two or more symbols in tradeID
        aoTradesCompact = Nothing
        nTrades = 0
        j = 0
        ReDim aoTradesCompact(aoTrades.Length - 1)
        nTradeIDPrevious = aoTrades(0).nTradeID
        For i = 0 To aoTrades.Length - 1
            If aoTrades(i).nTradeID <> nTradeIDPrevious Then
                If nTrades > 1 Then
                    aoTradesCompact(j) = New CTradeInfo
                    ReDim aoTradesCompact(j).aoLegs(nTrades - 1)
                    For k As Integer = 0 To nTrades - 1
                        aoTradesCompact(j).aoLegs(k) = New CTradeInfo
                        aoTrades(i - (nTrades - k)).CopyTradeIntoLeg(aoTradesCompact(j).aoLegs(k))
                    Next
                    j += 1
                    ' Set to 1 rather than 0 because the current trade already starts the next
                    ' run.
                    nTrades = 1
                Else
                    aoTradesCompact(j) = aoTrades(i - 1)
                    j += 1
                End If
            Else
                nTrades += 1
            End If
            nTradeIDPrevious = aoTrades(i).nTradeID
        Next
        ' After the loop i equals aoTrades.Length, so i - (nTrades - k) addresses the final run
        ' and i - 1 the last trade.
        If nTrades > 1 Then
            aoTradesCompact(j) = New CTradeInfo
            ReDim aoTradesCompact(j).aoLegs(nTrades - 1)
            For k As Integer = 0 To nTrades - 1
                aoTradesCompact(j).aoLegs(k) = New CTradeInfo
                aoTrades(i - (nTrades - k)).CopyTradeIntoLeg(aoTradesCompact(j).aoLegs(k))
            Next
        Else
            aoTradesCompact(j) = aoTrades(i - 1)
        End If
        ' j is the last filled slot, so ReDim Preserve keeps j + 1 items; when j is 0 or already
        ' the last index, the array keeps its original length.
        If j > 0 AndAlso j < aoTradesCompact.Length - 1 Then ReDim Preserve aoTradesCompact(j)
        CompactTradesForMultipleLegs = aoTradesCompact

    End Function

    ''' <summary>
    ''' Tracks one position per symbol and trade ID and emits a CTradeInfo when an entry leaves that
    ''' position with zero shares. The first entry for a key creates the record and assigns its leg
    ''' number, and later entries update it. The closing entry fills in profit, equity and exit
    ''' date, then removes the key so a later reopening starts a new record. aoTrades must have room
    ''' for every closed trade.
    ''' </summary>
    Private Sub InitTrades(ByVal oEntry As CEntryDetails, ByVal nTradeIndex As Integer, ByVal oParameters As CEquityParameters, ByRef aoTrades() As CTradeInfo, ByRef nNumTrades As Integer)

        Dim oTrade As CTradeInfo
        Dim sKey As String
        Dim sSymbol As String
        Dim bComplete As Boolean

        If aoTrades Is Nothing Then
            mnLegID = 0
            mnPrevTradeID = 0
        End If

        With oEntry
            'Options and bonds have their own symbols.
            sSymbol = .Symbol
            ' Trades placed on another instrument, such as options or bonds, are keyed on that
            ' instrument's symbol.
            If .oTradeOnSymbolX IsNot Nothing Then sSymbol = .oTradeOnSymbolX.sSymbol
            sKey = sSymbol & "-" & .nTradeID
            ' Zero shares after this entry means the position is closed.
            bComplete = (.Shares = 0.0#)

            If moSymInTrade.ContainsKey(sKey) = False Then
                oTrade = New CTradeInfo
                oTrade.nTradeID = oEntry.nTradeID
                oTrade.sSymbol = sSymbol
                oTrade.dEntryDate = oEntry.EntryDate
                oTrade.dDisplayEntryDate = oEntry.DisplayEntryDate
                oTrade.dblEntryShares = oEntry.Shares
                oTrade.dblEntryPrice = oEntry.EntryPrice
                oTrade.nIndex = nTradeIndex
                moAllTrades.Add(oTrade.nIndex, oTrade)
                moSymInTrade.Add(sKey, oTrade)
                ' Leg numbers count the distinct symbols within one trade ID in the order they
                ' first appear. Example: symbols A then B under trade 3, then A under trade 4, get
                ' legs 0, 1 and 0.
                If mnPrevTradeID <> oEntry.nTradeID Then
                    mnLegID = 0
                Else
                    mnLegID += 1
                End If
                oTrade.nLegID = mnLegID
                mnPrevTradeID = oEntry.nTradeID
            Else
                oTrade = moSymInTrade(sKey)
            End If

            ' Buy and short entries replace the investment and share count with this entry's
            ' values rather than adding to them. Margin comes from the orders held for the trade
            ' ID together with the leverage parameter.
            If .Action.ToUpper.StartsWith("BUY") OrElse .Action.ToUpper.StartsWith("SHORT") Then
                oTrade.dblTotalInvest = .Investment
                oTrade.dblTotalShares = .Shares
                oTrade.dMargin = Margin(mcolEquityOrdersBytradeID(oEntry.nTradeID), oParameters.nLeverage)
            End If

            ' Stores the updated record back under both keys.
            moSymInTrade(sKey) = oTrade
            moAllTrades(oTrade.nIndex) = oTrade

            ' IF SHARES = 0, MEANS WE SOLD OUT A TRADE, ADD IT TO LIST AND CLEAR ENTRY FOR RE-USE
            If bComplete Then
                oTrade.dblNetProfit = .NetProfit
                oTrade.dblEquity = .CurrentEquity
                ' The closing entry's date serves as the exit date.
                oTrade.dExitDate = .EntryDate
                aoTrades(nNumTrades) = oTrade
                nNumTrades += 1
                moSymInTrade.Remove(sKey)
                moAllTrades.Remove(oTrade.nIndex)
            End If

        End With

    End Sub

    ''' <summary>
    ''' Builds the trade tables for the one method matched by case-insensitive name, paired with the
    ''' equity result at the same index in maoEquityResults. A method with no moTrades entry yields
    ''' an empty DataSet.
    ''' </summary>
    Public Function CombineTrades(ByVal sMethod As String) As DataSet

        Dim aoTrades() As CTradeInfo
        Dim nMethod As Integer
        Dim dsTrades As DataSet
        Dim sCallStack As String = String.Empty

        Try
            dsTrades = New DataSet

            '-- Loop through all the methods.
            For nMethod = 0 To mcolMethods.Count - 1

                '-- Is this current method we are looking for.
                If String.Compare(mcolMethods(nMethod).Name, sMethod, True) = 0 Then
                    moSymInTrade.Clear()

                    If moTrades.ContainsKey(sMethod) Then
                        aoTrades = moTrades(sMethod)
                        CombineTrades(sMethod, maoEquityResults(nMethod), aoTrades, dsTrades)

                    End If
                End If
            Next nMethod

            CombineTrades = dsTrades

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ' Only exceptions that FilterNativeException accepts are caught here; they are logged
            ' with sCallStack appended, and the function then returns Nothing. Other exceptions
            ' propagate.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds tables for every enabled method from the given run results, indexed like mcolMethods.
    ''' It reads moTrades by name without a ContainsKey check, so CalculateStats must already have
    ''' run for the same methods.
    ''' </summary>
    Public Function CombineTrades(ByVal aoBestEquity() As CEquityRunDetails) As DataSet

        Dim nMethod As Integer
        Dim aoTrades() As CTradeInfo
        Dim dsTrades As DataSet
        Dim sMethod As String
        Dim sCallStack As String = String.Empty

        Try
            dsTrades = New DataSet

            ' A Nothing input returns Nothing rather than an empty DataSet.
            If aoBestEquity Is Nothing Then Return Nothing

            For nMethod = 0 To mcolMethods.Count - 1
                If mcolMethods(nMethod).Enabled Then
                    moSymInTrade.Clear()

                    sMethod = mcolMethods(nMethod).Name
                    aoTrades = moTrades(sMethod)

                    CombineTrades(sMethod, aoBestEquity(nMethod), aoTrades, dsTrades)

                End If
            Next nMethod

            CombineTrades = dsTrades

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Adds three tables named after the method: a plain one, one with the details suffix and one
    ''' with the open suffix. Each trading entry is offered to AddRowToParentTable first, and only
    ''' when that adds no parent row does it become a detail row. Rows in the open table are then
    ''' priced from the latest matching entry.
    ''' </summary>
    Private Sub CombineTrades(ByVal sTableName As String, _
                              ByVal oEquity As CEquityRunDetails, _
                              ByVal aoTrades() As CTradeInfo, _
                              ByRef dsTrades As DataSet)


        Dim aoEntryDetails() As CEntryDetails
        Dim dblGainLoss As Double
        Dim anTradeIndex As SortedList(Of Integer, Integer)
        Dim bAddedParent As Boolean
        Dim nParentRow As Integer
        Dim dsCombinedTrades As DataRelation
        Dim drDetails As DataRow
        Dim sSymbol As String
        Dim nIndexRow As Integer
        Dim nDetailsCursor As Integer

        anTradeIndex = New SortedList(Of Integer, Integer)

        dsTrades.Tables.Add(sTableName)
        dsTrades.Tables.Add(sTableName & DETAILS_TABLE)
        dsTrades.Tables.Add(sTableName & OPEN_TABLE)
        dsCombinedTrades = CreateCombinedTradesTables(dsTrades.Tables(sTableName), dsTrades.Tables(sTableName & DETAILS_TABLE), dsTrades.Tables(sTableName & OPEN_TABLE))
        ' Adding the relation also puts a foreign key on SymbolID in the details table, so a
        ' detail row's SymbolID must already exist in the trades table.
        dsTrades.Relations.Add(dsCombinedTrades)

        aoEntryDetails = oEquity.aoEntryDetails
        ' The three tables are added even when there are no entries, so the caller always finds
        ' them.
        If aoEntryDetails Is Nothing Then Exit Sub
        For nIndexRow = 0 To aoEntryDetails.Length - 1
            If aoEntryDetails(nIndexRow).Action.ToUpper <> "NO POSITIONS" AndAlso aoEntryDetails(nIndexRow).Action.ToUpper <> "UPDATE" AndAlso aoEntryDetails(nIndexRow).Action.ToUpper <> "CASH" Then
                bAddedParent = AddRowToParentTable(aoEntryDetails(nIndexRow), aoTrades, anTradeIndex, oEquity.dMargin, nParentRow, dsTrades.Tables(sTableName), _
                                                   nDetailsCursor, dsTrades.Tables(sTableName & OPEN_TABLE))
                If bAddedParent = False Then AddRowToChildTable(aoEntryDetails(nIndexRow), dsTrades.Tables(sTableName & DETAILS_TABLE), nDetailsCursor)
            End If
        Next

        For nIndexRow = 0 To dsTrades.Tables(sTableName & OPEN_TABLE).Rows.Count - 1
            drDetails = dsTrades.Tables(sTableName & OPEN_TABLE).Rows(nIndexRow)
            ' Scans from the newest entry backward so that the first match carries the latest
            ' price for that symbol.
            For nDetailsCursor = aoEntryDetails.Length - 1 To 0 Step -1
                sSymbol = aoEntryDetails(nDetailsCursor).Symbol
                If aoEntryDetails(nDetailsCursor).oTradeOnSymbolX IsNot Nothing Then sSymbol = aoEntryDetails(nDetailsCursor).oTradeOnSymbolX.sSymbol
                ' Option symbols are converted to their short description before the comparison,
                ' which ignores case.
                If (aoEntryDetails(nDetailsCursor).oTradeOnSymbolX Is Nothing AndAlso aoEntryDetails(nDetailsCursor).SymbolType = enuSymbolType.enuSymbolTypeOption) OrElse _
                   (aoEntryDetails(nDetailsCursor).oTradeOnSymbolX IsNot Nothing AndAlso aoEntryDetails(nDetailsCursor).oTradeOnSymbolX.nSymbolType = enuSymbolType.enuSymbolTypeOption) Then
                    sSymbol = OptionContractDescriptionShort(sSymbol, True, False)
                End If
                If StrComp(sSymbol, drDetails("Symbol"), CompareMethod.Text) = 0 Then
                    drDetails("ExitPrice") = aoEntryDetails(nDetailsCursor).EntryPrice
                    ' Gain is the current value minus the cost at the row's entry price. Example:
                    ' entry 50, 100 shares and a current value of 5600 give 600; with an
                    ' investment of 5000 the percent becomes 0.12.
                    drDetails("GainLoss") = aoEntryDetails(nDetailsCursor).CurrentValue - (CSng(drDetails("EntryPrice")) * aoEntryDetails(nDetailsCursor).Shares)
                    dblGainLoss = CDbl(drDetails("GainLoss")) / aoEntryDetails(nDetailsCursor).Investment
                    ' For futures the fraction is also multiplied by the run's margin when that
                    ' margin is positive.
                    If aoEntryDetails(nDetailsCursor).SymbolType = enuSymbolType.enuSymbolTypeFuture AndAlso oEquity.dMargin > 0 Then dblGainLoss *= oEquity.dMargin
                    drDetails("GainLossPercent") = dblGainLoss
                    drDetails("CurrentEquity") = aoEntryDetails(nDetailsCursor).CurrentEquity
                    ' Commits the edits so that the rows do not show as modified.
                    dsTrades.Tables(sTableName & OPEN_TABLE).AcceptChanges()
                    Exit For
                End If
            Next
        Next


    End Sub

    ''' <summary>
    ''' Gives each table its columns only if it has none yet, so a repeated call does not duplicate
    ''' them. The trades and open tables share one schema keyed on SymbolID, so each holds at most
    ''' one row per symbol ID, and details rows are keyed on ID. The returned relation is added to
    ''' the DataSet by the caller.
    ''' </summary>
    Private Function CreateCombinedTradesTables(ByRef dtTrades As DataTable, ByRef dtDetails As DataTable, ByRef dtOpen As DataTable) As DataRelation

        Dim dcDetails As DataColumn
        Dim drCombinedTrades As DataRelation
        Dim dtCombinedDetails As DataColumn
        Dim adcPrimaryKey() As DataColumn

        If dtTrades.Columns.Count = 0 Then
            dtTrades.Columns.Add("TradeID", GetType(Integer))
            dtTrades.Columns.Add("SymbolID", GetType(Integer))
            dtTrades.Columns.Add("Symbol", GetType(String))
            dtTrades.Columns.Add("Country", GetType(String))
            dtTrades.Columns.Add("Exchange", GetType(String))
            dtTrades.Columns.Add("SymbolType", GetType(Integer))
            dtTrades.Columns.Add("Quantity", GetType(Double))
            dtTrades.Columns.Add("Long", GetType(Boolean))
            dtTrades.Columns.Add("EntryDate", GetType(Date))
            dtTrades.Columns.Add("EntryPrice", GetType(Single))
            dtTrades.Columns.Add("ExitDate", GetType(Date))
            dtTrades.Columns.Add("ExitPrice", GetType(Single))
            dtTrades.Columns.Add("GainLoss", GetType(Double))
            dtTrades.Columns.Add("GainLossPercent", GetType(Double))
            dtTrades.Columns.Add("CurrentEquity", GetType(Double))
            ReDim adcPrimaryKey(0)
            adcPrimaryKey(0) = dtTrades.Columns("SymbolID")
            dtTrades.PrimaryKey = adcPrimaryKey
        End If

        If dtOpen.Columns.Count = 0 Then
            dtOpen.Columns.Add("TradeID", GetType(Integer))
            dtOpen.Columns.Add("SymbolID", GetType(Integer))
            dtOpen.Columns.Add("Symbol", GetType(String))
            dtOpen.Columns.Add("Country", GetType(String))
            dtOpen.Columns.Add("Exchange", GetType(String))
            dtOpen.Columns.Add("SymbolType", GetType(Integer))
            dtOpen.Columns.Add("Quantity", GetType(Double))
            dtOpen.Columns.Add("Long", GetType(Boolean))
            dtOpen.Columns.Add("EntryDate", GetType(Date))
            dtOpen.Columns.Add("EntryPrice", GetType(Single))
            dtOpen.Columns.Add("ExitDate", GetType(Date))
            dtOpen.Columns.Add("ExitPrice", GetType(Single))
            dtOpen.Columns.Add("GainLoss", GetType(Double))
            dtOpen.Columns.Add("GainLossPercent", GetType(Double))
            dtOpen.Columns.Add("CurrentEquity", GetType(Double))
            ReDim adcPrimaryKey(0)
            adcPrimaryKey(0) = dtOpen.Columns("SymbolID")
            dtOpen.PrimaryKey = adcPrimaryKey
        End If

        If dtDetails.Columns.Count = 0 Then
            dtDetails.Columns.Add("TradeID", GetType(Integer))
            dtDetails.Columns.Add("ID", GetType(Integer))
            dtDetails.Columns.Add("SymbolID", GetType(Integer))
            dtDetails.Columns.Add("Quantity", GetType(Double))
            dtDetails.Columns.Add("EntryDate", GetType(Date))
            dtDetails.Columns.Add("EntryPrice", GetType(Single))
            dtDetails.Columns.Add("Action", GetType(String))
            ReDim adcPrimaryKey(0)
            adcPrimaryKey(0) = dtDetails.Columns("ID")
            dtDetails.PrimaryKey = adcPrimaryKey
        End If

        dcDetails = dtTrades.Columns("SymbolID")
        dtCombinedDetails = dtDetails.Columns("SymbolID")
        ' The relation is named after the trades table with a fixed suffix, so each method's
        ' relation gets a distinct name.
        drCombinedTrades = New DataRelation(dtTrades.TableName & "_" & "TradesDetails", dcDetails, dtCombinedDetails)
        CreateCombinedTradesTables = drCombinedTrades

    End Function

End Class
