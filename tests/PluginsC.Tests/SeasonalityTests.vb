Imports Xunit
Imports ZenveLor

''' <summary>
''' 022's seasonality indicators, found and created in the program folder's Plugins\ the way the
''' voting engine's loader does it, on a made daily series worked out by hand.
''' </summary>
Public Class SeasonalityTests

    Public Sub New()
        ProgramFolder.Start()
    End Sub

    <Fact>
    Public Sub TheLoaderRegistersTheSeasonalityIndicatorsUnderTheNamesTheScriptsAskFor()
        Dim colIndicators = Registered("VTSeasonalityModule110.nsl.dll", GetType(CIndicatorBase))

        ' 052's SEA, SEAM, SEAQ, SEACOR and SEAD functions ask for them by these names.
        Assert.Equal("VTSeasonalityModule110.CMarketSeasonality", colIndicators("Seasonality"))
        Assert.Equal("VTSeasonalityModule110.CMonthlyYield", colIndicators("Seasonality Monthly"))
        Assert.Equal("VTSeasonalityModule110.CQuarterlyYield", colIndicators("Seasonality Quarterly"))
        Assert.Equal("VTSeasonalityModule110.CSeasonalCorrelation", colIndicators("Seasonal Correlation"))
        Assert.Equal("VTSeasonalityModule110.CDirectionalSeasonality", colIndicators("Seasonality Direction"))
        Assert.Equal(221, Create(Of CLibraryBase)("VTSeasonalityModule110.nsl.dll", "VTSeasonalityModule110.CSystemsLib").LibraryID)
    End Sub

    ''' <summary>
    ''' Two bars of 2019 at 100, then 2020 rising 1% a day for three days (101, 102.01, 103.0301)
    ''' and holding. The year of the first bar (2019) gives no profile, so the profile of 2019 to
    ''' 2020 is 2020's alone: 1% on each of the first three trading days of the year, then 0. The
    ''' seasonality compounds it from each year's first day: 2020 reads 1, 2.01, 3.0301, 3.0301; the
    ''' first year stays 0.
    ''' </summary>
    <Fact>
    Public Sub SeasonalityCompoundsTheAverageDailyChangeOfEachDayOfTheYear()
        Dim oDP As New CMadeDP({#12/30/2019#, #12/31/2019#, #1/2/2020#, #1/3/2020#, #1/6/2020#, #1/7/2020#}, {100, 100, 101, 102.01, 103.0301, 103.0301})
        Dim oIndicator As CIndicatorBase = Create(Of CIndicatorBase)("VTSeasonalityModule110.nsl.dll", "VTSeasonalityModule110.CMarketSeasonality")
        oIndicator.ParameterValue(0) = 2019
        oIndicator.ParameterValue(1) = 2020
        Dim afSeasonality() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean

        Assert.True(oIndicator.GetEntryFilterData(oDP, New VTIndi110.CIndicatorLib, afSeasonality, afShort, bSeparate))

        Dim afExpected() As Single = {0, 0, 1, 2.01, 3.0301, 3.0301}
        Assert.Equal(afExpected.Length, afSeasonality.Length)
        For i As Integer = 0 To afExpected.Length - 1
            Assert.Equal(afExpected(i), afSeasonality(i), 3)
        Next
    End Sub

End Class
