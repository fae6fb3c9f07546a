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

    ''' <summary>A file commands file waiting in the quotes folder is found as file commands, and is not taken for the SQL commands of its day.</summary>
    <Fact>
    Public Sub FileCommandsFileIsFoundApartFromTheSQLCommands()
        Dim sFile As String = modDataGlobal.goDBUpdates.GetFileName(enuFileType.enuFileCommands, "US", enuSymbolType.enuSymbolTypeStock, #3/4/2024#, False)
        Dim atFiles() As TypeFileInfo = Nothing, nNumFiles As Integer
        IO.File.WriteAllText(sFile, "")
        Try
            Assert.True(modDataGlobal.goDBUpdates.GetFileInfo(enuFileType.enuFileCommands, "US", enuSymbolType.enuSymbolTypeStock, #1/1/1970#, False, atFiles, nNumFiles))
            Assert.Equal(1, nNumFiles)
            Assert.False(modDataGlobal.goDBUpdates.GetFileInfo(enuFileType.enuSQLCommands, "US", enuSymbolType.enuSymbolTypeStock, #1/1/1970#, False, atFiles, nNumFiles))
        Finally
            IO.File.Delete(sFile)
        End Try
    End Sub

    ''' <summary>A fundamentals update posted after the last one is recorded with the name of the file it wrote.</summary>
    <Fact>
    Public Sub FundamentalsUpdateIsRecordedWithTheFileItWrote()
        Dim sServer As String = IO.Path.Combine(moFolder.Folder, "FundamentalsServer.otd")
        IO.File.Copy(IO.Path.Combine(moFolder.Folder, "_Stocks.OTD"), sServer)
        Dim oServer As New CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sServer)
        oServer.Open()
        Try
            oServer.ExecuteNonQuery("INSERT INTO [FundamentalReferences] VALUES ('MGSECT')")
            oServer.ExecuteNonQuery("CREATE TABLE [Fundamentals] ([MGTicker] TEXT(10), [DatePosted] TEXT(30), [MGStockNumberIndustryID] TEXT(10), [MGSECT] TEXT(10))")
            oServer.ExecuteNonQuery("INSERT INTO [Fundamentals] VALUES ('ACME', '" & CStr(#3/5/2024#) & "', '101', 'TECH')")

            modDataGlobal.goDBUpdates.UpdateFundamentalsUpdateTable(#3/5/2024#, #3/4/2024#, False, oServer, New String() {}, enuSymbolType.enuSymbolTypeInvalid)

            Dim sWritten As String = modDataGlobal.goDBUpdates.GetFundamentalsFileName("US", enuSymbolType.enuSymbolTypeStock, #3/5/2024#)
            Assert.True(IO.File.Exists(sWritten))
            Assert.Equal(sWritten, oServer.GetDataTable("SELECT [FileName] FROM [FundamentalUpdates]", "FundamentalUpdates").Rows(0)(0))
        Finally
            oServer.Close()
        End Try
    End Sub

End Class
