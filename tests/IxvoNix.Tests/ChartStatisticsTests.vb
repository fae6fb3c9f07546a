Imports System.Reflection
Imports ZenveLor

''' <summary>What a chart's template shows beside its plots: the statistics strip and the earnings mark.</summary>
Public Class ChartStatisticsTests

    ''' <summary>The shapes the chart's buffer (a member naming its handle) holds on the window's picture.</summary>
    Private Shared Function Shapes(ByVal oWindow As Object, ByVal sBuffer As String) As Integer
        Dim nBuffer As Integer = CInt(ChartMouseTests.Member(ChartMouseTests.Chart(oWindow), sBuffer))
        Dim oBuffer As Object = CType(ChartMouseTests.Member(ChartMouseTests.Member(oWindow, "moSurface"), "mcolBuffers"), IDictionary)(nBuffer)
        Return CType(ChartMouseTests.Member(oBuffer, "colShapes"), ICollection).Count
    End Function

    ''' <summary>The template as changed, applied and drawn.</summary>
    Private Shared Sub Draw(ByVal oWindow As Object)
        ChartMouseTests.Chart(oWindow).ApplyTemplate(False, False, CyraLia.CChartTemplate.enuTemplateUpdate.enuMainGraph)
        oWindow.GetType().GetMethod("Render", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oWindow, Nothing)
    End Sub

    ''' <summary>A statistic chosen on the Statistics tab is written in the chart's strip; Mark earnings puts the mark on the US stock's chart.</summary>
    <Fact>
    Public Sub TheStatisticChosenAndTheEarningsMarkAreDrawn()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oTemplate As CyraLia.CChartTemplate = ChartMouseTests.Chart(oWindow).Template
        Dim nField As Integer = oTemplate.RTField(0)
        Dim bEarnings As Boolean = oTemplate.MarkEarnings
        Try
            oTemplate.RTField(0) = -1
            oTemplate.MarkEarnings = False
            Draw(oWindow)
            Dim nStrip As Integer = Shapes(oWindow, "mlBidAskBuffer")
            Assert.Equal(0, Shapes(oWindow, "mlEarningsBuffer"))
            oTemplate.RTField(0) = enuChartField.enuChartFieldLast
            oTemplate.MarkEarnings = True
            Draw(oWindow)
            Assert.True(Shapes(oWindow, "mlBidAskBuffer") > nStrip)
            Assert.True(Shapes(oWindow, "mlEarningsBuffer") > 0)
        Finally
            oTemplate.RTField(0) = nField
            oTemplate.MarkEarnings = bEarnings
            ChartMouseTests.CloseChart(oWindow)
        End Try
    End Sub

End Class
