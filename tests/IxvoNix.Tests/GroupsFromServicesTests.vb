' Two tests build focus-list groups from outside data and check them through GroupSymbols. The
' first fills a symbols database with a scan and runs MARKETSCANS.exe on it. It then
' re-initializes the scans manager and names the new group in the dialog. The second starts the
' analytics and gateway programs and points the web INI and username at the local gateway. It then
' builds a group from XLK's holdings. Run starts each program under mono from the out folder, and
' each Finally undoes the registry, folder, INI and profile changes for the tests that follow.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Focus-list groups made from outside data: a MarketScans scan's symbols (the MarketScans
''' stand-in installed, its scans run on a symbols database), an ETF's holdings (the analytics
''' stand-in, reached through the gateway stand-in).
''' </summary>
Public Class GroupsFromServicesTests

    ''' <summary>
    ''' Four levels above msDir; GetFullPath resolves the ".." parts into one absolute folder that
    ''' holds the programs and _Stocks.OTD.
    ''' </summary>
    Private Shared ReadOnly msOut As String = Path.GetFullPath(Path.Combine(msDir, "..", "..", "..", "..", "out"))

    ''' <summary>A program of the program folder (a stand-in), run to its end or left running.</summary>
    Private Shared Function Run(ByVal sExe As String, ByVal sArgs As String, ByVal bWait As Boolean) As Process
        ' Only the program's path is quoted here, so callers quote their own arguments, as the
        ' scans path is quoted. Output is redirected so a program left running can be read from.
        Dim oProcess As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(msOut, sExe) & """ " & sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' When not waiting, ReadLine blocks until the program writes its first line or closes its
        ' output, so the call returns only after it has started writing.
        If bWait Then oProcess.WaitForExit() Else oProcess.StandardOutput.ReadLine()
        Return oProcess
    End Function

    ''' <summary>The focus list's symbols of a group.</summary>
    Private Shared Function GroupSymbols(ByVal sGroup As String) As String()
        Dim atSymbols() As tSymbol = Nothing
        ' The array is filled through the ByRef argument; the Nothing start value is replaced.
        goWorld.GetAllSymbols(atSymbols)
        ' Sorted so the assertions can compare fixed arrays.
        Return atSymbols.Where(Function(t) t.sGroup = sGroup).Select(Function(t) t.sSymbol).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub AMarketScansScanBecomesAGroup()
        Program.Main()
        ' A symbols database with a scan: the closes over 100.
        Dim sScans As String = Path.Combine(msDir, "Scans.otd")
        ' True overwrites the copy left by an earlier run.
        File.Copy(Path.Combine(msOut, "_Stocks.OTD"), sScans, True)
        Dim oDB As DAO.Database = New DAO.DBEngine().OpenDatabase(sScans)
        oDB.Execute("INSERT INTO [Symbols] ([Symbol], [Name], [Country], [Exchange], [LastClose]) VALUES ('IBM', 'IBM', 'US', 'NYSE', 150)")
        oDB.Execute("INSERT INTO [Symbols] ([Symbol], [Name], [Country], [Exchange], [LastClose]) VALUES ('ACME', 'Acme', 'US', 'NASDAQ', 30)")
        oDB.Execute("INSERT INTO [Symbols] ([Symbol], [Name], [Country], [Exchange], [LastClose]) VALUES ('MSFT', 'Microsoft', 'US', 'NASDAQ', 400)")
        ' Of the three rows inserted, the closes 150 (IBM) and 400 (MSFT) pass "> 100", while
        ' ACME's 30 does not.
        oDB.Execute("INSERT INTO [Lists] ([ListID], [FolderID], [ParentListID], [ListName], [SQLText]) VALUES (7, 1, 7, 'Over 100', '[LastClose] > 100')")
        ' Closed before the scans program opens the same file.
        oDB.Close()
        Converted().mnuFileNewClick(Path.Combine(msDir, "PROFILES", "Scans.vtp"))
        ' IBM already stands in another group.
        goWorld.AddSymbol("IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "IBM", "IBM", "Tech", 0, "", "", False, False, False)
        ' Taken after setup, so only errors logged from here on fail the test.
        Dim sErrors As String = LoggedErrors()
        ' MarketScans installed (its scans exported), then found by the program's scans manager as at a start.
        Run("MARKETSCANS.exe", """" & sScans & """", True)
        Dim oScans As QuariVex.CMarketScansManager = CType(goMarketScans, QuariVex.CMarketScansManager)
        ' Run after the export so the manager finds the installed program and its scans.
        oScans.Initialize()
        Try
            Dim asScans() As String = Nothing
            ChooseWithDialog(Of Form)(Item("mnuAddMarketScansGroup"), Sub(f)
                                                                           Dim oList As ComboBox = CType(Ctl(f, "cmbMarketScan"), ComboBox)
                                                                           asScans = oList.Items.Cast(Of Object)().Select(Function(o) oList.GetItemText(o)).ToArray()
                                                                           Ctl(f, "txtGroupName").Text = "Scanned"
                                                                           ' Setting DialogResult ends the modal dialog as OK
                                                                           ' without a button.
                                                                           f.DialogResult = DialogResult.OK
                                                                       End Sub)
            Assert.Equal({"Over 100"}, asScans)
            Assert.Equal({"IBM", "MSFT"}, GroupSymbols("Scanned"))
            ' IBM keeps its Tech row, so one symbol can stand in two groups.
            Assert.Equal({"IBM"}, GroupSymbols("Tech"))

            ' The list's popup > Remove Symbol on IBM's row of the scan's group: IBM leaves that group only.
            Dim oGrid As DataGridView = CType(Program.Main().Controls.Find("FocusList", True)(0), DataGridView)
            ' Both conditions are needed because IBM has a row in Tech too; Single fails if the
            ' Scanned row is absent or doubled.
            Dim oRow As DataGridViewRow = oGrid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Symbol").Value) = "IBM" AndAlso CStr(r.Cells("Group").Value) = "Scanned")
            ' The protected OnCellMouseClick is reached by reflection, with a right button at
            ' (5,5) inside the cell, to open the row's popup.
            GetType(DataGridView).GetMethod("OnCellMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oGrid,
                {New DataGridViewCellMouseEventArgs(oGrid.Columns("Symbol").Index, oRow.Index, 5, 5, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))})
            Item("mnuRemoveGroupOrSymbol").PerformClick()
            ' The popup stays open after the click and is closed here.
            Program.Main().mnuPopupFL.Close()
            Assert.Equal({"MSFT"}, GroupSymbols("Scanned"))
            Assert.Equal({"IBM"}, GroupSymbols("Tech"))
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            oScans.Terminate()
            ' False keeps a missing key from throwing.
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MARKETSCANS.exe", False)
            Directory.Delete(Path.Combine(msOut, "AutoExportScans"), True)
            ' Initialized again once the key and export folder are gone, so the manager no longer
            ' sees the program.
            oScans.Initialize()
            Converted().mnuFileOpenProfileClick("Default")
        End Try
    End Sub

    ''' <summary>
    ''' Build ETF Group is offered only with the ETF Trader entitlement, which stays refused: the
    ''' command is chosen behind that check. The dialog's end waits out Mono's minute-long close of
    ''' the analytics channel.
    ''' </summary>
    <Fact>
    Public Sub BuildETFGroupMakesAGroupOfTheETFsHoldings()
        Program.Main()
        ' The command is hidden while the entitlement is refused.
        Assert.False(CType(Item("mnuBuildETFGroupForSymbol"), ToolStripMenuItem).Available)
        ' The analytics program takes port 7711, while the INI below points at 7710 for the
        ' gateway.
        Dim oAnalytics As Process = Run("AnalyticsServer.exe", "7711", False)
        Dim oGateway As Process = Run("GatewayServer.exe", "", False)
        Dim sWebIni As String = Path.Combine(msDir, "Database", "VTWeb.INI")
        ' Nothing marks a file that did not exist, which the Finally then deletes instead of
        ' rewriting.
        Dim sWebIniWas As String = If(File.Exists(sWebIni), File.ReadAllText(sWebIni), Nothing)
        CIni.SaveStringToIni(sWebIni, "OmniData", "Gateway1", "127.0.0.1:7710")
        goGlobals.goIni.SaveData("Data Settings", "omniData_Username", "trader")
        Try
            Converted().mnuFileNewClick(Path.Combine(msDir, "PROFILES", "ETF.vtp"))
            ' MSFT, the ETF's largest holding, already stands in another group.
            goWorld.AddSymbol("MSFT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "MSFT", "MSFT", "Tech", 0, "", "", False, False, False)
            ChooseWithDialog(Of Form)(Item("mnuPopupAddSymbol"), Sub(f)
                                                                      Controls(f).OfType(Of TextBox)().Single().Text = "XLK"
                                                                      Controls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                                                  End Sub)
            Dim oGrid As DataGridView = CType(Program.Main().Controls.Find("FocusList", True)(0), DataGridView)
            oGrid.CurrentCell = oGrid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Symbol").Value) = "XLK").Cells("Symbol")
            Dim sGroup As String = Nothing
            ' A throwaway menu item whose click calls the handler directly, because the real item
            ' is unavailable.
            ChooseWithDialog(Of Form)(New ToolStripMenuItem("", Nothing, Sub() Converted().mnuPopupBuildETFGroupClick()), Sub(f)
                                                                                                                       ' The group's full name is "XLK -- " plus the name
                                                                                                                       ' the dialog offers.
                                                                                                                       sGroup = "XLK -- " & Ctl(f, "txtGroupName").Text
                                                                                                                       CType(Ctl(f, "cmdOK"), Button).PerformClick()
                                                                                                                   End Sub)
            ' The group fills asynchronously; the limit of 120 covers the slow channel close, and
            ' the logged errors explain a failure.
            Assert.True(WaitFor(Function() GroupSymbols(sGroup).Length > 0, 120), LoggedErrors())
            ' MSFT joins this group though it already stands in Tech.
            Assert.Equal({"ADBE", "AMD", "CRM", "INTC", "MSFT", "NVDA", "ORCL"}, GroupSymbols(sGroup))
        Finally
            ' Both programs were left running, so they are killed rather than awaited.
            oGateway.Kill()
            oAnalytics.Kill()
            If sWebIniWas Is Nothing Then File.Delete(sWebIni) Else File.WriteAllText(sWebIni, sWebIniWas)
            goGlobals.goIni.SaveData("Data Settings", "omniData_Username", "")
            Converted().mnuFileOpenProfileClick("Default")
        End Try
    End Sub

End Class
