Imports System.Collections.Generic
Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

''' <summary>
''' The plug-ins named below as the program finds them: 084's loader run as the
''' program's start runs it, on Dlls\ and on Plugins\ (copies of the build's out\Plugins); then a
''' plug-in of each kind created by the name it is registered under, as the voting engine creates
''' it, computing on made daily bars. The values and signal bars are worked out by hand.
''' </summary>
Public Class PluginLoaderTests

    Private Shared moLib As CVotingEngineLib

    Public Sub New()
        If moLib IsNot Nothing Then Exit Sub
        NewFolder()
        For Each sFile As String In Directory.GetFiles(Shipped("out", "Plugins"), "*.nsl.dll")
            File.Copy(sFile, Path.Combine(msDir, "Plugins", Path.GetFileName(sFile)))
        Next
        moLib = New CVotingEngineLib
        moLib.InitError(msDir, "VotingEngine.log")
        moLib.Initialize()
        ' CVotingEngineLib.InitVotingEngineDoIt's order (the trade throttle's methods aside).
        Dim colPaths As New SortedList
        modSDK.InitializeIndicators(msDir, colPaths)
        modSDK.InitializeStops(msDir, colPaths)
        modSDK.InitializeSystems(msDir, colPaths)
        modSDK.InitializeFilters(msDir, colPaths)
        modSDK.InitializeStrategyBlocks(msDir, colPaths)
        modSDK.InitializeMeasurements(msDir, colPaths)
    End Sub

    ''' <summary>
    ''' Every plug-in class the loader finds in each part's file is registered, under the name its
    ''' constructor gives it (ShortName for systems), as that class: none is left out as unnamed,
    ''' as a duplicate of another part's name or by an error. Money Zone 2's indicators alone stay
    ''' out: the loader takes them only under their licence, which nobody holds here.
    ''' </summary>
    <Theory>
    <InlineData("VTRisingStop110 VTPatternSystemsThree110 VTARMSupport110 VTCamPivot110 VTGuppyTwo110 VTTurtle110 VTTLBSystems110 VTTradeScope110 VTPatternSystemsFive110 VTOTUPatterns101110")>
    <InlineData("VTWelvovex110 VTVolumeSystem110 VTUltimateIndicatorSuite110 VTIchiCloud110 VTOptionSupport110 VTHurstCycleTrader110 VTCandlePatternSystems110 VTFulcrumSystem110 VTAdvancedCycleTrader110 VTProfitBands110")>
    <InlineData("VTRTX3110 VTGMMA110 VTMoneyZoneThree110 VTTLBSystemsThree110 VTT3110 VTTLBSystemsTwo110 VTNSP33110 TradabilityIndex110 VTGapTrader110 VTAdvancedCycleTraderTwo110 VTCTX1110")>
    <InlineData("VTSeasonalityModule110 VTVolumeSystemsTwo110 VTDynamicTarget110 VTDBox110 VTRSITLB110 VTIntrinsicTrend110 VTMoneyZone110 VTMoneyZoneTwo110 VTTopGunTraining110 VTWaveTraderTwo110 VTPatternSystemsTwo110 VTRTStocksStrategy110")>
    <InlineData("VTETFTrader110 VTRTM7110 VTPatternSystems110 VTXLS19110")>
    Public Sub EachPartsPlugInsAreRegisteredUnderTheirNames(ByVal sParts As String)
        Dim aoKinds As New List(Of Tuple(Of Type, SortedList)) From {
            Tuple.Create(GetType(CIndicatorBase), modSDK.gcolAllIndicators),
            Tuple.Create(GetType(CStopBase), modSDK.gcolAllStops),
            Tuple.Create(GetType(CSystemBase), modSDK.gcolAllSystems)}
        For Each sPart As String In sParts.Split(" "c)
            Dim nPlugins As Integer
            For Each oKind As Tuple(Of Type, SortedList) In aoKinds
                Dim asProgIDs() As String = Nothing, nCount As Short
                Assert.True(modTypeLibUtils.GetObjectsByBaseTypeNET(Path.Combine(msDir, "Plugins", sPart & ".nsl.dll"), oKind.Item1, asProgIDs, nCount), sPart)
                For i As Integer = 0 To nCount - 1
                    Dim bLicensed As Boolean = Not (sPart = "VTMoneyZoneTwo110" AndAlso oKind.Item1 Is GetType(CIndicatorBase))
                    Assert.True(bLicensed = oKind.Item2.ContainsValue(asProgIDs(i)), sPart & ": " & asProgIDs(i) & vbLf & ErrorLog())
                Next
                nPlugins += nCount
            Next
            Assert.True(nPlugins > 0, sPart)
        Next
    End Sub

    ''' <summary>071's measurements, built into Dlls\VTMeasure110.dll, are each registered.</summary>
    <Fact>
    Public Sub TheMeasurementsAreRegistered()
        Dim asProgIDs() As String = Nothing, nCount As Short
        Assert.True(modTypeLibUtils.GetObjectsByBaseTypeNET(Path.Combine(msDir, "Dlls", "VTMeasure110.dll"), GetType(CMeasurementBase), asProgIDs, nCount))
        Assert.Equal(22, CInt(nCount))
        For i As Integer = 0 To nCount - 1
            Assert.True(modSDK.gcolAllMeasurements.ContainsValue(asProgIDs(i)), asProgIDs(i))
        Next
    End Sub

#Region "ARM support, Rising Stop and TradeScope"

    ''' <summary>
    ''' 012's R2V Ratio (052's R2V), 3 periods: the range of the last 3 bars over their mean bar
    ''' range, 2. Bar 2: 101 - 99 = 2, ratio 1; bar 3: 102 - 99, 1.5; bars 4 and 5: 4 / 2 = 2.
    ''' </summary>
    <Fact>
    Public Sub TheR2VRatioIsTheRangeOfThePeriodsOverTheMeanBarRange()
        Dim oIndicator As CIndicatorBase = moLib.CreateIndicatorObjectByName("R2V Ratio")
        oIndicator.ParameterValue(0) = 3
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        Assert.True(oIndicator.GetEntryFilterData(Series(Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 102, 100, 101), Bar(101, 103, 101, 102), Bar(102, 104, 102, 103)),
                                                  New VTIndi110.CIndicatorLib, afLong, afShort, bSeparate))
        Assert.Equal(New Single() {1, 1.5, 2, 2}, afLong.Skip(2).ToArray())
        Assert.Same(afLong, afShort)
    End Sub

    ''' <summary>
    ''' 012's Higher Low Indicator (052's HLLH) with 052's settings in order: sensitivity 0 (any
    ''' close back past the pivot bar's confirms it), 2 ATR periods, no anchor, lookback 40, minimum
    ''' hump 0. Pivots of the closes: low 10 (bar 2), high 13 (bar 3, confirmed on bar 4), low 10.5
    ''' (bar 5, confirmed on bar 6: 0.5 higher), high 12.5 (bar 6, confirmed on bar 7: 0.5 lower),
    ''' low 11.5 (bar 7, confirmed on bar 8: 1 higher).
    ''' </summary>
    <Fact>
    Public Sub TheHigherLowIndicatorMarksHigherLowsAndLowerHighs()
        Dim oIndicator As CIndicatorBase = moLib.CreateIndicatorObjectByName("Higher Low Indicator")
        Dim afSettings() As Single = {0, 2, 0, 40, 0}
        For i As Integer = 0 To 4
            oIndicator.ParameterValue(i) = afSettings(i)
        Next
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        Assert.True(oIndicator.GetEntryFilterData(Series(Bar(10, 11, 9, 10), Bar(10, 11, 9, 10), Bar(10, 12, 10, 11.5), Bar(11.5, 13, 11, 12.5), Bar(12.5, 12.8, 11.5, 12),
                                                         Bar(12, 12.2, 10.5, 11), Bar(11, 12.5, 10.8, 12), Bar(12, 12.3, 11.5, 11.8), Bar(11.8, 12, 11.6, 11.9)),
                                                  New VTIndi110.CIndicatorLib, afLong, afShort, bSeparate))
        Assert.Equal(New Single() {0, 0, 0, 0, 0, 0, 0.5, 0, 1}, afLong)
        Assert.Equal(New Single() {0, 0, 0, 0, 0, 0, 0, -0.5, 0}, afShort)
    End Sub

    ''' <summary>
    ''' The Higher Low Indicator with the same settings, on bars whose bar 2 makes no higher high, so
    ''' it first looks for a low, with every earlier pivot at bar 2's close 10 and its high 11: low 8
    ''' (bar 3, confirmed on bar 4) is no higher low, high 10 (bar 5, confirmed on bar 6) is 1 lower
    ''' than 11, and low 8.5 (bar 7, confirmed on bar 8) is 0.5 higher than 8.
    ''' </summary>
    <Fact>
    Public Sub TheHigherLowIndicatorTakesNoFirstLowForAHigherOne()
        Dim oIndicator As CIndicatorBase = moLib.CreateIndicatorObjectByName("Higher Low Indicator")
        Dim afSettings() As Single = {0, 2, 0, 40, 0}
        For i As Integer = 0 To 4
            oIndicator.ParameterValue(i) = afSettings(i)
        Next
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        Assert.True(oIndicator.GetEntryFilterData(Series(Bar(10, 11, 9, 10), Bar(10, 11, 9, 10), Bar(10, 11, 9, 10), Bar(10, 10.5, 8, 8.5), Bar(8.5, 9.5, 8.2, 9),
                                                         Bar(9, 10, 8.9, 9.8), Bar(9.8, 9.9, 9, 9.2), Bar(9.2, 9.4, 8.5, 8.8), Bar(8.8, 9.6, 8.8, 9.5)),
                                                  New VTIndi110.CIndicatorLib, afLong, afShort, bSeparate))
        Assert.Equal(New Single() {0, 0, 0, 0, 0, 0, 0, 0, 0.5}, afLong)
        Assert.Equal(New Single() {0, 0, 0, 0, 0, 0, -1, 0, 0}, afShort)
    End Sub

    ''' <summary>
    ''' 012's Wicks system at its defaults (wick 2, body 0.1): bar 1's lower wick (2) is twice its
    ''' body (1) and its close is 0.2 under the high, within a tenth of the range 3.2: long. Bar 2 is
    ''' its mirror: short. Bar 0 closes 0.5 under its high, more than 0.2: nothing.
    ''' </summary>
    <Fact>
    Public Sub TheWicksSystemSignalsALongLowerWickAndALongUpperWick()
        Dim oSystem As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("WIKS")))
        Dim oSignals As New CSignals
        oSystem.CreateSignals(0, 2, Series(Bar(10, 11, 9, 10.5), Bar(10, 11.2, 8, 11), Bar(11, 13, 9.8, 10)), oSignals, New VTIndi110.CIndicatorLib)
        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 1), Tuple.Create(enuSignals.enuSignalsShort, 2)}, SignalsOf(oSignals))
    End Sub

    ''' <summary>
    ''' 007's Rising Stop at its defaults (2 ATRs under the entry bar's close, up half an ATR a bar;
    ''' every bar's true range is 2 until bar 5): long at bar 1, 101 - 4 = 97, then 98, 99, 100;
    ''' bar 5's low 99 is the first under the bar before's level.
    ''' </summary>
    <Fact>
    Public Sub TheRisingStopRisesByPartOfTheATRUntilALowFallsUnderIt()
        Dim oStop As CStopBase = CVotingEngineLib.CreateStopObject(CStr(modSDK.gcolAllStops("Rising Stop")))
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 6
        oStop.CalculateExit(True, Series(Bar(99, 101, 99, 100), Bar(100, 102, 100, 101), Bar(101, 103, 101, 102), Bar(102, 104, 102, 103), Bar(103, 105, 103, 104),
                                         Bar(104, 104.5, 99, 99.5), Bar(99.5, 100.5, 98.5, 100)),
                            New VTIndi110.CIndicatorLib, 1, 101, False, Nothing, Nothing, tExit)
        Assert.Equal(5, tExit.nExitBar)
        Assert.Equal(enuStops.enuStopProfitTrail, tExit.nSigExit)
    End Sub

    ''' <summary>
    ''' 027's TradeScope Bias reads the TradeScope named by its string parameter through 084's
    ''' CTradeScope: one the program folder does not hold is refused by name, and nothing is drawn.
    ''' </summary>
    <Fact>
    Public Sub TheTradeScopeBiasRefusesATradeScopeThatIsNotThere()
        Dim oIndicator As CIndicatorBase = moLib.CreateIndicatorObjectByName("TradeScope Bias")
        oIndicator.ParameterValueString(1) = "Untrained"
        Dim sError As String = ""
        Assert.False(oIndicator.ValidParameters(sError))
        Assert.Equal("TradeScope Untrained not available.", sError)
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        Assert.False(oIndicator.GetEntryFilterData(Series(Bar(10, 11, 9, 10), Bar(10, 11, 9, 10)), New VTIndi110.CIndicatorLib, afLong, afShort, bSeparate))
    End Sub

#End Region

#Region "Ichimoku"

    ''' <summary>Highs and lows for 041's Ichimoku lines; opens and closes midway.</summary>
    Private Shared Function IchimokuBars() As CMadeSeries
        Dim afHigh() As Single = {10, 10, 10, 10, 9, 8, 9, 11, 12}
        Dim aafBars(afHigh.Length - 1)() As Single
        For i As Integer = 0 To afHigh.Length - 1
            aafBars(i) = Bar(afHigh(i) - 1, afHigh(i), afHigh(i) - 2, afHigh(i) - 1)
        Next
        Return Series(aafBars)
    End Function

    ''' <summary>
    ''' 041's conversion line, 3 periods: the middle of the highest high and the lowest low. Bar 5:
    ''' (10 + 6) / 2; bar 8: (12 + 7) / 2.
    ''' </summary>
    <Fact>
    Public Sub TheConversionLineIsTheMiddleOfThePeriodsRange()
        Dim oIndicator As CIndicatorBase = moLib.CreateIndicatorObjectByName("Ichi Conversion Line")
        oIndicator.ParameterValue(0) = 3
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        Assert.True(oIndicator.GetEntryFilterData(IchimokuBars(), New VTIndi110.CIndicatorLib, afLong, afShort, bSeparate))
        Assert.Equal(8.0F, afLong(5))
        Assert.Equal(9.5F, afLong(8))
    End Sub

    ''' <summary>
    ''' 041's conversion/base cross, 2 and 4 periods. Bar 4 both lines are 8.5; bar 5 the
    ''' conversion line (9 + 6) / 2 = 7.5 falls under the base line (10 + 6) / 2 = 8: short. Bar 7
    ''' it is (11 + 7) / 2 = 9 over (11 + 6) / 2 = 8.5, having been under: long.
    ''' </summary>
    <Fact>
    Public Sub TheConversionBaseCrossSignalsWhereTheLinesCross()
        Dim oSystem As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("IchiCBCross")))
        oSystem.ParameterValue(0) = 2
        oSystem.ParameterValue(1) = 4
        Dim oSignals As New CSignals
        oSystem.CreateSignals(0, 8, IchimokuBars(), oSignals, New VTIndi110.CIndicatorLib)
        Assert.Equal({Tuple.Create(enuSignals.enuSignalsShort, 5), Tuple.Create(enuSignals.enuSignalsLong, 7)}, SignalsOf(oSignals))
    End Sub

    ''' <summary>
    ''' 041's cloud stop, 2 points, long at 100 on bar 1: 98 at first, not in force until a down
    ''' bar; bar 3's low 101 sets 99, bar 5's low 102 sets 100, which bar 6's low 99.8 reaches.
    ''' </summary>
    <Fact>
    Public Sub TheCloudStopMovesUpOnDownBarsOnly()
        Dim oStop As CStopBase = CVotingEngineLib.CreateStopObject(CStr(modSDK.gcolAllStops("Ichi Cloud Stop")))
        oStop.Unit = enuPriceUnit.enuPriceUnitPoints
        oStop.ParameterValue(0) = 2
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 6
        oStop.CalculateExit(True, Series(Bar(99, 100.5, 98.5, 100), Bar(100, 101.5, 99.5, 101), Bar(101, 102.5, 100.5, 102), Bar(103, 103.5, 101, 101.5),
                                         Bar(101.5, 104, 101, 103.5), Bar(103.5, 104, 102, 102.5), Bar(102.5, 103, 99.8, 100.2)),
                            New VTIndi110.CIndicatorLib, 1, 100, False, Nothing, Nothing, tExit)
        Assert.Equal(6, tExit.nExitBar)
        Assert.Equal(100.0F, tExit.fCurrentLossLevel, 2)
        Assert.Equal(enuStops.enuStopFixedLoss, tExit.nSigExit)
    End Sub

