Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTReportingEngine110

''' <summary>
''' A strategy's trades as the voting engine saves them (COrders.SaveOrders into the profile's
''' results database) and as the reports read them back (LoadOrders) for their statistics.
''' </summary>
Public Class OrdersTests

    ''' <summary>A long one-share trade from bar nEntry at fEntry to bar nExit at fExit, its lowest low fLow.</summary>
    Friend Shared Function Trade(ByVal nEntry As Integer, ByVal fEntry As Single, ByVal nExit As Integer, ByVal fExit As Single, ByVal fLow As Single) As COrderStrategy
        Dim oPlan As New List(Of COrderTradePlan)
        For Each tStep In {(nEntry, fEntry, 1.0F), (nExit, fExit, -1.0F)}
            oPlan.Add(New COrderTradePlan With {.sSymbol = "MADE", .sCountry = "US", .sExchange = "NYSE", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .bMainSymbol = True,
                                                .fQuantity = tStep.Item3, .fPrice = tStep.Item2, .nTBO = tStep.Item1, .dDate = CMadeMarket.FirstDay.AddDays(tStep.Item1),
                                                .fExchangeRate = 1, .nStep = CShort(oPlan.Count), .sCondition = ""})
        Next
        Return New COrderStrategy With {.bLong = True, .nEntryRec = nEntry, .nExitRec = nExit, .nEntryExecution = 1, .nExitExecution = 1,
                                        .fEntryValue = fEntry, .fExitValue = fExit, .fHighestHigh = Math.Max(fEntry, fExit), .fLowestLow = fLow,
                                        .aoOrderTradePlan = oPlan.ToArray()}
    End Function

    ''' <summary>The four trades of the "Made" strategy on MADE, saved as the voting engine saves them.</summary>
    Friend Shared Sub SaveTrades(ByVal oDB As DAO.Database)
        Dim tSettings As New TypeAnalyzeSettings
        Dim oSaved As New COrders(oDB)
        oSaved.Initialize("Made", "MADE", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, enuPeriodicity.enuPeriodDaily, 1, tSettings, "")
        oSaved.SaveOrders(Nothing, "MADE", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, New CProfitData With {.PriceFactor = 1}, 0, 100, 100, 0,
                          {Trade(0, 10, 2, 12, 9), Trade(3, 20, 5, 21, 19.5), Trade(6, 30, 8, 27, 26), Trade(9, 40, 11, 44, 40)}, New TSTATS With {.BarsPerYear = 252}, tSettings)
        oSaved.Dispose()
    End Sub

    ''' <summary>
    ''' Four trades: 10 to 12, 20 to 21, 30 to 27, 40 to 44. Three of four win (75%), at most two
    ''' in a row; the worst drawdown in a trade is the third's, from 30 down to 26 (13.33%).
    ''' </summary>
    <Fact>
    Public Sub StatisticsOfSavedTrades()
        ProgramFolder.NewFolder()
        Dim oDB As DAO.Database = ProgramFolder.ResultsDatabase()
        ProgramFolder.Profile("MADE")
        Dim tSettings As New TypeAnalyzeSettings
        SaveTrades(oDB)

        Dim oOrders As New COrders(oDB)
        oOrders.Initialize("Made", tSettings, "")
        oOrders.LoadOrders(enuPeriodicity.enuPeriodDaily, 1)
        Assert.Equal(4, oOrders.NumberofTrades("MADE", True, enuTradeTypes.enuBoth))
        Assert.Equal(75.0F, oOrders.AverageHitRate("MADE", True, enuTradeTypes.enuBoth))
        Assert.Equal(2, oOrders.ConsecutiveWins("MADE", True, enuTradeTypes.enuBoth))
        Assert.Equal(1, oOrders.ConsecutiveLosses("MADE", True, enuTradeTypes.enuBoth))
        Assert.Equal(13.333F, oOrders.WorstWDD("MADE", True, enuTradeTypes.enuBoth), 3)
        Assert.Equal(0, oOrders.NumberofTrades("MADE", True, enuTradeTypes.enuShorts))
        oOrders.Dispose()
        Assert.Equal("", ProgramFolder.ErrorLog())
    End Sub

End Class
