Imports VTProcess110

''' <summary>
''' The data object of a symbol (CRTData) as the data server makes it and the feed fills it: each
''' timeframe the data server loads gets its bars, a weekly timeframe built from the daily ones.
''' </summary>
Public Class RTDataTests

    ' Two weeks of made daily bars (NASDAQ, no holidays): 4-8 and 11-15 March 2024.
    Private Shared ReadOnly madDates() As Date = {#3/4/2024#, #3/5/2024#, #3/6/2024#, #3/7/2024#, #3/8/2024#, #3/11/2024#, #3/12/2024#, #3/13/2024#, #3/14/2024#, #3/15/2024#}
    Private Shared ReadOnly mafOpen() As Single = {100, 101, 103, 102, 104, 105, 103, 106, 107, 106}
    Private Shared ReadOnly mafHigh() As Single = {102, 104, 104, 105, 106, 106, 107, 108, 109, 108}
    Private Shared ReadOnly mafLow() As Single = {99, 100, 101, 101, 103, 102, 102, 105, 105, 104}
    Private Shared ReadOnly mafClose() As Single = {101, 103, 102, 104, 105, 103, 106, 107, 106, 105}
    Private Shared ReadOnly mafVolume() As Single = {1000, 1100, 1200, 1300, 1400, 1500, 1600, 1700, 1800, 1900}

    Private Shared Function LoadMadeBars(Optional ByVal nBars As Integer = 10) As CRTData
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1), New CPeriod(enuPeriodicity.enuPeriodWeekly, 1, enuPeriodicity.enuPeriodDaily, 1, String.Empty))
        Dim oData As CRTData = modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Assert.NotNull(oData)
        ' As the feed hands the history over (CDataServer.OnDataChange).
        Dim adDate() As Date = CType(madDates.Clone(), Date()), afOpen() As Single = CType(mafOpen.Clone(), Single())
        Dim afHigh() As Single = CType(mafHigh.Clone(), Single()), afLow() As Single = CType(mafLow.Clone(), Single())
        Dim afClose() As Single = CType(mafClose.Clone(), Single()), afVolume() As Single = CType(mafVolume.Clone(), Single())
        Dim afOpenInt(nBars - 1) As Single
        ReDim Preserve adDate(nBars - 1), afOpen(nBars - 1), afHigh(nBars - 1), afLow(nBars - 1), afClose(nBars - 1), afVolume(nBars - 1)
        oData.OnDataChange(enuPeriodicity.enuPeriodDaily, 1, nBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, True, False)
        Return oData
    End Function

    <Fact>
    Public Sub DailyBarsAreCompressedToWeekly()
        Dim oData As CRTData = LoadMadeBars()

        Dim oDaily As IOTDP = oData.DPObject(enuPeriodicity.enuPeriodDaily, 1)
        Assert.True(oDaily IsNot Nothing, ErrorLog())
        Assert.Equal(10, oDaily.NumRec)

        Dim oWeekly As IOTDP = oData.DPObject(enuPeriodicity.enuPeriodWeekly, 1)
        Assert.Equal(2, oWeekly.NumRec)
        ' Week 1: opens 100, high 106 (the 8th), low 99 (the 4th), closes 105, volume 6000.
        Assert.Equal({100.0F, 106.0F, 99.0F, 105.0F, 6000.0F}, {oWeekly.Open(0), oWeekly.High(0), oWeekly.Low(0), oWeekly.Close(0), oWeekly.Volume(0)})
        ' Week 2: opens 105, high 109 (the 14th), low 102 (the 11th and 12th), closes 105, volume 8500.
        Assert.Equal({105.0F, 109.0F, 102.0F, 105.0F, 8500.0F}, {oWeekly.Open(1), oWeekly.High(1), oWeekly.Low(1), oWeekly.Close(1), oWeekly.Volume(1)})
    End Sub

    ''' <summary>
    ''' The chart's statistics of the last bar (CChart's line of RT fields): with two daily bars
    ''' the net change reads the first bar's close.
    ''' </summary>
    <Fact>
    Public Sub TheStatisticsOfTheSecondBarReadTheFirst()
        Dim oData As CRTData = LoadMadeBars(2)
        ' The program's settings, as the start opens them: the statistics read the data service there.
        goGlobals.goIni = New CIni(IO.Path.Combine(msDir, "VelmeVik.otd"), "Ini")

        Assert.Equal(2, oData.DPObject(enuPeriodicity.enuPeriodDaily, 1).NumRec)
        ' Closes 101 and 103.
        Assert.Equal("Net: 2.00", oData.GetRTStatisticEx(enuChartField.enuChartFieldNet, enuPeriodicity.enuPeriodDaily, 1, False))
    End Sub

End Class