#End Region

#Region "Gaps"

    ''' <summary>Daily bars from Monday 3 June 2024: gaps of 2, -1, 0, 1.5 and -0.1.</summary>
    Private Shared Function GapBars() As CMadeSeries
        Return New CMadeSeries(#6/3/2024#, 1440, Bar(100, 101, 99, 100), Bar(102, 103, 100.5, 101), Bar(100, 101.5, 99.5, 101), Bar(101, 102, 100, 101.5),
                               Bar(103, 103.5, 102.5, 102.6), Bar(102.5, 102.7, 102, 102.2))
    End Function

    <Fact>
    Public Sub TheGapSizeIsTheOpenLessThePreviousClose()
        Dim oIndicator As CIndicatorBase = moLib.CreateIndicatorObjectByName("Gap Size")
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        Assert.True(oIndicator.GetEntryFilterData(GapBars(), New VTIndi110.CIndicatorLib, afLong, afShort, bSeparate))
        Assert.Equal(New Single() {0, 2, -1, 0, 1.5, -0.1}, afLong.Select(Function(f) CSng(Math.Round(f, 2))).ToArray())
    End Sub

    ''' <summary>
    ''' 069's open gap system fades the gap: short on the down bars of gap-up days (1, 4), long on
    ''' the up bar of a gap-down day (2); bar 3 has no gap, bar 5 falls on a gap down.
    ''' </summary>
    <Fact>
    Public Sub TheOpenGapSystemFadesTheGap()
        Dim oSystem As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("OPENGAP")))
        Dim oSignals As New CSignals
        oSystem.CreateSignals(0, 5, GapBars(), oSignals, New VTIndi110.CIndicatorLib)
        Assert.Equal({Tuple.Create(enuSignals.enuSignalsShort, 1), Tuple.Create(enuSignals.enuSignalsLong, 2), Tuple.Create(enuSignals.enuSignalsShort, 4)}, SignalsOf(oSignals))
    End Sub

    ''' <summary>
    ''' 069's gap fill target at half the gap for a short on bar 4: (101.5 + 103) / 2 = 102.25,
    ''' which bar 4's low 102.5 misses and bar 5's low 102 reaches.
    ''' </summary>
    <Fact>
    Public Sub TheGapFillTargetIsTheShareOfTheGapFilled()
        Dim oStop As CStopBase = CVotingEngineLib.CreateStopObject(CStr(modSDK.gcolAllStops("Gap Fill Target")))
        oStop.ParameterValue(0) = 50
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 5
        oStop.CalculateExit(False, GapBars(), New VTIndi110.CIndicatorLib, 4, 103, False, Nothing, Nothing, tExit)
        Assert.Equal(5, tExit.nExitBar)
        Assert.Equal(102.25F, tExit.fCurrentProfitLevel, 3)
        Assert.Equal(enuStops.enuStopFixedProfit, tExit.nSigExit)
    End Sub

#End Region

#Region "Money Zone and Darvas box"

    ''' <summary>
    ''' Money Zone 1 offers none of Money Zone 2's indicators under its own name: they are listed
    ''' only by Money Zone 2's library, under its licence, which nobody holds here.
    ''' </summary>
    <Fact>
    Public Sub MoneyZoneOneOffersNoIndicatorOfMoneyZoneTwo()
        Assert.DoesNotContain(modSDK.gcolAllIndicatorObjects.Values, Function(o) o.GetType().BaseType.Namespace = "VTMoneyZoneTwo110")
    End Sub

    ''' <summary>
    ''' Bar 1's high 12 is not passed in the 3 bars after it; the lowest low since, 9.8 on bar 3,
    ''' holds 3 bars: from bar 7 the box is 12 over 9.8, until bar 8 closes above it at 12.4.
    ''' </summary>
    Private Shared Function DarvasBars() As CMadeSeries
        Return Series(Bar(9.5, 10, 9, 9.5), Bar(9.5, 12, 10, 11), Bar(11, 11.5, 10.5, 11), Bar(11, 11, 9.8, 10), Bar(10, 11.2, 10, 10.5), Bar(10.5, 11, 10.1, 10.8),
                      Bar(10.8, 11.4, 10.2, 11), Bar(11, 11.8, 10.9, 11.5), Bar(11.5, 12.6, 11.4, 12.4), Bar(12.4, 12.5, 11.8, 12), Bar(12, 12, 9.2, 9.5))
    End Function

    ''' <summary>076's classic box: before it each bar's own high and low, then 12 and 9.8.</summary>
    <Fact>
    Public Sub TheDarvasBoxHoldsTheTopAndTheBottomOnceComplete()
        Dim oIndicator As CIndicatorBase = moLib.CreateIndicatorObjectByName("Darvas Box Classic")
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        Assert.True(oIndicator.GetEntryFilterData(DarvasBars(), New VTIndi110.CIndicatorLib, afLong, afShort, bSeparate))
        Assert.Equal(New Single() {10, 12, 11.5, 11, 11.2, 11, 11.4, 12, 12, 12, 12}, afLong)
        Assert.Equal(New Single() {9, 10, 10.5, 9.8, 10, 10.1, 10.2, 9.8, 9.8, 9.8, 9.8}, afShort)
    End Sub

    <Fact>
    Public Sub TheDarvasBreakoutGoesLongOnTheCloseAboveTheBox()
        Dim oSystem As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("DAR")))
        Dim oSignals As New CSignals
        oSystem.CreateSignals(0, 10, DarvasBars(), oSignals, New VTIndi110.CIndicatorLib)
        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 8)}, SignalsOf(oSignals))
    End Sub

    ''' <summary>
    ''' 076's box stop half a point under the box for a long from bar 9: 9.3, which bar 10's low 9.2
    ''' crosses.
    ''' </summary>
    <Fact>
    Public Sub TheDarvasStopIsACushionUnderTheBox()
        Dim oStop As CStopBase = CVotingEngineLib.CreateStopObject(CStr(modSDK.gcolAllStops("Darvas Box Classic Stop")))
        oStop.Unit = enuPriceUnit.enuPriceUnitPoints
        oStop.ParameterValue(0) = 0.5
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 10
        oStop.CalculateExit(True, DarvasBars(), New VTIndi110.CIndicatorLib, 9, 12.4, False, Nothing, Nothing, tExit)
        Assert.Equal(10, tExit.nExitBar)
        Assert.Equal(9.3F, tExit.fCurrentLossLevel, 3)
        Assert.Equal(enuStops.enuStopLossPivot, tExit.nSigExit)
    End Sub

    ''' <summary>
    ''' The same stop, half a point, for a long from bar 1: each bar's stop lies under the box of the
    ''' bar before, and with a new high on every bar no box is complete, so under that bar's low: 9.5
    ''' on bar 2, 10.5 on bar 3, which bar 3's low 10.4 crosses.
    ''' </summary>
    <Fact>
    Public Sub TheDarvasStopOfEachBarIsUnderTheBoxOfTheBarBefore()
        Dim oStop As CStopBase = CVotingEngineLib.CreateStopObject(CStr(modSDK.gcolAllStops("Darvas Box Classic Stop")))
        oStop.Unit = enuPriceUnit.enuPriceUnitPoints
        oStop.ParameterValue(0) = 0.5
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 4
        oStop.CalculateExit(True, Series(Bar(9.5, 10, 9, 9.8), Bar(10, 11, 10, 10.8), Bar(11, 12, 11, 11.8), Bar(11.5, 12.5, 10.4, 12), Bar(12, 13, 12.2, 12.8)),
                            New VTIndi110.CIndicatorLib, 1, 10.8, False, Nothing, Nothing, tExit)
        Assert.Equal(3, tExit.nExitBar)
        Assert.Equal(10.5F, tExit.fCurrentLossLevel, 3)
    End Sub

    ''' <summary>
    ''' 076's box trailing stop has no level before the first complete box (bar 7): a short from bar
    ''' 2 is not stopped on bars 2 to 4.
    ''' </summary>
    <Fact>
    Public Sub TheDarvasTrailingStopOfAShortWaitsForABox()
        Dim oStop As CStopBase = CVotingEngineLib.CreateStopObject(CStr(modSDK.gcolAllStops("Darvas Box Trailing Stop")))
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 4
        oStop.CalculateExit(False, DarvasBars(), New VTIndi110.CIndicatorLib, 2, 11, False, Nothing, Nothing, tExit)
        Assert.Equal(4, tExit.nExitBar)
        Assert.Equal(0, CInt(tExit.nSigExit))
    End Sub

#End Region

#Region "ETF trader"

    ''' <summary>Six bars at 100, then a drop to 95, 94.5 and a rise to 97, 98.5.</summary>
    Private Shared Function DropBars() As CMadeSeries
        Return Series(Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100),
                      Bar(96, 96, 94, 95), Bar(95, 95.5, 93.5, 94.5), Bar(96, 98, 96, 97), Bar(97, 99, 96.5, 98.5))
    End Function

    ''' <summary>
    ''' 014's ETF1, CCI of 5 under -100 and the close under its 3-bar average. Bar 6: typical
    ''' price 95 against a mean of 99, mean deviation 1.6: CCI -167, close 95 under 98.33: long.
    ''' Bar 7: 94.5 against 97.9, deviation 2.52: CCI -90, not under -100.
    ''' </summary>
    <Fact>
    Public Sub TheETF1SystemBuysAnOversoldCloseUnderItsAverage()
        Dim oSystem As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("ETF1")))
        oSystem.ParameterValue(0) = 5
        oSystem.ParameterValue(1) = 3
        Dim oSignals As New CSignals
        oSystem.CreateSignals(0, 9, DropBars(), oSignals, New VTIndi110.CIndicatorLib)
        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 6)}, SignalsOf(oSignals))
    End Sub

    ''' <summary>
    ''' 014's ETF1 stop, 3-bar average, long from bar 7: 94.5 under 96.5, then 97 over 95.5 on bar 8.
    ''' </summary>
    <Fact>
    Public Sub TheETF1StopExitsOnTheFirstCloseOverItsAverage()
        Dim oStop As CStopBase = CVotingEngineLib.CreateStopObject(CStr(modSDK.gcolAllStops("ETF1 Stop")))
        oStop.ParameterValue(0) = 3
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 9
        oStop.CalculateExit(True, DropBars(), New VTIndi110.CIndicatorLib, 7, 94.5, False, Nothing, Nothing, tExit)
        Assert.Equal(8, tExit.nExitBar)
        Assert.Equal(enuStops.enuStopUserDefined, tExit.nSigExit)
    End Sub

