' Runs the example strategy's analysis for ACME, then adds an indicator to ACME's open chart and
' checks that no new error was logged. The steps go in a set order: the strategy file is copied
' before the Default profile is reopened, the chart is opened before the analysis is requested,
' and the signals are checked before the indicator is added.
Imports System.IO
Imports System.Reflection
Imports ZenveLor
Imports VelnoMex

''' <summary>The indicators on a chart whose symbol the analysis has run for.</summary>
Public Class ChartIndicatorTests

    ''' <summary>ACME analysed with the example strategy (its signals made): an indicator added to its chart is plotted, no error.</summary>
    <Fact>
    Public Sub AnIndicatorIsPlottedOnTheChartOfAnAnalysedSymbol()
        Program.Main()
        Directory.CreateDirectory(Path.Combine(msDir, "Strategies"))
        ' Overwrite is True, so a copy left by an earlier run does not make File.Copy throw.
        File.Copy(Path.Combine(msDir, "ExampleStrategy.ots"), Path.Combine(msDir, "Strategies", "Example.ots"), True)
        ' The profile is reopened only after the copy, so the strategy file is already in
        ' Strategies when the profile opens.
        Converted().mnuFileOpenProfileClick("Default")
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oCallback As IOTProcessCallback = goOTProcessCallback
        ' The flags combine analysis, the strategy run and a forced backtest in one bulk request,
        ' and ProcessCommands is called directly to run it now.
        oCallback.CmdRequestAddSymbolToAnalyze("", "", "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock,
                                               enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies Or enuSymbolCommand.enuSymbolAnalyzeForceBT,
                                               enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass.enuAnalyze)
        oCallback.ProcessCommands(False, True)
        Dim oChart As CyraLia.CChart = ChartMouseTests.Chart(oWindow)
        Dim oAnalyze As VTProcess110.CAnalyze = CType(ChartMouseTests.Member(oChart, "moAnalyze"), VTProcess110.CAnalyze)
        ' Signals for the best strategy at daily periodicity and 1 show that the analysis reached
        ' this chart's analyzer before the indicator goes on.
        Assert.NotNull(oAnalyze.SignalsPC(modUtilityMain.goVote.BestStrategy, enuPeriodicity.enuPeriodDaily, 1))
        ' The log is captured here, so only errors raised while the plot is added make the
        ' comparison fail.
        Dim sBefore As String = LoggedErrors()
        ' Both Public and NonPublic flags are given, so the lookup finds AddPlottable2 however it
        ' is declared.
        GetType(CyraLia.CChart).GetMethod("AddPlottable2", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(oChart,
            New Object() {New VTIndi110.CAccumulationSwingIndex, "VTIndi110.CAccumulationSwingIndex", 0, True, enuPCDChartZone.enuChartZonePlot1, True})
        Assert.Equal(sBefore, LoggedErrors())
        ChartMouseTests.CloseChart(oWindow)
    End Sub

End Class
