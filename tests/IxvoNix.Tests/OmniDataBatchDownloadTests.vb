Imports System.IO
Imports ZenveLor
Imports VelnoMex
Imports QuariVex

''' <summary>
''' The OmniData batch download, started as the To Do list's Download Data starts it (the
''' launcher's goOmniDataBatchDownload, 092's IOmniDataBatchDownload.DownloadBatch for the stocks)
''' from the download stand-ins, then the data maintenance (044, run by the scheduler with /Silent)
''' merging the daily quote files it left into the history of the program's OmniData install.
''' </summary>
Public Class OmniDataBatchDownloadTests

    Private Shared ReadOnly msOut As String = Path.GetFullPath(Path.Combine(msDir, "..", "..", "..", "..", "out"))

    ''' <summary>A stand-in of the program folder, left running.</summary>
    Private Shared Function Start(ByVal sExe As String, ByVal sArgs As String) As Process
        Dim oProcess As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(msOut, sExe) & """ " & sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        oProcess.StandardOutput.ReadLine()
        Return oProcess
    End Function

    ''' <summary>
    ''' The maintenance from a folder of its own beside the program folder (the program keeps its
    ''' databases open), so that it finds the same OmniData folder; returns its log.
    ''' </summary>
    Private Shared Function RunMaintenance() As String
        Dim sFolder As String = Path.Combine(Path.GetDirectoryName(msDir), "Maintenance")
        For Each sSub As String In {"Logs", "Database", "Dlls"}
            Directory.CreateDirectory(Path.Combine(sFolder, sSub))
        Next
        File.Copy(Path.Combine(msDir, "Vendors.otd"), Path.Combine(sFolder, "Dlls", "Vendors.otd"), True)
        For Each sFile As String In {"VTDataMaintenance110.exe", "VTDataMaintenance110.exe.config"}
            File.Copy(Path.Combine(msOut, sFile), Path.Combine(sFolder, sFile), True)
        Next
        Dim oStart As New ProcessStartInfo("mono", "--debug """ & Path.Combine(sFolder, "VTDataMaintenance110.exe") & """ /Silent") With {.UseShellExecute = False}
        oStart.EnvironmentVariables("MONO_PATH") = msDir
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        Using oProcess As Process = Process.Start(oStart)
            Assert.True(oProcess.WaitForExit(300000), "The maintenance did not end.")
        End Using
        Return File.ReadAllText(Path.Combine(sFolder, "Logs", "OMNIDATA.LOG"))
    End Function

    <Fact>
    Public Sub TheBatchDownloadLeavesTheDailyQuotesThatTheMaintenanceMerges()
        Program.Main()
        Dim sOmniData As String = Path.Combine(Path.GetDirectoryName(msDir), "OmniData")
        Dim sQuotes As String = CFileDatabase.GetQuotesPath(sOmniData & "\Updates", "US", enuSymbolType.enuSymbolTypeStock)
        Dim tACME As New TypeSymbol("ACME", "US", "", enuSymbolType.enuSymbolTypeStock)
        Dim oGateway As Process = Start("GatewayServer.exe", "")
        Dim oDistribution As Process = Start("OmniDataServer.exe", "7712")
        Try
            ' The user of the data settings, as the start hands it to the download.
            CType(goOmniDataBatchDownload, CBatchDownload).Initialize(sOmniData, "trader", "secret", False)
            Dim anTypes() As enuSymbolType = {enuSymbolType.enuSymbolTypeStock}
            Dim abSymbolsDBUpdated() As Boolean = Nothing, abFieldsListUpdated() As Boolean = Nothing
            Assert.True(goOmniDataBatchDownload.DownloadBatch(Program.Main().Handle.ToInt32, False, anTypes, 1, True, True, False, abSymbolsDBUpdated, abFieldsListUpdated), LoggedErrors())

            ' The install's history ends on 2023-12-29: a quote file for each weekday after it up to
            ' the made history's end, left for the maintenance (fewer than the download merges itself).
            Dim asFiles() As String = Directory.GetFiles(sQuotes, "*.quo").Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s).ToArray()
            Assert.Equal(44, asFiles.Length)
            Assert.Equal({"20240101.quo", "20240229.quo"}, {asFiles(0), asFiles(43)})
            Assert.Equal(#2/29/2024#, goDBCD.LastCompleteDate("US", enuSymbolType.enuSymbolTypeStock))
            Dim oLastQuote As CSymbolQuote = Nothing
            Assert.True(goDBUpdates.LoadQuote(#2/29/2024#, tACME, oLastQuote))

            Dim sLog As String = RunMaintenance()

            Assert.Contains("Stocks: Updating the history database...", sLog)
            Assert.Contains("Data Maintenance Process done: No errors.", sLog)
            Assert.Empty(Directory.GetFiles(sQuotes, "*.quo"))
            ' The days are appended to the updates' history, which the OmniData provider joins to the
            ' install's (ACME.his, 2023) as a chart reads it.
            Dim atMerged() As TypeBar = Nothing, nMerged As Integer
            Assert.True(goDBUpdates.LoadHistory(tACME, atMerged, nMerged))
            Assert.Equal(44, nMerged)
            Assert.Equal(#2/29/2024#, atMerged(43).dDate)
            Assert.Equal(oLastQuote.tQuote.fClose, atMerged(43).tQuote.fClose)
            Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing, afClose() As Single = Nothing
            Dim afVolume() As Single = Nothing, afOpenInt() As Single = Nothing, dLastUpdated As Date, dStartRequested As Date
            Dim nRead As Integer = CType(New CLSNSData, INSLoadSave).LoadData("ACME", "US", "", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuEOD, 10000, Date.MaxValue, _
                                                                           enuPeriodicity.enuPeriodDaily, 1, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, dLastUpdated, dStartRequested)
            Assert.Equal(260 + 44, nRead)
            Assert.Equal(#12/29/2023#, adDate(259))
            Assert.Equal(oLastQuote.tQuote.fClose, afClose(nRead - 1))
        Finally
            oDistribution.Kill()
            oGateway.Kill()
            CType(goOmniDataBatchDownload, CBatchDownload).Initialize(sOmniData, "", "", False)
        End Try
    End Sub

End Class
