Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex
Imports QuariVex

''' <summary>
''' The OmniData batch download as the running program starts it: Edit > Data Settings chooses
''' OmniData's batch download of the stocks, downloaded automatically, and the main window's EOD
''' timer downloads the batch from the download stand-ins; then the data maintenance (044, run by
''' the scheduler with /Silent) merges the daily quote files it left into the history of the
''' program's OmniData install. Every wait is bounded: a stand-in or the maintenance that does not
''' answer fails the test instead of holding the run.
''' </summary>
Public Class OmniDataBatchDownloadTests

    Private Shared ReadOnly msOut As String = Path.GetFullPath(Path.Combine(msDir, "..", "..", "..", "..", "out"))

    ''' <summary>A stand-in of the program folder, left running once it says it listens.</summary>
    Private Shared Function Start(ByVal sExe As String, ByVal sArgs As String) As Process
        Dim oProcess As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(msOut, sExe) & """ " & sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        If Not oProcess.StandardOutput.ReadLineAsync().Wait(20000) Then oProcess.Kill()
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
            If Not oProcess.WaitForExit(60000) Then oProcess.Kill()
        End Using
        Return File.ReadAllText(Path.Combine(sFolder, "Logs", "OMNIDATA.LOG"))
    End Function

    <Fact>
    Public Sub TheBatchDownloadChosenInTheDataSettingsLeavesTheDailyQuotesThatTheMaintenanceMerges()
        Program.Main()
        Dim sOmniData As String = Path.Combine(Path.GetDirectoryName(msDir), "OmniData")
        Dim sQuotes As String = CFileDatabase.GetQuotesPath(sOmniData & "\Updates", "US", enuSymbolType.enuSymbolTypeStock)
        Dim tACME As New TypeSymbol("ACME", "US", "", enuSymbolType.enuSymbolTypeStock)
        ' The data settings as the other tests left them, given back at the end.
        Dim sService As String = goGlobals.goIni.LoadData("Data Settings", "RTService", "None")
        Dim bBatch As Boolean = goGlobals.goIni.LoadData("Data Settings", "RTService_BatchDownload", False)
        Dim sUser As String = goGlobals.goIni.LoadData("Data Settings", "omniData_Username", "")
        Dim sPassword As String = goGlobals.goIni.LoadData("Data Settings", "omniData_Password", "")
        Dim oGateway As Process = Start("GatewayServer.exe", "")
        Dim oDistribution As Process = Start("OmniDataServer.exe", "7712")
        ' The question whether the profile's symbols take the new data source is answered No.
        Dim oNo As Timer = WhenShown(Function(f) f.GetType().FullName.Contains("MessageBox"), Sub(f) f.Close(), True)
        Try
            ChooseWithDialog(Of CyraLia.frmDataSettings)(Item("mnuEditDataSettings"), Sub(f)
                                                                                          CType(Ctl(f, "cmbDataServices"), ComboBox).Text = "OmniData"
                                                                                          CType(Ctl(f, "optOmnidataEOD"), RadioButton).PerformClick()
                                                                                          CType(Ctl(f, "cmbBatchSymbolTypes"), ComboBox).Text = "Stocks"
                                                                                          CType(Ctl(f, "chkDownloadEOD"), CheckBox).Checked = True
                                                                                          Ctl(f, "txtUsername").Text = "trader"
                                                                                          Ctl(f, "txtPassword").Text = "secret"
                                                                                          CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                                                                      End Sub)
            Assert.True(Program.Main().tmrEODUpdate.Enabled)
            ' The timer's tick as mdiMain hands it on; the reloads it queues then run.
            CType(Converted(), IVTMDIMain).tmrEODUpdateTimer()
            goOTProcessCallback.ProcessCommands(True, False)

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
            ' The OmniData provider joins the install's history (ACME.his, 2023) and the updates' as
            ' a chart reads them.
            Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing, afClose() As Single = Nothing
            Dim afVolume() As Single = Nothing, afOpenInt() As Single = Nothing, dLastUpdated As Date, dStartRequested As Date
            Dim nRead As Integer = CType(New CLSNSData, INSLoadSave).LoadData("ACME", "US", "", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuEOD, 10000, Date.MaxValue, _
                                                                           enuPeriodicity.enuPeriodDaily, 1, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, dLastUpdated, dStartRequested)
            Assert.Equal(260 + 44, nRead)
            Assert.Equal(#12/29/2023#, adDate(259))
            Assert.Equal(#2/29/2024#, adDate(nRead - 1))
            Assert.Equal(oLastQuote.tQuote.fClose, afClose(nRead - 1))
        Finally
            oNo.Dispose()
            oDistribution.Kill()
            oGateway.Kill()
            Program.Main().tmrEODUpdate.Enabled = False
            goGlobals.goIni.SaveData("Data Settings", "RTService", sService)
            goGlobals.goIni.SaveData("Data Settings", "RTService_BatchDownload", bBatch)
            goGlobals.goIni.SaveData("Data Settings", "omniData_Username", sUser)
            goGlobals.goIni.SaveData("Data Settings", "omniData_Password", sPassword)
            goOmniDataDownload.Initialize(sUser, sPassword, 30, 1, 1)
            goOmniDataBatchDownload.Initialize(sOmniData, sUser, sPassword, False)
            VTProcess110.modMain.goDataServer.InitializeDataFeedSettings()
        End Try
    End Sub

End Class
