' Builds the inputs for an equity simulation and runs it. CreateDates lays out the trading-date
' axis. InitializeOrders gathers simulation orders in one of two ways: from an account portfolio
' (FilterPortfolioOrders, then CreateTradesByID), or from strategy results for one symbol or for
' configured strategy/list pairs (LoadStrategyOrders, which calls GetEquityOrders). Orders travel
' as CEquityOrder arrays together with a SortedList that groups them by trade ID. ReuseExistingRun
' compares new parameters with cached last-run fields and maoEquityOrders, allowing reuse only
' when every input that shaped those orders is unchanged. RunEquitySimulation drives the recursive
' grid search in OptimizeMulti for each enabled, authorized method and writes the best results
' into the calculation objects.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.Configuration

Partial Public Class CEquity
    Implements IDisposable

#Region "Local Variables"

    'Variables that track the last run state - used to reset current run state to prior state if needed
    'need to save this way so we don't alter current state

#End Region

#Region "Run Engine"

	''' <summary>
	''' Returns one Date per trade bar from dBeginDate to dEndDate inclusive, after passing both
	''' ends through MakeTradeDate. The array is sized from NumTradeBarsBetween + 1 and filled by
	''' stepping NextTradeDate, so the loop relies on NextTradeDate reaching dEndDate in exactly
	''' that many steps. For example, with daily bars Monday to Wednesday, if NumTradeBarsBetween
	''' gives 2, three slots hold Monday, Tuesday and Wednesday.
	''' </summary>
	Private Function CreateDates(ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal oTradePeriod As INSTradePeriodPC) As Date()

		goProcess.ProcessMajor = TL("Creating date range for equity simulation.")
        dBeginDate = oTradePeriod.MakeTradeDate(dBeginDate)
        dEndDate = oTradePeriod.MakeTradeDate(dEndDate)

		Dim lCurDay As Integer
        Dim nNumDays As Integer = oTradePeriod.NumTradeBarsBetween(dBeginDate, dEndDate) + 1
        Dim adDates(nNumDays - 1) As Date
		Dim dCurDate As Date

		dCurDate = dBeginDate
		' Index 0 always holds the begin date, even when begin equals end; the loop then starts
		' writing at index 1.
		adDates(lCurDay) = dCurDate
		lCurDay = 1

		' The test uses <, so the loop stops at the first stepped date on or past dEndDate, and
		' that date is stored before the test ends the loop.
		While dCurDate < dEndDate
			dCurDate = oTradePeriod.NextTradeDate(dCurDate)
			adDates(lCurDay) = dCurDate
			lCurDay += 1
		End While

		goProcess.ProcessMajor = TL("Done.")

		Return adDates

	End Function


    '**************************************************************************
    'Purpose: this routine checks the current parameters and tells you if the original parameters
    '         are older and you can re-use the existing orders
    '
    '
    '**************************************************************************
    Private Function ReuseExistingRun(ByVal oParameters As CEquityParameters, ByVal dMinDate As Date, ByVal dMaxDate As Date, ByRef dOptimalF As Double) As Boolean
        ' Unset cached strings become empty strings so that the StrComp tests below compare
        ' against an empty string rather than Nothing.
        If msLastStrategy Is Nothing Then
            msLastStrategy = ""
        End If
        If msLastSymbol Is Nothing Then
            msLastSymbol = ""
        End If
        If msLastAccount Is Nothing Then
            msLastAccount = ""
        End If
        If msLastList Is Nothing Then
            msLastList = ""
        End If

        ' Every Exit Function here returns the Boolean default False, meaning the cached orders
        ' cannot be reused. The advisor filter flag must match, and its threshold matters only
        ' when the cached filter was on.
        If (mbAdvisorFilter.CompareTo(oParameters.bAdvisorFilter) <> 0) Then
            Exit Function
        End If
        If (((mbAdvisorFilter = True) And (mfAdvisorFilter.CompareTo(oParameters.fAdvisorFilter) <> 0))) Then
            Exit Function
        End If
        If (mbLastReUseIntradayMoney <> oParameters.bReuseIntradayMoney) Then
            Exit Function
        End If

        ' Reuse also needs a non-empty cached order array, identical min and max dates and the
        ' same trade source. If the dates differ, control falls out of the nested Ifs and the
        ' result stays False.
        If (maoEquityOrders IsNot Nothing) Then
            If (maoEquityOrders.Length > 0) Then
                If ((mdLastMinDate.CompareTo(dMinDate) = 0) And (mdLastMaxDate.CompareTo(dMaxDate) = 0)) Then
                    If (mnLastTradeSource.CompareTo(oParameters.nTradeSource) = 0) Then
                        ' Each source compares only the inputs that shaped its orders,
                        ' case-insensitively through CompareMethod.Text: the account for a
                        ' portfolio, or strategy, periodicity and compression plus the symbol or
                        ' the list name. On a match the cached optimal f is returned through
                        ' dOptimalF.
                        Select Case oParameters.nTradeSource
                            Case enuSymbolSource.enuPortfolio
                                If (StrComp(msLastAccount, oParameters.sAccount, CompareMethod.Text) <> 0) Then
                                    Exit Function
                                Else
                                    'Set parameter for use outside the function
                                    dOptimalF = mdLastOptimalF
                                    Return True
                                End If

                            Case enuSymbolSource.enuSymbol
                                If Not ((StrComp(msLastSymbol, oParameters.sSymbol, CompareMethod.Text) = 0) And (StrComp(msLastStrategy, oParameters.sStrategy, CompareMethod.Text) = 0) _
                                    And (mnLastPeriodicity.CompareTo(oParameters.nPeriodicity) = 0) And (mnLastCompression.CompareTo(oParameters.nCompression) = 0)) Then
                                    Exit Function
                                Else
                                    'Set parameter for use outside the function
                                    dOptimalF = mdLastOptimalF
                                    Return True
                                End If

                            Case enuSymbolSource.enuSymbolList
                                If Not ((StrComp(msLastList, oParameters.sList, CompareMethod.Text) = 0) And (StrComp(msLastStrategy, oParameters.sStrategy, CompareMethod.Text) = 0) _
                                    And (mnLastPeriodicity.CompareTo(oParameters.nPeriodicity) = 0) And (mnLastCompression.CompareTo(oParameters.nCompression) = 0)) Then
                                    Exit Function
                                Else
                                    'Set parameter for use outside the function
                                    dOptimalF = mdLastOptimalF
                                    Return True
                                End If
                            ' Any other trade source leaves the result False and dOptimalF
                            ' untouched.
                            Case Else
                                'Don't set parameter in this case as it will never be set
                        End Select
                    Else
                        Exit Function
                    End If
                End If
            End If
        End If
    End Function

    '**************************************************************************
    'Purpose: this creates all the equity simulation orders
    '         for account - filters from the portfolio
    '         for selected strategy/list/symbol
    '         If strategy is empty then just grab orders for all strategies
    '
    '**************************************************************************
    Private Function InitializeOrders(ByVal oSignalWatch As IOTSignalWatch, ByVal oParameters As CEquityParameters, ByVal dMinDate As Date, ByVal dMaxDate As Date, ByRef aoEquityOrders() As CEquityOrder, ByRef colTradesByTradeID As SortedList(Of Integer, CEquityOrder()), ByRef dOptimalF As Double) As Boolean

        Dim aoOrderData() As COrderData = Nothing
        Dim aoAllEquityOrders() As CEquityOrder = Nothing
        Dim bSuccess As Boolean = False
        Dim i As Integer
        Dim nNumStrategies As Integer
        Dim asStrategy() As String
        Dim asList() As String
        Dim sSymbol As String = Nothing

        goProcess.ProcessMajor = TL("Initializing equity simulation orders.")

        ' Both outputs are reset first, so an unrecognized trade source returns False with no
        ' orders and an empty trade map.
        aoEquityOrders = Nothing
        colTradesByTradeID = New SortedList(Of Integer, CEquityOrder())

        'This function processes the data differently depending on the TradeSource
        '   For Account - load entire portfolio and then filter based on command dates
        '   For List/Strategy/Symbol - use the original routine that calcs combined Optimal f for all symbols
        '       and creates pseudo equity curve for them.

        Select Case oParameters.nTradeSource
            Case enuSymbolSource.enuPortfolio
                ' Portfolio orders arrive as equity orders and are narrowed to the date range and
                ' advisor level; CreateTradesByID then builds the trade map by grouping on symbol.
                ' dOptimalF is not set on this path.
                Call oSignalWatch.GetSimulationOrdersFromPortfolio(oParameters.sAccount, aoAllEquityOrders)
                bSuccess = FilterPortfolioOrders(oParameters, dMinDate, dMaxDate, aoAllEquityOrders, aoEquityOrders)
                ' FilterPortfolioOrders leaves the array Nothing when the portfolio returned no
                ' orders, and in that case the map stays empty.
                If aoEquityOrders IsNot Nothing Then
                    colTradesByTradeID = CreateTradesByID(aoEquityOrders)
                End If


            Case enuSymbolSource.enuSymbol
                ' For a single symbol, one LoadStrategyOrders call fills aoEquityOrders, the trade
                ' map and dOptimalF; the orders are then sorted by the requested sort order.
                bSuccess = LoadStrategyOrders(oParameters, oParameters.sStrategy, oParameters.sSymbol, _
                 dMinDate, dMaxDate, aoEquityOrders, colTradesByTradeID, dOptimalF, String.Empty)

                SortEquityOrders(aoEquityOrders, oParameters.atSortOrder, oParameters.bReuseIntradayMoney)


            Case enuSymbolSource.enuSymbolList
                goProcess.ProcessMajor = TL("Loading equity simulation orders.")

                ' CInt of a missing setting yields 0, so without the PortfolioSim-NumStrategies
                ' key the run falls back to the single strategy/list pair in the parameters. With
                ' N greater than 0, the keys PortfolioSim-Strategy_0 to _N-1 and
                ' PortfolioSim-List_0 to _N-1 supply the pairs.
                nNumStrategies = CInt(ConfigurationManager.AppSettings.Item("PortfolioSim-NumStrategies"))
                If (nNumStrategies > 0) Then
                    ReDim asStrategy(0 To (nNumStrategies - 1))
                    ReDim asList(0 To (nNumStrategies - 1))

                    For i = 0 To (nNumStrategies - 1)
                        asStrategy(i) = ConfigurationManager.AppSettings.Item("PortfolioSim-Strategy_" & i)
                        asList(i) = ConfigurationManager.AppSettings.Item("PortfolioSim-List_" & i)
                    Next i
                Else
                    ReDim asStrategy(0)
                    ReDim asList(0)
                    asStrategy(0) = oParameters.sStrategy
                    asList(0) = oParameters.sList
                End If

                ' Cleared so that the loop below appends into an empty array, with each
                ' LoadStrategyOrders call extending it.
                aoEquityOrders = Nothing

                For i = 0 To asStrategy.Length - 1
                    ' The temporary _SimulationSymbols table holds the list's symbols for one load
                    ' and is dropped before the next pair. sSymbol is passed as Nothing for every
                    ' pair.
                    Call oSignalWatch.CreateListSymbolsTable("_SimulationSymbols", asList(i), oParameters.nPeriodicity, oParameters.nCompression)
                    ' Success is OR-ed, so a single pair with trades makes the whole load succeed.
                    ' All pairs share one trade map, and dOptimalF is overwritten by each pair
                    ' that has trades, leaving the value from the last such pair.
                    bSuccess = bSuccess Or LoadStrategyOrders(oParameters, asStrategy(i), sSymbol, dMinDate, dMaxDate, aoEquityOrders, colTradesByTradeID, dOptimalF, asList(i))
                    Call oSignalWatch.DeleteListSymbolsTable("_SimulationSymbols")
                Next i

                ' Sorting happens once, after the orders from all pairs have been merged.
                SortEquityOrders(aoEquityOrders, oParameters.atSortOrder, oParameters.bReuseIntradayMoney)

        End Select

        goProcess.ProcessMajor = TL("Done.")

        Return bSuccess

    End Function

    '**************************************************************************
    'Purpose: this loads the equity orders for a given strategy and symbol from
    '         all enabled lists. If symbol is empty then just grab orders for all symbols
    '         for the given strategy
    '
    '
    '**************************************************************************
    Private Function LoadStrategyOrders(ByVal oParameters As CEquityParameters, ByVal sStrategy As String, ByVal sSymbol As String, _
     ByVal dMinDate As Date, ByVal dMaxDate As Date, ByRef aoAllEquityOrders() As CEquityOrder, ByVal colTradesByTradeID As SortedList(Of Integer, CEquityOrder()), ByRef dOptimalF As Double, ByVal sListName As String) As Boolean

        Dim aoEquityOrders() As CEquityOrder = Nothing
        Dim bSuccess As Boolean
        Dim lNumTradeSteps As Integer
        Dim sPrimarySymbol As String = String.Empty
        Dim oOrders As COrders

        ' A new COrders over moDBResults is loaded for this strategy at the requested periodicity
        ' and compression. It is disposed below whether or not trades were found.
        oOrders = New COrders(moDBResults)
        oOrders.InitializeDB(sStrategy, sPrimarySymbol)
        oOrders.LoadOrders(oParameters.nPeriodicity, oParameters.nCompression)

        ' Optimal f and the equity orders are computed only when at least one long or short trade
        ' passes the advisor filter within the range; otherwise dOptimalF and the arrays keep
        ' their prior values. CInt rounds the advisor threshold to the nearest integer, so 2.5
        ' becomes 2 under banker's rounding.
        bSuccess = (oOrders.NumberofTrades(sSymbol, dMinDate, dMaxDate, enuTradeTypes.enuBoth, oParameters.bAdvisorFilter, CInt(oParameters.fAdvisorFilter)) > 0)
        If (bSuccess) Then
            'Alpha needs to be calculated on all trades that would complete
            'set of trades within selected date range.
            dOptimalF = oOrders.OptimalAlpha(sSymbol, dMinDate, dMaxDate, enuTradeTypes.enuBoth)

            'Get the equity order data for the strategy/symbol/list
            aoEquityOrders = GetEquityOrders(oOrders, sSymbol, oParameters.bAdvisorFilter, CInt(oParameters.fAdvisorFilter), dMinDate, dMaxDate, sStrategy, colTradesByTradeID)

            ' The first load adopts the new array as is, while later loads grow the combined array
            ' and copy the new orders after the existing ones. For example, with 5 existing and 3
            ' new, lNumTradeSteps is 6, the array is resized to 8 and the new orders land at
            ' indexes 5 to 7.
            If aoAllEquityOrders Is Nothing Then
                aoAllEquityOrders = aoEquityOrders
            Else
                If aoEquityOrders Is Nothing OrElse aoEquityOrders.Length < 0 Then
                    'Nothing to add - just keep going
                Else
                    lNumTradeSteps = aoAllEquityOrders.Length + 1
                    ReDim Preserve aoAllEquityOrders(0 To aoAllEquityOrders.Length + aoEquityOrders.Length - 1)
                    Array.Copy(aoEquityOrders, 0, aoAllEquityOrders, lNumTradeSteps - 1, aoEquityOrders.Length)
                End If
            End If
        End If

        oOrders.Dispose()
        oOrders = Nothing
        'clean up to save memory

        If bSuccess = False OrElse aoEquityOrders Is Nothing Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies into aoEquityOrders, in their original order, the portfolio orders dated within
    ''' dMinDate to dMaxDate inclusive. When the advisor filter is on, it drops orders whose nADV is
    ''' below fAdvisorFilter. Returns True only if at least one order survives.
    ''' </summary>
    Private Function FilterPortfolioOrders(ByVal oParameters As CEquityParameters, _
     ByVal dMinDate As Date, ByVal dMaxDate As Date, ByVal aoPortfolioOrders() As CEquityOrder, _
     ByRef aoEquityOrders() As CEquityOrder) As Boolean

        Dim i As Integer
        Dim lNumTrades As Integer

    ' With no input orders the function returns False and leaves aoEquityOrders as the caller
    ' passed it.
    If aoPortfolioOrders Is Nothing OrElse aoPortfolioOrders.Length = 0 Then
      Exit Function
    End If

    ' Sized for the worst case of keeping every order, then trimmed after the loop.
    ReDim aoEquityOrders(0 To aoPortfolioOrders.Length - 1)

        For i = 0 To aoPortfolioOrders.Length - 1
            If ((aoPortfolioOrders(i).dDate >= dMinDate) And (aoPortfolioOrders(i).dDate <= dMaxDate)) Then
                If (oParameters.bAdvisorFilter = True) Then
                    If (aoPortfolioOrders(i).nADV < oParameters.fAdvisorFilter) Then
                        Continue For
                    End If
                End If
                aoEquityOrders(lNumTrades) = aoPortfolioOrders(i)
                lNumTrades += 1
            End If
        Next i

        If (aoEquityOrders.Length <> lNumTrades) Then
            ' Trims to the kept count; for example, 10 orders with 4 kept shrink to 4. When
            ' nothing is kept, this produces an empty array with bounds 0 To -1, not Nothing.
            ReDim Preserve aoEquityOrders(0 To lNumTrades - 1)
        End If

        Return (lNumTrades > 0)

    End Function

    '**************************************************************************
    'Purpose: this routine gets the equity order data from a list
    '
    'Assumptions: passed in orderData is sorted from beginning of time -> end
    '
    '**************************************************************************
    Private Function GetEquityOrders(ByVal oOrders As COrders, ByVal sSymbol As String, ByVal bAdvisorFilter As Boolean, ByVal nAdvisorLevel As Integer, _
     ByVal dMinDate As Date, ByVal dMaxDate As Date, ByVal sStrategy As String, ByVal colTradesByTradeID As SortedList(Of Integer, CEquityOrder())) As CEquityOrder()
        ' A Static local in an instance method lives as long as the object. Trade IDs therefore
        ' keep rising across calls, so orders from several strategy/list loads into the same
        ' colTradesByTradeID never share an ID.
        Static miTradeID As Integer
        Dim aaoEquityOrders() As CEquityOrder = Nothing
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim lCurLegPosition As Integer
        Dim anLegIDs() As Integer = Nothing
        Dim adLegLastOrder() As Double = Nothing
        Dim aoOrderData() As COrderData = Nothing
        Dim aoOrders() As CEquityOrder = Nothing
        Dim lMaxOrders As Integer

        'Get order records filtered down
        aoOrderData = oOrders.FilterOrderData(sSymbol, dMinDate, dMaxDate, enuTradeTypes.enuBoth, bAdvisorFilter, nAdvisorLevel)

        If Not (aoOrderData Is Nothing) Then
            If (aoOrderData.Length > 0) Then

                'calc total orders in data set
                'for highlight funds are used, must take into account
                For Each oOrderData In aoOrderData
                    If Not (oOrderData.aoOrders Is Nothing) Then
                        If (oOrderData.aoOrders.Length > 0) Then
                            For Each oOrder In oOrderData.aoOrders
                                If Not (oOrder.aoOrderTradePlan Is Nothing) Then
                                    lMaxOrders += oOrder.aoOrderTradePlan.Length
                                End If
                            Next
                        End If
                    End If
                Next

                ' The first pass sums every trade-plan step across all order records as the
                ' starting capacity, with a minimum of 1 so the ReDim has a valid upper bound.
                ' Some steps are skipped later, so the array is trimmed at the end.
                If (lMaxOrders <= 0) Then
                    lMaxOrders = 1
                End If
                'resize in case have mutliple trades matching for the symbol (multi-legs)
                'over the original order data we have
                ReDim aoOrders(0 To lMaxOrders - 1)

                'Loop thru the orders and create equity sim orders for each order
                For Each oOrderData In aoOrderData
                    If Not (oOrderData.aoOrders Is Nothing) Then
                        If (oOrderData.aoOrders.Length > 0) Then
                            For Each oOrder In oOrderData.aoOrders

                                ' The ID advances once per order record, before the Nothing check,
                                ' so a record without a trade plan still uses up an ID.
                                miTradeID += 1

                                m = 0
                                If oOrder.aoOrderTradePlan Is Nothing Then Continue For
                                ' The per-leg scratch arrays are sized to half the step count; for
                                ' example, 4 steps give 2 slots. Because adLegLastOrder is indexed
                                ' by nLegID, leg IDs must stay below that size. anLegIDs starts at
                                ' -1 so that leg 0 is not taken as already seen.
                                ReDim anLegIDs(CInt(oOrder.aoOrderTradePlan.Length / 2 - 1))
                                ReDim adLegLastOrder(CInt(oOrder.aoOrderTradePlan.Length / 2 - 1))
                                For i = 0 To anLegIDs.Length - 1
                                    anLegIDs(i) = -1
                                Next i

                                'need to gather all orders in the trade plan where they were traded
                                For j = 0 To oOrder.aoOrderTradePlan.Length - 1

                                    'highlight funds take into consideration MULTI LEG structure.
                                    'Check if trade has been held in portfolio before. Need to iterate through
                                    'trade plan and gather order in correct order.
                                    'THIS IS NOT CORRECT WHEN YOU EXIT EARLY!

                                    'check size of existing array
                                    If (lCurLegPosition >= aoOrders.Length) Then
                                        ' The array grows by doubling: when the write position
                                        ' reaches the end, the new upper bound is twice the
                                        ' position. For example, length 3 at position 3 grows to 7
                                        ' slots.
                                        ReDim Preserve aoOrders(0 To lCurLegPosition * 2)
                                    End If

                                    ' Every step produces an order except a final step whose
                                    ' condition is "In Trade", compared case-insensitively.
                                    If j <> oOrder.aoOrderTradePlan.Length - 1 OrElse (j = oOrder.aoOrderTradePlan.Length - 1 AndAlso StrComp(oOrder.aoOrderTradePlan(j).sCondition, "In Trade", CompareMethod.Text) <> 0) Then

                                    'add unique step ID to properly handle two strategies adding same leg
                                    aoOrders(lCurLegPosition) = New CEquityOrder
                                    aoOrders(lCurLegPosition).nTradeID = miTradeID
                                    aoOrders(lCurLegPosition).nUniqueStepID = oOrder.aoOrderTradePlan(j).nStep

                                    'need to have the new order add info here
                                    'add needed info from orderdata and orderrecord
                                    aoOrders(lCurLegPosition).sSymbol = oOrder.aoOrderTradePlan(j).sSymbol
                                    aoOrders(lCurLegPosition).sCountry = oOrder.aoOrderTradePlan(j).sCountry
                                    aoOrders(lCurLegPosition).sExchange = oOrder.aoOrderTradePlan(j).sExchange
                                    aoOrders(lCurLegPosition).nSymbolType = oOrder.aoOrderTradePlan(j).nSymbolType
                                    aoOrders(lCurLegPosition).nBaseSymbolType = oOrderData.nSymbolType
                                    aoOrders(lCurLegPosition).sBaseSymbol = oOrderData.sSymbol

                                    If Not (oOrder.aoOrderTradePlan(j).oTradeOnSymbolX Is Nothing) Then
                                        aoOrders(lCurLegPosition).oTradeOnSymbolX = oOrder.aoOrderTradePlan(j).oTradeOnSymbolX.Clone
                                    End If

                                    aoOrders(lCurLegPosition).sStrategy = sStrategy
                                    aoOrders(lCurLegPosition).nLegID = oOrder.aoOrderTradePlan(j).nLegID
                                    aoOrders(lCurLegPosition).nTradeplanOrderIndex = j
                                    aoOrders(lCurLegPosition).nADV = oOrder.nADV
                                    'AlphaScore comes off indicator engine directly now, not from portfolio.
                                    aoOrders(lCurLegPosition).tBTStats = oOrderData.tBTStats

                                    ' For stock-spread base symbols, price factor and margin come
                                    ' from each trade-plan step. For other symbols they come from
                                    ' the order data and the order record.
                                    If aoOrders(lCurLegPosition).nBaseSymbolType = enuSymbolType.enuSymbolTypeStockSpread Then
                                        aoOrders(lCurLegPosition).dPriceFactor = oOrder.aoOrderTradePlan(j).dPriceFactor
                                        aoOrders(lCurLegPosition).dMargin = oOrder.aoOrderTradePlan(j).dMargin
                                    Else
                                        aoOrders(lCurLegPosition).dPriceFactor = oOrderData.dPriceFactor
                                        aoOrders(lCurLegPosition).dMargin = oOrder.dMargin
                                    End If
                                    aoOrders(lCurLegPosition).bLong = oOrder.IsLong

                                    ' A step opens a new position when its leg ID has not appeared
                                    ' earlier in this trade plan; m counts the leg IDs recorded so
                                    ' far in anLegIDs.
                                    aoOrders(lCurLegPosition).bNewPosition = Not (Array.IndexOf(anLegIDs, CInt(oOrder.aoOrderTradePlan(j).nLegID)) >= 0)
                                    aoOrders(lCurLegPosition).fQuantity = oOrder.aoOrderTradePlan(j).fQuantity
                                    aoOrders(lCurLegPosition).fCurrentPrice = oOrder.aoOrderTradePlan(j).fPrice
                                    aoOrders(lCurLegPosition).fCurrentExchangeRate = oOrder.aoOrderTradePlan(j).fExchangeRate
                                    aoOrders(lCurLegPosition).fCommissions = oOrder.aoOrderTradePlan(j).fCommissions
                                    aoOrders(lCurLegPosition).fUnderlyerPrice = oOrder.aoOrderTradePlan(j).fUnderlyerPrice
                                    aoOrders(lCurLegPosition).dDate = oOrder.aoOrderTradePlan(j).dDate

                                    If aoOrders(lCurLegPosition).bNewPosition Then
                                        'Add the new leg
                                        anLegIDs(m) = oOrder.aoOrderTradePlan(j).nLegID
                                        m += 1
                                    End If

                                    ' Each leg's running net quantity is kept to 3 decimals, and a
                                    ' non-opening step whose net comes within 0.001 of zero is
                                    ' flagged as an exit. For example, buying 100 and then selling
                                    ' 60 and 40 nets 100, 40 and 0, so only the third step gets
                                    ' bExit.
                                    adLegLastOrder(aoOrders(lCurLegPosition).nLegID) += Math.Round(CDbl(aoOrders(lCurLegPosition).fQuantity), 3)
                                    adLegLastOrder(aoOrders(lCurLegPosition).nLegID) = Math.Round(adLegLastOrder(aoOrders(lCurLegPosition).nLegID), 3)
                                    aoOrders(lCurLegPosition).bExit = (Not aoOrders(lCurLegPosition).bNewPosition AndAlso (Math.Abs(adLegLastOrder(aoOrders(lCurLegPosition).nLegID)) <= 0.001))

                                    aoOrders(lCurLegPosition).sCondition = oOrder.aoOrderTradePlan(j).sCondition

                                    'find out what the last quantity was so you can find the price at that time
                                    If j > 0 Then
                                        For k = j - 1 To 0 Step -1
                                            If (oOrder.aoOrderTradePlan(k).nLegID = oOrder.aoOrderTradePlan(j).nLegID) Then
                                                aoOrders(lCurLegPosition).fPreviousPrice = oOrder.aoOrderTradePlan(k).fPrice
                                                aoOrders(lCurLegPosition).fPreviousExchangeRate = oOrder.aoOrderTradePlan(k).fExchangeRate
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    Dim tNewTrades() As CEquityOrder
                                    Dim lNumTrades As Integer

                                    ' Only orders with step ID 0 are appended to the trade map
                                    ' under their trade ID, growing that entry's array by one each
                                    ' time; a missing key starts from an empty array. The same
                                    ' order objects appear in both the returned array and the map.
                                    If aoOrders(lCurLegPosition).nUniqueStepID = 0 Then
                                        If Not colTradesByTradeID.ContainsKey(aoOrders(lCurLegPosition).nTradeID) Then
                                            ReDim tNewTrades(-1)
                                        Else
                                            tNewTrades = colTradesByTradeID.Item(aoOrders(lCurLegPosition).nTradeID)
                                        End If

                                        ReDim Preserve tNewTrades(0 To tNewTrades.Length)
                                        tNewTrades(tNewTrades.Length - 1) = aoOrders(lCurLegPosition)
                                        colTradesByTradeID.Item(aoOrders(lCurLegPosition).nTradeID) = tNewTrades
                                    End If

                                    lCurLegPosition += 1

                                    End If
                                Next j

                            Next
                        End If
                    End If
                Next

            End If
        End If

        ' The result is trimmed to the number of orders written, or set to Nothing when none were
        ' written; LoadStrategyOrders treats Nothing as failure.
        If lCurLegPosition > 0 Then
            If Not aoOrders Is Nothing AndAlso aoOrders.Length <> lCurLegPosition Then
                ReDim Preserve aoOrders(0 To lCurLegPosition - 1)
            End If
        Else
            aoOrders = Nothing
        End If

        Return aoOrders

    End Function

    ''' <summary>
    ''' Groups orders, in array order, into trades keyed 0, 1, 2 and so on by first appearance. An
    ''' order for a symbol with no open trade starts a new trade, and later orders for that symbol
    ''' join it. A joining order with bExit closes the trade, so the next order for that symbol
    ''' starts a new one; for example, A buy, B buy, A exit, A buy gives 0: [A buy, A exit], 1: [B
    ''' buy], 2: [A buy]. Symbols match on sSymbol alone.
    ''' </summary>
    Private Function CreateTradesByID(ByVal aoEquityOrders() As CEquityOrder) As SortedList(Of Integer, CEquityOrder())

        Static miTradeID As Integer
        Dim colTradesByID As SortedList(Of Integer, CEquityOrder()) = New SortedList(Of Integer, CEquityOrder())
        Dim colOpenTrades As SortedList(Of String, CEquityOrder()) = New SortedList(Of String, CEquityOrder())
        Dim tCurOrder As CEquityOrder
        Dim aoExistingTrades() As CEquityOrder
        Dim nTradeIndex As Integer

        For Each tCurOrder In aoEquityOrders

            'If it already exists add it to that trade ot trades
            If colOpenTrades.ContainsKey(tCurOrder.sSymbol) Then
                aoExistingTrades = colOpenTrades.Item(tCurOrder.sSymbol)
                ' The trade's key is found by locating the exact array instance stored for the
                ' symbol, since IndexOfValue on arrays compares references. This works only
                ' because both lists are updated to the same new array after ReDim Preserve
                ' replaces it.
                miTradeID = colTradesByID.Keys(colTradesByID.IndexOfValue(aoExistingTrades))
                ReDim Preserve aoExistingTrades(0 To aoExistingTrades.Length)
                aoExistingTrades(aoExistingTrades.Length - 1) = tCurOrder
                colTradesByID.Item(miTradeID) = aoExistingTrades
                colOpenTrades.Item(tCurOrder.sSymbol) = aoExistingTrades

                If tCurOrder.bExit Then
                    'need to keep track of open trades by symbol across whole portfolio!
                    colOpenTrades.Remove(tCurOrder.sSymbol)
                End If
            Else
                'else we have a new trade
                'add new order to trade
                ReDim aoExistingTrades(0)
                aoExistingTrades(0) = tCurOrder
                colOpenTrades.Add(tCurOrder.sSymbol, aoExistingTrades)
                colTradesByID.Add(nTradeIndex, aoExistingTrades)
                nTradeIndex += 1

            End If

        Next

        Return colTradesByID

    End Function

    ''' <summary>
    ''' Works in place on runs of equal dates; the scan for each order stops at the first different
    ''' date, so the input must already be date-sorted. Within a run, an exit is swapped with a
    ''' later new-position order for the same symbol, country, exchange and symbol type. For
    ''' example, [exit X, new X] on one day becomes [new X, exit X].
    ''' </summary>
    Private Sub FixSort(ByVal aoEquityOrders() As CEquityOrder)
    Dim i As Integer
        Dim dDate As Date
        Dim j As Integer
        Dim tTempEquityOrder As CEquityOrder

        For i = 0 To aoEquityOrders.Length - 1
            dDate = aoEquityOrders(i).dDate
            For j = i + 1 To aoEquityOrders.Length - 1
                If Not (dDate = aoEquityOrders(j).dDate) Then
                    Exit For
                End If

                If aoEquityOrders(i).bExit AndAlso aoEquityOrders(j).bNewPosition AndAlso aoEquityOrders(i).sSymbol = aoEquityOrders(j).sSymbol AndAlso aoEquityOrders(i).sCountry = aoEquityOrders(j).sCountry AndAlso aoEquityOrders(i).sExchange = aoEquityOrders(j).sExchange AndAlso aoEquityOrders(i).nSymbolType = aoEquityOrders(j).nSymbolType Then
                    tTempEquityOrder = aoEquityOrders(j)
                    aoEquityOrders(j) = aoEquityOrders(i)
                    aoEquityOrders(i) = tTempEquityOrder
                End If
            Next
        Next


    End Sub

    ''' <summary>
    ''' Returns the latest dExitDate over all order records. Nothing input, or records without
    ''' orders, gives the default Date value (Date.MinValue).
    ''' </summary>
    Private Function GetLastExitDate(ByVal aoOrderData() As COrderData) As Date
    Dim dTempDate As Date
    Dim oOrderData As COrderData
        Dim oOrder As COrderRecord

        If aoOrderData Is Nothing Then
            Exit Function
        End If

        For Each oOrderData In aoOrderData
            If Not (oOrderData.aoOrders Is Nothing) Then
                For Each oOrder In oOrderData.aoOrders
                    If dTempDate < oOrder.dExitDate Then dTempDate = oOrder.dExitDate
                Next oOrder
            End If
        Next oOrderData

        GetLastExitDate = dTempDate

    End Function

#End Region

#Region "Methods"

    '**************************************************************************
    'Purpose: this runs the equity simulation for all symbols in the list
    '         it calculates one combined equity curve
    '**************************************************************************
    Private Sub RunEquitySimulation(ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByVal colDPs As SortedList(Of String, CNSDPBase), ByVal aoEquityOrders() As CEquityOrder, ByVal oParameters As CEquityParameters, ByVal adSimDates() As Date, ByVal dOptimalF As Double, ByVal aoCalc() As CCalculationsBase, ByRef aoBestEquity() As CEquityRunDetails)
        Dim j As Integer
        Dim oBestEquity As CEquityRunDetails
        Dim oSimListArgs As SortedList
        Dim bOptimized As Boolean
        Dim bAuthorized As Boolean
        Dim bParsed As Boolean
        Dim oBestStats As CEquityStatistics

        oSimListArgs = New SortedList
        ' oBestStats is created once and passed to every method's optimization, so all methods
        ' share it.
        oBestStats = New CEquityStatistics

        ' aoBestEquity and aoCalc are indexed by the method's position in mcolMethods, so both
        ' need at least mcolMethods.Count slots. Each slot first gets an empty CEquityRunDetails,
        ' which is what a disabled, unauthorized or failed method leaves behind.
        For j = 0 To mcolMethods.Count - 1
            Dim oMethod As CSimulationMethodBase = mcolMethods.Item(j)

            aoBestEquity(j) = New CEquityRunDetails

            'Only run simulation if the method is authorized
            bAuthorized = goSecurity.AuthorizedSystem(oMethod.LibraryID)

            If oMethod.Enabled Then
                If bAuthorized Then
                    oBestEquity = New CEquityRunDetails
                    oSimListArgs.Clear()

                    oSimListArgs.Add("Method", oMethod)
                    ' The fixed values seed ArrayParameterOptimizeValue, which OptimizeMulti
                    ' overwrites with each successfully run combination.
                    oMethod.ArrayParameterFixedValue.CopyTo(oMethod.ArrayParameterOptimizeValue, 0)

                    'just for debug
                    If mtsOptimize.TraceInfo Then
                        For i As Integer = 0 To oMethod.NumParameters - 1
                        Next i
                    End If

                    'Preserve default parameters
                    Dim afDefaultFixedValue(0 To oMethod.NumParameters - 1) As Single
                    ' The copy in afDefaultFixedValue becomes OptimizeMulti's working array afCur,
                    ' while ArrayParameterFixedValue is passed as afDef, so the sweep never writes
                    ' over the method's fixed values.
                    oMethod.ArrayParameterFixedValue.CopyTo(afDefaultFixedValue, 0)

                    ' Recursion starts at the last parameter index. MethodOptimizator is invoked
                    ' with oSimListArgs, which carries the method under the key "Method", together
                    ' with each combination.
                    bOptimized = OptimizeMulti(oDPManager, oSignalWatch, colDPs, oMethod, oParameters, adSimDates, aoEquityOrders, dOptimalF, oMethod.ArrayParameterOptimized, oMethod.ArrayParameterMinValue, oMethod.ArrayParameterMaxValue, oMethod.ArrayParameterIncrementValue, oMethod.ArrayParameterFixedValue, afDefaultFixedValue, oMethod.ArrayParameterOptimizeValue, oMethod.NumParameters, oMethod.NumParameters - 1, oSimListArgs, AddressOf MethodOptimizator, oMethod.Optimize, oBestEquity, oBestStats)

                    'just for debug
                    If mtsOptimize.TraceInfo Then
                        For i As Integer = 0 To oMethod.NumParameters - 1
                        Next i
                    End If

                    ' On success, the calculation object receives the date axis in date array 0,
                    ' the equity curve in single array 1, percent invested in single array 2 and
                    ' the constraints flag in boolean 1. The run details also keep the simulation
                    ' dates.
                    If (bOptimized = True) Then
                        aoCalc(j).SetArrayDateData(0, adSimDates)
                        aoCalc(j).SetArraySingleData(1, oBestEquity.afEquity)
                        aoCalc(j).SetArraySingleData(2, oBestEquity.afPercentInvested)
                        aoCalc(j).BooleanValue(1) = oBestEquity.bConstraintsMet
                        aoBestEquity(j) = oBestEquity
                        aoBestEquity(j).adSimDates = adSimDates
                    End If
                End If
            End If
        Next j

    End Sub

    '**************************************************************************
    'Purpose: this runs the simulations for all symbols in the list
    '           using multidimensional optimization rather than sequential optimization
    'Inputs: avCurValue() - must be initalized to min values before starting
    '
    'Assumes: oMethod is initialized
    '
    '**************************************************************************
    Private Function OptimizeMulti(ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, _
                  ByVal colDPs As SortedList(Of String, CNSDPBase), ByVal oSimulation As CSimulationMethodBase, _
                 ByVal oParameters As CEquityParameters, ByVal adSimDates() As Date, ByVal atEquityOrders() As CEquityOrder, _
                 ByVal dOptimalF As Double, ByVal abOptimize() As Boolean, ByVal afMin() As Single, ByVal afMax() As Single, _
                ByVal afInc() As Single, ByVal afDef() As Single, ByVal afCur() As Single, ByVal afOpt() As Single, _
                ByVal nNumParams As Integer, ByVal nParNum As Integer, ByVal oListArgs As SortedList, ByVal delOptimizator As _OptimizeDelegate, ByVal bOptimize As Boolean, ByRef oBestEquity As CEquityRunDetails, ByRef oBestStats As CEquityStatistics) As Boolean
        ' Exhaustive grid search by recursion. Each level sets parameter nParNum in the shared
        ' afCur array and recurses to nParNum - 1, so parameter 0 varies fastest and the last
        ' parameter forms the outer loop; once nParNum is below 0, one full combination is
        ' simulated. For example, two optimized parameters with three values each give nine
        ' simulations.
        Dim fVoltemp As Single
        Dim sParamList As String

        'If this is the last parameter, begin simulations
        If nParNum < 0 Then
            sParamList = ""
            ' With verbose tracing the comma-separated value list is built for every combination,
            ' and with bOptimize it is rebuilt anyway; otherwise OptimizeMethod gets an empty
            ' string. For example, values 1 and 2.5 give "1,2.5".
            If mtsOptimize.TraceVerbose Then
                For i As Integer = 0 To nNumParams - 1
                    sParamList &= CStr(afCur(i)) & ","
                Next i
                If nNumParams > 0 Then sParamList = sParamList.Remove(sParamList.Length - 1, 1)
            End If

            'Set the optimization parameters
            If delOptimizator.Invoke(oListArgs, afCur) = False Then
                Return (False)
            End If

            'If this is an optimization pass (indicators loaded) build the name
            If bOptimize = True Then
                sParamList = ""
                For i As Integer = 0 To nNumParams - 1
                    sParamList &= CStr(afCur(i)) & ","
                Next i
                If nNumParams > 0 Then sParamList = sParamList.Remove(sParamList.Length - 1, 1)
            End If

            'Ok, now run simulation
            If OptimizeMethod(oDPManager, oSignalWatch, colDPs, oSimulation, oParameters, adSimDates, atEquityOrders, dOptimalF, bOptimize, sParamList, oBestEquity, oBestStats) = False Then
                Return (False)
            End If

            'print the name of the best method
            If nNumParams > 0 Then
                oBestEquity.tOptimizedParams.nNumParams = nNumParams
                ReDim oBestEquity.tOptimizedParams.asNames(0 To nNumParams - 1)
                ReDim oBestEquity.tOptimizedParams.afValues(0 To nNumParams - 1)
                For i As Integer = 0 To nNumParams - 1
                    oBestEquity.tOptimizedParams.asNames(i) = oSimulation.ParameterName(i)
                    oBestEquity.tOptimizedParams.afValues(i) = afCur(i)
                    afOpt(i) = afCur(i)
                Next i
            End If

            Return (True)
        End If

        ' Check if parameter needs to be optimized
        If abOptimize(nParNum) = False Then
            ' No optimization for the parameter - use default value
            afCur(nParNum) = afDef(nParNum)

            ' Optimize next parameter
            Return (OptimizeMulti(oDPManager, oSignalWatch, colDPs, oSimulation, oParameters, adSimDates, atEquityOrders, dOptimalF, abOptimize, afMin, afMax, afInc, afDef, afCur, afOpt, nNumParams, nParNum - 1, oListArgs, delOptimizator, bOptimize, oBestEquity, oBestStats))
        Else
            ' An optimized parameter with a zero increment runs once, at its minimum value.
            If (afInc(nParNum) = 0) Then
                ' No change in value
                afCur(nParNum) = afMin(nParNum)
                OptimizeMulti = OptimizeMulti(oDPManager, oSignalWatch, colDPs, oSimulation, oParameters, adSimDates, atEquityOrders, dOptimalF, abOptimize, afMin, afMax, afInc, afDef, afCur, afOpt, nNumParams, nParNum - 1, oListArgs, delOptimizator, bOptimize, oBestEquity, oBestStats)
            Else
                ' Check that ranges are logical
                If ((afMax(nParNum) - afMin(nParNum)) * afInc(nParNum) <= 0) Then
                    Return (False)
                Else
                    ' Optimize next parameters
                    fVoltemp = afMin(nParNum)
                    ' Values step up from min by inc while they stay at or below max plus a
                    ' tolerance of 0.0001 times the larger of |max| and |inc|, which absorbs
                    ' Single rounding. For example, min 1, max 2 and inc 0.5 run 1, 1.5 and 2, and
                    ' an accumulated 2.00001 still passes against a tolerance of 0.0002.
                    Do While ((fVoltemp - afMax(nParNum)) <= 0.0001 * Math.Max(Math.Abs(afMax(nParNum)), Math.Abs(afInc(nParNum))))
                        ' Add value
                        afCur(nParNum) = fVoltemp

                        ' Run simulation
                        OptimizeMulti = OptimizeMulti Or OptimizeMulti(oDPManager, oSignalWatch, colDPs, oSimulation, oParameters, adSimDates, atEquityOrders, dOptimalF, abOptimize, afMin, afMax, afInc, afDef, afCur, afOpt, nNumParams, nParNum - 1, oListArgs, delOptimizator, bOptimize, oBestEquity, oBestStats)

                        ' The level's result starts False and is OR-ed with each child's result,
                        ' so it ends True if any combination below this level succeeded.
                        fVoltemp += afInc(nParNum)
                    Loop
                End If
            End If
        End If
    End Function

#End Region

End Class
