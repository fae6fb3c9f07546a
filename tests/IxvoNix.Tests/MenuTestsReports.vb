Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' File > Print Reports (mdiMain's handler, as the menu calls it; the first commit's designer keeps
''' the item hidden): the report setup opens on the example profile's strategy, and the strategy's
''' performance summary is produced from the orders the analysis of ACME saved.
''' </summary>
Public Class MenuTestsReports

    ''' <summary>The window of the named type once shown, handed to oSeen and closed, while oAction runs.</summary>
    Private Shared Function Seen(ByVal sType As String, ByVal oAction As Action, ByVal oSeen As Action(Of Form)) As Form
        Dim oFound As Form = Nothing
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    oFound = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = sType)
                                    If oFound Is Nothing Then Exit Sub
                                    oTimer.Stop()
                                    oSeen(oFound)
                                    oFound.Close()
                                End Sub
        oTimer.Start()
        oAction()
        WaitFor(Function() Not oFound Is Nothing, 3)
        oTimer.Dispose()
        Return oFound
    End Function

    <Fact>
    Public Sub PrintReportsOpensOnTheExampleStrategyAndShowsItsSummary()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        ' The example strategy as the build makes it; the example profile (re)opened loads it.
        Directory.CreateDirectory(Path.Combine(msDir, "Strategies"))
        File.Copy(Path.Combine(msDir, "ExampleStrategy.ots"), Path.Combine(msDir, "Strategies", "Example.ots"), True)
        Converted().mnuFileOpenProfileClick("Default")
        ' ACME's daily chart opened as the start opens it (its bars loaded), then ACME analysed with its
        ' strategies and back-test, as the analysis server asks the launcher.
        Dim atSymbols() As tSymbol = Nothing
        goWorld.GetAllSymbols(atSymbols)
        Dim oWindow As Object = GetType(VTVelmeVikDLL110.CVTMain).GetMethod("OpenChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {atSymbols.First(Function(t) t.sSymbol = "ACME"), enuPeriodicity.enuPeriodDaily, 1S})
        Dim oChart As IGalmeLia = CType(oWindow.GetType().GetProperty("Chart", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oWindow), IGalmeLia)
        Assert.True(WaitFor(Function() oChart.DP IsNot Nothing AndAlso oChart.DP.NumRec > 0), LoggedErrors())
        Dim oCallback As IOTProcessCallback = goOTProcessCallback
        oCallback.CmdRequestAddSymbolToAnalyze("", "", "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock,
                                               enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies Or enuSymbolCommand.enuSymbolAnalyzeForceBT,
                                               enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass.enuAnalyze)
        oCallback.ProcessCommands(False, True)
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("CloseChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
        ' The strategy's orders, which the reports read, are saved (a row a symbol).
        Dim oResults As DAO.Database = modUtility.goDBEngine().OpenDatabase(Path.Combine(msDir, "Results", "Default.otr"))
        Assert.Equal(1, oResults.OpenRecordset("SELECT [Orders_Example].[SymbolIndex] FROM [Orders_Example], [SymbolInfo] WHERE [Orders_Example].[SymbolIndex] = [SymbolInfo].[SymbolIndex] AND [SymbolInfo].[Symbol] = 'ACME'").RecordCount)
        oResults.Close()

        Dim sStrategy As String = Nothing, sParameters As String = Nothing
        Dim nPanelsOnSymbolTab As Integer = -1
        Dim oSummary As DataView = Nothing
        Seen("frmReportSetup", Sub() oMain.mnuPrintReports_Click(Nothing, EventArgs.Empty),
             Sub(oSetup)
                 sStrategy = oSetup.Controls.Find("cmbStrategy", True)(0).Text
                 ' The time frame's panel follows the tab of reports chosen.
                 Dim oTabs As TabControl = CType(oSetup.Controls.Find("tabReportsSelection", True)(0), TabControl)
                 oTabs.SelectedIndex = 1
                 nPanelsOnSymbolTab = oTabs.TabPages(1).Controls.Find("pnlTimeFrame", True).Length
                 oTabs.SelectedIndex = 0
                 CType(oSetup.Controls.Find("lstProfileReports", True)(0), ListBox).SelectedIndex = 0
                 ' The timeframe the analysis ran in (the list starts at the profile's first, 1 minute).
                 Dim oPeriods As ComboBox = CType(oSetup.Controls.Find("ctlCmbPC", True)(0), ComboBox)
                 oPeriods.SelectedIndex = oPeriods.FindStringExact(CProfile.GetPeriod(enuPeriodicity.enuPeriodDaily, 1).Description)
                 Seen("frmReport", Sub() CType(oSetup.Controls.Find("cmdView", True)(0), Button).PerformClick(),
                      Sub(oReport)
                          sParameters = oReport.Controls.Find("crvReport", True)(0).Controls.OfType(Of TextBox)().First().Text
                          Dim oTab As TabPage = oReport.Controls.Find("crvReport", True)(0).Controls.OfType(Of TabControl)().First().TabPages.Cast(Of TabPage)().First(Function(t) t.Text = "Perf_Summ_Both")
                          oSummary = CType(oTab.Controls.OfType(Of DataGridView)().First().DataSource, DataView)
                      End Sub)
             End Sub)

        Assert.Equal("Example", sStrategy)
        Assert.Equal(1, nPanelsOnSymbolTab)
        Assert.True(oSummary IsNot Nothing, LoggedErrors())
        Assert.Contains("PROFILE_NAME: Default", sParameters)
        Assert.Contains("PERIODICITY: Daily", sParameters)
        Dim oRow As DataRowView = oSummary.Cast(Of DataRowView)().First(Function(r) CStr(r("Item")) = "Example")
        Assert.True(CInt(oRow("BTTotalTrades")) + CInt(oRow("FTTotalTrades")) > 0, LoggedErrors())
    End Sub

End Class
