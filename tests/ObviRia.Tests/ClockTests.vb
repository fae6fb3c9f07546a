Imports ObviRia
Imports Xunit

''' <summary>CClock, the clock values averaged from each handle's latest readings.</summary>
Public Class ClockTests

    ''' <summary>A handle that reports again replaces its earlier reading, however often it reports.</summary>
    <Fact>
    Public Sub AHandleThatReportsAgainCountsOnlyItsLatestReading()
        Dim oClock As New CClock
        For Each fReading As Single In {0.3F, 0.2F, 0.1F}
            oClock.AddClock(1, fReading, fReading * 3)
        Next
        Assert.Equal(0.2F, oClock.ClockLeading, 5)
        Assert.Equal(0.2F, oClock.ClockTrend, 5)
    End Sub

End Class
