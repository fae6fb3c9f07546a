Imports System.IO
Imports System.Reflection
Imports ZenveLor

''' <summary>The trendline-break and pattern systems, each enabled on the example symbol's chart.</summary>
Public Class ChartSystemsTests

    ''' <summary>
    ''' Each system of the trendline-break and pattern-system libraries is plotted on ACME's daily
    ''' chart as the chart plots its template's systems (AddPlottable2), with no error logged: its
    ''' name shows the choices of its pattern's enum parameters, and a system of a free library
    ''' draws its signals (the trendline-break libraries stay behind their refused licences).
    ''' </summary>
    <Fact>
    Public Sub EveryTrendlineBreakAndPatternSystemIsPlottedOnTheChart()
        Program.Main()
        Dim atSymbols() As tSymbol = Nothing
        VelnoMex.modUtilityMain.goWorld.GetAllSymbols(atSymbols)
        Dim tAcme As tSymbol = atSymbols.First(Function(t) t.sSymbol = "ACME")
        Dim oMain As VTVelmeVikDLL110.CVTMain = Converted()
        Dim oWindow As Object = GetType(VTVelmeVikDLL110.CVTMain).GetMethod("OpenChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oMain, New Object() {tAcme, enuPeriodicity.enuPeriodDaily, 1S})
        Dim oChart As CyraLia.CChart = CType(oWindow.GetType().GetProperty("Chart", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oWindow), CyraLia.CChart)
        WaitFor(Function() oChart.DP IsNot Nothing AndAlso oChart.DP.NumRec > 0)

        Dim colSystems As SortedList = CType(GetType(VTVotingEngine110.CVotingEngineLib).Assembly.GetType("VTVotingEngine110.modSDK").GetField("gcolAllSystemsPath", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), SortedList)
        Dim asLibraries() As String = {"VTTLBSystems110.", "VTTLBSystemsThree110.", "VTTLBSystemsTwo110.", "VTRSITLB110.", "RALVOFEN.CSystemNSP31", "VTPatternSystemsThree110.", "VTPatternSystemsFive110.", "VTPatternSystems110.", "VTPatternSystemsTwo110."}
        Dim asProgIDs() As String = colSystems.Keys.Cast(Of String)().Where(Function(s) asLibraries.Any(Function(sLib) s.StartsWith(sLib, StringComparison.OrdinalIgnoreCase))).ToArray()
        Dim colPlots As New Dictionary(Of String, IOTSystemPlotEx)
        Dim nErrorsBefore As Integer = LoggedErrors().Length
        For Each sProgID As String In asProgIDs
            colPlots(sProgID) = oChart.AddPlottable2(VTVotingEngine110.CVotingEngineLib.CreatePlottableObject(sProgID), sProgID, 0, True, enuPCDChartZone.enuChartZoneNone, True)
        Next
        Dim nSignalGraphs As Integer = colPlots("VTPatternSystemsFive110.CSystemPATCON5").NumGraphs()
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("CloseChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oMain, New Object() {oWindow})

        Assert.Equal(44, asProgIDs.Length)
        Assert.Equal("", LoggedErrors().Substring(nErrorsBefore))
        Assert.StartsWith("BEARTLB (13, nAll, StopAtBreakOrBounce, ", colPlots("VTTLBSystemsThree110.CSystemBEARTLB").Name)
        Assert.StartsWith("PATCON5 (All, ", colPlots("VTPatternSystemsFive110.CSystemPATCON5").Name)
        Assert.True(nSignalGraphs > 0)
    End Sub

    ''' <summary>
    ''' A made symbol, TLBX (out/Data's text format): 40 closes falling from 60 to 50 with a ripple
    ''' of 1 every 8 bars, then 60 rising along the line 50 + 0.25 a bar in swings of 3 that touch it
    ''' at bars 40, 55, 70 and 85, then closes 3 to 8 under the line from bar 100. Bear Power
    ''' Trendline Break, with its defaults, on the symbol's chart: its library's licence is refused,
    ''' so the chart plots nothing of it; behind that check, its plot on the chart sells the break of
    ''' the bear power's rising trendline at bar 100, and the chart draws the signal on the price.
    ''' </summary>
    <Fact>
    Public Sub ATrendlineBreakSystemSellsTheBreakOnAMadeSymbolsChart()
        Program.Main()
        Dim fnRipple As Func(Of Integer, Integer, Single, Single) = Function(i, nPeriod, fHeight) fHeight * 2 * Math.Min(i Mod nPeriod, nPeriod - i Mod nPeriod) / nPeriod
        Dim afClose() As Single = Enumerable.Range(0, 108).Select(Function(i) CSng(If(i < 40, 60 - 0.25 * i + fnRipple(i, 8, 1), If(i < 100, 40 + 0.25 * i + fnRipple(i - 40, 15, 3), 65 - {3, 6, 7, 6.5, 7.5, 7, 8, 7.5}(i - 100))))).ToArray()
        Dim dDay As Date = #1/2/2023#
        Dim colLines As New List(Of String) From {"Date,Time,Open,High,Low,Close,Volume"}
        For i As Integer = 0 To afClose.Length - 1
            Dim fOpen As Single = afClose(Math.Max(0, i - 1))
            colLines.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:yyyyMMdd},0930,{1:0.00},{2:0.00},{3:0.00},{4:0.00},100000", dDay, fOpen, Math.Max(fOpen, afClose(i)) + 0.3, Math.Min(fOpen, afClose(i)) - 0.3, afClose(i)))
            dDay = dDay.AddDays(If(dDay.DayOfWeek = DayOfWeek.Friday, 3, 1))
        Next
        File.WriteAllLines(Path.Combine(msDir, "Data", "TLBX.csv"), colLines)
        Dim nErrorsBefore As Integer = LoggedErrors().Length
        Dim bGroup, bExists As Boolean
        VelnoMex.modUtilityMain.goWorld.AddSymbol("TLBX", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Trendline Made", "TLBX", "Made", 0, "CSV", "Data\TLBX.csv", bGroup, bExists, True)
        Dim tSymbol As New tSymbol With {.sSymbol = "TLBX", .sDisplaySymbol = "TLBX", .sName = "Trendline Made", .sCountry = "US", .sExchange = "NASDAQ", .sGroup = "Made", .nSymbolType = enuSymbolType.enuSymbolTypeStock}
        Dim oWindow As Object = GetType(VTVelmeVikDLL110.CVTMain).GetMethod("OpenChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {tSymbol, enuPeriodicity.enuPeriodDaily, 1S})
        Try
            Dim oChart As CyraLia.CChart = CType(oWindow.GetType().GetProperty("Chart", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oWindow), CyraLia.CChart)
            Assert.True(WaitFor(Function() oChart.DP IsNot Nothing AndAlso oChart.DP.NumRec = afClose.Length), LoggedErrors())
            Dim oSystem As CSystemBase = CType(VTVotingEngine110.CVotingEngineLib.CreatePlottableObject("VTTLBSystemsThree110.CSystemBEARTLB"), CSystemBase)
            Dim oPlot As IOTSystemPlotEx = oChart.AddPlottable2(oSystem, "VTTLBSystemsThree110.CSystemBEARTLB", 0, True, enuPCDChartZone.enuChartZoneNone, True)
            Assert.Equal(0, oPlot.NumGraphs())

            ' Plotted as the chart plots a licensed system when it is added (its pane not yet chosen).
            Dim oSignals As New VelnoMex.CSignals
            oPlot.PlotArea = enuPCDChartZone.enuChartZoneNone
            oSystem.CreatePlot(CType(oChart.DP, CNSDPBase), oSignals, New VTIndi110.CIndicatorLib, CType(oPlot, CSystemPlotBase))
            Dim nGraphs As Integer = oPlot.NumGraphs()
            oPlot.PlotPriceSignals(oSignals)
            Assert.Equal(1, oSignals.NumberOfSignals)
            Assert.Equal(enuSignals.enuSignalsShort, oSignals.ArrSignals(0))
            Assert.Equal(100, oSignals.ArrRecordNumbers(0))
            Assert.Equal(nGraphs + 1, oPlot.NumGraphs())
            Assert.Equal("", LoggedErrors().Substring(nErrorsBefore))
        Finally
            GetType(VTVelmeVikDLL110.CVTMain).GetMethod("CloseChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
            VelnoMex.modUtilityMain.goWorld.RemoveSymbol("TLBX", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Made", True)
        End Try
    End Sub

End Class
