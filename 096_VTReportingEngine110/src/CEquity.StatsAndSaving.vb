' Computes trade and equity-curve statistics, builds report DataTables from logged entries, and
' saves run results to the results database as binary blobs. Logged entries are appended to a
' run's entry array by SaveEquityDetails and later read back by InitTable or by the parent/child
' row builders. The parent/child builders share moSymInTrade, which maps each open SymbolId to its
' "symbol-tradeID" key until a closing entry removes it. CalculateProfitRelated must run before
' CalculateStandardDeviation and CalculateSharpRatio, because both read the fAvgGainPercent it
' stores. The save path clears Simulation_Results, then writes one row per method in mcolMethods,
' streaming each serialized object into its field in chunks.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports dao
Imports ZenveLor
Imports VelnoMex

Partial Public Class CEquity

    ''' <summary>
    ''' Adds or updates a trade summary row and returns True when a row was started or closed. For
    ''' example, an entry for symbol IBM in trade 42 gets the key "IBM-42". A key seen for the first
    ''' time starts a new row; a later entry for that key with zero shares closes it. A later entry
    ''' with nonzero shares only sets nSymbolId and returns False. nSymbolId is passed back so the
    ''' caller can attach child rows to the same parent.
    ''' </summary>
    Private Function AddRowToParentTable(ByVal tEntry As CEntryDetails, ByVal aoTrades() As CTradeInfo, ByVal colTradeIDSort As SortedList(Of Integer, Integer), ByVal dEquityMargin As Double, ByRef nLastTradeID As Integer, ByRef oTable As DataTable, ByRef nSymbolId As Integer, ByRef dtOpen As DataTable) As Boolean
        Dim oRow As DataRow
        Dim bIsClosed As Boolean
        Dim bWasOpen As Boolean
        Dim dMarginAdj As Double
        Dim nKey As Integer
        Dim oTradeInfo As CTradeInfo
        Dim sSymbol As String
        Dim sKey As String

        sSymbol = tEntry.Symbol
        If (tEntry.oTradeOnSymbolX IsNot Nothing) Then
            sSymbol = tEntry.oTradeOnSymbolX.sSymbol
        End If

        ' The key pairs the displayed symbol with the trade ID, so the same symbol in two trades
        ' gets two separate rows.
        sKey = sSymbol & "-" & tEntry.nTradeID

        ' moSymInTrade holds SymbolId-to-key pairs, so finding a key means searching the values.
        If Not moSymInTrade.ContainsValue(sKey) Then
            ' Matches on symbol and entry date. bWasOpen picks the target table: oTable when a
            ' trade matches, dtOpen when none does.
            oTradeInfo = GetTradeinfo(aoTrades, sSymbol, tEntry.EntryDate, True, bWasOpen)

            'first occurance of symbol
            If bWasOpen Then
                oRow = oTable.NewRow
                ' SymbolId equals the table's current row count, so IDs run 0, 1, 2 in insertion
                ' order as long as no rows are deleted.
                oRow("SymbolId") = oTable.Rows.Count
                nSymbolId = oTable.Rows.Count
                bIsClosed = True

                ' Only rows in oTable are registered. A dtOpen row never enters moSymInTrade, so a
                ' later entry with the same key starts another row instead of closing this one.
                moSymInTrade.Add(nSymbolId, sKey)
            Else
                oRow = dtOpen.NewRow
                oRow("SymbolId") = dtOpen.Rows.Count
                nSymbolId = dtOpen.Rows.Count
                bIsClosed = True
            End If
        Else
            'first get key for DataTable
            nKey = GetKeyForSymbol(moSymInTrade, sKey)

            ' GetKeyForSymbol returns -1 when the key has no SymbolId, and the method then reports
            ' that nothing was closed.
            If nKey = -1 Then
                Return False
            End If

            nSymbolId = nKey

            'see if trade closing entry
            If tEntry.Shares = 0 Then
                moSymInTrade.Remove(nKey)

                'set row info
                If oTable.Select("SymbolID = " & nKey).Length <> 1 Then
                    Return False
                End If

                ' Here the lookup matches the exit date, since the closing entry's date is the
                ' trade's exit.
                oTradeInfo = GetTradeinfo(aoTrades, sSymbol, tEntry.EntryDate, False, bWasOpen)
                oRow = oTable.Select("SymbolID = " & nKey)(0)
                oRow("ExitDate") = "#" & CStr(tEntry.EntryDate) & "#"
                oRow("ExitPrice") = tEntry.EntryPrice
                oRow("GainLoss") = tEntry.NetProfit
                ' The percentage is profit over margin times absolute entry shares. For example,
                ' net profit 200 with dMargin 50 and 100 shares gives 200 / 5000 = 0.04.
                dMarginAdj = tEntry.NetProfit / (oTradeInfo.dMargin * Math.Abs(oTradeInfo.dblEntryShares))

                ' For stocks with a positive equity margin the ratio is scaled by that margin, so
                ' 0.04 with dEquityMargin 0.5 becomes 0.02.
                If tEntry.SymbolType = enuSymbolType.enuSymbolTypeStock AndAlso dEquityMargin > 0 Then
                    dMarginAdj = dMarginAdj * dEquityMargin
                End If

                oRow("GainLossPercent") = dMarginAdj
                bIsClosed = True
            End If

            Return bIsClosed
        End If

        ' When the trade was placed on another instrument (oTradeOnSymbolX), the row shows that
        ' instrument's symbol, country, exchange and type rather than the entry's own.
        If tEntry.oTradeOnSymbolX Is Nothing Then
            If tEntry.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                oRow("Symbol") = modOptionsUtils.OptionContractDescriptionShort(tEntry.Symbol, True, False)
            Else
                oRow("Symbol") = tEntry.Symbol
            End If

            oRow("Country") = tEntry.Country
            oRow("Exchange") = tEntry.Exchange
            oRow("SymbolType") = tEntry.SymbolType
        Else
            If tEntry.oTradeOnSymbolX.nSymbolType = enuSymbolType.enuSymbolTypeOption Then
                oRow("Symbol") = modOptionsUtils.OptionContractDescriptionShort(tEntry.oTradeOnSymbolX.sSymbol, True, False)
            Else
                oRow("Symbol") = tEntry.oTradeOnSymbolX.sSymbol
            End If

            oRow("Country") = tEntry.oTradeOnSymbolX.sCountry
            oRow("Exchange") = tEntry.oTradeOnSymbolX.sExchange
            oRow("SymbolType") = tEntry.oTradeOnSymbolX.nSymbolType
        End If

        'check for resorting
        If colTradeIDSort.ContainsKey(tEntry.nTradeID) = False Then
            colTradeIDSort.Add(tEntry.nTradeID, nLastTradeID)
            nLastTradeID = nLastTradeID + 1
        End If

        oRow("TradeID") = colTradeIDSort(tEntry.nTradeID)
        oRow("Long") = tEntry.IsLong
        oRow("Quantity") = tEntry.Shares
        ' Dates are stored as text wrapped in # delimiters, not as Date values.
        oRow("EntryDate") = "#" & CStr(tEntry.DisplayEntryDate) & "#"
        oRow("EntryPrice") = tEntry.EntryPrice
        oRow("CurrentEquity") = tEntry.CurrentEquity

        ' The row goes to the same table that supplied its NewRow, which the schema of the row
        ' requires.
        If bWasOpen Then
            oTable.Rows.Add(oRow)
        Else
            dtOpen.Rows.Add(oRow)
        End If

        Return bIsClosed
    End Function

    ''' <summary>
    ''' Linear search for the first trade whose symbol matches without regard to case and whose
    ''' entry or exit date, chosen by bUseEntryDate, equals dDate exactly. Returns Nothing with
    ''' bFound False when aoTrades is Nothing or nothing matches.
    ''' </summary>
    Private Function GetTradeinfo(ByVal aoTrades() As CTradeInfo, ByVal sSymbol As String, ByVal dDate As Date, ByVal bUseEntryDate As Boolean, ByRef bFound As Boolean) As CTradeInfo
        Dim nIndex As Integer

        bFound = False

        If aoTrades Is Nothing Then
            Return Nothing
        End If

        For nIndex = 0 To aoTrades.Length - 1
            If bUseEntryDate Then
                If aoTrades(nIndex).sSymbol.ToUpper = sSymbol.ToUpper AndAlso aoTrades(nIndex).dEntryDate = dDate Then
                    bFound = True
                    Return aoTrades(nIndex)
                End If
            Else
                If aoTrades(nIndex).sSymbol.ToUpper = sSymbol.ToUpper AndAlso aoTrades(nIndex).dExitDate = dDate Then
                    bFound = True
                    Return aoTrades(nIndex)
                End If
            End If
        Next nIndex

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds one transaction row linked to its parent through nSymID. ID is the current row count,
    ''' so IDs are 0-based and sequential while rows are only added.
    ''' </summary>
    Private Sub AddRowToChildTable(ByVal tEntry As CEntryDetails, ByRef oTable As DataTable, ByVal nSymID As Integer)
        Dim oRow As DataRow

        oRow = oTable.NewRow
        oRow("ID") = oTable.Rows.Count
        oRow("SymbolId") = nSymID
        oRow("Quantity") = tEntry.Shares
        oRow("EntryDate") = "#" & CStr(tEntry.EntryDate) & "#"
        oRow("EntryPrice") = tEntry.EntryPrice
        oRow("Action") = tEntry.Action

        oTable.Rows.Add(oRow)
    End Sub

    ''' <summary>
    ''' Accumulates win/loss totals, streaks, extremes and trading-day durations over closed trades
    ''' in array order, then derives ratios. The largest win and loss start from whatever oStat
    ''' already holds. Array order decides the streak lengths.
    ''' </summary>
    Private Sub CalculateProfitRelated(ByVal aoTrades() As CTradeInfo, ByVal oEquity As CEquityRunDetails, ByRef oStat As CEquityStatistics)
        Dim dblProfit As Double
        Dim dblLoss As Double
        Dim nIndexAux As Integer
        Dim nNumConseqLosses As Integer
        Dim nNumConseqWins As Integer
        Dim nMaxConseqLosses As Integer
        Dim nMaxConseqWins As Integer
        Dim nDaysTotalAux As Integer
        Dim nDaysTotal As Integer
        Dim tSpanAux As TimeSpan
        Dim oTrade As CTradeInfo

        If aoTrades Is Nothing Then
            Exit Sub
        End If

        If aoTrades.Length = 0 Then
            Exit Sub
        End If

        For nIndexAux = 0 To aoTrades.Length - 1
            oTrade = aoTrades(nIndexAux)
            ' A zero net profit counts as a win, so it extends a winning streak and resets the
            ' losing one.
            If oTrade.dblNetProfit >= 0 Then
                nNumConseqWins += 1
                nNumConseqLosses = 0
                If nMaxConseqWins < nNumConseqWins Then
                    nMaxConseqWins = nNumConseqWins
                End If
                dblProfit += oTrade.dblNetProfit
                If oTrade.dblNetProfit > oStat.dblLargestWin Then
                    oStat.dblLargestWin = oTrade.dblNetProfit
                End If
            Else
                nNumConseqWins = 0
                nNumConseqLosses += 1
                dblLoss += oTrade.dblNetProfit
                If nMaxConseqLosses < nNumConseqLosses Then
                    nMaxConseqLosses = nNumConseqLosses
                End If
                If oTrade.dblNetProfit < oStat.dblLargestLoss Then
                    oStat.dblLargestLoss = oTrade.dblNetProfit
                End If
                ' Largest loss on equity is measured against the run's current equity at the time
                ' of the call, not the equity when the trade closed.
                If oStat.fLargestLossOnEquity < Math.Abs(oTrade.dblNetProfit / oEquity.dCurrentEquity) Then
                    'note the difference between consolidated and commingled
                    'final equity!!!
                    oStat.fLargestLossOnEquity = CSng(Math.Abs(oTrade.dblNetProfit / oEquity.dCurrentEquity))
                End If
            End If

            'calculate average days in trade
            tSpanAux = oTrade.dExitDate.Subtract(oTrade.dEntryDate)
            nDaysTotalAux = tSpanAux.Days
            ' Removes two weekend days for each week boundary crossed, measured from the entry
            ' weekday. For example, Monday (1) to the next Monday is 7 days: 7 - ((1 + 7) \ 7) * 2
            ' = 5, then +1 counts the entry day, giving 6.
            nDaysTotalAux = nDaysTotalAux - ((CInt(oTrade.dEntryDate.DayOfWeek) + nDaysTotalAux) \ 7) * 2
            'to include the first day
            nDaysTotal = nDaysTotal + (nDaysTotalAux + 1)

            oTrade = Nothing
        Next nIndexAux

        With oStat
            If .nNumberOfTrades <> 0 Then
                ' Hit rate and averages divide by nNumberOfTrades from oStat, not by the array
                ' length.
                .dblHR = CSng(oEquity.nNumWinners / .nNumberOfTrades)
                .fAvgDaysInTrade = CSng(nDaysTotal / .nNumberOfTrades)
                ' This is the trade-weighted mean of the average profit and average loss. For
                ' example, 3 winners averaging 0.1 and 1 loser averaging -0.2 over 4 trades gives
                ' (0.3 - 0.2) / 4 = 0.025.
                .fAvgGainPercent = CSng(oEquity.dAvgProfit * oEquity.nNumWinners + oEquity.dAvgLoss * oEquity.nNumLosers) / .nNumberOfTrades
            End If
            ' With no losing trades, the profit factor keeps its previous value.
            If dblLoss <> 0 Then
                .fProfitFactor = CSng(dblProfit / Math.Abs(dblLoss))
            End If
            .nMaxConsecutiveWins = nMaxConseqWins
            .nMaxConsecutiveLosses = nMaxConseqLosses
            If oEquity.nNumLosers <> 0 Then
                .dblAveLossDollar = Math.Abs(dblLoss) / oEquity.nNumLosers
            End If
            If oEquity.nNumWinners <> 0 Then
                .dblAvgWinDollar = dblProfit / oEquity.nNumWinners
            End If
        End With
        ' The loss was tracked as the most negative value and is turned positive only after the
        ' loop, so the comparison in the loop works on signed values.
        oStat.dblLargestLoss = Math.Abs(oStat.dblLargestLoss)
    End Sub

    ''' <summary>
    ''' Sample standard deviation of per-trade return (net profit over total investment) around
    ''' fAvgGainPercent. Fewer than two trades leave the field unchanged.
    ''' </summary>
    Private Sub CalculateStandardDeviation(ByVal aoTrades() As CTradeInfo, ByVal oEquity As CEquityRunDetails, ByRef oStat As CEquityStatistics)
        Dim dSum As Double
        Dim nIndexAux As Integer
        Dim oTrade As CTradeInfo

        If aoTrades Is Nothing Then
            Exit Sub
        End If

        If aoTrades.Length < 2 Then
            Exit Sub
        End If

        For nIndexAux = 0 To aoTrades.Length - 1
            oTrade = aoTrades(nIndexAux)
            ' Trades with zero investment add nothing to the sum but are still counted in the n -
            ' 1 divisor below.
            If oTrade.dblTotalInvest = 0 Then
            Else
                dSum = dSum + Math.Pow((oTrade.dblNetProfit / oTrade.dblTotalInvest - oStat.fAvgGainPercent), 2)
            End If
            oTrade = Nothing
        Next nIndexAux

        oStat.fGainStandardDeviation = CSng(Math.Sqrt(dSum / (aoTrades.Length - 1)))
    End Sub

    ''' <summary>
    ''' Scans for the highest and lowest values. The low starts at the first element, so the array
    ''' needs at least one element. The high starts from the caller's incoming value and only moves
    ''' upward.
    ''' </summary>
    Private Sub EquityHighLow(ByVal aEquity() As Single, ByRef dblEquityHigh As Double, ByRef dblEquityLow As Double)
        Dim nIndex As Integer

        dblEquityLow = aEquity(0)
        For nIndex = 0 To aEquity.Length - 1
            If aEquity(nIndex) > dblEquityHigh Then
                dblEquityHigh = aEquity(nIndex)
            ElseIf aEquity(nIndex) < dblEquityLow Then
                dblEquityLow = aEquity(nIndex)
            End If
        Next nIndex
    End Sub

    ''' <summary>
    ''' Finds the largest win and loss as fractions of total investment. For example, profit 50 on
    ''' 1000 invested gives 0.05. Losses are stored as positive magnitudes, and both maxima start
    ''' from oStat's current values.
    ''' </summary>
    Private Sub CalculateLargestWinLossPercent(ByVal aoTrades() As CTradeInfo, ByRef oStat As CEquityStatistics)
        Dim fLoss As Single
        Dim fProfit As Single
        Dim nIndexAux As Integer
        Dim oTrade As CTradeInfo

        If aoTrades Is Nothing Then
            Exit Sub
        End If

        If aoTrades.Length = 0 Then
            Exit Sub
        End If

        For nIndexAux = 0 To aoTrades.Length - 1
            oTrade = aoTrades(nIndexAux)
            If oTrade.dblNetProfit >= 0 Then
                fProfit = CSng(oTrade.dblNetProfit / oTrade.dblTotalInvest)
                If oStat.fLargestWinPercent < fProfit Then
                    oStat.fLargestWinPercent = fProfit
                End If
            Else
                fLoss = Math.Abs(CSng(oTrade.dblNetProfit / oTrade.dblTotalInvest))
                If oStat.fLargestLossPercent < fLoss Then
                    oStat.fLargestLossPercent = fLoss
                End If
            End If
            oTrade = Nothing
        Next nIndexAux
    End Sub

    ''' <summary>
    ''' Walks the equity curve once, tracking the running peak, the largest dollar and percentage
    ''' drawdown, and yearly return and drawdown averages. For example, equity 100, 120, 90 gives a
    ''' peak of 120, a drawdown of 30 and a percentage of 30 / 120 = 0.25. adDates must be parallel
    ''' to afEquity.
    ''' </summary>
    Private Sub CalculateMaxDrawDown(ByVal afEquity() As Single, ByVal adDates() As Date, ByVal oStat As CEquityStatistics)
        Dim dblMaxDD As Double
        Dim dblAuxDD As Double
        ' This is the default when no point reaches the maximum drawdown percentage.
        Dim dFinalMDDDate As Date = #1/2/1970#
        Dim fAuxMaxDD As Single
        Dim nIndex As Integer
        Dim fEOYMaxDD As Single
        Dim fEOYLastValue As Single
        Dim fEOYEquityNetChange As Single
        Dim fEOYDDNetChange As Single
        Dim fMaxDDPercent As Single
        Dim fDDPercent As Single
        Dim nNumYears As Integer

        If afEquity.Length > 0 Then
            fEOYLastValue = afEquity(0)
        End If

        For nIndex = 0 To afEquity.Length - 1
            ' Year boundaries are only checked from the third point on. A boundary is also forced
            ' at the last index, so the final partial year is counted.
            If nIndex > 1 Then
                'End of year
                If adDates(nIndex).Year > adDates(nIndex - 1).Year OrElse nIndex = afEquity.Length - 1 Then
                    'store yearly change
                    If fEOYLastValue > 0 Then
                        ' The yearly return runs from the last year-end value to the point just
                        ' before the boundary index. For example, 100 to 110 adds 0.10.
                        fEOYEquityNetChange = fEOYEquityNetChange + (afEquity(nIndex - 1) - fEOYLastValue) / fEOYLastValue
                    End If

                    'store yearly dd change
                    fEOYDDNetChange = fEOYDDNetChange + fEOYMaxDD

                    nNumYears = nNumYears + 1

                    fEOYMaxDD = 0

                    fEOYLastValue = afEquity(nIndex - 1)
                End If
            End If

            ' fAuxMaxDD is the running peak and starts at 0, so the first point sets it.
            If fAuxMaxDD < afEquity(nIndex) Then
                fAuxMaxDD = afEquity(nIndex)
            End If

            dblAuxDD = fAuxMaxDD - afEquity(nIndex)
            If dblMaxDD < dblAuxDD Then
                dblMaxDD = dblAuxDD
            End If

            fDDPercent = (fAuxMaxDD - afEquity(nIndex)) / fAuxMaxDD

            ' Using <= means that among equal maxima the latest date wins.
            If fMaxDDPercent <= fDDPercent Then
                fMaxDDPercent = fDDPercent
                dFinalMDDDate = adDates(nIndex)
            End If

            If fEOYMaxDD < fDDPercent Then
                fEOYMaxDD = fDDPercent
            End If
        Next nIndex

        oStat.dblMaxDrawDownDollar = dblMaxDD
        oStat.fMaxDrawDownPercent = fMaxDDPercent
        oStat.dMaxDrawDownDate = dFinalMDDDate

        If nNumYears > 0 Then
            oStat.fAvgYearlyDrawdownPercent = fEOYDDNetChange / nNumYears
        End If

        If nNumYears > 0 Then
            oStat.fAvgYealryROI = fEOYEquityNetChange / nNumYears
        End If

        If fMaxDDPercent > 0 Then
            ' Calmar ratio is the average yearly return over the maximum drawdown fraction. For
            ' example, yearly returns 0.10 and 0.20 average 0.15, and with a 0.25 maximum drawdown
            ' the ratio is 0.6.
            oStat.fCalmarRatio = oStat.fAvgYealryROI / fMaxDDPercent
        End If
    End Sub

    ''' <summary>
    ''' Computes min, max and average position size, in shares and in dollars, over the closed
    ''' trades in aoTrades plus the trades held in moAllTrades. All sizes are taken as absolute
    ''' values.
    ''' </summary>
    Private Sub CalculateSizes(ByVal aoTrades() As CTradeInfo, ByVal oEquity As CEquityRunDetails, ByRef oStat As CEquityStatistics)
        Dim dblMaxSizeShares As Double
        Dim dblMaxSizeDollar As Double
        Dim dblMinSizeShares As Double
        Dim dblMinSizeDollar As Double
        Dim dblSumSizeShares As Double
        Dim dblSumSizeDollar As Double
        Dim nIndexAux As Integer
        Dim oTrade As CTradeInfo
        Dim bFirst As Boolean

        If aoTrades IsNot Nothing Then
            If aoTrades.Length > 0 Then
                ' The minimum is seeded from the first closed trade. When aoTrades is empty,
                ' bFirst stays False and the first trade in moAllTrades seeds it instead.
                dblMinSizeShares = Math.Abs(aoTrades(0).dblTotalShares)
                dblMinSizeDollar = Math.Abs(aoTrades(0).dblTotalInvest)
                bFirst = True

                For nIndexAux = 0 To aoTrades.Length - 1
                    dblSumSizeShares = dblSumSizeShares + Math.Abs(aoTrades(nIndexAux).dblTotalShares)
                    dblSumSizeDollar = dblSumSizeDollar + Math.Abs(aoTrades(nIndexAux).dblTotalInvest)
                    ' The maximum starts at 0, so the first trade always raises it. Its minimum
                    ' was already seeded, so the ElseIf can skip the minimum check for it.
                    If dblMaxSizeShares < Math.Abs(aoTrades(nIndexAux).dblTotalShares) Then
                        dblMaxSizeShares = Math.Abs(aoTrades(nIndexAux).dblTotalShares)
                    ElseIf dblMinSizeShares > Math.Abs(aoTrades(nIndexAux).dblTotalShares) Then
                        dblMinSizeShares = Math.Abs(aoTrades(nIndexAux).dblTotalShares)
                    End If
                    If dblMaxSizeDollar < Math.Abs(aoTrades(nIndexAux).dblTotalInvest) Then
                        dblMaxSizeDollar = Math.Abs(aoTrades(nIndexAux).dblTotalInvest)
                    ElseIf dblMinSizeDollar > Math.Abs(aoTrades(nIndexAux).dblTotalInvest) Then
                        dblMinSizeDollar = Math.Abs(aoTrades(nIndexAux).dblTotalInvest)
                    End If
                Next nIndexAux
            End If
        End If

        If moAllTrades.Count > 0 Then
            For Each oTrade In moAllTrades.Values
                If Not bFirst Then
                    dblMinSizeShares = Math.Abs(oTrade.dblTotalShares)
                    dblMinSizeDollar = Math.Abs(oTrade.dblTotalInvest)
                    bFirst = True
                End If
                dblSumSizeShares = dblSumSizeShares + Math.Abs(oTrade.dblTotalShares)
                dblSumSizeDollar = dblSumSizeDollar + Math.Abs(oTrade.dblTotalInvest)
                If dblMaxSizeShares < Math.Abs(oTrade.dblTotalShares) Then
                    dblMaxSizeShares = Math.Abs(oTrade.dblTotalShares)
                ElseIf dblMinSizeShares > Math.Abs(oTrade.dblTotalShares) Then
                    dblMinSizeShares = Math.Abs(oTrade.dblTotalShares)
                End If
                If dblMaxSizeDollar < Math.Abs(oTrade.dblTotalInvest) Then
                    dblMaxSizeDollar = Math.Abs(oTrade.dblTotalInvest)
                ElseIf dblMinSizeDollar > Math.Abs(oTrade.dblTotalInvest) Then
                    dblMinSizeDollar = Math.Abs(oTrade.dblTotalInvest)
                End If
            Next
        End If

        With oStat
            .dblMinSizeShares = dblMinSizeShares
            .dblMaxSizeShares = dblMaxSizeShares
            ' The averages divide by the run's count of positions opened rather than by the number
            ' of trades summed.
            If oEquity.nNumPositionsOpened <> 0 Then
                .dblAvgSizeShares = dblSumSizeShares / oEquity.nNumPositionsOpened
                .dblAvgSizeDollar = dblSumSizeDollar / oEquity.nNumPositionsOpened
            End If
            .dblMinSizeDollar = dblMinSizeDollar
            .dblMaxSizeDollar = dblMaxSizeDollar
        End With
    End Sub

    ''' <summary>
    ''' Returns the average per-trade return divided by its sample standard deviation. It uses the
    ''' same deviation as CalculateStandardDeviation but divides by nNumberOfTrades - 1, and it does
    ''' not skip zero-investment trades.
    ''' </summary>
    Private Function CalculateSharpRatio(ByVal aoTrades() As CTradeInfo, ByRef oStat As CEquityStatistics) As Double
        Dim dblStandardDev As Double
        Dim dblSumQuadError As Double
        Dim nIndexAux As Integer
        Dim dblSharpRatio As Double

        If aoTrades Is Nothing OrElse aoTrades.Length = 0 Then
            Return 0
        End If

        For nIndexAux = 0 To aoTrades.Length - 1
            dblSumQuadError = dblSumQuadError + Math.Pow((aoTrades(nIndexAux).dblNetProfit / aoTrades(nIndexAux).dblTotalInvest - oStat.fAvgGainPercent), 2)
        Next nIndexAux

        ' With one trade or fewer the deviation stays 0, and the ratio is returned as 0.
        If oStat.nNumberOfTrades > 1 Then
            dblStandardDev = Math.Sqrt(dblSumQuadError / (oStat.nNumberOfTrades - 1))
        End If

        If dblStandardDev <> 0 AndAlso Not Double.IsNaN(dblStandardDev) Then
            dblSharpRatio = (oStat.fAvgGainPercent) / dblStandardDev
        End If

        Return (dblSharpRatio)
    End Function

    ''' <summary>
    ''' Averages the percent-invested samples and converts them to a fraction. For example, 50 and
    ''' 70 give 25 + 35 = 60, and 60 / 100 = 0.6. An empty array gives 0.
    ''' </summary>
    Private Function CalculateAvgInvestedPercent(ByVal oEquity As CEquityRunDetails) As Single
        Dim fSum As Single
        Dim nIndex As Integer

        For nIndex = 0 To oEquity.afPercentInvested.Length - 1
            ' Each sample is divided by the count before it is added, rather than dividing the
            ' total once.
            fSum = fSum + oEquity.afPercentInvested(nIndex) / oEquity.afPercentInvested.Length
        Next nIndex

        Return fSum / 100
    End Function

    ''' <summary>
    ''' Builds one entry table per simulation method, named after the method. aoBestEquity must be
    ''' indexed in parallel with mcolMethods.
    ''' </summary>
    Private Function CreateTempDataSet(ByVal aoBestEquity() As CEquityRunDetails) As DataSet
        Dim nIndex As Integer
        Dim oDataSet As New DataSet
        Dim oTable As DataTable

        For nIndex = 0 To mcolMethods.Count - 1
            oTable = New DataTable(mcolMethods.Item(nIndex).Name)
            oDataSet.Tables.Add(oTable)
            CreateTable(oTable)
            InitTable(aoBestEquity(nIndex), oTable)
        Next nIndex

        Return oDataSet
    End Function

#Region "Aux Table Functions"

    ''' <summary>
    ''' Copies every logged entry of the run into the table, using the entry's array index as the
    ''' primary-key ID. A run with no entries leaves the table empty.
    ''' </summary>
    Private Sub InitTable(ByVal oEquity As CEquityRunDetails, ByRef oTable As DataTable)
        Dim tEntry As CEntryDetails
        Dim nIndex As Integer
        Dim oRow As DataRow

        'get entries
        If oEquity.aoEntryDetails Is Nothing Then
            Exit Sub
        End If
        If oEquity.aoEntryDetails.Length = 0 Then
            Exit Sub
        End If

        For nIndex = 0 To oEquity.aoEntryDetails.Length - 1
            'set entry
            tEntry = oEquity.aoEntryDetails(nIndex)
            oRow = oTable.NewRow
            oRow("ID") = nIndex
            oRow("EntryDate") = tEntry.TransDate
            oRow("EntryPrice") = tEntry.EntryPrice
            oRow("Symbol") = tEntry.Symbol
            oRow("Country") = tEntry.Country
            oRow("Exchange") = tEntry.Exchange
            oRow("SymbolType") = tEntry.SymbolType
            oRow("Action") = tEntry.Action
            oRow("Long") = tEntry.IsLong
            oRow("Shares") = tEntry.Shares
            oRow("Investment") = tEntry.Investment
            oRow("TransAmount") = tEntry.TransAmount
            oRow("Commissions") = tEntry.Commissions
            oRow("Profit") = tEntry.Profit
            oRow("CurrentCash") = tEntry.CurrentCash
            oRow("CurrentEquity") = tEntry.CurrentEquity
            oRow("OpenPositions") = tEntry.OpenPositions
            oRow("BuyingPower") = tEntry.CurrentBP
            oRow("Margin") = tEntry.Margin
            oRow("NetProfit") = tEntry.NetProfit

            oTable.Rows.Add(oRow)
            tEntry = Nothing
        Next nIndex
    End Sub

    ''' <summary>
    ''' Defines the entry-table schema used by InitTable. ID is the primary key, so duplicate IDs
    ''' are rejected when rows are added.
    ''' </summary>
    Private Sub CreateTable(ByRef oTable As DataTable)
        oTable.Columns.Add("ID", GetType(Integer))
        oTable.Columns.Add("EntryDate", GetType(Date))
        oTable.Columns.Add("EntryPrice", GetType(Single))
        oTable.Columns.Add("Symbol", GetType(String))
        oTable.Columns.Add("Country", GetType(String))
        oTable.Columns.Add("Exchange", GetType(String))
        oTable.Columns.Add("SymbolType", GetType(Integer))
        oTable.Columns.Add("Action", GetType(String))
        oTable.Columns.Add("Long", GetType(Boolean))
        oTable.Columns.Add("Shares", GetType(Integer))
        oTable.Columns.Add("Investment", GetType(Double))
        oTable.Columns.Add("TransAmount", GetType(Double))
        oTable.Columns.Add("Commissions", GetType(Single))
        oTable.Columns.Add("Profit", GetType(Double))
        oTable.Columns.Add("NetProfit", GetType(Double))
        oTable.Columns.Add("CurrentCash", GetType(Double))
        oTable.Columns.Add("CurrentEquity", GetType(Double))
        oTable.Columns.Add("OpenPositions", GetType(Integer))
        oTable.Columns.Add("BuyingPower", GetType(Double))
        oTable.Columns.Add("Margin", GetType(Double))
        oTable.PrimaryKey = New DataColumn() {oTable.Columns("ID")}
    End Sub

#End Region

#Region "Saving In ReportData"

    ' Helper procedures for saving equity run results
    Private Sub ClearEquityResults(ByVal aoCalc() As CCalculationsBase)
        Dim sSql As String
        Dim nIndex As Integer

        sSql = "Delete From [Simulation_Results]"
        moDBResults.Execute(sSql)

        For nIndex = 0 To mcolMethods.Count - 1
            'Clear previous results
            aoCalc(nIndex).SetArrayDateData(CCalculationsBase.EQUITY, Nothing)
            aoCalc(nIndex).SetArraySingleData(CCalculationsBase.COMPARATIVE, Nothing)
            aoCalc(nIndex).SetArraySingleData(CCalculationsBase.CALCULATION, Nothing)
            aoCalc(nIndex).BooleanValue(CCalculationsBase.ISCALCULATED) = False
        Next nIndex
    End Sub

    ''' <summary>
    ''' Adds one Simulation_Results row per method, with the method name plus the serialized equity
    ''' run and statistics. aoBestEquity and aoStats are indexed in parallel with mcolMethods.
    ''' </summary>
    Private Sub SaveEquityResults(ByVal aoBestEquity() As CEquityRunDetails, ByVal aoStats() As CEquityStatistics)
        Dim oRecordset As Recordset
        Dim nIndex As Integer
        Dim oMethod As CSimulationMethodBase
        Dim sSql As String

        'Save the best results
        sSql = "Select * From [Simulation_Results]"
        oRecordset = moDBResults.OpenRecordset(sSql, RecordsetTypeEnum.dbOpenDynaset)

        For nIndex = 0 To mcolMethods.Count - 1
            oMethod = mcolMethods(nIndex)
            ' Copy calc results, so this calc is available later
            oRecordset.AddNew()
            oRecordset.Fields("Name").Value = oMethod.Name
            EquityResultToBinary(aoBestEquity(nIndex), oRecordset.Fields("EquityResult"))
            EquityStatsToBinary(aoStats(nIndex), oRecordset.Fields("Stats"))
            ' Each AddNew must be followed by Update before the next AddNew, otherwise the pending
            ' record is lost.
            oRecordset.Update()
        Next nIndex

        oRecordset.Close()
    End Sub

    ''' <summary>
    ''' Serializes the run into memory through its own ToBinary, then streams the bytes into the DAO
    ''' field. Closing the writer afterwards also closes the memory stream.
    ''' </summary>
    Private Sub EquityResultToBinary(ByVal oEquityResult As CEquityRunDetails, ByVal oField As Field)
        Dim oMemStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMemStream)

        oEquityResult.ToBinary(oWriter)
        AppendBinaryData(oMemStream, oField)
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' This is the same pattern as EquityResultToBinary, applied to the statistics object.
    ''' </summary>
    Private Sub EquityStatsToBinary(ByVal oEquityStats As CEquityStatistics, ByVal oField As Field)
        Dim oMemStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMemStream)

        oEquityStats.ToBinary(oWriter)
        AppendBinaryData(oMemStream, oField)
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' Reads a whole binary field back in one GetChunk of FieldSize bytes and wraps the bytes in a
    ''' reader positioned at the start. A null or empty field returns Nothing, meaning the
    ''' calculation was never saved.
    ''' </summary>
    <CLSCompliant(False)>
    Public Shared Function ReadBinaryData(ByVal oField As Field) As BinaryReader
        Dim oStream As MemoryStream
        Dim daoChunk As Byte()
        Dim lLength As Integer
        Dim sExceptionInfo As String = String.Empty

        Try
            'if the calculation has not been run, there is no data
            If IsDBNull(oField.Value) Or oField.Value Is Nothing Then
                Return Nothing
            End If
            lLength = oField.FieldSize
            daoChunk = CType(oField.GetChunk(0, lLength), Byte())
            oStream = New MemoryStream(daoChunk)
            Return New BinaryReader(oStream)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExceptionInfo, False)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Rewinds the stream and appends its contents to the field in CHUNK_SIZE pieces. For example,
    ''' a stream two chunks plus 10 bytes long is written as two full chunks and then a 10-byte
    ''' chunk.
    ''' </summary>
    <CLSCompliant(False)>
    Public Shared Sub AppendBinaryData(ByVal oStream As MemoryStream, ByVal oField As Field)
        Dim lLength As Integer
        Dim daoChunk As Byte()
        Dim sExceptionInfo As String = String.Empty

        Try
            lLength = CHUNK_SIZE
            oStream.Position = 0
            Do While oStream.Position < oStream.Length
                'handle last - current - block of data
                If oStream.Position + lLength > oStream.Length Then
                    ' Shrinks only the final read to the bytes remaining, so no padding bytes are
                    ' appended.
                    lLength = CInt(oStream.Length - oStream.Position)
                End If
                ReDim daoChunk(lLength - 1)
                oStream.Read(daoChunk, 0, lLength)
                oField.AppendChunk(daoChunk)
            Loop
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Records one transaction as a new entry in the run's log. It snapshots the run's current
    ''' cash, equity and open-position count at the time of the call. nLogRecord is the next free
    ''' slot and is advanced by one.
    ''' </summary>
    Private Sub SaveEquityDetails(ByVal dDate As Date, ByVal nTradeID As Integer, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oTradeOnSymbolX As CSymbolX, ByVal sStrategy As String, ByVal dEntryDate As Date, ByVal dDisplayEntryDate As Date, ByVal sAction As String, ByVal bLong As Boolean, ByVal dShares As Double, ByVal dPrice As Single, ByVal dLastStockPrice As Single,
                                  ByVal dExchangeRate As Double, ByVal dPriceFactor As Double, ByVal dMargin As Double, ByVal dInvestment As Double, ByVal dTransaction As Double, ByVal dCommissions As Double, ByVal dProfit As Double, ByVal dNetProfit As Double, ByVal dCurrentValue As Double, ByRef nLogRecord As Integer, ByRef oEquityDetails As CEquityRunDetails)
        Dim tEntry As New CEntryDetails

        tEntry.nTradeID = nTradeID
        tEntry.TransDate = dDate
        tEntry.Symbol = sSymbol
        tEntry.Country = sCountry
        tEntry.Exchange = sExchange
        tEntry.SymbolType = nSymbolType
        If oTradeOnSymbolX IsNot Nothing Then
            tEntry.oTradeOnSymbolX = oTradeOnSymbolX.Clone
            ' For option trades on another instrument, the quantity is converted to contracts by
            ' dividing by 100 and truncating toward zero. For example, 250 becomes 2 and -250
            ' becomes -2.
            If oTradeOnSymbolX.nSymbolType = enuSymbolType.enuSymbolTypeOption Then
                dShares = Fix(dShares / 100)
            End If
        End If
        tEntry.sStrategy = sStrategy
        tEntry.EntryDate = dEntryDate
        ' An unset display date (the Date default) falls back to the real entry date.
        If dDisplayEntryDate = Nothing Then
            tEntry.DisplayEntryDate = dEntryDate
        Else
            tEntry.DisplayEntryDate = dDisplayEntryDate
        End If
        tEntry.Action = sAction
        tEntry.IsLong = bLong
        tEntry.Shares = dShares
        tEntry.EntryPrice = dPrice
        tEntry.LastStockPrice = dLastStockPrice
        tEntry.ExchangeRate = dExchangeRate
        tEntry.PriceFactor = dPriceFactor
        tEntry.Margin = dMargin
        tEntry.Investment = dInvestment
        tEntry.TransAmount = dTransaction
        tEntry.Commissions = dCommissions
        tEntry.Profit = dProfit
        tEntry.NetProfit = dNetProfit
        tEntry.CurrentCash = oEquityDetails.dCurrentCash
        tEntry.CurrentEquity = oEquityDetails.dCurrentEquity
        tEntry.CurrentValue = dCurrentValue
        tEntry.OpenPositions = oEquityDetails.nNumOpenPositions
        ' Grows the log in steps of LOG_INC_SIZE slots past the current record, so most calls
        ' avoid a reallocation. aoEntryDetails must already exist.
        If nLogRecord >= oEquityDetails.aoEntryDetails.Length Then
            ReDim Preserve oEquityDetails.aoEntryDetails(nLogRecord + LOG_INC_SIZE)
        End If
        oEquityDetails.aoEntryDetails(nLogRecord) = tEntry
        nLogRecord = nLogRecord + 1
    End Sub

    ''' <summary>
    ''' Removes an entry from both the by-symbol and by-date indexes. dEntryDate must be a key in
    ''' colEntriesByDate, because the SortedList indexer throws when the key is missing.
    ''' </summary>
    Private Sub RemoveEntry(ByVal colEntriesBySymbol As SortedList(Of String, CEntryDetails), ByVal colEntriesByDate As SortedList(Of Date, SortedList(Of String, CEntryDetails)), ByVal sKey As String, ByVal dEntryDate As Date)
        Dim colEntriesBySymbolAux As SortedList(Of String, CEntryDetails)

        colEntriesBySymbol.Remove(sKey)
        colEntriesBySymbolAux = colEntriesByDate(dEntryDate)
        colEntriesBySymbolAux.Remove(sKey)
        'if no more entries on the list, remove the list from the key
        If colEntriesBySymbolAux.Count = 0 Then
            colEntriesByDate.Remove(dEntryDate)
        End If
    End Sub

#End Region

End Class
