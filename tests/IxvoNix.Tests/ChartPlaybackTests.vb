Imports ZenveLor

''' <summary>The playback popup's Play steps the charts bar by bar on the animation timer; Stop brings them back to the last bar.</summary>
Public Class ChartPlaybackTests

    <Fact>
    Public Sub PlayStepsTheChartsAndStopEndsThePlayback()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oChart As IGalmeLia = ChartMouseTests.Chart(oWindow)
        Dim dLast As Date = oChart.DP.Date(oChart.DP.NumRec - 1)
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("SetActive", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
        Converted().mnuPopupPlaybackPlayClick()
        Converted().tmrAnimationTimer()
        Dim dFirst As Date = oChart.RightDate
        Converted().tmrAnimationTimer()
        Assert.True(dFirst < dLast)
        Assert.Equal(oChart.DP.FindRecordByDate(dFirst) + 1, oChart.DP.FindRecordByDate(oChart.RightDate))
        Converted().mnuPopupPlaybackStopClick()
        Assert.Equal(dLast, oChart.RightDate)
        ChartMouseTests.CloseChart(oWindow)
    End Sub

End Class
