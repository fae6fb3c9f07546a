Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Paper trading in the running program: View > Brokerage opens the paper broker's portfolio
''' window, an account is added there and a market order for the profile's symbol placed, as a
''' user fills in the dialogs.
''' </summary>
Public Class PaperTradingTests

    ''' <summary>The next dialog of that type to show (it waits in its own message loop) is filled in by fnFill.</summary>
    Private Shared Sub WhenShown(ByVal sType As String, ByVal fnFill As Action(Of Form))
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().FullName = sType)
                                    If oForm Is Nothing Then Exit Sub
                                    oTimer.Dispose()
                                    fnFill(oForm)
                                End Sub
        oTimer.Start()
    End Sub

    <Fact>
    Public Sub AMarketOrderFromThePortfolioWindowFillsOnTheSymbolsLastBarInSession()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        CType(GetType(IxvoNix.mdiMain).GetProperty("mnuViewBrokerage", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).GetValue(Program.Main()), ToolStripItem).PerformClick()
        Dim oWindow As Form = OpenForms(Of Form)().Single(Function(f) f.GetType().FullName = "VTBrokerageUI110.frmBrokerManager")
        Dim oClient As IBrokerClient = goBrokerManager.DefaultBroker

        WhenShown("VTBrokerageUI110.frmAccountSetup", Sub(f)
                                                          Ctl(f, "txtAccountName").Text = "Practice"
                                                          Ctl(f, "txtAccountNumber").Text = "P1"
                                                          CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                                      End Sub)
        CType(Ctl(oWindow, "cmdAddAccount"), Button).PerformClick()
        Assert.Equal(100000.0, oClient.AccountCollection.Account("Practice").CurrentCash)

        WhenShown("VTBrokerageUI110.frmOrderSetup", Sub(f)
                                                        Ctl(f, "txtSymbol").Text = "ACME"
                                                        Ctl(f, "txtQuantity").Text = "100"
                                                        CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                                    End Sub)
        ' The clock decides: in the session a market order fills at once on the last bar (the
        ' example's daily file ends at 29.75), outside it waits as a market-on-open order.
        Dim oData As VTProcess110.CRTData = VTProcess110.modMain.goDataServer.GetReference("ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Dim bInSession As Boolean = CType(oData, IOTRTData).TradePeriodPC(enuPeriodicity.enuPeriodDaily, 1).InSession(Now)
        ' The Open Orders page, where Place Order is.
        goBrokerManager.ShowOrderInfo()
        CType(Ctl(oWindow, "cmdPlaceOrder"), Button).PerformClick()
        VTProcess110.modMain.goDataServer.FreeReference(oData, Nothing)

        Assert.Equal(sErrors, LoggedErrors())
        If bInSession Then
            Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
            Dim oPosition As IPositionManager = oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)
            Assert.Equal(100.0F, oPosition.Positions(0).AggregateQuantity)
            Assert.Equal(29.75, oPosition.Positions(0).EntryPrice, 6)
            ' 0.01 a share, at least 1: the dialog's stock commission.
            Assert.Equal(100000.0 - 100 * 29.75 - 1, oClient.AccountCollection.Account("Practice").CurrentCash, 6)
        Else
            ' Outside it the order becomes a market-on-open order: nothing is bought tonight.
            Assert.Null(oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock))
            Assert.Equal(100000.0, oClient.AccountCollection.Account("Practice").CurrentCash)
        End If
        oWindow.Close()
    End Sub

    <Fact>
    Public Sub TheFeedChosenInTheDataSettingsConnects()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        ' Edit > Data Settings offers the program's data services; the feed is chosen (what OK saves).
        Dim asFeeds() As String = Nothing
        ChooseWithDialog(Of Form)(Item("mnuEditDataSettings"), Sub(f) asFeeds = CType(Ctl(f, "cmbDataServices"), ComboBox).Items.Cast(Of String)().ToArray())
        Assert.Equal({"None", "OmniData"}, asFeeds)
        goGlobals.goIni.SaveData("Data Settings", "RTService", "omniData")
        Try
            Item("mnuToolsInitializeDatafeed").PerformClick()
            Assert.True(VTProcess110.modMain.goDataServer.RTConnected(), LoggedErrors())
        Finally
            Item("mnuToolsDisconnect").PerformClick()
            goGlobals.goIni.SaveData("Data Settings", "RTService", "None")
        End Try
        Assert.False(VTProcess110.modMain.goDataServer.RTConnected())
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

End Class