#End Region

#Region "Turtle"

    ''' <summary>
    ''' 023's Turtle on a 3-bar channel, asked for bars 5 to 11, as the engine asks for a range
    ''' after its warm-up: bars at 10 (9.5 to 10.5), a dip to 9.2 on bar 6, a close of 11 on bar 11.
    ''' The channel of bars 5 to 11 is full from bar 7, so the first bar tested is 9 and the close
    ''' over the 3-bar high of 10.5 on bar 11 is the only signal; bar 6's dip is no break.
    ''' </summary>
    <Fact>
    Public Sub TheTurtleTestsOnlyBarsWithAFullChannelOfItsRange()
        Dim aafBars As New List(Of Single())
        For i As Integer = 0 To 11
            aafBars.Add(Bar(10, 10.5, 9.5, 10))
        Next
        aafBars(6) = Bar(10, 10, 9, 9.2)
        aafBars(11) = Bar(10, 11, 10, 11)
        Dim oSystem As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("Turtle")))
        oSystem.ParameterValue(0) = 3
        Dim oSignals As New CSignals
        oSystem.CreateSignals(5, 11, Series(aafBars.ToArray()), oSignals, New VTIndi110.CIndicatorLib)
        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 11)}, SignalsOf(oSignals))
    End Sub

#End Region

