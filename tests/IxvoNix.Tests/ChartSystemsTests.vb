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

End Class
