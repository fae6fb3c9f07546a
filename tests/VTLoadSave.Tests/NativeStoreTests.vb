' Checks that the program's own price store writes bars for a symbol, profile and period into a
' database and returns them unchanged. Each test calls ProgramFolder.Prepare first. Prepare builds
' one temporary program folder for the whole run and then reuses it, so every test here shares the
' same databases, and the tests keep apart by using different symbols. A test makes a store, calls
' SaveData, reads the row back with LoadData, and calls Terminate at the end.
Imports Xunit
Imports ZenveLor
Imports VTLoadSave110

''' <summary>
''' The program's own price store (CLSDalriza): bars saved for a symbol and period are packed into
''' its database, which is made from the shipped empty one, and read back.
''' </summary>
Public Class NativeStoreTests

    ''' <summary>
    ''' Builds nCount daily bars starting at dFirst, resizing and filling the six ByRef arrays and
    ''' returning the dates. Each price is fBase plus the bar's index, plus or minus a half, a
    ''' quarter or an eighth, which a Single holds exactly, so the values read back can be compared
    ''' with Assert.Equal. For example, fBase 100 and n = 2 give open 102, high 102.5, low 101.75,
    ''' close 102.125, volume 3000 and open interest 2.
    ''' </summary>
    Private Shared Function Bars(ByVal dFirst As Date, ByVal nCount As Integer, ByVal fBase As Single, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single) As Date()
        Dim adDate(nCount - 1) As Date
        ReDim afOpen(nCount - 1), afHigh(nCount - 1), afLow(nCount - 1), afClose(nCount - 1), afVolume(nCount - 1), afOpenInt(nCount - 1)
        For n As Integer = 0 To nCount - 1
            adDate(n) = dFirst.AddDays(n)
            afOpen(n) = fBase + n : afHigh(n) = fBase + n + 0.5F : afLow(n) = fBase + n - 0.25F
            afClose(n) = fBase + n + 0.125F : afVolume(n) = 1000 * (n + 1) : afOpenInt(n) = n
        Next
        Return adDate
    End Function

    <Fact>
    Public Sub ExportedBarsAreReadBack()
        ProgramFolder.Prepare()
        Dim oStore As INSLoadSave = New CLSDalriza
        Dim afOpen(), afHigh(), afLow(), afClose(), afVolume(), afOpenInt() As Single
        ' The first date carries a time of day, 14:30, so the exact equality of the dates read
        ' back shows that the store keeps the time as well as the day.
        Dim adDate() As Date = Bars(#3/4/2024 14:30#, 5, 100, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

        Assert.Equal("Dalriza", oStore.VendorName)
        ' SaveData returns the number of bars stored. The argument 100 is the number of bars kept,
        ' which is above the five given, and the final date is the one LoadData later hands back
        ' in dRequested.
        Assert.Equal(5, oStore.SaveData("IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "IBM", "", enuProfileMode.enuRT, enuPeriodicity.enuPeriodDaily, 1, False, 5,
                                        adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, 100, #3/1/2024#))

        Dim adRead() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        Dim dUpdated, dRequested As Date
        Assert.Equal(5, oStore.LoadData("IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuRT, 100, Now, enuPeriodicity.enuPeriodDaily, 1,
                                        adRead, afO, afH, afL, afC, afV, afOI, dUpdated, dRequested))
        Assert.Equal(adDate, adRead)
        Assert.Equal(afOpen, afO) : Assert.Equal(afHigh, afH) : Assert.Equal(afLow, afL)
        Assert.Equal(afClose, afC) : Assert.Equal(afVolume, afV) : Assert.Equal(afOpenInt, afOI)
        Assert.Equal(#3/1/2024#, dRequested)
        ' The save stamps dUpdated itself instead of taking it from the caller, so the test only
        ' checks that it falls within five minutes of now.
        Assert.True(Now.Subtract(dUpdated).TotalMinutes < 5)
        Assert.True(IO.File.Exists(IO.Path.Combine(ProgramFolder.msDir, "Database", "SymData.mdb")))

        ' Another period of the symbol is another row.
        Assert.Equal(0, oStore.LoadData("IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuRT, 100, Now, enuPeriodicity.enuPeriodWeekly, 1,
                                        adRead, afO, afH, afL, afC, afV, afOI, dUpdated, dRequested))
        oStore.Terminate()
    End Sub

    ''' <summary>
    ''' Bars that start inside the stored ones replace them from that date on, and only the newest
    ''' nBarsToSave bars are kept.
    ''' </summary>
    <Fact>
    Public Sub LaterBarsAreMergedAndTheOldestCut()
        ProgramFolder.Prepare()
        Dim oStore As INSLoadSave = New CLSDalriza
        Dim afOpen(), afHigh(), afLow(), afClose(), afVolume(), afOpenInt() As Single
        Dim adDate() As Date = Bars(#5/1/2024#, 5, 10, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
        oStore.SaveData("MSFT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "MSFT", "", enuProfileMode.enuEOD, enuPeriodicity.enuPeriodDaily, 1, False, 5,
                        adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, 100, #5/1/2024#)
        ' The second batch starts on 5/4, inside the stored 5/1 to 5/5, with opens 50 to 53 and 6
        ' bars kept. The stored 5/1 to 5/3 stay and 5/4 to 5/7 come from the new batch, seven bars
        ' in all. Cutting the oldest leaves 5/2 to 5/7, so SaveData returns 6 and the opens read
        ' back are 11, 12, 50, 51, 52 and 53.
        adDate = Bars(#5/4/2024#, 4, 50, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
        Assert.Equal(6, oStore.SaveData("MSFT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "MSFT", "", enuProfileMode.enuEOD, enuPeriodicity.enuPeriodDaily, 1, False, 4,
                                        adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, 6, #5/1/2024#))

        Dim adRead() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        Assert.Equal(6, oStore.LoadData("MSFT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuEOD, 100, Now, enuPeriodicity.enuPeriodDaily, 1,
                                        adRead, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Assert.Equal({#5/2/2024#, #5/3/2024#, #5/4/2024#, #5/5/2024#, #5/6/2024#, #5/7/2024#}, adRead)
        Assert.Equal({11.0F, 12, 50, 51, 52, 53}, afO)
        ' The end-of-day profile keeps its own file.
        Assert.True(IO.File.Exists(IO.Path.Combine(ProgramFolder.msDir, "Database", "SymDataEOD.mdb")))
        oStore.Terminate()
    End Sub

    ''' <summary>
    ''' A new symbol saved with more bars than are kept: the newest nBarsToSave are stored, and the
    ''' caller's own arrays come back as they went in.
    ''' </summary>
    <Fact>
    Public Sub SavingMoreBarsThanAreKeptLeavesTheCallersBarsAlone()
        ProgramFolder.Prepare()
        Dim oStore As INSLoadSave = New CLSDalriza
        Dim afOpen(), afHigh(), afLow(), afClose(), afVolume(), afOpenInt() As Single
        Dim adDate() As Date = Bars(#6/3/2024#, 5, 20, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
        ' Five bars from 6/3 are saved with only 3 kept, so the newest three (6/5, 6/6 and 6/7)
        ' are stored, the count is 3 and their opens are 22, 23 and 24.
        Assert.Equal(3, oStore.SaveData("ORCL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "ORCL", "", enuProfileMode.enuRT, enuPeriodicity.enuPeriodDaily, 1, False, 5,
                                        adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, 3, #6/3/2024#))
        ' The caller's arrays are checked after the save: trimming to nBarsToSave has left all
        ' five dates and opens in them as they were passed.
        Assert.Equal({#6/3/2024#, #6/4/2024#, #6/5/2024#, #6/6/2024#, #6/7/2024#}, adDate)
        Assert.Equal({20.0F, 21, 22, 23, 24}, afOpen)

        Dim adRead() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        Assert.Equal(3, oStore.LoadData("ORCL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuRT, 100, Now, enuPeriodicity.enuPeriodDaily, 1,
                                        adRead, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Assert.Equal({#6/5/2024#, #6/6/2024#, #6/7/2024#}, adRead)
        Assert.Equal({22.0F, 23, 24}, afO)
        oStore.Terminate()
    End Sub

    ''' <summary>
    ''' A profile whose database is not there yet, with the shipped empty one missing too: the
    ''' store cannot be made, and the caller is told why, not handed a store that was never opened.
    ''' </summary>
    <Fact>
    Public Sub AStoreThatCannotBeMadeSaysWhy()
        ProgramFolder.Prepare()
        ' The store makes a profile's database from this shipped empty one, so moving it aside
        ' means a profile with no database yet cannot be created.
        Dim sInstall As String = IO.Path.Combine(ProgramFolder.msDir, "Database", "SymData_Install.mdb")
        IO.File.Move(sInstall, sInstall & ".away")
        Try
            ' The constructor does not fail here. The missing file shows only when LoadData first
            ' reaches the enuTest profile's database.
            Dim oStore As INSLoadSave = New CLSDalriza
            Dim adRead() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
            Assert.Throws(Of IO.FileNotFoundException)(Function() oStore.LoadData("IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuTest, 100, Now, enuPeriodicity.enuPeriodDaily, 1,
                                                                                  adRead, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Finally
            ' The file is put back in Finally because Prepare creates the program folder only once
            ' per run, so later tests in any class use this same Database folder and need the
            ' empty database there.
            IO.File.Move(sInstall & ".away", sInstall)
        End Try
    End Sub

End Class
