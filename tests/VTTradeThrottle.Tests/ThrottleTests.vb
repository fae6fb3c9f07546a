Imports VTTradeThrottle110

Public Class ThrottleTests

    Private mcolSubmitted As SortedList(Of String, TypeThrottleTrade)

    ''' <summary>
    ''' The made market (AAA at 50, BBB at 30, CCC at 20), the focus list's longs on it with a New
    ''' signal on AAA and CCC and a forming one on BBB, and the program's brokers: one account with
    ''' 100,000 of equity and no positions, whose trade plan manager takes the throttle's orders.
    ''' </summary>
    Private Function Market(ByRef oUtility As IOTUtility) As CMadeMarket
        NewFolder()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("AAA", 48, 50)
        oMarket.AddStock("BBB", 29, 30)
        oMarket.AddStock("CCC", 19, 20)
        Dim atLongs() As tSymbol = {Stock("AAA"), Stock("BBB"), Stock("CCC")}
        Dim anSignals() As enuSignals = {enuSignals.enuSignalsLong, enuSignals.enuSignalsPendingLong, enuSignals.enuSignalsLong}
        oUtility = MadeObject(Of IOTUtility).Make(
            "GetCurrentPC", New Func(Of Object(), Object)(Function(a)
                                                              a(0) = enuPeriodicity.enuPeriodDaily : a(1) = 1S
                                                              Return Nothing
                                                          End Function),
            "GetCurrentSignalsAndPatterns", New Func(Of Object(), Object)(Function(a)
                                                                              a(0) = atLongs : a(1) = anSignals : a(2) = New enuPatternDirection(2) {} : a(3) = New String(2) {}
                                                                              a(4) = New tSymbol() {} : a(5) = New enuSignals() {} : a(6) = New enuPatternDirection() {} : a(7) = New String() {}
                                                                              Return Nothing
                                                                          End Function))
        Dim oPlans As ITradePlanManager = MadeObject(Of ITradePlanManager).Make(
            "ThrottleTrades", New SortedList(Of String, TypeThrottleTrade), "TemplateNames", New List(Of String),
            "SubmitPrivoTraTrades", New Func(Of Object(), Object)(Function(a)
                                                                      mcolSubmitted = CType(a(0), SortedList(Of String, TypeThrottleTrade))
                                                                      Return Nothing
                                                                  End Function))
        Dim oAccount As IAccount = MadeObject(Of IAccount).Make("AccountName", "Paper 1", "CurrentEquity", 100000.0)
        Dim oBroker As IBrokerClient = MadeObject(Of IBrokerClient).Make("Broker", "Paper", "DefaultAccount", oAccount, "TradePlanManager", oPlans,
                                                                         "OpenPositionCollection", MadeObject(Of IPositionCollection).Make(), "OpenOrderCollection", MadeObject(Of IOrderCollection).Make())
        modUtilityMain.goBrokerManager = MadeObject(Of IBrokerManager).Make("DefaultBroker", oBroker, "TradePlanManager", oPlans)
        modUtilityMain.goMainWindow = MadeObject(Of IWindowInfo).Make()
        VTProcess110.modMain.goUserInterface = MadeObject(Of IVTUserInterface).Make()
        Return oMarket
    End Function

    Private Shared Function Trades(ByVal colTrades As IEnumerable(Of TypeThrottleTrade)) As String()
        Return colTrades.Select(Function(t) t.oSymbol.sSymbol & ":" & t.nQuantity & If(t.bLong, " long", " short")).OrderBy(Function(s) s).ToArray()
    End Function

    ''' <summary>
    ''' The Throttle (View > Trade Throttle) playing automatically: of the focus list's longs, only
    ''' those with a signal of a ticked kind (here New) are bought, each with the share of equity
    ''' per trade: 10% of 100,000 is 200 shares at 50 and 500 at 20; the forming signal is left.
    ''' </summary>
    <Fact>
    Public Sub TheThrottleBuysTheTickedSignalsWithTheirShareOfEquity()
        Dim oUtility As IOTUtility = Nothing
        Dim oMarket As CMadeMarket = Market(oUtility)
        Dim oThrottle As New CTradeThrottle
        oThrottle.Initialize(oUtility, oMarket.DataManager, Today, True)
        Dim oForm As frmTradeThrottle = OpenForm(Of frmTradeThrottle)()
        Ctl(Of ComboBox)(oForm, "cmbTradeplan").SelectedItem = "(None)"
        Ctl(Of NumericUpDown)(oForm, "nudBPperTrade").Value = 10
        Ctl(Of TrackBar)(oForm, "trkLSRatio").Value = 6
        Ctl(Of CheckBox)(oForm, "chkFormingSignal").Checked = False
        Ctl(Of CheckBox)(oForm, "chkNewSignal").Checked = True
        Ctl(Of CheckBox)(oForm, "chkEnableAutoTrade").Checked = True
        oThrottle.AutoTrade(True)

        Assert.NotNull(mcolSubmitted)
        Assert.Equal({"AAA:200 long", "CCC:500 long"}, Trades(mcolSubmitted.Values))
        Assert.True(mcolSubmitted.Values.All(Function(t) t.sAccount = "Paper 1"))
        oThrottle.Shutdown()
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' The Trade Equalizer hands the PrivoTra engine the picks of the ticked signals (New and
    ''' forming: AAA, BBB, CCC in list order), each sized by its settings' allocation (10% of
    ''' 100,000 a trade: 200 at 50, 333 at 30) while the trades stay within the total allocation
    ''' (25%): a third 10% trade would pass it.
    ''' </summary>
    <Fact>
    Public Sub TheTradeEqualizerSizesThePicksWithinItsTotalAllocation()
        Dim oUtility As IOTUtility = Nothing
        Dim oMarket As CMadeMarket = Market(oUtility)
        Dim oEqualizer As New CTradeEqualizer
        oEqualizer.Initialize(oUtility, oMarket.DataManager, Today, True)
        Dim oForm As frmTradeThrottle = OpenForm(Of frmTradeThrottle)()
        oForm.ctlThrottleSettings1.cmbTradeplan.SelectedItem = "(None)"
        oForm.ctlThrottleSettings1.txtVBAAllocation.Text = "10"
        Ctl(Of TextBox)(oForm, "txtTotalAllocation").Text = "25"
        Ctl(Of TrackBar)(oForm, "trkLSRatio").Value = 6
        Ctl(Of CheckBox)(oForm, "chkFormingSignal").Checked = True
        Ctl(Of CheckBox)(oForm, "chkNewSignal").Checked = True

        Dim colTrades As New List(Of TypeThrottleTrade), sDebug As String = "", sError As String = ""
        Assert.True(oEqualizer.GetSymbolsToTrade(0, colTrades, sDebug, sError), sError & LoggedErrors())
        Assert.Equal({"AAA:200 long", "BBB:333 long"}, Trades(colTrades))
        oEqualizer.Shutdown()
        Assert.Equal("", LoggedErrors())
    End Sub

    Private Shared Function Stock(ByVal sSymbol As String) As tSymbol
        Dim tSymbol As New tSymbol
        tSymbol.sSymbol = sSymbol : tSymbol.sDisplaySymbol = sSymbol : tSymbol.sGroup = ""
        tSymbol.sCountry = "US" : tSymbol.sExchange = "NYSE" : tSymbol.nSymbolType = enuSymbolType.enuSymbolTypeStock
        Return tSymbol
    End Function

End Class
