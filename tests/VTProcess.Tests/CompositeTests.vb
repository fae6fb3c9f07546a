Imports VTProcess110
Imports QuariVex

''' <summary>
''' The data objects built from other symbols: a sector (a custom group of the group manager),
''' whose bars average its members', and a spread of two legs, defined in the profile's Spreads
''' table, whose load state is its legs'.
''' </summary>
Public Class CompositeTests

    Private Shared ReadOnly madDates() As Date = {#3/4/2024#, #3/5/2024#, #3/6/2024#}

    ''' <summary>A member's daily bars as the feed hands them over (CDataServer.OnDataChange).</summary>
    Private Shared Sub FeedDailyBars(ByVal oData As CRTData, ByVal afClose() As Single)
        Dim adDate() As Date = CType(madDates.Clone(), Date()), afPrice() As Single = CType(afClose.Clone(), Single())
        Dim afVolume() As Single = {1000, 1000, 1000}
        oData.OnDataChange(enuPeriodicity.enuPeriodDaily, 1, 3, adDate, afPrice, CType(afPrice.Clone(), Single()), CType(afPrice.Clone(), Single()),
                           CType(afPrice.Clone(), Single()), afVolume, New Single(2) {}, True, False)
    End Sub

    ''' <summary>
    ''' The spread ACME-BOLT (1 ACME - 1 BOLT) as the profile's Spreads table defines it, sRatio
    ''' giving its UseDetrend to RatioType columns; its legs resolve to the stocks of the list.
    ''' </summary>
    Private Shared Function NewSpread(ByVal sRatio As String) As CRTData
        goGlobals.gdbProfile.Execute("CREATE TABLE Spreads (Symbol TEXT, CreatedBy INTEGER, Sym1 TEXT, Sym2 TEXT, Wt1 REAL, Wt2 REAL, " &
                                     "Operator TEXT, Type1 INTEGER, Type2 INTEGER, UseDetrend INTEGER, DetrendPeriod INTEGER, RatioMethod INTEGER, " &
                                     "RatioLookbackPeriod INTEGER, RefSymbol TEXT, RatioType INTEGER, RatioDate DATETIME)")
        goGlobals.gdbProfile.Execute("INSERT INTO Spreads VALUES ('ACME-BOLT', 1, 'ACME', 'BOLT', 1, 1, '-', 1, 1, " & sRatio & ", NULL)")
        goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make("ResolveSymbolEx", New Func(Of Object(), Object)(
            Function(aoArgs)
                aoArgs(5) = New tSymbol With {.sSymbol = CStr(aoArgs(0)), .sCountry = "US", .sExchange = "NASDAQ", .nSymbolType = enuSymbolType.enuSymbolTypeStock}
                Return True
            End Function))
        Return modMain.goDataServer.GetReference("ACME-BOLT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStockSpread, Nothing)
    End Function

    ''' <summary>
    ''' A sector of a stock and a yield-curve spot: the spot is left out of the average, so the
    ''' sector's closes are the stock's.
    ''' </summary>
    <Fact>
    Public Sub SectorWithAYieldCurveSpotAveragesItsOtherMembers()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        Dim oGroups As New CCustomGroupManager
        oGroups.Initialize(IO.Path.Combine(msDir, "Groups"))
        Dim oSector As CCustomGroup = oGroups.AddGroup("TECH", "Tech")
        oSector.AddSymbol(New CNSSymbol("ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock))
        oSector.AddSymbol(New CNSSymbol("US10Y", "US", "NASDAQ", enuSymbolType.YieldCurveSpot))
        Dim oDataLib As New CNSDataLib
        oDataLib.GroupsManager = oGroups

        Dim oGroup As CRTData = modMain.goDataServer.GetReference("TECH", "US", "NASDAQ", enuSymbolType.enuSymbolTypeGroup, Nothing)
        Assert.True(oGroup IsNot Nothing, ErrorLog())
        FeedDailyBars(modMain.goDataServer.GetReference("ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing), {100, 102, 104})
        FeedDailyBars(modMain.goDataServer.GetReference("US10Y", "US", "NASDAQ", enuSymbolType.YieldCurveSpot, Nothing), {4.2F, 4.3F, 4.1F})
        oGroup.RecalculateGroupData()

        Dim oDaily As IOTDP = oGroup.DPObject(enuPeriodicity.enuPeriodDaily, 1)
        Assert.Equal(3, oDaily.NumRec)
        Assert.Equal({100.0F, 102.0F, 104.0F}, {oDaily.Close(0), oDaily.Close(1), oDaily.Close(2)})
    End Sub

    ''' <summary>
    ''' A spread whose first timeframe is a calculated one (Heikin-Ashi on daily bars), the daily
    ''' timeframe added after it, in an end-of-day profile: while one leg's daily bars have not come
    ''' the spread still needs a load; once they have, it does not.
    ''' </summary>
    <Fact>
    Public Sub SpreadNeedsALoadWhileALegsBarsHaveNotCome()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodHeikinAshi, 1, enuPeriodicity.enuPeriodDaily, 1, String.Empty))
        ' As the start sets it for a profile that is not real-time (CVTLaunch).
        modMain.goDataServer.EOD = True
        Dim oSpread As CRTData = NewSpread("0, 10, 0, 90, '$SPX', 0")
        Assert.True(oSpread.PairTrader, ErrorLog())
        modMain.goDataServer.AddPCToLoad(New CPeriod(enuPeriodicity.enuPeriodDaily, 1), False)

        FeedDailyBars(modMain.goDataServer.GetReference("ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing), {100, 102, 104})
        Assert.True(oSpread.DataOutdated)

        FeedDailyBars(modMain.goDataServer.GetReference("BOLT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing), {50, 51, 52})
        Assert.False(oSpread.DataOutdated)
    End Sub

    ''' <summary>
    ''' A detrended spread: a trade of a leg refreshes the last bar with the same negated ratio as
    ''' weight 2 that the full build set, so the right edge keeps its sign.
    ''' </summary>
    <Fact>
    Public Sub ATradeKeepsTheDetrendedSpreadsRightEdgeWeight()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        ' Detrended (UseDetrend 1, period 2) with a dynamic ratio (RatioType 3) over 2 bars.
        Dim oSpread As CRTData = NewSpread("1, 2, 0, 2, '$SPX', 3")
        Dim oACME As CRTData = modMain.goDataServer.GetReference("ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        FeedDailyBars(oACME, {100, 102, 104})
        FeedDailyBars(modMain.goDataServer.GetReference("BOLT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing), {50, 51, 52})
        oSpread.RecalculateGroupData()
        Dim oDaily As VTVotingEngine110.CDP = CType(oSpread.DPObject(enuPeriodicity.enuPeriodDaily, 1), VTVotingEngine110.CDP)
        Dim fBuilt As Single = oDaily.RightEdgePairWeight2
        Assert.True(fBuilt < 0, ErrorLog())

        CType(oSpread, IOTDataNotify).NotifyTick(oACME, True, True)
        Assert.Equal(fBuilt, oDaily.RightEdgePairWeight2)
    End Sub

End Class
