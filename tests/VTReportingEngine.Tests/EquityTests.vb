Imports Xunit
Imports ZenveLor
Imports VTReportingEngine110

''' <summary>
''' The portfolio simulation (CEquity) of an account's trades, as the program runs it: the engine
''' on a profile's results database, its money-management methods, the account's orders from the
''' portfolio, and each method's equity curve handed to its chart calculation.
''' </summary>
Public Class EquityTests

    Private Shared Function Method(ByVal oEquity As CEquity, ByVal sName As String) As Integer
        Return oEquity.SimulationMethods.FindIndex(Function(m) m.Name = sName)
    End Function

    ''' <summary>
    ''' Two trades of one stock: bought at 10, sold at 12 (day 2); bought at 20, sold at 18 (day 5).
    ''' A fixed $1,000 buys 100 then 50 shares: +200, -100. Ten percent of equity buys 100 shares of
    ''' $10,000, then 51 shares (Fix(1,020 / 20)) of $10,200: +200, -102.
    ''' </summary>
    <Fact>
    Public Sub EquityRunOfTradesUnderTwoMethods()
        ProgramFolder.NewFolder()
        Dim oMarket As New CMadeMarket(10, 11, 12, 20, 19, 18, 18)
        oMarket.Trade(0, 2)
        oMarket.Trade(3, 5)
        Dim aoCalc() As CAnswers = Nothing
        Dim aoStats() As CEquityStatistics = Nothing
        Dim oEquity As CEquity = oMarket.Run(CMadeMarket.Parameters(), aoCalc, aoStats, "Fixed Dollar Amount", 1000, "% of Equity", 10)

        Dim nFixed As Integer = Method(oEquity, "Fixed Dollar Amount")
        Dim nPercent As Integer = Method(oEquity, "% of Equity")
        Assert.Equal({10000.0F, 10100, 10200, 10200, 10150, 10100, 10100}, CMadeMarket.EquityCurve(aoCalc(nFixed)))
        Assert.Equal({10000.0F, 10100, 10200, 10200, 10149, 10098, 10098}, CMadeMarket.EquityCurve(aoCalc(nPercent)))
        Assert.Equal(10100, aoStats(nFixed).dblEndingEquity)
        Assert.Equal(10098, aoStats(nPercent).dblEndingEquity)
        Assert.Equal(2, aoStats(nPercent).nNumberOfTrades)
        Assert.Equal(0.5, aoStats(nPercent).dblHR)
        Assert.Equal(0.01F, aoStats(nPercent).fMaxDrawDownPercent, 5)
        Assert.Equal(102, aoStats(nPercent).dblLargestLoss, 3)
        Assert.Equal(200, aoStats(nFixed).dblLargestWin, 3)
        ' Methods that are not enabled get no curve.
        Assert.DoesNotContain(aoCalc(Method(oEquity, "Kelly")).Calls, Function(c) c.Key = "SetArraySingleData" AndAlso c.Value(1) IsNot Nothing)
        Assert.Equal("", ProgramFolder.ErrorLog())
    End Sub

    ''' <summary>
    ''' A short of 50 shares (1,000 / 20) takes in its proceeds and gains as the price falls to 18.
    ''' </summary>
    <Fact>
    Public Sub ShortPositionGainsAsThePriceFalls()
        ProgramFolder.NewFolder()
        Dim oMarket As New CMadeMarket(10, 11, 12, 20, 19, 18, 18)
        oMarket.Trade(3, 5, bLong:=False)
        Dim aoCalc() As CAnswers = Nothing
        Dim aoStats() As CEquityStatistics = Nothing
        Dim oEquity As CEquity = oMarket.Run(CMadeMarket.Parameters(), aoCalc, aoStats, "Fixed Dollar Amount", 1000)

        Dim nFixed As Integer = Method(oEquity, "Fixed Dollar Amount")
        Assert.Equal({10000.0F, 10000, 10000, 10000, 10050, 10100, 10100}, CMadeMarket.EquityCurve(aoCalc(nFixed)))
        Assert.Equal(1.0, aoStats(nFixed).dblHR)
    End Sub

    ''' <summary>
    ''' Optimizing the percent over 10, 20 and 30 keeps the best run that meets the constraints: 30%
    ''' ends highest (10,282) but draws down 3% (from 10,600 to 10,282), over the 2.5% allowed, so
    ''' 20% (10,192, a 2% drawdown) is kept, with its parameter.
    ''' </summary>
    <Fact>
    Public Sub OptimizationKeepsTheBestRunWithinTheConstraints()
        ProgramFolder.NewFolder()
        Dim oMarket As New CMadeMarket(10, 11, 12, 20, 19, 18, 18)
        oMarket.Trade(0, 2)
        oMarket.Trade(3, 5)
        Dim oParameters As CEquityParameters = CMadeMarket.Parameters()
        oParameters.bWorstDrawdown = True
        oParameters.fWorstDrawdown = 2.5
        Dim aoCalc() As CAnswers = Nothing
        Dim aoStats() As CEquityStatistics = Nothing
        Dim oEquity As CEquity = Nothing
        oMarket.Optimize = Sub(oMethod)
                               oMethod.SetParameterOptimized(0, True)
                               oMethod.SetParameterMinValue(0, 10)
                               oMethod.SetParameterMaxValue(0, 30)
                               oMethod.SetParameterIncrementValue(0, 10)
                               oMethod.Optimize = True
                           End Sub
        oEquity = oMarket.Run(oParameters, aoCalc, aoStats, "% of Equity", 10)

        Dim nPercent As Integer = Method(oEquity, "% of Equity")
        Assert.Equal(10192, aoStats(nPercent).dblEndingEquity, 3)
        Assert.Equal({20.0F}, aoStats(nPercent).tOptimizedParams.afValues)
        Assert.Equal({10000.0F, 10200, 10400, 10400, 10296, 10192, 10192}, CMadeMarket.EquityCurve(aoCalc(nPercent)))
    End Sub

    ''' <summary>
    ''' Dollar to Equity invests its base amount in the first trade: $1,000 buys 100 shares at 10,
    ''' sold at 12 (+200).
    ''' </summary>
    <Fact>
    Public Sub DollarToEquityInvestsTheBaseAmountInTheFirstTrade()
        ProgramFolder.NewFolder()
        Dim oMarket As New CMadeMarket(10, 11, 12, 20, 19, 18, 18)
        oMarket.Trade(0, 2)
        Dim aoCalc() As CAnswers = Nothing
        Dim aoStats() As CEquityStatistics = Nothing
        Dim oEquity As CEquity = oMarket.Run(CMadeMarket.Parameters(), aoCalc, aoStats, "Dollar to Equity", 1000)

        Assert.Equal(10200, aoStats(Method(oEquity, "Dollar to Equity")).dblEndingEquity, 3)
    End Sub

    ''' <summary>
    ''' The order limits: $5,000 capped at 20% of $10,000 equity is $2,000, cut to whole hundreds of
    ''' shares at $7 (200 shares, $1,400); a $1,500 minimum then cancels it.
    ''' </summary>
    <Fact>
    Public Sub OrderLimitsCapAndCancelTheInvestment()
        ProgramFolder.NewFolder()
        Dim oEquity As New CEquity(ProgramFolder.ResultsDatabase())
        Dim oMethod As CSimulationMethodBase = oEquity.SimulationMethods(Method(oEquity, "Fixed Dollar Amount"))
        oMethod.ParameterValue(0) = 5000
        Dim oParameters As CEquityParameters = CMadeMarket.Parameters()
        oParameters.bMaxPercent = True
        oParameters.fMaxPercent = 20
        oParameters.bTradeinIncrementsOf = True
        oParameters.nTradeinIncrementsOf = 100
        Dim oRun As New CEquityRunDetails With {.dCurrentEquity = 10000, .dCurrentBP = 10000}
        Dim oOrder As New CEquityOrder With {.sSymbol = "MADE", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .fQuantity = 1, .fCurrentPrice = 7, .bNewPosition = True}

        Assert.Equal(1400, oEquity.PerformInvestmentMethod(oMethod, Nothing, oParameters, oRun, oOrder, {oOrder}, {oOrder}), 3)
        oParameters.bMinAmount = True
        oParameters.dblMinAmount = 1500
        Assert.Equal(0, oEquity.PerformInvestmentMethod(oMethod, Nothing, oParameters, oRun, oOrder, {oOrder}, {oOrder}))
    End Sub

    ''' <summary>
    ''' A money-management method of a library the licence does not grant (216) is not run, while
    ''' the program's own methods (library 0) are.
    ''' </summary>
    <Fact>
    Public Sub UnlicensedMethodIsNotRun()
        ProgramFolder.NewFolder()
        Dim oMarket As New CMadeMarket(10, 11, 12, 20, 19, 18, 18)
        oMarket.Trade(0, 2)
        Dim aoCalc() As CAnswers = Nothing
        Dim aoStats() As CEquityStatistics = Nothing
        oMarket.Extra = New CUnlicensedMethod
        Dim oEquity As CEquity = oMarket.Run(CMadeMarket.Parameters(), aoCalc, aoStats, "Fixed Dollar Amount", 1000, "Unlicensed Dollar Amount", 1000)

        Assert.NotEmpty(CMadeMarket.EquityCurve(aoCalc(Method(oEquity, "Fixed Dollar Amount"))))
        Assert.DoesNotContain(aoCalc(Method(oEquity, "Unlicensed Dollar Amount")).Calls, Function(c) c.Key = "SetArraySingleData" AndAlso c.Value(1) IsNot Nothing)
        Assert.Equal(0, aoStats(Method(oEquity, "Unlicensed Dollar Amount")).dblEndingEquity)
    End Sub

End Class

''' <summary>The fixed dollar method as a library would ship it that the licence does not grant.</summary>
Public Class CUnlicensedMethod
    Inherits CSimulationFixedDollarAmount

    Public Sub New()
        InitializeDescription(216, "Unlicensed Dollar Amount", "Unlicensed $", "A fixed dollar amount from a library of its own.")
    End Sub
End Class
