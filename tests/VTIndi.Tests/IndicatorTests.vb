Imports System.Collections.Generic
Imports System.IO
Imports Xunit
Imports ZenveLor

''' <summary>
''' The indicator library, loaded from the program folder's Dlls\VTIndicators110.dll and created
''' the way the voting engine's loader does it, computing on made price series. Values are worked
''' out by hand in the comments.
''' </summary>
Public Class IndicatorTests

    Private Shared ReadOnly msDll As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(IndicatorTests).Assembly.Location), "..", "..", "..", "..", "out", "Dlls", "VTIndicators110.dll"))
    Private Const FLT_FLOOR As Single = Single.MinValue

    ' As the loader finds plug-ins: public concrete classes with tBase in their base chain, by
    ' Namespace.Name.
    Private Shared Function ProgIDs(ByVal tBase As Type) As List(Of String)
        Dim asNames As New List(Of String)
        For Each ty As Type In Reflection.Assembly.LoadFrom(msDll).GetTypes()
            Dim bDerived As Boolean = False
            Dim tyBase As Type = ty.BaseType
            Do While tyBase IsNot Nothing
                bDerived = bDerived Or tyBase Is tBase
                tyBase = tyBase.BaseType
            Loop
            If bDerived AndAlso ty.IsPublic AndAlso Not ty.IsAbstract Then asNames.Add(ty.Namespace & "." & ty.Name)
        Next
        Return asNames
    End Function

    Private Shared Function Library() As CIndicatorLibBase
        Return CType(Activator.CreateInstanceFrom(msDll, "VTIndi110.CIndicatorLib").Unwrap(), CIndicatorLibBase)
    End Function

    Private Shared Function CreateIndicator(ByVal sClass As String, ParamArray afParam() As Single) As CIndicatorBase
        Dim oIndicator As CIndicatorBase = CType(Activator.CreateInstanceFrom(msDll, "VTIndi110." & sClass).Unwrap(), CIndicatorBase)
        For i As Integer = 0 To afParam.Length - 1
            oIndicator.ParameterValue(i) = afParam(i)
        Next
        Return oIndicator
    End Function

    ' The indicator's entry filter data, as the script language and the strategy blocks ask for it.
    Private Shared Function Compute(ByVal oIndicator As CIndicatorBase, ByVal oDP As CNSDPBase, Optional ByRef afShort() As Single = Nothing) As Single()
        Dim afLong() As Single = Nothing, bSeparate As Boolean
        Assert.True(oIndicator.GetEntryFilterData(oDP, Library(), afLong, afShort, bSeparate))
        Return afLong
    End Function

    ' {open, high, low, close, volume}
    Private Shared Function Bar(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, Optional ByVal fVolume As Single = 1000) As Single()
        Return New Single() {fOpen, fHigh, fLow, fClose, fVolume}
    End Function

    <Fact>
    Public Sub TheLoaderRegistersEveryIndicatorOfTheLibraryUnderItsOwnName()
        ' The voting engine opens Dlls\VTIndicators110.dll; its callers name the classes VTIndi110.*.
        Assert.Equal("VTIndicators110", Reflection.AssemblyName.GetAssemblyName(msDll).Name)
        Assert.Empty(ProgIDs(GetType(CLibraryBase)))

        ' The loader keys its list by Name: a name must be there, untrimmed, not reserved and unique.
        Dim colIndicators As New SortedList(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        For Each sProgID As String In ProgIDs(GetType(CIndicatorBase))
            Dim oIndicator As CIndicatorBase = CType(Activator.CreateInstanceFrom(msDll, sProgID).Unwrap(), CIndicatorBase)
            Assert.False(String.IsNullOrEmpty(oIndicator.Name), sProgID)
            Assert.Equal(oIndicator.Name.Trim(), oIndicator.Name)
            Assert.DoesNotContain(oIndicator.Name, {"Indicator", "Float"})
            colIndicators.Add(oIndicator.Name, sProgID)
        Next
        Assert.Equal(124, colIndicators.Count)

        ' The names the script language looks plug-ins up by, and classes it names.
        Assert.Equal("VTIndi110.CIndMoneyFlow", colIndicators("Money Flow"))
        Assert.Equal("VTIndi110.CFundamental", colIndicators("Fundamental"))
        Assert.Equal("VTIndi110.CDaysToEarnings", colIndicators("DaysToEarnings"))
        Assert.Equal("VTIndi110.CIndRelativeMomentum", colIndicators("Relative Momentum"))
        Assert.Contains("VTIndi110.CADX", colIndicators.Values)
        Assert.Contains("VTIndi110.CMarketBreadthVIX", colIndicators.Values)
    End Sub

    <Fact>
    Public Sub MovingAveragesOfTheClosesMatchTheValuesWorkedOutByHand()
        Dim oDP As CMadeSeries = CMadeSeries.FromCloses(10, 11, 12, 13, 14, 15, 20)

        ' Simple, 3 bars: (14 + 15 + 20) / 3 on the last bar.
        Dim afSMA() As Single = Compute(CreateIndicator("CSimpleMovAvg", 3), oDP)
        Assert.Equal(New Single() {11, 12, 13, 14}, afSMA.Skip(2).Take(4).ToArray())
        Assert.Equal(16.3333F, afSMA(6), 3)

        ' Exponential, 3 bars, weight 2 / 4: starts at the simple average 11, then halves the way
        ' to each close: 12, 13, 14, 17.
        Assert.Equal(New Single() {11, 12, 13, 14, 17}, Compute(CreateIndicator("CExpMovAvg", 3), oDP).Skip(2).ToArray())

        ' Weighted, 3 bars, weights 1, 2, 3: (14 + 2 * 15 + 3 * 20) / 6.
        Assert.Equal(17.3333F, Compute(CreateIndicator("CWeightedMovAvg", 3), oDP)(6), 3)
    End Sub

    <Fact>
    Public Sub OscillatorsMatchTheValuesWorkedOutByHand()
        ' RSI, 3 bars, of the changes +1, -0.5, +1.5, -1, +2: average gain 5/6 and loss 1/6 over
        ' the first three give 100 - 100 / 6; Wilder's smoothing then gives gains 5/9, 28/27 and
        ' losses 4/9, 8/27.
        Dim afRSI() As Single = Compute(CreateIndicator("CRelStrengthIndex", 3), CMadeSeries.FromCloses(10, 11, 10.5, 12, 11, 13))
        Assert.Equal(83.3333F, afRSI(3), 3)
        Assert.Equal(55.5556F, afRSI(4), 3)
        Assert.Equal(77.7778F, afRSI(5), 3)

        ' Stochastics, K over 3 bars slowed over 2: fast %K is 75, 33.33 and 100 on bars 2 to 4,
        ' so the slow %K is 54.17 and 66.67 on bars 3 and 4.
        Dim oDP As New CMadeSeries(Bar(9, 10, 8, 9), Bar(10, 11, 9, 10), Bar(11, 12, 10, 11), Bar(10, 12, 9, 10), Bar(12, 13, 11, 13))
        Dim afK() As Single = Compute(CreateIndicator("CStochastics", 3, 2, 2), oDP)
        Assert.Equal(54.1667F, afK(3), 3)
        Assert.Equal(66.6667F, afK(4), 3)

        ' Williams %R over 3 bars, from -100 at the low to 0 at the high: (12 - 10) / (12 - 9).
        Dim afR() As Single = Compute(CreateIndicator("CWILLR", 3), oDP)
        Assert.Equal(-25.0F, afR(2), 3)
        Assert.Equal(-66.6667F, afR(3), 3)
        Assert.Equal(0.0F, afR(4), 3)
    End Sub

    <Fact>
    Public Sub TheMedianPriceFilterIsTheMidpointOfHighAndLow()
        ' (12 + 8) / 2, not the open and close's (9 + 10) / 2.
        Assert.Equal(New Single() {10}, Compute(CreateIndicator("CMedianPrice"), New CMadeSeries(Bar(9, 12, 8, 10))))
    End Sub

    <Fact>
    Public Sub AFlatBarOrAnUnchangedCloseStaysInTheWindow()
        ' Chaikin money flow over 2 bars: money flow volumes 500, 0 (no range), 1000 and -1000 of
        ' 1000 each give 1000 / 2000 and 0 / 2000 on bars 2 and 3.
        Dim afHigh() As Single = {12, 11, 12, 12}, afLow() As Single = {10, 11, 10, 10}, afClose() As Single = {11.5, 11, 12, 10}
        Dim afCMF() As Single = Nothing
        Assert.True(Library().indChaikinMoneyFlow(0, 4, 2, afHigh, afLow, afClose, New Single() {1000, 1000, 1000, 1000}, afCMF))
        Assert.Equal(0.5F, afCMF(2), 4)
        Assert.Equal(0.0F, afCMF(3), 4)

        ' VHF over 2 closes: 10, 12, 11, 11 give (12 - 11) / 3 on bar 2 and (11 - 11) / 1 on bar 3.
        Dim afVHF() As Single = Nothing
        Assert.True(Library().indVerticalHorizontalFilter(0, 4, New Single() {10, 12, 11, 11}, 2, afVHF))
        Assert.Equal(1 / 3.0F, afVHF(2), 4)
        Assert.Equal(0.0F, afVHF(3), 4)
    End Sub

    <Fact>
    Public Sub CorrelationStartsAtTheFirstFullWindowOfTheStartRecord()
        ' 1, 2, 3 against 2, 4, 6 correlate fully on record 2, the first with 3 records.
        Dim afCorr() As Single = Nothing
        Assert.True(Library().indCorrelation(0, 4, New Single() {1, 2, 3, 5}, New Single() {2, 4, 6, 10}, 3, afCorr))
        Assert.Equal(1.0F, afCorr(2), 4)
        ' From record 2 over 2 records: record 2 has no full window (0); 1, 2 against 3, 5 and 2, 4
        ' against 5, 9 correlate fully.
        Assert.True(Library().indCorrelation(2, 3, New Single() {9, 9, 1, 2, 4}, New Single() {9, 9, 3, 5, 9}, 2, afCorr))
        Assert.Equal(New Single() {0, 1, 1}, afCorr.Skip(2).ToArray())
    End Sub

    <Fact>
    Public Sub BollingerBandsLieTheDeviationsAroundTheAverage()
        ' 3 bars, 2 deviations: 10, 12, 14 average 12 with a deviation of sqrt(8 / 3); 12, 14, 13
        ' average 13 with sqrt(2 / 3). Longs get the upper band, shorts the lower.
        Dim afLower() As Single = Nothing
        Dim afUpper() As Single = Compute(CreateIndicator("CBollingerBands", 3, 2), CMadeSeries.FromCloses(10, 12, 14, 13), afLower)
        Assert.Equal(12 + 2 * CSng(Math.Sqrt(8 / 3)), afUpper(2), 3)
        Assert.Equal(12 - 2 * CSng(Math.Sqrt(8 / 3)), afLower(2), 3)
        Assert.Equal(13 + 2 * CSng(Math.Sqrt(2 / 3)), afUpper(3), 3)
        Assert.Equal(13 - 2 * CSng(Math.Sqrt(2 / 3)), afLower(3), 3)
    End Sub

    <Fact>
    Public Sub ABarWithoutAFullWindowIsMissingAndCleanDataMakesItZero()
        Dim afSMA() As Single = Compute(CreateIndicator("CSimpleMovAvg", 3), CMadeSeries.FromCloses(10, 11, 12))
        Assert.Equal(New Single() {FLT_FLOOR, FLT_FLOOR, 11}, afSMA)

        ' %R is turned negative after the routine; a missing bar stays missing.
        Assert.Equal(FLT_FLOOR, Compute(CreateIndicator("CWILLR", 3), CMadeSeries.FromCloses(10, 11, 12))(1))

        ' The script language cleans every array it gets.
        Dim tyLib As Type = Reflection.Assembly.LoadFrom(msDll).GetType("VTIndi110.CIndicatorLib")
        Assert.True(CBool(tyLib.GetMethod("CleanData", New Type() {GetType(Single())}).Invoke(Nothing, New Object() {afSMA})))
        Assert.Equal(New Single() {0, 0, 11}, afSMA)
    End Sub

    <Fact>
    Public Sub TheZigzagGivesEachBarTheLatestPivotKnownSoFar()
        ' A 30% reversal of the range 0 to 12 is 3.6: the valley at bar 0 is known at bar 1 (5),
        ' the peak at bar 2 at bar 3 (6), the valley at bar 4 at bar 5 (7), the peak at bar 6 at
        ' bar 7 (8). The divergence systems read the arrays so (-1 before the first pivot).
        Dim afValues() As Single = {0, 5, 10, 6, 2, 7, 12, 8}
        Dim anPeaks() As Integer = Nothing, anValleys() As Integer = Nothing
        Assert.True(Library().indZigZagOld(0, afValues.Length, afValues, afValues, 30, anPeaks, anValleys))
        Assert.Equal(New Integer() {-1, -1, -1, 2, 2, 2, 2, 6}, anPeaks)
        Assert.Equal(New Integer() {-1, 0, 0, 0, 0, 4, 4, 4}, anValleys)
    End Sub

    <Fact>
    Public Sub TheWTPivotHistoryStartsAtTheSeedCloseOnBothSides()
        ' Bar 1's high rises, so a high is sought from it and every history slot holds bar 1 and
        ' its close (10). The close of bar 3 (10) falls more than 1 ATR below that of bar 2 (12), so
        ' the high of 13 at bar 2 is confirmed and the older high slots keep the seed, not 0.
        Dim afHigh() As Single = {10, 11, 13, 12}, afLow() As Single = {8, 9, 11, 9}, afClose() As Single = {9, 10, 12, 10}
        Dim afATR() As Single = {1, 1, 1, 1}
        Dim anLowBar(3) As Integer, afLowPivot(3) As Single, anHighBar(3) As Integer, afHighPivot(3) As Single
        Dim nPivotType As Integer, fNewPivot As Single, nNewPivotBar As Integer, bSignal As Boolean
        Dim oLib As CIndicatorLibBase = Library()
        Assert.True(oLib.indInitializeWTPivots(afHigh, afLow, afClose, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, bSignal, 3, 1))
        For nRec As Integer = 2 To 3
            oLib.indWTPivots(afHigh(nRec), afLow(nRec), afClose(nRec), afClose, nRec, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, 1, bSignal, afATR)
        Next
        Assert.True(bSignal)
        Assert.Equal(New Single() {13, 10, 10, 10}, afHighPivot)
        Assert.Equal(New Integer() {2, 1, 1, 1}, anHighBar)
    End Sub

    <Fact>
    Public Sub ARelativeIndicatorLinesTheReferenceSymbolUpByDate()
        ' The reference has no bar on 4 January, so it keeps 55 there. Relative strength in returns
        ' over 1 bar: (110 / 100) / (55 / 50), (121 / 110) / (55 / 55), (121 / 121) / (60.5 / 55).
        Dim oDP As CMadeSeries = CMadeSeries.FromCloses(100, 110, 121, 121)
        oDP.Others.Add("$SPX", New CMadeSeries({#1/2/2023#, #1/3/2023#, #1/5/2023#}, Bar(50, 50, 50, 50), Bar(55, 55, 55, 55), Bar(60.5, 60.5, 60.5, 60.5)))
        Dim afRS() As Single = Compute(CreateIndicator("CRelativeStrength", 1, 0, 2), oDP)
        Assert.Equal(1.0F, afRS(1), 4)
        Assert.Equal(1.1F, afRS(2), 4)
        Assert.Equal(0.90909F, afRS(3), 4)
    End Sub

    <Fact>
    Public Sub TheLicenceStaysInForce()
        ' The time-segmented analysis needs the ProfitView licence, which nothing grants.
        Dim oDP As CMadeSeries = CMadeSeries.FromCloses(10, 11, 12)
        Dim afTSI() As Single = Nothing
        Assert.False(Library().indTSA(oDP, oDP.ArrClose, 0, 1, 0, False, 0, 0, 0, 0, afTSI))
    End Sub
End Class