#Region "Guppy"

    ''' <summary>
    ''' 020's trailing countback stop of 2 for a short from bar 2 to bar 5: the countback of the highs
    ''' is 12 on bar 2, 11.5 on bar 3 and 11 on bar 4, each a new low, and 10.6 on bar 5, whose new
    ''' low of 9 lowers the stop to 10.6, over that bar's high of 10.2: the stop is not hit.
    ''' </summary>
    <Fact>
    Public Sub TheTrailingCountbackStopOfAShortIsNotHitOnTheExitBarsNewLow()
        Dim oStop As CStopBase = CVotingEngineLib.CreateStopObject(CStr(modSDK.gcolAllStops("Guppy Trailing CBL Stop")))
        oStop.ParameterValue(0) = 2
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 5
        oStop.CalculateExit(False, Series(Bar(10, 11, 9, 10), Bar(10, 12, 9.5, 11), Bar(11, 11.5, 10, 10.5), Bar(10.5, 11, 9.8, 10), Bar(10, 10.6, 9.6, 9.8), Bar(9.8, 10.2, 9, 9.2)),
                            New VTIndi110.CIndicatorLib, 2, 10.5, False, Nothing, Nothing, tExit)
        Assert.Equal(5, tExit.nExitBar)
        Assert.False(tExit.bActive)
    End Sub

#End Region

#Region "Intrinsic Trend"

    ''' <summary>
    ''' 080's Intrinsic Trend Line at its defaults on 30 bars that zigzag upward: its upper band is
    ''' the long series and its lower band the short series, two arrays that the caller is told
    ''' apart, so the upper band is not dropped for the lower one.
    ''' </summary>
    <Fact>
    Public Sub TheIntrinsicTrendLineGivesItsUpperAndLowerBandsApart()
        Dim oIndicator As CIndicatorBase = moLib.CreateIndicatorObjectByName("Intrinsic Trend Line")
        Dim aafBars(29)() As Single
        For i As Integer = 0 To 29
            Dim fClose As Single = 100 + i + CSng(If(i Mod 4 < 2, 1.5, -1.5))
            aafBars(i) = Bar(fClose, fClose + 1, fClose - 1, fClose)
        Next
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        Assert.True(oIndicator.GetEntryFilterData(Series(aafBars), New VTIndi110.CIndicatorLib, afLong, afShort, bSeparate))
        Assert.True(bSeparate)
        Assert.True(afLong(29) > afShort(29), afLong(29) & " over " & afShort(29))
    End Sub

#End Region

    ''' <summary>Daily bars from 1 July 2024.</summary>
    Private Shared Function Series(ByVal ParamArray aafBars()() As Single) As CMadeSeries
        Return New CMadeSeries(#7/1/2024#, 1440, aafBars)
    End Function

    ''' <summary>{open, high, low, close, volume}</summary>
    Private Shared Function Bar(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single) As Single()
        Return New Single() {fOpen, fHigh, fLow, fClose, 1000}
    End Function

    ''' <summary>The signals a system added, as (signal, bar) pairs.</summary>
    Private Shared Function SignalsOf(ByVal oSignals As CSignals) As List(Of Tuple(Of enuSignals, Integer))
        Dim aoSignals As New List(Of Tuple(Of enuSignals, Integer))
        For i As Integer = 0 To oSignals.NumberOfSignals - 1
            aoSignals.Add(Tuple.Create(CType(oSignals.ArrSignals(i), enuSignals), oSignals.ArrRecordNumbers(i)))
        Next
        Return aoSignals
    End Function
End Class
