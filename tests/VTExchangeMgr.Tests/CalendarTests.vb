Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTExchangeMgr110

''' <summary>
''' The calendars of the shipped exchange database (US stock exchanges, 09:30 to 16:00 Eastern,
''' the US market holidays): bar dates come back in UTC, 13:30 while New York keeps summer time
''' and 14:30 in winter.
''' </summary>
Public Class CalendarTests

    <Fact>
    Public Sub DailyBarsSkipWeekendsAndHolidays()
        Dim oMgr As CTradePeriodMgr = NewManager()
        ' Thursday 4 July 2024 is a holiday, 6 July a Saturday.
        Assert.Equal(#7/3/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/4/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
        Assert.Equal(#7/5/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/6/2024 12:00#, enuPeriodicity.enuPeriodDaily, 1))
        Assert.Equal(2, oMgr.NumTradeBarsBetween("US", "NASDAQ", #7/3/2024 15:00#, #7/8/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
        Assert.Equal(#7/5/2024 13:30#, oMgr.DateBarsAfter("US", "NASDAQ", #7/3/2024 15:00#, 1, enuPeriodicity.enuPeriodDaily, 1))
    End Sub

    ''' <summary>
    ''' 13:45 UTC lies in the session in July and before the open in January, where the bar is the
    ''' last one of the session before (Friday 29 December: 1 January is a holiday).
    ''' </summary>
    <Fact>
    Public Sub SessionsFollowDaylightSavingTime()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Assert.Equal(#7/2/2024 13:45#, oMgr.MakeTradeDate("US", "NYSE", #7/2/2024 13:45#, enuPeriodicity.enuPeriodMinutes, 15))
        Assert.Equal(#12/29/2023 20:45#, oMgr.MakeTradeDate("US", "NYSE", #1/2/2024 13:45#, enuPeriodicity.enuPeriodMinutes, 15))
        Assert.Equal(#1/2/2024 14:45#, oMgr.MakeTradeDate("US", "NYSE", #1/2/2024 14:45#, enuPeriodicity.enuPeriodMinutes, 15))
        Dim oTP As INSTradePeriodPC = oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1)
        Assert.True(oTP.IsDuringDST(#7/2/2024 12:00#))
        Assert.Equal(#1/8/2024 14:30#, oTP.SessionOpen(#1/10/2024#, 0))
        Assert.Equal(#7/2/2024 13:30#, oMgr.ConvertDate(#7/2/2024 9:30#, enuNSTimeZone.enuTZEastern, enuNSTimeZone.enuTZGreenwich, True))
        Assert.Equal(#7/2/2024 14:30#, oMgr.ConvertDate(#7/2/2024 9:30#, enuNSTimeZone.enuTZEastern, enuNSTimeZone.enuTZGreenwich, False))
    End Sub

    ''' <summary>Weekly and monthly bars start on their first trading day.</summary>
    <Fact>
    Public Sub LongerBarsStartOnTheirFirstTradingDay()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Assert.Equal(#7/8/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/10/2024 15:00#, enuPeriodicity.enuPeriodWeekly, 1))
        Assert.Equal(#7/1/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/15/2024 15:00#, enuPeriodicity.enuPeriodMonthly, 1))
        Assert.Equal(#1/2/2024 14:30#, oMgr.MakeTradeDate("US", "NASDAQ", #1/15/2024 15:00#, enuPeriodicity.enuPeriodMonthly, 1))
    End Sub

    <Fact>
    Public Sub ExchangesAreListedByCountry()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Assert.Equal(1, oMgr.CountriesList.Count)
        Assert.True(oMgr.CountriesList.Contains("US"))
        Assert.Equal(3, oMgr.ExchangesList.Count)
        Assert.Equal({"AMEX", "NASDAQ", "NYSE"}, oMgr.ExchangesForCountry("us").ToArray())
    End Sub

    ''' <summary>
    ''' An exchange the database doesn't hold gets the default exchange's calendar; a sub-exchange
    ''' ("NYSE-ARCA") its parent's.
    ''' </summary>
    <Fact>
    Public Sub UnknownExchangesUseAKnownCalendar()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Assert.Equal("NASDAQ", oMgr.GetReference("", "US", "NOSUCH", enuPeriodicity.enuPeriodDaily, 1).Exchange)
        Assert.Equal("NYSE", oMgr.GetReference("", "US", "NYSE-ARCA", enuPeriodicity.enuPeriodDaily, 1).Exchange)
    End Sub

    ''' <summary>
    ''' An exchange the database doesn't hold gets the default exchange's calendar in the time zone
    ''' asked for, and releasing it leaves whole the calendar the manager's date helpers use.
    ''' </summary>
    <Fact>
    Public Sub UnknownExchangesGetTheirOwnCalendarInTheZoneAskedFor()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Dim dEastern As Date = oMgr.GetReference("", "US", "NASDAQ", enuPeriodicity.enuPeriodDaily, 1, enuNSTimeZone.enuTZEastern).MakeTradeDate(#7/4/2024 15:00#)
        Assert.NotEqual(#7/3/2024 13:30#, dEastern)
        Assert.Equal(#7/3/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/4/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
        Dim oTP As INSTradePeriodPC = oMgr.GetReference("", "US", "NOSUCH", enuPeriodicity.enuPeriodDaily, 1, enuNSTimeZone.enuTZEastern)
        Assert.Equal(dEastern, oTP.MakeTradeDate(#7/4/2024 15:00#))
        oMgr.FreeReference(oTP, Nothing)
        Assert.Equal(#7/3/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/4/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
    End Sub

    ''' <summary>
    ''' A sub-exchange's calendar released by its last holder goes, and the next caller gets a new one.
    ''' </summary>
    <Fact>
    Public Sub ReleasedSubExchangeCalendarsAreMadeAnew()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Dim oFirst As INSTradePeriodPC = oMgr.GetReference("", "US", "NYSE-ARCA", enuPeriodicity.enuPeriodDaily, 1)
        oMgr.FreeReference(oFirst, Nothing)
        Dim oNext As INSTradePeriodPC = oMgr.GetReference("", "US", "NYSE-ARCA", enuPeriodicity.enuPeriodDaily, 1)
        Assert.NotSame(oFirst, oNext)
        Assert.Equal(#7/3/2024 13:30#, oNext.MakeTradeDate(#7/4/2024 15:00#))
    End Sub

    ''' <summary>
    ''' Switching the time zone mode reloads the exchanges; calendars held meanwhile go on.
    ''' </summary>
    <Fact>
    Public Sub CalendarsHeldGoOnWhenTheZoneModeChanges()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Dim oTP As INSTradePeriodPC = oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1)
        oMgr.UseExchangeTimeZone = Not oMgr.UseExchangeTimeZone
        Assert.Equal(#7/3/2024 13:30#, oTP.MakeTradeDate(#7/4/2024 15:00#))
    End Sub

    ''' <summary>A year holds 12 monthly and 4 quarterly bars.</summary>
    <Fact>
    Public Sub MonthlyAndQuarterlyBarsAreCountedPerYear()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Assert.Equal(12, oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodMonthly, 1).NumBarsPerYear)
        Assert.Equal(4, oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodQuarterly, 1).NumBarsPerYear)
    End Sub

    ''' <summary>
    ''' Callers of one calendar share it, and its clients hear when Reset makes it again; once the
    ''' last reference goes, a new one is made.
    ''' </summary>
    <Fact>
    Public Sub CalendarsAreSharedUntilTheLastReferenceGoes()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Dim oClient As New CClient
        Dim oFirst As INSTradePeriodPC = oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodMinutes, 5, enuNSTimeZone.enuTZSystem, oClient)
        Assert.Same(oFirst, oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodMinutes, 5, enuNSTimeZone.enuTZSystem, oClient))
        oMgr.Reset()
        Assert.Contains(ITradePeriodNotify.enuTradePeriodChangedType.initialized, oClient.anMessages)
        oMgr.FreeReference(oFirst, oClient)
        Assert.Same(oFirst, oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodMinutes, 5))
        oMgr.FreeReference(oFirst, Nothing)
        oMgr.FreeReference(oFirst, oClient)
        Assert.NotSame(oFirst, oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodMinutes, 5))
    End Sub

    ''' <summary>
    ''' A chart type not based on time (Renko) without data of its own answers from its base
    ''' calendar: its sessions and the holidays are the exchange's, a date stays as it is.
    ''' </summary>
    <Fact>
    Public Sub CalendarsNotBasedOnTimeLeanOnTheirBase()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Dim oRenko As INSTradePeriodPC = oMgr.GetReferenceEx("ABC", "US", "NYSE", enuPeriodicity.enuPeriodRenko, 1, enuPeriodicity.enuPeriodDaily, 1,
                                                             enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
        Assert.Equal(#7/8/2024 13:30#, oRenko.SessionOpen(#7/10/2024#, 0))
        Assert.True(oRenko.IsHoliday(#7/4/2024 15:00#))
        Assert.Equal(#7/10/2024 15:00#, oRenko.MakeTradeDate(#7/10/2024 15:00#))
    End Sub

    Private Class CClient
        Implements ITradePeriodNotify
        Public anMessages As New List(Of ITradePeriodNotify.enuTradePeriodChangedType)
        Public Sub NotifyChange(ByVal oTradePeriod As INSTradePeriodPC, ByVal nMessage As ITradePeriodNotify.enuTradePeriodChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements ITradePeriodNotify.NotifyChange
            anMessages.Add(nMessage)
        End Sub
    End Class
End Class
