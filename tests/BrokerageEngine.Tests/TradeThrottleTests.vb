Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VTVotingEngine110
Imports VelnoMex

''' <summary>View > Trade Throttle: the engine's trade plans show the "Throttle" PrivoTra method that 084's loader found.</summary>
Public Class TradeThrottleTests

    Private Shared Function ThrottleWindows() As Form()
        Return Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().FullName = "VTTradeThrottle110.frmTradeThrottle" AndAlso f.Visible).ToArray()
    End Function

    ''' <summary>The program's start as far as the throttle needs it, in the engine's folder.</summary>
    Private Shared Sub LayOutThrottle()
        ' The program's start: the methods of its Dlls\VTTradeThrottle110.dll (as the build lays it out).
        Directory.CreateDirectory(Path.Combine(msDir, "Dlls"))
        File.Copy(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "Dlls", "VTTradeThrottle110.dll")), Path.Combine(msDir, "Dlls", "VTTradeThrottle110.dll"))
        modOTError.SilentReport = True
        goProcess = MadeObject(Of IOTProcessStatus).Make()
        modUtilityMain.goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make()
        Dim oVotingEngine As New CVotingEngineLib
        oVotingEngine.InitError(msDir, "Brokerage.log")
        oVotingEngine.Initialize()
        modSDK.InitializePrivoTraMethods(msDir, New SortedList)
        ' The program's settings the throttle's window keeps (the global and the profile's ini).
        VelnoMex.modUtilityMain.goMainWindow = MadeObject(Of IWindowInfo).Make()
        goGlobals.goIni = New CIni(Path.Combine(msDir, "VelmeVik.otd"), "Ini")
        goProfileIni = New CIni(Path.Combine(msDir, "Profile.otd"), "Ini")
        ' The exchanges' trade periods (the throttle counts the bars until it switches).
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        File.Copy(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "Database", "ExchangeInfo.otd")), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        Dim oTradePeriods As New VTExchangeMgr110.CTradePeriodMgr With {.DefaultCountry = "US", .DefaultExchange = "NASDAQ"}
        oTradePeriods.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oTradePeriods
    End Sub

    <Fact>
    Public Sub TheMenuOpensTheThrottleWindowOnceAndTheBrokersChangeClosesIt()
        Dim oEngine As IBrokerManager = EngineStartTests.StartedEngine()
        LayOutThrottle()

        oEngine.GlobalTradePlanManager.ShowTradeThrottle(Today, True, False)
        Assert.Single(ThrottleWindows())
        ' Again from the menu: the open window is brought forward, not a second one made.
        oEngine.GlobalTradePlanManager.ShowTradeThrottle(Today, True, False)
        Dim oWindow As Form = ThrottleWindows().Single()
        ' The default account's change refreshes it through the current broker's plans, and a new broker closes it.
        oEngine.TradePlanManager.RefreshTradeThrottle(False)
        oEngine.TradePlanManager.CloseTradeThrottle(False)
        Assert.Empty(ThrottleWindows())
        Assert.True(oWindow.IsDisposed)
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>
    ''' The throttle's trade, filled, is read back with its position when the program starts again
    ''' (its side, quantity and last price too); the throttle's Choke button then sets its choke (3 % of the price, the window's default) as
    ''' the stop of the trade held, from the position's last price: not trailing, each click sets it anew.
    ''' </summary>
    <Fact>
    Public Sub TheChokeButtonSetsTheStopOfTheThrottlesTradesAfterARestart()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("ACME", 20)
        Dim oClient As IBrokerClient = TradePlanJobsTests.PaperBroker(oMarket)
        Dim tTrade As New TypeThrottleTrade With {.sAccount = "Practice", .bLong = True, .nQuantity = 100, .dLastPrice = 20, .nPeriodicity = enuPeriodicity.enuPeriodDaily, .nCompression = 1}
        tTrade.oSymbol.sSymbol = "ACME" : tTrade.oSymbol.sCountry = "US" : tTrade.oSymbol.sExchange = "NYSE" : tTrade.oSymbol.nSymbolType = enuSymbolType.enuSymbolTypeStock
        ' In the session, a trade at the market: filled as it is placed.
        oMarket.DataManager.Tick("ACME", 20, oMarket.Opening.AddMinutes(1))
        oClient.TradePlanManager.SubmitPrivoTraTrades(New SortedList(Of String, TypeThrottleTrade) From {{"ACME", tTrade}}, False, "(None)", False)
        Assert.Equal(100.0F, oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0).AggregateQuantity)
        oClient.Disconnect()
        oClient = PaperTradingTests.ConnectedPaperBroker(New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath), oMarket)
        Dim oPlans As ITradePlanManager = oClient.TradePlanManager
        Assert.Equal("(None)", oPlans.GetThrottleID(oClient.Broker, oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0)))
        ' As EXIT Trades shows it: the trade's side, quantity, last price and value from its position.
        Dim tBack As TypeThrottleTrade = oPlans.ThrottleTrades.Values.Single()
        Assert.Equal({"True", "100", "20", "2000"}, {CStr(tBack.bLong), CStr(tBack.nQuantity), CStr(tBack.dLastPrice), CStr(tBack.dFundsNeeded)})
        goBrokerManager = MadeObject(Of IBrokerManager).Make("DefaultBroker", oClient, "TradePlanManager", oPlans)
        LayOutThrottle()
        oPlans.ShowTradeThrottle(Today, True, False)
        Try
            oMarket.DataManager.Tick("ACME", 20, oMarket.Opening.AddMinutes(2))
            Dim oChoke As Button = CType(ThrottleWindows().Single().Controls.Find("cmdChoke", True).Single(), Button)

            oChoke.PerformClick()
            Assert.Equal(19.4, oPlans.ThrottleTrades.Values.Single().dChokeStop, 6)
            oMarket.DataManager.Tick("ACME", 22, oMarket.Opening.AddMinutes(3))
            oChoke.PerformClick()
            Assert.Equal(21.34, oPlans.ThrottleTrades.Values.Single().dChokeStop, 6)
            Assert.Equal("", ErrorLog())
        Finally
            oPlans.CloseTradeThrottle(False)
            oClient.Disconnect()
        End Try
    End Sub

End Class
