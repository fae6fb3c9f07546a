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

    Private Shared Function LoadMadeBars() As CRTData
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1), New CPeriod(enuPeriodicity.enuPeriodWeekly, 1, enuPeriodicity.enuPeriodDaily, 1, String.Empty))
        Dim oData As CRTData = modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Assert.NotNull(oData)
        ' As the feed hands the history over (CDataServer.OnDataChange).
        Dim adDate() As Date = CType(madDates.Clone(), Date()), afOpen() As Single = CType(mafOpen.Clone(), Single())
        Dim afHigh() As Single = CType(mafHigh.Clone(), Single()), afLow() As Single = CType(mafLow.Clone(), Single())
        Dim afClose() As Single = CType(mafClose.Clone(), Single()), afVolume() As Single = CType(mafVolume.Clone(), Single())
        Dim afOpenInt(madDates.Length - 1) As Single
        oData.OnDataChange(enuPeriodicity.enuPeriodDaily, 1, madDates.Length, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, True, False)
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

End Class
