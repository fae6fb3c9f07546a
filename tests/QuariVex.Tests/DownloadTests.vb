Imports QuariVex
Imports VelnoMex
Imports ZenveLor

''' <summary>
''' The end-of-day download: a symbol's history from the distribution stand-in into the local
''' store, and read back through the OmniData history provider as the program loads a chart.
''' </summary>
<Collection(COmniDataFolder.COLLECTION)>
Public Class DownloadTests

    Private ReadOnly moFolder As COmniDataFolder

    Public Sub New(ByVal oFolder As COmniDataFolder)
        moFolder = oFolder
    End Sub

    <Fact>
    Public Sub DownloadedHistoryIsReadBackFromTheLocalStore()
        Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing
        Dim afClose() As Single = Nothing, afVolume() As Single = Nothing, afOpenInt() As Single = Nothing
        Dim dLastUpdated As Date, dStartRequested As Date

        ' Only the symbols asked for are downloaded (no OmniData install on this machine).
        goGlobals.DownloadFLSymbolsOnly = True
        Assert.True(moFolder.BatchDownload.DownloadSymbol("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock))

        Dim oHistory As INSLoadSave = New CLSNSData
        Dim nNumRec As Integer = oHistory.LoadData("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuEOD, 10000, Date.MaxValue, _
                                                   enuPeriodicity.enuPeriodDaily, 1, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, dLastUpdated, dStartRequested)

        ' The made history: the weekdays of 2023 and of 2024's first two months, the first close
        ' 20 + 5 sin 0 = 20.
        Assert.Equal(304, nNumRec)
        Assert.Equal(New Date(2023, 1, 2), adDate(0))
        Assert.Equal(New Date(2024, 2, 29), adDate(nNumRec - 1))
        Assert.Equal(20.0F, afClose(0))
    End Sub

    ''' <summary>With the dividend adjustment on, a dividend in the local store is taken off the prices before its day.</summary>
    <Fact>
    Public Sub DividendIsTakenOffTheEarlierPrices()
        Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing
        Dim afClose() As Single = Nothing, afVolume() As Single = Nothing, afOpenInt() As Single = Nothing
        Dim dLastUpdated As Date, dStartRequested As Date

        goGlobals.DownloadFLSymbolsOnly = True
        Assert.True(moFolder.BatchDownload.DownloadSymbol("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock))
        ' A dividend of 1.00 on 2 January 2024, in the local store's dividends file of that day.
        Dim oDividend As New CSymbolSplit With {.tSymbol = New TypeSymbol("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)}
        oDividend.Add(#1/2/2024#, #1/2/2024#, 1.0F)
        modDataGlobal.goDBUpdates.SaveSplits("US", enuSymbolType.enuSymbolTypeStock, #1/2/2024#, False, True, False, New SortedList From {{"ACME", oDividend}})
        goGlobals.OmniDataDividendsAdjustment = True
        Try
            modDataGlobal.RefreshCache(enuSymbolType.enuSymbolTypeStock, False)
            Dim oHistory As INSLoadSave = New CLSNSData
            oHistory.LoadData("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuEOD, 10000, Date.MaxValue, _
                              enuPeriodicity.enuPeriodDaily, 1, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, dLastUpdated, dStartRequested)
            ' The first close, 20, less the dividend.
            Assert.Equal(19.0F, afClose(0))
        Finally
            goGlobals.OmniDataDividendsAdjustment = False
        End Try
    End Sub

End Class
