Imports System.Collections.Generic
Imports Xunit
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The plug-ins of 042, 053, 055, 071 and 097, found and created in the program folder the way the
''' voting engine's loader does it, computing on made series. The values and signal bars are worked
''' out by hand in the comments.
''' </summary>
Public Class PluginTests

    Private Shared ReadOnly msOption As String = PluginPath("Plugins", "VTOptionSupport110.nsl.dll")
    Private Shared ReadOnly msProfitBands As String = PluginPath("Plugins", "VTProfitBands110.nsl.dll")
    Private Shared ReadOnly msRTX3 As String = PluginPath("Plugins", "VTRTX3110.nsl.dll")
    Private Shared ReadOnly msRTStocks As String = PluginPath("Plugins", "VTRTStocksStrategy110.nsl.dll")
    Private Shared ReadOnly msMeasure As String = PluginPath("Dlls", "VTMeasure110.dll")

    Public Sub New()
        ProgramFolder.Start()
    End Sub

    <Fact>
    Public Sub TheLoaderRegistersEveryPlugInUnderItsOwnName()
        ' 103's order support accepts these stops on option positions, by these names.
        Assert.Equal(New String() {"Position Fixed Loss Stop", "Position Fixed Profit Stop", "Position Trailing Profit Stop", "Simple Position Trailing Profit Stop", "Up Trailing Stop"},
                     Registered(msOption, GetType(CStopBase)).Keys.ToArray())
        ' 052's script functions ask for the VWAP indicators by these names.
        Dim colIndicators As SortedList(Of String, String) = Registered(msProfitBands, GetType(CIndicatorBase))
        Assert.Equal("VTProfitBands110.CVWAPIndicator", colIndicators("VWAP"))
        Assert.Equal("VTProfitBands110.CVWAPBandsIndicator", colIndicators("VWAP Bands"))
        Assert.Equal("VTProfitBands110.CVWAPPivotsIndicator", colIndicators("VWAP Pivots"))
        Assert.Equal(5, Registered(msProfitBands, GetType(CSystemBase)).Count)
        Assert.Equal(2, Registered(msProfitBands, GetType(CStopBase)).Count)
        Assert.Equal(New String() {"RTX3A", "RTX3B", "RTX3C"}, Registered(msRTX3, GetType(CSystemBase)).Keys.ToArray())
        Assert.Equal(New String() {"RTBreakaway", "RTSnapback"}, Registered(msRTStocks, GetType(CSystemBase)).Keys.ToArray())
        ' The licence is checked by the library's id.
        Assert.Equal(252, Create(Of CLibraryBase)(msRTX3, ProgIDs(msRTX3, GetType(CLibraryBase))(0)).LibraryID)
        Assert.Equal(222, Create(Of CLibraryBase)(msRTStocks, ProgIDs(msRTStocks, GetType(CLibraryBase))(0)).LibraryID)
        ' The measurements, which the chart's menu lists by name.
        Dim colMeasures As SortedList(Of String, String) = Registered(msMeasure, GetType(CMeasurementBase))
        Assert.Equal(22, colMeasures.Count)
        Assert.Equal("VTMeasure110.CMeasureVolatilityBreak", colMeasures("Volatility Breakout"))
        Assert.Equal("VTMeasure110.CMeasureTrend", colMeasures("Trend"))
    End Sub

    ''' <summary>
    ''' Long 100 shares at 50 on bar 2 with a stop of 200 (points of position value): the position is
    ''' worth 4,800 at 48, and bar 4 is the first whose low reaches it.
    ''' </summary>
    <Fact>
    Public Sub APositionFixedLossExitsWhereThePositionHasLostTheStopAmount()
        Dim oDP As New CMadeSeries(#7/1/2024#, 1440, Bar(50, 51, 49, 50), Bar(50, 51, 49.5, 50.5), Bar(50.5, 51, 49.8, 50),
                                   Bar(50, 50.5, 48.5, 49), Bar(49, 49.5, 47.6, 48.2), Bar(48.2, 49, 47, 48.5), Bar(48.5, 49, 48, 48.8))
        Dim oStop As CStopBase = Create(Of CStopBase)(msOption, "VTOptionSupport110.CStops_PositionFixedLoss")
        oStop.Unit = enuPriceUnit.enuPriceUnitPoints
        oStop.ParameterValue(0) = 200
        Dim oPosition As New CPositionInfo(Nothing, True)
        oPosition.Symbol = "MADE"
        oPosition.SymbolType = enuSymbolType.enuSymbolTypeStock
        oPosition.Quantity = 100
        oPosition.EntryPrice = 50

        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 6
        oStop.CalculateExit(True, oDP, Nothing, 2, 50, False, Nothing, Nothing, New CPositionInfo() {oPosition}, tExit)

        Assert.Equal(4, tExit.nExitBar)
        Assert.Equal(48.0F, tExit.fCurrentLossLevel, 2)
        Assert.Equal(enuStops.enuStopPositionFixedLoss, tExit.nSigExit)
    End Sub

    ''' <summary>
    ''' Long 100 shares at 50 on bar 2, trailing 200 (points of position value) under it: 48 while
    ''' the closes stay at or under 50. Bar 3's low 47.5 reaches it but its close 49 does not; bar 4
    ''' closes at 47.8.
    ''' </summary>
    <Fact>
    Public Sub ASimplePositionTrailingStopClosedThroughIgnoresALowThatOnlyTouchesIt()
        Dim oDP As New CMadeSeries(#7/1/2024#, 1440, Bar(50, 51, 49, 50), Bar(50, 51, 49.5, 50), Bar(50, 51, 49.5, 50),
                                   Bar(50, 50.5, 47.5, 49), Bar(49, 49.5, 47.5, 47.8), Bar(48, 49, 47, 48.5))
        Dim oStop As CStopBase = Create(Of CStopBase)(msOption, "VTOptionSupport110.CStops_SimplePositionTrailingProfit")
        oStop.Unit = enuPriceUnit.enuPriceUnitPoints
        oStop.ParameterValue(0) = 200
        Dim oPosition As New CPositionInfo(Nothing, True)
        oPosition.Symbol = "MADE"
        oPosition.SymbolType = enuSymbolType.enuSymbolTypeStock
        oPosition.Quantity = 100
        oPosition.EntryPrice = 50

        For Each bCloseThruStop As Boolean In {False, True}
            Dim tExit As New INSStops.TypeExitInfo()
            tExit.nExitBar = 5
            oStop.CalculateExit(True, oDP, Nothing, 2, 50, bCloseThruStop, Nothing, Nothing, New CPositionInfo() {oPosition}, tExit)
            Assert.Equal(If(bCloseThruStop, 4, 3), tExit.nExitBar)
        Next
    End Sub

    ''' <summary>
    ''' The up trailing stop trails as for a long whatever side it is asked for: 2 points under the
    ''' lows from bar 1 on, 98, 99, 101, then bar 5's low 100.8 reaches 101.
    ''' </summary>
    <Fact>
    Public Sub TheUpTrailingStopTrailsUnderTheLowsEvenForAShort()
        Dim oDP As New CMadeSeries(#7/1/2024#, 1440, Bar(99, 100, 98, 99.5), Bar(100, 101, 99, 100.5), Bar(100.5, 103, 101, 102.5), Bar(102.5, 105, 103, 104.5),
                                   Bar(104.5, 105.5, 102, 102.5), Bar(102.5, 103, 100.8, 101), Bar(101, 102, 99, 100))
        Dim oStop As CStopBase = Create(Of CStopBase)(msOption, "VTOptionSupport110.CStops_UpTrailing")
        oStop.Unit = enuPriceUnit.enuPriceUnitPoints
        oStop.ParameterValue(0) = 2

        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 6
        oStop.CalculateExit(False, oDP, Nothing, 1, 100, False, Nothing, Nothing, tExit)

        Assert.Equal(5, tExit.nExitBar)
        Assert.Equal(101.0F, tExit.fCurrentLossLevel, 3)
    End Sub

    ''' <summary>
    ''' 15-minute bars of two NYSE days, the VWAP restarted each day. The first day only sets the
    ''' baseline (0); the second has typical prices (high + low + close) / 3 of 10, 13 and 12 on
    ''' volumes 100, 200 and 300: 10, then 3,600 / 300 = 12, then 7,200 / 600 = 12.
    ''' </summary>
    <Fact>
    Public Sub TheVWAPRestartsAtEachDayAndWeighsTheTypicalPriceByVolume()
        Dim oDP As New CMadeSeries(#7/2/2024 2:00:00 PM#, 15, Bar(20, 21, 19, 20, 500), Bar(21, 22, 20, 21, 500), Bar(22, 23, 21, 22, 500),
                                   Bar(10, 11, 9, 10, 100), Bar(13, 14, 12, 13, 200), Bar(12, 13, 11, 12, 300))
        oDP.SetDates(#7/2/2024 2:00:00 PM#, #7/2/2024 2:15:00 PM#, #7/2/2024 2:30:00 PM#, #7/3/2024 2:00:00 PM#, #7/3/2024 2:15:00 PM#, #7/3/2024 2:30:00 PM#)
        Dim oVWAP As CIndicatorBase = Create(Of CIndicatorBase)(msProfitBands, "VTProfitBands110.CVWAPIndicator")
        Dim afVWAP() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean

        Assert.True(oVWAP.GetEntryFilterData(oDP, IndicatorLib(), afVWAP, afShort, bSeparate))

        Assert.Equal(New Single() {0, 0, 0, 10, 12, 12}, afVWAP)
        Assert.False(bSeparate)
    End Sub

    ''' <summary>
    ''' RTX-3 B on the typical price (here the close): flat to bar 17 (CCI 0), under its 9-bar average
    ''' from bar 18 to 20, over it from bar 21 (103 against 99.67) to 25, under it again at bar 26 (95
    ''' against 103.8): a long at 21 and a short at 26.
    ''' </summary>
    <Fact>
    Public Sub RTX3BTradesTheZeroCrossingsOfTheCCI()
        Dim afClose() As Single = {100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 99, 98, 97, 103, 106, 109, 112, 115, 95}
        Dim aafBars(afClose.Length - 1)() As Single
        For i As Integer = 0 To afClose.Length - 1
            aafBars(i) = Bar(afClose(i), afClose(i) + 1, afClose(i) - 1, afClose(i))
        Next
        Dim oDP As New CMadeSeries(#7/1/2024#, 1440, aafBars)
        Dim oSignals As New CSignals

        Create(Of CSystemBase)(msRTX3, "VTRTX3110.CSystemRTX3B").CreateSignals(0, 26, oDP, oSignals, IndicatorLib())

        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 21), Tuple.Create(enuSignals.enuSignalsShort, 26)}, SignalsOf(oSignals).ToArray())
    End Sub

    ''' <summary>
    ''' The snapback takes the 9-bar RSI crossover's long: the RSI falls under 30 at bar 17 (29.86)
    ''' and rises back over it at bar 22 (35.26). The 12 bars before it ranged 19 over an average bar
    ''' range of 2.5 (7.6, over the 6 asked for) without an opening gap; an open 8 under the close
    ''' before (over two ATRs) on bar 19 drops the signal.
    ''' </summary>
    <Fact>
    Public Sub RTSnapbackKeepsTheRSILongOnlyWithoutAnOpeningGap()
        Dim afClose As New List(Of Single)
        For i As Integer = 0 To 9 : afClose.Add(100 + i) : Next
        For i As Integer = 1 To 12 : afClose.Add(109 - 1.5F * i) : Next
        For i As Integer = 1 To 3 : afClose.Add(91 + 3 * i) : Next
        Dim aafBars(afClose.Count - 1)() As Single
        aafBars(0) = Bar(100, 100.5, 99.5, 100)
        For i As Integer = 1 To afClose.Count - 1
            aafBars(i) = Bar(afClose(i - 1), Math.Max(afClose(i - 1), afClose(i)) + 0.5F, Math.Min(afClose(i - 1), afClose(i)) - 0.5F, afClose(i))
        Next
        Dim oSystem As CSystemBase = Create(Of CSystemBase)(msRTStocks, "VTRTStocksStrategy110.CSystemRTSnapback")

        Dim oSignals As New CSignals
        oSystem.CreateSignals(0, 24, New CMadeSeries(#7/1/2024#, 1440, aafBars), oSignals, IndicatorLib())
        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 22)}, SignalsOf(oSignals).ToArray())

        aafBars(19) = Bar(87.5, 95, 87, 94)
        oSignals = New CSignals
        oSystem.CreateSignals(0, 24, New CMadeSeries(#7/1/2024#, 1440, aafBars), oSignals, IndicatorLib())
        Assert.Empty(SignalsOf(oSignals))
    End Sub

    ''' <summary>21 daily bars from 7/1/2024, bar i flat at 10 + i on a volume of 100.</summary>
    Private Shared Function RisingBars() As CMadeSeries
        Dim aafBars(20)() As Single
        For i As Integer = 0 To 20
            aafBars(i) = Bar(10 + i, 10 + i, 10 + i, 10 + i, 100)
        Next
        Return New CMadeSeries(#7/1/2024#, 1440, aafBars)
    End Function

    ''' <summary>
    ''' Money flow at bar 20 is the mean of close times volume over the 15 bars before it: closes 15
    ''' to 29 on volumes of 100 give 100 * 330 / 15 = 2,200.
    ''' </summary>
    <Fact>
    Public Sub MoneyFlowIsTheMeanOfCloseTimesVolumeOverThePeriodsBefore()
        Dim oMeasure As CMeasurementBase = Create(Of CMeasurementBase)(msMeasure, "VTMeasure110.CMeasureMoneyFlow")
        Dim fValue, fGhost As Single

        Assert.True(oMeasure.Transform(RisingBars(), Nothing, 20, False, Now, fValue, fGhost))
        Assert.Equal(2200.0F, fValue, 2)
    End Sub

    ''' <summary>
    ''' On the same bars: average volume*price at bar 20 is the base-10 log of that mean, 2,200, and
    ''' money flow's ghost is its value one bar back (the shared ghost setting): closes 14 to 28
    ''' give 100 * 315 / 15 = 2,100.
    ''' </summary>
    <Fact>
    Public Sub VolumePriceIsTheLogOfTheMeanAndMoneyFlowsGhostIsTheBarBefore()
        Dim oDP As CMadeSeries = RisingBars()
        Dim fValue, fGhost As Single

        Assert.True(Create(Of CMeasurementBase)(msMeasure, "VTMeasure110.CMeasureAvgVolumePrice").Transform(oDP, Nothing, 20, False, Now, fValue, fGhost))
        Assert.Equal(CSng(Math.Log10(2200)), fValue, 4)
        Assert.True(Create(Of CMeasurementBase)(msMeasure, "VTMeasure110.CMeasureMoneyFlow").Transform(oDP, Nothing, 20, True, Now, fValue, fGhost))
        Assert.Equal(2200.0F, fValue, 2)
        Assert.Equal(2100.0F, fGhost, 2)
    End Sub

    ''' <summary>
    ''' Net percent (bar) over 2 periods, as the chart plots it: bar 10's close of 20 against bar
    ''' 8's 18 on a daily full scale of 10 is 100 * 2 / 18 / 10 = 1.11, the bar's own value.
    ''' </summary>
    <Fact>
    Public Sub NetPercentBarPlotsTheChangeOverItsPeriods()
        Dim oMeasure As CMeasurementBase = Create(Of CMeasurementBase)(msMeasure, "VTMeasure110.CMeasureNetPercentBar")
        Dim afValues() As Single = Nothing
        Dim fValue, fGhost As Single
        oMeasure.Parameter(0) = 2

        Assert.True(oMeasure.TransformAll(RisingBars(), Nothing, afValues))
        Assert.True(oMeasure.Transform(RisingBars(), Nothing, 10, False, Now, fValue, fGhost))
        Assert.Equal(100 * 2 / 18.0F / 10, afValues(10), 4)
        Assert.Equal(fValue, afValues(10), 4)
    End Sub
End Class
