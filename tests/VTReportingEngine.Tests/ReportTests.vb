Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VTReportingEngine110

''' <summary>
''' The reports open in the report window (frmReport), whose viewer shows the report's parameters
''' and its tables.
''' </summary>
Public Class ReportTests

    ''' <summary>The viewer's tables, by name, as the rows it shows (each row's cells as text).</summary>
    Private Shared Function Shown(ByVal oForm As Form) As Dictionary(Of String, List(Of String()))
        Dim colTables As New Dictionary(Of String, List(Of String()))
        Dim oViewer As Control = oForm.Controls.Find("crvReport", True)(0)
        For Each oPage As TabPage In oViewer.Controls.OfType(Of TabControl)().Single().TabPages
            Dim oGrid As DataGridView = oPage.Controls.OfType(Of DataGridView)().Single()
            Dim colRows As New List(Of String())
            For Each oRow As DataGridViewRow In oGrid.Rows
                colRows.Add(oRow.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.Value)).ToArray())
            Next
            colTables.Add(oPage.Text, colRows)
        Next
        Return colTables
    End Function

    ''' <summary>
    ''' The trades report of a simulation run: the closed trades of the method with their entry and
    ''' exit prices and gains, the open one with its gain at the last close.
    ''' </summary>
    <Fact>
    Public Sub EquityTradesReportShowsTheRunsTrades()
        ProgramFolder.NewFolder()
        Dim oMarket As New CMadeMarket(10, 11, 12, 20, 19, 18, 17)
        oMarket.Trade(0, 2)
        oMarket.Trade(3, 5)
        oMarket.Trade(5, 6)
        oMarket.Orders.RemoveAt(oMarket.Orders.Count - 1)
        Dim aoCalc() As CAnswers = Nothing
        Dim aoStats() As CEquityStatistics = Nothing
        Dim oParameters As CEquityParameters = CMadeMarket.Parameters()
        Dim oEquity As CEquity = oMarket.Run(oParameters, aoCalc, aoStats, "Fixed Dollar Amount", 1000)

        Dim colShown As Dictionary(Of String, List(Of String())) = Nothing
        Dim sTitle As String = Nothing
        ProgramFolder.ShowAndRead(Sub() oEquity.GenerateTradeReport(oEquity.CombineTrades("Fixed Dollar Amount"), "Fixed Dollar Amount", False, False, oParameters),
                                  Sub(f)
                                      colShown = Shown(f)
                                      sTitle = f.Text
                                  End Sub)

        Assert.Equal("", ProgramFolder.ErrorLog())
        Assert.Equal("Viewing Equity Trades Report", sTitle)
        ' Closed: 100 shares 10 to 12 (+200), 50 shares 20 to 18 (-100); open: 55 shares (1,000 / 18) from 18, at 17 (-55).
        Dim colClosed As List(Of String()) = colShown("Equity_Trades")
        Assert.Equal(2, colClosed.Count)
        Assert.Equal({"100", "10", "12", "200"}, Cells(colClosed(0), "Quantity", "EntryPrice", "ExitPrice", "GainLoss"))
        Assert.Equal({"50", "20", "18", "-100"}, Cells(colClosed(1), "Quantity", "EntryPrice", "ExitPrice", "GainLoss"))
        Assert.Equal({"55", "18", "17", "-55"}, Cells(colShown("Equity_Trades_OpenPositions").Single(), "Quantity", "EntryPrice", "ExitPrice", "GainLoss"))
    End Sub

    ''' <summary>
    ''' The statistics report of a run: a row per statistic, a column per method in the engine's
    ''' order, the methods' names in the header.
    ''' </summary>
    <Fact>
    Public Sub EquityStatisticsReportShowsEachMethodsFigures()
        ProgramFolder.NewFolder()
        Dim oMarket As New CMadeMarket(10, 11, 12, 20, 19, 18, 18)
        oMarket.Trade(0, 2)
        oMarket.Trade(3, 5)
        Dim aoCalc() As CAnswers = Nothing
        Dim aoStats() As CEquityStatistics = Nothing
        Dim oEquity As CEquity = oMarket.Run(CMadeMarket.Parameters(), aoCalc, aoStats, "Fixed Dollar Amount", 1000, "% of Equity", 10)
        Dim nFixed As Integer = oEquity.SimulationMethods.FindIndex(Function(m) m.Name = "Fixed Dollar Amount")
        Dim nPercent As Integer = oEquity.SimulationMethods.FindIndex(Function(m) m.Name = "% of Equity")

        Dim colShown As Dictionary(Of String, List(Of String())) = Nothing
        Dim sHeader As String = Nothing
        ProgramFolder.ShowAndRead(Sub() oEquity.GenerateStatsReport(aoStats, False, False, CMadeMarket.Parameters()),
                                  Sub(f)
                                      colShown = Shown(f)
                                      sHeader = f.Controls.Find("crvReport", True)(0).Controls.OfType(Of TextBox)().Single().Text
                                  End Sub)

        Assert.Equal("", ProgramFolder.ErrorLog())
        Dim asEnding() As String = colShown("Equity_Statistics").Single(Function(r) r(1) = "Ending_Equity")
        Assert.Equal("10100", asEnding(2 + nFixed))
        Assert.Equal("10098", asEnding(2 + nPercent))
        Assert.Contains("Method" & (nPercent + 1) & ": % of Equity", sHeader)
    End Sub

    ''' <summary>
    ''' The report window's sort bar re-sorts the trades (shown in trade order: +20, -10, +30): by
    ''' gain, descending, then ascending.
    ''' </summary>
    <Fact>
    Public Sub ReportWindowSortsByTheChosenField()
        ProgramFolder.NewFolder()
        Dim oMarket As New CMadeMarket(10, 12, 9, 8, 20, 23, 18)
        oMarket.Trade(0, 1)
        oMarket.Trade(2, 3)
        oMarket.Trade(4, 5)
        Dim aoCalc() As CAnswers = Nothing
        Dim aoStats() As CEquityStatistics = Nothing
        Dim oParameters As CEquityParameters = CMadeMarket.Parameters()
        Dim oEquity As CEquity = oMarket.Run(oParameters, aoCalc, aoStats, "Fixed Trade Size", 10)

        Dim aasGains As New List(Of String())
        ProgramFolder.ShowAndRead(Sub() oEquity.GenerateTradeReport(oEquity.CombineTrades("Fixed Trade Size"), "Fixed Trade Size", False, False, oParameters),
                                  Sub(f)
                                      Dim lstFields As ComboBox = DirectCast(f.Controls.Find("lstSortFields", True)(0), ComboBox)
                                      Dim lstDirection As ComboBox = DirectCast(f.Controls.Find("lstDirection", True)(0), ComboBox)
                                      aasGains.Add(Gains(f))
                                      lstDirection.SelectedIndex = 1
                                      lstFields.SelectedIndex = lstFields.Items.IndexOf("G\L($)")
                                      aasGains.Add(Gains(f))
                                      lstDirection.SelectedIndex = 0
                                      aasGains.Add(Gains(f))
                                  End Sub)

        Assert.Equal("", ProgramFolder.ErrorLog())
        Assert.Equal({"20", "-10", "30"}, aasGains(0))
        Assert.Equal({"30", "20", "-10"}, aasGains(1))
        Assert.Equal({"-10", "20", "30"}, aasGains(2))
    End Sub

    Private Shared Function Gains(ByVal oForm As Form) As String()
        Return Shown(oForm)("Equity_Trades").Select(Function(r) Cells(r, "GainLoss")(0)).ToArray()
    End Function

    ''' <summary>
    ''' A brokerage report as the brokerage engine makes it: the account table filled on the
    ''' report's schema, shown with the broker in the header.
    ''' </summary>
    <Fact>
    Public Sub BrokerageAccountReportShowsTheAccounts()
        ProgramFolder.NewFolder()
        Dim oReporting As New CBrokerage("Paper Broker")
        Dim oData As New DataSet
        oReporting.GetAccountDataSchema(oData)
        Dim oRow As DataRow = oData.Tables("Accounts").NewRow()
        oRow("AccountName") = "Made"
        oRow("AccountNumber") = "M-1"
        oRow("Margin") = 50
        oRow("Cash") = 2500.5
        oRow("Equity") = 10250
        oRow("BuyingPower") = 5000
        oRow("RealizedPL") = 250
        oData.Tables("Accounts").Rows.Add(oRow)

        Dim colShown As Dictionary(Of String, List(Of String())) = Nothing
        Dim sHeader As String = Nothing
        ProgramFolder.ShowAndRead(Sub() oReporting.GenerateAccountSummary(oData, False),
                                  Sub(f)
                                      colShown = Shown(f)
                                      sHeader = f.Controls.Find("crvReport", True)(0).Controls.OfType(Of TextBox)().Single().Text
                                  End Sub)
        oReporting.Dispose()

        Assert.Equal("", ProgramFolder.ErrorLog())
        Assert.Equal({"Made", "M-1", "50", "2500.5", "10250", "5000", "250"}, colShown("Accounts").Single())
        Assert.Contains("BROKER: Paper Broker", sHeader)
    End Sub

    ''' <summary>
    ''' The performance summary of the profile's strategies (File, Print Reports): a row per
    ''' strategy with its back-test trades, winners and hit rate, read from the saved orders.
    ''' </summary>
    <Fact>
    Public Sub PerformanceSummaryReportShowsTheStrategiesTrades()
        ProgramFolder.NewFolder()
        Dim oDB As DAO.Database = ProgramFolder.ResultsDatabase()
        ProgramFolder.Profile("MADE")
        OrdersTests.SaveTrades(oDB)
        Dim oSummary As New CPerformanceSummary(oDB)
        Assert.True(oSummary.Initialize("Stocks", {"Made"}, "Made", enuPeriodicity.enuPeriodDaily, 1, New TypeAnalyzeSettings))

        Dim colShown As Dictionary(Of String, List(Of String())) = Nothing
        ProgramFolder.ShowAndRead(Sub() oSummary.GenerateReport(False, enuReportTypes.enuStrategyPerformanceSummary),
                                  Sub(f)
                                      colShown = Shown(f)
                                  End Sub)

        Assert.Equal("", ProgramFolder.ErrorLog())
        ' Item, then the back test's trades, profitable trades and hit rate.
        Assert.Equal({"Made", "4", "3", "75"}, colShown("Perf_Summ_Both").Single(Function(r) r(0) = "Made").Take(4).ToArray())
        Assert.Equal({"Made", "0", "0", "0"}, colShown("Perf_Summ_Shorts").Single(Function(r) r(0) = "Made").Take(4).ToArray())
    End Sub

    ''' <summary>
    ''' The voteline reports (the report setup's Voteline and Voteline Summary) open in the report
    ''' window and answer that they were shown.
    ''' </summary>
    <Theory>
    <InlineData(enuReportTypes.enuVoteLineReport, "Voteline Report")>
    <InlineData(enuReportTypes.enuVoteLineSummary, "Voteline Summary Report")>
    Public Sub VotelineReportsAnswerThatTheyWereShown(ByVal nReportType As enuReportTypes, ByVal sTitle As String)
        ProgramFolder.NewFolder()
        Dim bShown As Boolean
        Dim sShownTitle As String = Nothing
        ProgramFolder.ShowAndRead(Sub() bShown = New CVoteline().GenerateReport(nReportType, False),
                                  Sub(f) sShownTitle = f.Text)

        Assert.Equal("", ProgramFolder.ErrorLog())
        Assert.Contains(sTitle, sShownTitle)
        Assert.True(bShown)
    End Sub

    Private Shared msColumns() As String = {"TradeID", "SymbolID", "Symbol", "Country", "Exchange", "SymbolType", "Quantity", "Long", "EntryDate", "EntryPrice", "ExitDate", "ExitPrice", "GainLoss", "GainLossPercent", "CurrentEquity"}

    Private Shared Function Cells(ByVal asRow() As String, ByVal ParamArray asColumns() As String) As String()
        Return asColumns.Select(Function(c) asRow(Array.IndexOf(msColumns, c))).ToArray()
    End Function

End Class
