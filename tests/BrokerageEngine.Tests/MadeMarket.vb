' Builds a self-contained market for brokerage engine tests. CMadeMarket makes one trade period
' whose session rules are closures over the opening time, hands it to every CMadeDP that AddStock
' creates, and registers each series with its CMadeDataManager. The data manager keeps the series
' by symbol and two kinds of listeners: those registered overall (AddNotify, AddNotifyTicks) and
' those following one symbol (Notify, NotifyTicks). Tick is the only path that moves prices; it
' appends a bar and calls each listener that is both registered overall and following that symbol.
' Utility answers symbol lookups from the same data manager, so the engine sees one consistent set
' of symbols.
Imports ZenveLor

''' <summary>
''' A made market of daily bars: its exchange is closed until Opening (by default tomorrow 09:30)
''' and then trades 09:30 to 16:00 each day, or round the clock from Opening; the data manager
''' holds one made series a symbol, and a made tick (Tick) adds a bar at its time and price and
''' tells the ones following the symbol, as the program's data manager tells them of a trade.
''' </summary>
Friend Class CMadeMarket
    ''' <summary>
    ''' The first moment InSession can be true and the first answer NextTradeDate gives.
    ''' </summary>
    Friend ReadOnly Opening As Date
    ''' <summary>
    ''' Shared by every series AddStock makes and by the real-time data the data manager builds.
    ''' </summary>
    Friend ReadOnly TradePeriod As INSTradePeriodPC
    ''' <summary>
    ''' Keeps a reference back to this market so it can read TradePeriod when it builds real-time
    ''' data.
    ''' </summary>
    Friend ReadOnly DataManager As CMadeDataManager

    Friend Sub New()
        ' Tomorrow at 09:30, in sessions, so everything a test does today happens while the market
        ' is closed.
        Me.New(Date.Today.AddDays(1).AddHours(9.5), False)
    End Sub

    Friend Sub New(ByVal dOpening As Date, ByVal bRoundTheClock As Boolean)
        Opening = dOpening
        ' Example with the opening on a Tuesday: a time on Monday maps to Tuesday, while Wednesday
        ' at 08:00 stays Wednesday even though it falls before that day's 09:30.
        Dim fnSessionDay = Function(d As Date) As Date
                               ' The first session day on or after d's (the market is closed before Opening).
                               Dim dDay As Date = d.Date
                               If dDay < dOpening.Date Then dDay = dOpening.Date
                               Return dDay
                           End Function
        ' InSession needs the time to be at or after Opening and, unless bRoundTheClock is set,
        ' between 09:30 and 16:00 inclusive. With the default opening, tomorrow at 12:00 and at
        ' 16:00 are in session, but tomorrow at 17:00 and today at 12:00 are not. ConvertDateToTBO
        ' counts whole days from a fixed base date, so consecutive days differ by 1.
        TradePeriod = MadeObject(Of INSTradePeriodPC).Make(
            "Periodicity", enuPeriodicity.enuPeriodDaily, "Compression", 1S, "BasePeriodicity", enuPeriodicity.enuPeriodDaily, "BaseCompression", 1S,
            "NumSessions", 1S, "NumDailySessions", 1S, "TickSize", 0.01,
            "InSession", New Func(Of Object(), Object)(Function(a) CDate(a(0)) >= dOpening AndAlso (bRoundTheClock OrElse (CDate(a(0)).TimeOfDay >= TimeSpan.FromHours(9.5) AndAlso CDate(a(0)).TimeOfDay <= TimeSpan.FromHours(16)))),
            "ConvertDateToTBO", New Func(Of Object(), Object)(Function(a) CInt((CDate(a(0)).Date - #1/1/2000#).TotalDays)),
            "IsValidDate", True,
            "SessionNumber", 0S,
            "NextTradeDate", New Func(Of Object(), Object)(Function(a)
                                                               ' The argument array's first element holds the time
                                                               ' asked about.
                                                               Dim d As Date = CDate(a(0))
                                                               ' Before Opening, the next trade date is Opening
                                                               ' itself.
                                                               If d < dOpening Then Return dOpening
                                                               ' Otherwise it is 09:30 of the following calendar
                                                               ' day, even when the given time is already in
                                                               ' session. No weekend is skipped: Friday 11:00 gives
                                                               ' Saturday 09:30.
                                                               Return d.Date.AddDays(1).AddHours(9.5)
                                                           End Function),
            "SessionOpen", New Func(Of Object(), Object)(Function(a) fnSessionDay(CDate(a(0))).AddHours(9.5)),
            "SessionClose", New Func(Of Object(), Object)(Function(a) fnSessionDay(CDate(a(0))).AddHours(16)),
            "MakeOpenDate", New Func(Of Object(), Object)(Function(a) fnSessionDay(CDate(a(0))).AddHours(9.5)),
            "MakeCloseDate", New Func(Of Object(), Object)(Function(a) fnSessionDay(CDate(a(0))).AddHours(16)),
            "MakeTradeDate", New Func(Of Object(), Object)(Function(a) CDate(a(0)).Date.AddHours(9.5)),
            "MakeBarOpenDate", New Func(Of Object(), Object)(Function(a) CDate(a(0)).Date.AddHours(9.5)),
            "MakeBarCloseDate", New Func(Of Object(), Object)(Function(a) CDate(a(0)).Date.AddHours(16)))
        ' Built last; it reads TradePeriod only later, when it builds real-time data.
        DataManager = New CMadeDataManager(Me)
    End Sub

    ''' <summary>A stock of this market with daily closes on the days before the opening.</summary>
    Friend Function AddStock(ByVal sSymbol As String, ParamArray afCloses() As Single) As CMadeDP
        ' Every stock of this market is on US NYSE.
        Dim oDP As New CMadeDP(sSymbol, "US", "NYSE", TradePeriod)
        For i As Integer = 0 To afCloses.Length - 1
            ' Close i lands i − Length days from today at 09:30. Three closes give today−3,
            ' today−2 and today−1, so the last bar is yesterday's.
            Dim dDay As Date = Date.Today.AddDays(i - afCloses.Length).AddHours(9.5)
            ' Flat bars, with open, high, low and close all set to the close and volume 1000; the
            ' TBO argument i is ignored by AddBar.
            oDP.AddBar(dDay, i, afCloses(i), afCloses(i), afCloses(i), afCloses(i), 1000, 0, True)
        Next
        ' Adding a symbol that already exists replaces its earlier series.
        DataManager.Add(oDP)
        Return oDP
    End Function

    ''' <summary>The program's knowledge of a symbol (its exchange, type, margin and price factor).</summary>
    Friend Function SymbolInfo(ByVal sSymbol As String) As INSSymbol
        ' The lookup ignores case; an unknown symbol gives Nothing, and the engine's GetSymbolInfo
        ' then reports failure.
        Dim oDP As CMadeDP = DataManager.Series(sSymbol)
        If oDP Is Nothing Then Return Nothing
        ' Margin and price factor 1, the same values CMadeDP gives its ProfitData.
        Return MadeObject(Of INSSymbol).Make("Symbol", oDP.Symbol, "Country", oDP.Country, "Exchange", oDP.Exchange,
                                             "SymbolType", enuSymbolType.enuSymbolTypeStock, "Margin", 1.0, "PriceFactor", 1.0)
    End Function

    ''' <summary>
    ''' The program's utility as far as the brokerage engine asks it: the mode, the symbols of
    ''' this market, the current chart's period (daily), the main window (none), one stop of the
    ''' program's (Break Even) and the rest answered empty.
    ''' </summary>
    Friend Function Utility(ByVal nMode As enuMode) As IOTUtility
        ' Each entry answers one member of the utility, either with a fixed value or with a
        ' function that receives the call's arguments as an array.
        Return MadeObject(Of IOTUtility).Make(
            "Mode", nMode, "SimMode", False,
            "GetCurrentPC", New Func(Of Object(), Object)(Function(a)
                                                              ' Writes the periodicity and compression into the
                                                              ' first two argument slots instead of returning
                                                              ' them.
                                                              a(0) = enuPeriodicity.enuPeriodDaily
                                                              a(1) = 1S
                                                              Return Nothing
                                                          End Function),
            "GetSymbolInfo", New Func(Of Object(), Object)(Function(a)
                                                               ' The symbol is a(0) and the answer goes into a(2).
                                                               ' An unknown symbol leaves a(2) as Nothing and
                                                               ' returns False.
                                                               a(2) = SymbolInfo(CStr(a(0)))
                                                               Return a(2) IsNot Nothing
                                                           End Function),
            "MainWindowDetails", New Func(Of Object(), Object)(Function(a)
                                                                   ' A window info with handle 0, as in
                                                                   ' EngineStartTests.
                                                                   a(0) = MadeObject(Of IWindowInfo).Make("Handle", 0)
                                                                   Return Nothing
                                                               End Function),
            "GetSDKCollection", New Func(Of Object(), Object)(Function(a) If(CInt(a(0)) = IOTUtility.enuSDKCollectionType.enuStops, New SortedList From {{"Break Even Stop", "VTStops110.CStops_BreakEven"}}, Nothing)),
            "CreateStop", New Func(Of Object(), Object)(Function(a) New VTStops110.CStops_BreakEven))
    End Function
End Class

''' <summary>
''' The data manager of the made market: the series a symbol, the real-time data a symbol, and
''' those that follow the symbols' trades (NotifyTicks) or their data (Notify).
''' </summary>
Friend Class CMadeDataManager
    Implements IDataManager

    ''' <summary>
    ''' Read by RTData for the market's trade period.
    ''' </summary>
    Private ReadOnly moMarket As CMadeMarket
    ''' <summary>
    ''' Keyed by symbol only, ignoring case, so "acme" finds "ACME"; country, exchange and type play
    ''' no part in any lookup.
    ''' </summary>
    Private ReadOnly mcolSeries As New Dictionary(Of String, CMadeDP)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Listeners registered overall for trades; Tick calls only those that are also in the symbol's
    ''' list in mcolTickFollowers.
    ''' </summary>
    Private ReadOnly mcolTickNotify As New List(Of IOTDataNotifyTicks)
    ''' <summary>
    ''' Listeners registered overall for data changes; Tick calls only those that are also in the
    ''' symbol's list in mcolFollowers.
    ''' </summary>
    Private ReadOnly mcolNotify As New List(Of IOTDataNotify)
    ''' <summary>
    ''' Trade followers per symbol, ignoring case; each list is created on first NotifyTicks and
    ''' never dropped.
    ''' </summary>
    Private ReadOnly mcolTickFollowers As New Dictionary(Of String, List(Of IOTDataNotifyTicks))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Data followers per symbol, ignoring case; each list is created on first Notify and never
    ''' dropped.
    ''' </summary>
    Private ReadOnly mcolFollowers As New Dictionary(Of String, List(Of IOTDataNotify))(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal oMarket As CMadeMarket)
        moMarket = oMarket
    End Sub

    Friend Sub Add(ByVal oDP As CMadeDP)
        ' Assignment rather than Add, so a second series of the same symbol replaces the first.
        mcolSeries(oDP.Symbol) = oDP
    End Sub

    ''' <summary>The symbol's series is no longer to be had (GetDP answers Nothing).</summary>
    Friend Sub Remove(ByVal sSymbol As String)
        ' Followers are kept; GetDP, GetDataObject and ContainsDataObject then answer Nothing or
        ' False.
        mcolSeries.Remove(sSymbol)
    End Sub

    Friend Function Series(ByVal sSymbol As String) As CMadeDP
        Dim oDP As CMadeDP = Nothing
        ' TryGetValue leaves oDP as Nothing when the symbol is missing.
        mcolSeries.TryGetValue(sSymbol, oDP)
        Return oDP
    End Function

    ''' <summary>
    ''' A trade of sSymbol at fPrice and dTime: a new bar of that price, then the trade told to the
    ''' symbol's tick followers and the new bar to its data followers.
    ''' </summary>
    Friend Sub Tick(ByVal sSymbol As String, ByVal fPrice As Single, ByVal dTime As Date)
        ' The symbol must have a series here.
        Dim oDP As CMadeDP = Series(sSymbol)
        ' The bar gets dTime exactly, so its time of day affects FindRecordByDate. Volume is 100,
        ' and NumRec passed as TBO is ignored.
        oDP.AddBar(dTime, oDP.NumRec, fPrice, fPrice, fPrice, fPrice, 100, 0, True)
        ' One real-time data object serves both notification loops.
        Dim oRTData As IOTRTData = RTData(oDP)
        Dim colTicks As List(Of IOTDataNotifyTicks) = Nothing
        If mcolTickFollowers.TryGetValue(sSymbol, colTicks) Then
            ' Looping over a copy lets a listener unfollow during its own callback without
            ' breaking the loop.
            For Each oNotify As IOTDataNotifyTicks In colTicks.ToArray()
                ' A listener removed by RemoveNotifyTicks is skipped even while it still follows
                ' the symbol.
                If mcolTickNotify.Contains(oNotify) Then oNotify.NotifyTrades(oRTData, {fPrice}, {dTime})
            Next
        End If
        Dim colData As List(Of IOTDataNotify) = Nothing
        If mcolFollowers.TryGetValue(sSymbol, colData) Then
            For Each oNotify As IOTDataNotify In colData.ToArray()
                ' Always reported as a new bar, daily with compression 1, the series' fixed
                ' timeframe.
                If mcolNotify.Contains(oNotify) Then oNotify.NotifyChange(oRTData, enuDataChangedType.NewBar, oDP.Periodicity, oDP.Compression)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Answers from the live series: DP goes through CMadeDP.GetDP, and GetRTFieldDouble gives the
    ''' last bar's close whatever field is asked for.
    ''' </summary>
    Private Function RTData(ByVal oDP As CMadeDP) As IOTRTData
        Return MadeObject(Of IOTRTData).Make("Symbol", oDP.Symbol, "Country", oDP.Country, "Exchange", oDP.Exchange,
                                             "SymbolType", enuSymbolType.enuSymbolTypeStock, "TradePeriodPC", moMarket.TradePeriod,
                                             "DP", New Func(Of Object(), Object)(Function(a) oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, CType(a(0), enuPeriodicity), CShort(a(1)))),
                                             "GetRTFieldDouble", New Func(Of Object(), Object)(Function(a) CDbl(oDP.Close(oDP.NumRec - 1))))
    End Function

    Public Sub AddNotify(ByVal oDataNotify As IOTDataNotify) Implements IDataManager.AddNotify
        ' Duplicates are ignored, so a listener is called once per event however often it
        ' registers.
        If Not mcolNotify.Contains(oDataNotify) Then mcolNotify.Add(oDataNotify)
    End Sub

    Public Sub AddNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.AddNotifyTicks
        ' Duplicates are ignored here as well.
        If Not mcolTickNotify.Contains(oDataNotify) Then mcolTickNotify.Add(oDataNotify)
    End Sub

    Public Sub RemoveNotify(ByVal oDataNotify As IOTDataNotify) Implements IDataManager.RemoveNotify
        ' Removing a listener that is not registered does nothing; its per-symbol follows stay.
        mcolNotify.Remove(oDataNotify)
    End Sub

    Public Sub RemoveNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.RemoveNotifyTicks
        ' Only the overall registration goes; per-symbol follows stay, and re-adding the listener
        ' revives them.
        mcolTickNotify.Remove(oDataNotify)
    End Sub

    Public Sub Notify(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotify) Implements IDataManager.Notify
        ' The first follower of a symbol creates its list; a repeated follow adds nothing.
        If Not mcolFollowers.ContainsKey(sSymbol) Then mcolFollowers(sSymbol) = New List(Of IOTDataNotify)
        If Not mcolFollowers(sSymbol).Contains(oDataNotify) Then mcolFollowers(sSymbol).Add(oDataNotify)
    End Sub

    Public Sub NotifyTicks(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.NotifyTicks
        If Not mcolTickFollowers.ContainsKey(sSymbol) Then mcolTickFollowers(sSymbol) = New List(Of IOTDataNotifyTicks)
        ' Same as Notify, for trade followers.
        If Not mcolTickFollowers(sSymbol).Contains(oDataNotify) Then mcolTickFollowers(sSymbol).Add(oDataNotify)
    End Sub

    Public Sub UnNotify(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotify) Implements IDataManager.UnNotify
        ' A symbol that was never followed is ignored; an emptied list stays in place.
        If mcolFollowers.ContainsKey(sSymbol) Then mcolFollowers(sSymbol).Remove(oDataNotify)
    End Sub

    Public Sub UnNotifyTicks(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.UnNotifyTicks
        ' Same as UnNotify, for trade followers.
        If mcolTickFollowers.ContainsKey(sSymbol) Then mcolTickFollowers(sSymbol).Remove(oDataNotify)
    End Sub

    ''' <summary>
    ''' Only daily with compression 1 returns a series; any other timeframe or an unknown symbol
    ''' returns Nothing.
    ''' </summary>
    Public Function GetDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase Implements IDataManager.GetDP
        Dim oDP As CMadeDP = Series(sSymbol)
        If oDP Is Nothing Then Return Nothing
        Return oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, nPeriodicity, nCompression)
    End Function

    Public Function ContainsDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IDataManager.ContainsDataObject
        ' True exactly when AddStock has added the symbol and Remove has not taken it away.
        Return Series(sSymbol) IsNot Nothing
    End Function

    Public Function GetDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IOTRTData Implements IDataManager.GetDataObject
        Dim oDP As CMadeDP = Series(sSymbol)
        If oDP Is Nothing Then Return Nothing
        ' A new real-time data object built on each call.
        Return RTData(oDP)
    End Function

    ''' <summary>
    ''' Does nothing; the series stays available.
    ''' </summary>
    Public Sub FreeDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IDataManager.FreeDataObject
    End Sub

    ''' <summary>The last trade (the close of the last bar) and its time.</summary>
    Public Function GetRTFieldValue(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nRTField As enuField, ByVal bRealTime As Boolean, ByRef dTimeStamp As Date) As Double Implements IDataManager.GetRTFieldValue
        Dim oDP As CMadeDP = Series(sSymbol)
        ' A missing or empty series answers 0 and leaves dTimeStamp as the caller passed it.
        If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return 0
        ' The field asked for is ignored; the timestamp is the last bar's date.
        dTimeStamp = oDP.Date(oDP.NumRec - 1)
        Return oDP.Close(oDP.NumRec - 1)
    End Function

    Public Function GetRTFieldValueEx(ByVal oRTData As IOTRTData, ByVal nRTField As enuField, ByVal bRealTime As Boolean, ByRef dTimeStamp As Date) As Double Implements IDataManager.GetRTFieldValueEx
        ' Looks the series up by the real-time data's symbol.
        Return GetRTFieldValue(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType, nRTField, bRealTime, dTimeStamp)
    End Function

    Public Sub GetLastBarInfo(ByVal oDP As CNSDPBase, ByVal bBroker As Boolean, ByRef nEndRec As Integer, ByRef dEndDate As Date, ByRef dLastClose As Double) Implements IDataManager.GetLastBarInfo
        ' An empty series gives -1, and the date and close are then left as the caller passed
        ' them.
        nEndRec = oDP.NumRec - 1
        If nEndRec < 0 Then Exit Sub
        dEndDate = oDP.Date(nEndRec)
        dLastClose = oDP.Close(nEndRec)
    End Sub

    Public Function ResolveSymbol(ByRef tSymbolToResolve As tSymbol, ByRef tRefSymbol As tSymbol, ByRef tSymbolResolved As tSymbol) As Boolean Implements IDataManager.ResolveSymbol
        ' No resolution: the symbol is returned as given, and the call always succeeds.
        tSymbolResolved = tSymbolToResolve
        Return True
    End Function

    ''' <summary>
    ''' Series exist from AddStock on, so there is nothing to obtain.
    ''' </summary>
    Public Sub ObtainDataObject(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IDataManager.ObtainDataObject
    End Sub

    Public Sub FreeDataObjects() Implements IDataManager.FreeDataObjects
    End Sub

    Public Sub ObtainDataObjects() Implements IDataManager.ObtainDataObjects
    End Sub

    ''' <summary>
    ''' Holds no resources to release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
