Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The lab mode from the playback popup (Properties, the lab mode's settings): the simulation's
''' dates chosen, the broker's lab account, its orders filled on the bars the playback replays;
''' chosen again, the lab mode ends.
''' </summary>
Public Class LabModeTests

    ''' <summary>Properties with the simulation's start and end dates filled in, and OK.</summary>
    Private Shared Sub StartLabMode(ByVal dStart As Date, ByVal dEnd As Date)
        WhenShown(Function(f) TypeOf f Is CyraLia.frmLabModeBegin, Sub(f)
                                                                       CType(Ctl(f, "optNew"), RadioButton).Checked = True
                                                                       CType(Ctl(f, "dtSimulationStartDate"), DateTimePicker).Value = dStart
                                                                       CType(Ctl(f, "dtSimulationEndDate"), DateTimePicker).Value = dEnd
                                                                       CType(Ctl(f, "cmdOK"), Button).PerformClick()
                                                                   End Sub)
        Item("mnuPopupPlaybackProperties").PerformClick()
    End Sub

    ''' <summary>
    ''' Lab mode from 1 June 2023: View > Brokerage shows the lab account (SimulationMode) with its
    ''' 50,000; a market order for 100 ACME placed there waits for the next bar, and Play's first
    ''' step (1 June) fills it at that bar's open (25.64, commission 1). Chosen again, the program is
    ''' back on the paper broker.
    ''' </summary>
    <Fact>
    Public Sub AnOrderOfTheLabAccountFillsOnTheBarThePlaybackReplays()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("SetActive", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
        Dim sErrors As String = LoggedErrors()
        StartLabMode(#6/1/2023#, #8/31/2023#)
        Try
            Assert.Equal(enuMode.LAB_MODE, goGlobals.Mode)
            Item("mnuViewBrokerage").PerformClick()
            Dim oClient As IBrokerClient = goBrokerManager.DefaultBroker
            Dim oBrokerWindow As Form = OpenForms(Of Form)().Last(Function(f) f.Visible AndAlso f.GetType().FullName = "VTBrokerageUI110.frmBrokerManager")
            Assert.Equal("SimulationMode", oClient.Name)
            Assert.Equal({"SimulationMode"}, oClient.AccountCollection.Accounts.Select(Function(o) o.AccountName).ToArray())
            Assert.Equal(50000.0, oClient.DefaultAccount.CurrentCash)

            WhenShown(Function(f) f.GetType().FullName = "VTBrokerageUI110.frmOrderSetup", Sub(f)
                                                                                              Ctl(f, "txtSymbol").Text = "ACME"
                                                                                              Ctl(f, "txtQuantity").Text = "100"
                                                                                              CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                                                                          End Sub)
            goBrokerManager.ShowOrderInfo()
            CType(Ctl(oBrokerWindow, "cmdPlaceOrder"), Button).PerformClick()
            Assert.Equal(1, oClient.OpenOrderCollection.NumOrders)

            ' Play's first step, taken here with its timer paused (a tick of its own would take a second one).
            Converted().mnuPopupPlaybackPlayClick()
            Converted().mnuPopupPlaybackPauseClick()
            Converted().tmrAnimationTimer()
            Assert.Equal(#6/1/2023#, goGlobals.LabMarketDate.Date)
            Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
            Dim oPosition As IPositionManager = oClient.OpenPositionCollection.Position("SimulationMode", "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)
            Assert.Equal(25.64, oPosition.Positions(0).EntryPrice, 6)
            Assert.Equal(50000.0 - 100 * 25.64 - 1, oClient.DefaultAccount.CurrentCash, 6)
            Assert.Equal(sErrors, LoggedErrors())
            oBrokerWindow.Close()
        Finally
            If goGlobals.Mode = enuMode.LAB_MODE Then Item("mnuPopupPlaybackProperties").PerformClick()
            ChartMouseTests.CloseChart(oWindow)
        End Try
        Assert.Equal(enuMode.REAL_MODE, goGlobals.Mode)
        Assert.Equal("Paper", goBrokerManager.DefaultBroker.Name)
    End Sub

    ''' <summary>
    ''' A new lab session takes over nothing of the last one: the throttle trade on BOLT that the
    ''' last session held (its grouping stored with its position) is gone with the position.
    ''' </summary>
    <Fact>
    Public Sub ANewLabSessionHoldsNoThrottleTradeOfTheLastOne()
        Dim oWindow As Object = ChartMouseTests.OpenChart("BOLT")
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("SetActive", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
        StartLabMode(#6/1/2023#, #8/31/2023#)
        Try
            Dim tTrade As New TypeThrottleTrade With {.sAccount = "SimulationMode", .nQuantity = 10, .bLong = True, .nPeriodicity = enuPeriodicity.enuPeriodDaily, .nCompression = 1}
            tTrade.oSymbol.sSymbol = "BOLT" : tTrade.oSymbol.sCountry = "US" : tTrade.oSymbol.sExchange = "NASDAQ" : tTrade.oSymbol.nSymbolType = enuSymbolType.enuSymbolTypeStock
            Dim colTrades As New SortedList(Of String, TypeThrottleTrade) From {{"BOLT", tTrade}}
            goBrokerManager.DefaultBroker.TradePlanManager.SubmitPrivoTraTrades(colTrades, False, "", False)
            ' Play's first step, taken here with its timer paused (a tick of its own would take a second one).
            Converted().mnuPopupPlaybackPlayClick()
            Converted().mnuPopupPlaybackPauseClick()
            Converted().tmrAnimationTimer()
            Assert.NotNull(goBrokerManager.DefaultBroker.OpenPositionCollection.Position("SimulationMode", "BOLT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock))
            Assert.Equal(1, goBrokerManager.DefaultBroker.TradePlanManager.ThrottleTrades.Count)

            Item("mnuPopupPlaybackProperties").PerformClick()
            StartLabMode(#6/1/2023#, #8/31/2023#)
            Assert.Empty(goBrokerManager.DefaultBroker.OpenPositionCollection.Positions)
            Assert.Empty(goBrokerManager.DefaultBroker.TradePlanManager.ThrottleTrades)
        Finally
            If goGlobals.Mode = enuMode.LAB_MODE Then Item("mnuPopupPlaybackProperties").PerformClick()
            ChartMouseTests.CloseChart(oWindow)
        End Try
    End Sub

End Class
