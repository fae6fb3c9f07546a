Imports ZenveLor
Imports VelnoMex

''' <summary>The mouse wheel on a chart window, as the window hands it to the launcher (FormMouseWheel).</summary>
Public Class ChartMouseWheelTests

    ''' <summary>
    ''' With Options' multi-timeframe candles (the default) the wheel leaves the chart's zoom alone;
    ''' with multi-timeframe zoom chosen it shows more bars, and turned back it shows as many as before.
    ''' </summary>
    <Fact>
    Public Sub TheWheelZoomsTheChartWhenOptionsChooseTheZoom()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oChart As CyraLia.CChart = ChartMouseTests.Chart(oWindow)
        Dim nID As Short = CShort(ChartMouseTests.Member(oWindow, "WindowID"))
        Dim fScale As Single = oChart.AdjustDateScale
        Try
            Converted().FormMouseWheel(nID, 0S, 0S, 120, 300.0F, 150.0F)
            Assert.Equal(fScale, oChart.AdjustDateScale)
            goGlobals.goIni.SaveData("MTCMouseWheel", "MTZoom", True)
            Converted().FormMouseWheel(nID, 0S, 0S, 120, 300.0F, 150.0F)
            Assert.True(oChart.AdjustDateScale > fScale)
            Converted().FormMouseWheel(nID, 0S, 0S, -120, 300.0F, 150.0F)
            Assert.Equal(fScale, oChart.AdjustDateScale)
        Finally
            goGlobals.goIni.SaveData("MTCMouseWheel", "MTZoom", False)
            ChartMouseTests.CloseChart(oWindow)
        End Try
    End Sub

End Class
