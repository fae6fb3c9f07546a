Imports System.IO
Imports QuariVex
Imports VelnoMex
Imports ZenveLor

''' <summary>The maintenance's two jobs, run by the program on a made program folder.</summary>
Public Class MaintenanceTests

    ''' <summary>
    ''' A made database in Database\ (its config's CompactDB Dir and Mask) with a table kept and a
    ''' large one dropped: the compaction gives it back its free space and keeps the rows.
    ''' </summary>
    <Fact>
    Public Sub CompactionShrinksAMadeDatabaseAndKeepsItsRows()
        Using oFolder As New CMadeProgram
            Dim sDB As String = Path.Combine(oFolder.Program, "Database", "Made.otd")
            Dim oDB As DAO.Database = New DAO.DBEngine().CreateDatabase(sDB, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            oDB.Execute("CREATE TABLE Prices (Symbol TEXT(10), Price DOUBLE)")
            oDB.Execute("CREATE TABLE Scratch (Note MEMO)")
            Dim oPrices As DAO.Recordset = oDB.OpenRecordset("Prices")
            Dim oScratch As DAO.Recordset = oDB.OpenRecordset("Scratch")
            For n As Integer = 1 To 500
                If n <= 10 Then
                    oPrices.AddNew() : oPrices("Symbol").Value = "S" & n : oPrices("Price").Value = n : oPrices.Update()
                End If
                oScratch.AddNew() : oScratch("Note").Value = New String("x"c, 1000) : oScratch.Update()
            Next
            oPrices.Close() : oScratch.Close()
            oDB.Execute("DROP TABLE Scratch")
            oDB.Close()
            Dim nSizeBefore As Long = New FileInfo(sDB).Length

            Dim sLog As String = oFolder.Run()

            Assert.Contains("Compacting database " & oFolder.Program & "\Database\Made.otd...", sLog)
            Assert.DoesNotContain("failed", sLog)
            Assert.True(New FileInfo(sDB).Length < nSizeBefore / 4, String.Format("{0} bytes before, {1} after", nSizeBefore, New FileInfo(sDB).Length))
            Assert.False(File.Exists(Path.ChangeExtension(sDB, ".old")) OrElse File.Exists(Path.ChangeExtension(sDB, ".cmp")))
            oDB = New DAO.DBEngine().OpenDatabase(sDB)
            Dim oRows As DAO.Recordset = oDB.OpenRecordset("SELECT Symbol, Price FROM Prices ORDER BY Price")
            oRows.MoveLast()
            Assert.Equal(10, oRows.RecordCount)
            Assert.Equal("S10", oRows("Symbol").Value)
            oRows.Close()
            ' The compaction's statistics, kept in the database's Ini table: the size it starts
            ' the next sixfold-growth check from.
            oDB.Close()
            Using oIni As New CIni(sDB, "Ini", New DAO.DBEngine)
                Assert.Equal(New FileInfo(sDB).Length, oIni.LoadData("Compact Database", "Last file size", 0L))
            End Using
            Assert.Contains("Data Maintenance Process done: No errors.", sLog)
        End Using
    End Sub

    ''' <summary>
    ''' A made OmniData install beside the program: a stock's history on the CD (its first 80
    ''' weekdays) and, in Updates, the quote files of the next 40 days as the download leaves them
    ''' (more than CBatchDownload.MAX_NUM_QUOTE_FILES, so the update is due). The history update
    ''' appends them to the symbol's history, which then reads on from the CD's last bar, and
    ''' consumes the files; the last one, past the symbols database's last complete day, waits.
    ''' </summary>
    <Fact>
    Public Sub HistoryUpdateAppendsTheDownloadedQuotesToAMadeSymbol()
        Using oFolder As New CMadeProgram
            Dim tSymbol As New TypeSymbol("ACME", "US", "", enuSymbolType.enuSymbolTypeStock)
            Dim atBars(119) As TypeBar
            Dim dDay As Date = New Date(2023, 1, 2)
            For n As Integer = 0 To atBars.Length - 1
                Do While dDay.DayOfWeek = DayOfWeek.Saturday OrElse dDay.DayOfWeek = DayOfWeek.Sunday
                    dDay = dDay.AddDays(1)
                Loop
                atBars(n).dDate = dDay
                atBars(n).tQuote.SetQuote(20 + n * 0.1F, 20.5F + n * 0.1F, 19.5F + n * 0.1F, 20.25F + n * 0.1F, 100000 + n)
                dDay = dDay.AddDays(1)
            Next

            ' The install, as the program's data layer opens it: the stocks' symbols database from
            ' the program folder's template, the funds' one as the CD installs it (empty, its size
            ' at its last compaction recorded).
            Dim sFunds As String = Path.Combine(oFolder.OmniData, "US", "Funds.OTD")
            Directory.CreateDirectory(Path.GetDirectoryName(sFunds))
            File.Copy(Path.Combine(oFolder.Program, "_Stocks.OTD"), sFunds)
            For n As Integer = 1 To 2
                Using oIni As New CIni(sFunds, "Ini", New DAO.DBEngine)
                    oIni.SaveData("Compact Database", "Last file size", New FileInfo(sFunds).Length)
                End Using
            Next
            modAppUtils.AppPath = oFolder.Program
            modOTError.InitError(oFolder.Program, "Logs\Made.log")
            goGlobals = New CGlobals
            Call New CUtility().SetDBEngine(New DAO.DBEngine)
            Dim oDataLib As New CNSDataLib
            oDataLib.Initialize(oFolder.Program, oFolder.OmniData, Nothing, Nothing, Nothing)
            modDataGlobal.InitializeDataGlobals(True, True)
            goDBCD.SaveHistory(tSymbol, atBars, 80, False)
            For n As Integer = 80 To atBars.Length - 1
                Dim oQuotes As New SortedList
                oQuotes.Add(tSymbol.sSymbol, New CSymbolQuote With {.tSymbol = tSymbol, .tQuote = atBars(n).tQuote})
                goDBUpdates.SaveQuotes("US", enuSymbolType.enuSymbolTypeStock, atBars(n).dDate, False, oQuotes)
            Next
            modDataGlobal.TerminateDataGlobals()

            Dim sLog As String = oFolder.Run()

            Assert.Contains("Stocks: Updating the history database...", sLog)
            Assert.Contains("Data Maintenance Process done: No errors.", sLog)
            Assert.Single(Directory.GetFiles(CFileDatabase.GetQuotesPath(oFolder.OmniData & "\Updates", "US", enuSymbolType.enuSymbolTypeStock), "*.quo"))
            modDataGlobal.InitializeDataGlobals(True, True)
            Try
                ' The updates' history holds the 39 appended days; the program's reader joins it
                ' to the CD's history and the waiting day's quotes.
                Dim atRead() As TypeBar = Nothing, nRead As Integer
                Assert.True(goDBUpdates.LoadHistory(tSymbol, atRead, nRead))
                Assert.Equal(39, nRead)
                Assert.Equal(atBars(80).dDate, atRead(0).dDate)
                Assert.Equal(atBars(118).tQuote.fClose, atRead(38).tQuote.fClose)
                Assert.True(modDataGlobal.LoadHistory(tSymbol, Date.MaxValue, 1000, atRead, nRead))
                Assert.Equal(120, nRead)
                Assert.Equal(atBars(79).tQuote.fClose, atRead(79).tQuote.fClose)
                Assert.Equal(atBars(118).dDate, atRead(118).dDate)
                Assert.Equal(atBars(118).tQuote.fClose, atRead(118).tQuote.fClose)
            Finally
                modDataGlobal.TerminateDataGlobals()
                oDataLib.Terminate()
            End Try
        End Using
    End Sub

End Class
