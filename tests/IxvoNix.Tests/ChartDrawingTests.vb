Imports System.Reflection
Imports ZenveLor

''' <summary>The drawing tools on a chart, as the window's mouse events hand them to the launcher.</summary>
Public Class ChartDrawingTests

    Private Shared Function Drawings(ByVal oWindow As Object) As List(Of IOTGraph)
        Return CType(ChartMouseTests.Member(ChartMouseTests.Chart(oWindow), "mcolGraphs"), List(Of IOTGraph)).Where(Function(g) g.Type = enuGraphType.enuGraphTypeLine).ToList()
    End Function

    ''' <summary>A trend line drawn with the Line tool is kept for the symbol: the chart opened again shows it.</summary>
    <Fact>
    Public Sub ATrendLineDrawnIsFoundAgainWhenTheChartOpensAgain()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim nBefore As Integer = Drawings(oWindow).Count
        Dim nID As Short = CShort(ChartMouseTests.Member(oWindow, "WindowID"))
        Converted().DrawCommand(enuDrawCommand.enuDrawLine)
        Converted().FormMouseDown(nID, 1S, 0S, 150.0F, 150.0F)
        Converted().FormMouseMove(nID, 1S, 0S, 250.0F, 120.0F)
        Converted().FormMouseUp(nID, 1S, 0S, 250.0F, 120.0F)
        Converted().DrawCommand(enuDrawCommand.enuDrawPointer)
        Assert.Equal(nBefore + 1, Drawings(oWindow).Count)
        ChartMouseTests.CloseChart(oWindow)

        oWindow = ChartMouseTests.OpenChart("ACME")
        Assert.Equal(nBefore + 1, Drawings(oWindow).Count)
        ' Deleted with the Delete key, it stays away.
        Dim oLine As IOTGraph = Drawings(oWindow).Last()
        GetType(CyraLia.CChart).GetField("moActiveGraph", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(ChartMouseTests.Chart(oWindow), oLine)
        Dim nKey As Short = CShort(Windows.Forms.Keys.Delete)
        Converted().FormKeyDown(CShort(ChartMouseTests.Member(oWindow, "WindowID")), nKey, 0S)
        Assert.Equal(nBefore, Drawings(oWindow).Count)
        ChartMouseTests.CloseChart(oWindow)
        oWindow = ChartMouseTests.OpenChart("ACME")
        Assert.Equal(nBefore, Drawings(oWindow).Count)
        ChartMouseTests.CloseChart(oWindow)
    End Sub

    ''' <summary>View > Patterns Feature puts the pattern engine's plot on the charts, and takes it away again.</summary>
    <Fact>
    Public Sub ThePatternsFeaturePlotsThePatternsOnTheCharts()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim fnPatterns As Func(Of Integer) = Function() CType(ChartMouseTests.Member(ChartMouseTests.Chart(oWindow), "mcolPlots"), List(Of IOTSystemPlotEx)).Where(Function(p) p.PlotType = enuPlotType.enuPlotTypePatterns).Count()
        Assert.Equal(0, fnPatterns())
        Item("mnuViewPatternsFeature").PerformClick()
        Assert.Equal(1, fnPatterns())
        Assert.True(VTProcess110.modMain.goAnalyzeServer.AnalyzePatterns)
        ' The analysis the feature asked for is run here (the symbol timer's work).
        Dim colQueue As ICollection = CType(ChartMouseTests.Member(Converted(), "mcolSymbolCommands"), ICollection)
        For nTick As Integer = 1 To 50
            If colQueue.Count = 0 Then Exit For
            Converted().tmrProcessSymbolTimer()
        Next
        Item("mnuViewPatternsFeature").PerformClick()
        Assert.Equal(0, fnPatterns())
        ChartMouseTests.CloseChart(oWindow)
    End Sub

End Class
