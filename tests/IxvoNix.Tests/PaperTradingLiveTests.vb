Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Paper trading on the feed's ticks, the way a user gets there: a new profile, the feed chosen in
''' the data settings, a symbol the feed carries added to the focus list, the feed initialized,
''' the symbol's chart opened, and a market order placed from the Portfolio window.
''' </summary>
Public Class PaperTradingLiveTests

    <Fact>
    Public Sub AMarketOrderForAFeedSymbolFillsOnItsLastTick()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        ' A message box (the portfolio's "Order could not be placed") is noted and closed.
        Dim colMessages As New List(Of String)
        Dim oMessages As Timer = WhenShown(Function(f) f.GetType().FullName.Contains("MessageBox"), Sub(f)
                                                                                                      colMessages.Add(f.Text)
                                                                                                      f.Close()
                                                                                                  End Sub, True)
        Converted().mnuFileNewClick(Path.Combine(msDir, "PROFILES", "Live.vtp"))
        goGlobals.goIni.SaveData("Data Settings", "RTService", "omniData")
        Try
            ' Focus list popup > Add Symbol...: the symbol typed in its input box.
            WhenShown(Function(f) f.Text = "Add Symbol", Sub(f)
                                                             Controls(f).OfType(Of TextBox)().Single().Text = "IBM"
                                                             Controls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                                         End Sub)
            Converted().mnuPopupAddSymbolClick()
            Dim atSymbols() As tSymbol = Nothing
            goWorld.GetAllSymbols(atSymbols)
            Dim tIBM As tSymbol = atSymbols.Single(Function(t) t.sSymbol = "IBM")

            Item("mnuToolsInitializeDatafeed").PerformClick()
            Converted().ReplaceChart("IBM", True, False)
            Dim oData As VTProcess110.CRTData = VTProcess110.modMain.goDataServer.GetReference("IBM", tIBM.sCountry, tIBM.sExchange, enuSymbolType.enuSymbolTypeStock, Nothing)
            Dim oRT As IOTRTData = CType(oData, IOTRTData)
            Assert.True(WaitFor(Function() oRT.DP(enuPeriodicity.enuPeriodDaily, 1) IsNot Nothing AndAlso oRT.DP(enuPeriodicity.enuPeriodDaily, 1).NumRec > 0 AndAlso oRT.StreamingData, 20), "no bars or ticks: " & oData.DataSource)

            Item("mnuViewBrokerage").PerformClick()
            Dim oWindow As Form = OpenForms(Of Form)().Single(Function(f) f.GetType().FullName = "VTBrokerageUI110.frmBrokerManager")
            Dim oClient As IBrokerClient = goBrokerManager.DefaultBroker
            WhenShown(Function(f) f.GetType().FullName = "VTBrokerageUI110.frmAccountSetup", Sub(f)
                                                                                                 Ctl(f, "txtAccountName").Text = "Live"
                                                                                                 Ctl(f, "txtAccountNumber").Text = "L1"
                                                                                                 CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                                                                             End Sub)
            CType(Ctl(oWindow, "cmdAddAccount"), Button).PerformClick()
            ' The window's account is the new one.
            Dim oAccounts As ComboBox = CType(Ctl(oWindow, "cmbAccount"), ComboBox)
            oAccounts.SelectedIndex = oAccounts.Items.Cast(Of Object)().ToList().FindIndex(Function(o) oAccounts.GetItemText(o).StartsWith("Live"))
            WhenShown(Function(f) f.GetType().FullName = "VTBrokerageUI110.frmOrderSetup", Sub(f)
                                                                                               Ctl(f, "txtSymbol").Text = "IBM"
                                                                                               Ctl(f, "txtQuantity").Text = "100"
                                                                                               CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                                                                           End Sub)
            Dim bInSession As Boolean = oRT.TradePeriodPC(enuPeriodicity.enuPeriodDaily, 1).InSession(Now)
            goBrokerManager.ShowOrderInfo()
            CType(Ctl(oWindow, "cmdPlaceOrder"), Button).PerformClick()
            ' The daily bar's close: the last trade the feed sent.
            Dim oDP As IOTDP = oRT.DP(enuPeriodicity.enuPeriodDaily, 1)
            Dim dLast As Double = oDP.Close(oDP.NumRec - 1)
            VTProcess110.modMain.goDataServer.FreeReference(oData, Nothing)
            oWindow.Close()

            Assert.Empty(colMessages)
            Assert.Equal(sErrors, LoggedErrors())
            If bInSession Then
                ' Filled at once on the last trade the feed sent (a tick later at most); cash less the cost and the 0.01 a share commission.
                Dim oPosition As IPositionManager = oClient.OpenPositionCollection.Position("Live", "IBM", tIBM.sCountry, tIBM.sExchange, enuSymbolType.enuSymbolTypeStock)
                Assert.Equal(100.0F, oPosition.Positions(0).AggregateQuantity)
                Assert.InRange(oPosition.Positions(0).EntryPrice, dLast - 0.015, dLast + 0.015)
                Assert.Equal(100000.0 - 100 * oPosition.Positions(0).EntryPrice - 1, oClient.AccountCollection.Account("Live").CurrentCash, 6)
            Else
                ' Outside the session no tick fills it (the paper broker skips them): nothing is bought.
                Assert.Null(oClient.OpenPositionCollection.Position("Live", "IBM", tIBM.sCountry, tIBM.sExchange, enuSymbolType.enuSymbolTypeStock))
                Assert.Equal(100000.0, oClient.AccountCollection.Account("Live").CurrentCash)
            End If
        Finally
            oMessages.Dispose()
            Item("mnuToolsDisconnect").PerformClick()
            goGlobals.goIni.SaveData("Data Settings", "RTService", "None")
            Converted().mnuFileOpenProfileClick("Default")
        End Try
    End Sub

End Class
