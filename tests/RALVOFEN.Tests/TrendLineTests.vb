Imports System.Collections.Generic
Imports Xunit
Imports ZenveLor

''' <summary>
''' 093's trend lines, NSP-31 stops and the trendline-break systems of 026, 059, 063 and 079 built
''' on them, made as the program makes them and run on made series worked out by hand.
''' </summary>
Public Class TrendLineTests

    ' The short signal every trendline-break system gives on Plugins.TrendLine (see
    ' ATrendLineBreakIsFoundAtTheBarThatFallsThroughTheLine): the break of the rising line at bar 25.
    ' The line starts under each system's center and is over it when it breaks, as the filter asks.
    Private Shared ReadOnly mtBreak As Tuple(Of enuSignals, Integer) = Tuple.Create(enuSignals.enuSignalsShort, 25)

    <Fact>
    Public Sub TheLoaderRegistersEachLibraryWithItsSystemsAndStops()
        Dim asFile() As String = {"RALVOFEN.nsl.dll", "VTTLBSystems110.nsl.dll", "VTTLBSystemsThree110.nsl.dll", "VTTLBSystemsTwo110.nsl.dll", "VTRSITLB110.nsl.dll"}
        Dim anID() As Integer = {215, 207, 229, 209, 210}
        Dim asSystems() As String = {"NSP31", "CCITLB DPOTLB MACDTLB MOMTLB STOTLB TSFTR ULTOTLB WILLRTLB", "BEARTLB BULLTLB LNREGTLB MATLB VACCTLB", "BOPTLB LNRHTLB MACDHTLB MFITLB", "RSITLB"}
        For i As Integer = 0 To asFile.Length - 1
            Dim asLibrary As List(Of String) = ProgIDs(asFile(i), GetType(CLibraryBase))
            Assert.Equal(1, asLibrary.Count)
            Assert.Equal(anID(i), CType(Create(asFile(i), asLibrary(0)), CLibraryBase).LibraryID)
            ' Systems are listed by ShortName; a system whose trendline parameters were not
            ' merged in would lack the pattern's 15 and the two levels.
            Dim asShort As New List(Of String)
            For Each sProgID As String In ProgIDs(asFile(i), GetType(CSystemBase))
                Dim oSystem As CSystemBase = CType(Create(asFile(i), sProgID), CSystemBase)
                asShort.Add(oSystem.ShortName)
            Next
            asShort.Sort(StringComparer.Ordinal)
            Assert.Equal(asSystems(i), String.Join(" ", asShort))
        Next
        Dim asStops As New List(Of String)
        For Each sProgID As String In ProgIDs("RALVOFEN.nsl.dll", GetType(CStopBase))
            asStops.Add(Create("RALVOFEN.nsl.dll", sProgID).Name)
        Next
        asStops.Sort(StringComparer.Ordinal)
        Assert.Equal("NSP-31 Break Even Stop|NSP-31 Trailing Profit Stop", String.Join("|", asStops))
    End Sub

    ''' <summary>
    ''' The bar-count pivots of period 2 find the lows 10, 16 and 22 (22 known at bar 24, as bars 23
    ''' and 24 do not go under it) and no earlier one. From the low found at bar 24 back, the three
    ''' fit the line rising 0.5 a bar, the three points a line needs. A line found at bar 24 from a
    ''' first touch at 10 is searched up to 10 + 1.5 * (24 - 10 + 1), past the last bar (distance
    ''' limit 1.5), and bar 25's -9 lies far more than an average range under the line's 3: a break
    ''' (TALNERIA) of a rising line, a short, from bar 10 to bar 25.
    ''' </summary>
    <Fact>
    Public Sub ATrendLineBreakIsFoundAtTheBarThatFallsThroughTheLine()
        Dim oDP As CMadeDP = Closes(TrendLine)
        Create("RALVOFEN.nsl.dll", "RALVOFEN.CSystemsLib")
        Dim oPattern As Object = CreateObject("CyvoVio.CPatternTrendlines")
        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindIndicatorPatterns(oDP, New VTIndi110.CIndicatorLib, Nothing, 0, oDP.NumRec - 1, TrendLine.Clone())

        Assert.Equal(1, atResults.Length)
        Assert.Contains("TALNERIA", atResults(0).sPatternKey)
        Assert.Equal(CPatternBase.enuSignalSign.enuShort, atResults(0).nDirection)
        Assert.Equal(oDP.Date(10), atResults(0).dStartDate)
        Assert.Equal(oDP.Date(25), atResults(0).dEndDate)
    End Sub

    ''' <summary>
    ''' Long at 100 on bar 1, threshold 2 and stop 0.5 points: the stop (100.5) arms once a high
    ''' reaches 102, which bar 3 does; bar 2's low under the stop comes before that and does not
    ''' count. Bar 5 is the first armed bar whose low (100.4) reaches 100.5.
    ''' </summary>
    <Fact>
    Public Sub TheBreakEvenStopExitsOnlyOnceThePriceHasReachedTheThreshold()
        Dim oDP As New CMadeDP({New Single() {100, 100.5, 99.5, 100}, New Single() {100, 101, 99.5, 100.5}, New Single() {100.5, 101.5, 100.2, 101},
                                New Single() {101, 102.5, 100.8, 102}, New Single() {102, 103, 101, 102.5}, New Single() {102.5, 102.8, 100.4, 100.6}, New Single() {100.6, 101, 99, 99.5}})
        Dim oStop As CStopBase = CType(Create("RALVOFEN.nsl.dll", "RALVOFEN.CStopsNSP_BreakEven"), CStopBase)
        oStop.Unit = enuPriceUnit.enuPriceUnitPoints
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 6
        oStop.CalculateExit(True, oDP, Nothing, 1, 100, False, Nothing, Nothing, tExit)

        Assert.Equal(102.0F, tExit.fThreshold, 3)
        Assert.Equal(100.5F, tExit.fCurrentLossLevel, 3)
        Assert.Equal(3, tExit.nActiveBar)
        Assert.Equal(5, tExit.nExitBar)
        Assert.Equal(enuStops.enuStopBreakEven, tExit.nSigExit)
    End Sub

    ''' <summary>
    ''' Entry at the extreme of the bar before (as the stop draws it): a long takes bar 0's low,
    ''' 99.5, so the threshold is 101.5 (reached on bar 2) and the stop 100, which bar 6 breaks.
    ''' </summary>
    <Fact>
    Public Sub TheBreakEvenStopOfALongEnteredAtTheExtremeTakesThePreviousLow()
        Dim oDP As New CMadeDP({New Single() {100, 100.5, 99.5, 100}, New Single() {100, 101, 99.5, 100.5}, New Single() {100.5, 101.5, 100.2, 101},
                                New Single() {101, 102.5, 100.8, 102}, New Single() {102, 103, 101, 102.5}, New Single() {102.5, 102.8, 100.4, 100.6}, New Single() {100.6, 101, 99, 99.5}})
        Dim oStop As CStopBase = CType(Create("RALVOFEN.nsl.dll", "RALVOFEN.CStopsNSP_BreakEven"), CStopBase)
        oStop.Unit = enuPriceUnit.enuPriceUnitPoints
        oStop.EntryCalcOption = INSStops.enuEntryCalcOptions.enuHighLow
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 6
        oStop.CalculateExit(True, oDP, Nothing, 1, 100, False, Nothing, Nothing, tExit)

        Assert.Equal(101.5F, tExit.fThreshold, 3)
        Assert.Equal(100.0F, tExit.fCurrentLossLevel, 3)
        Assert.Equal(2, tExit.nActiveBar)
        Assert.Equal(6, tExit.nExitBar)
    End Sub

    ''' <summary>
    ''' Momentum of 1 bar is 100 times the close over the one before: closes made so that it runs
    ''' 100 plus the trend line, on the system's center of 100. The line starts under 100 and is at
    ''' 103 when it breaks, crossing the center as the filter asks.
    ''' </summary>
    <Fact>
    Public Sub TheMomentumSystemSellsTheBreakOfItsTrendLine()
        Dim afClose(TrendLine.Length - 1) As Single
        afClose(0) = 100
        For i As Integer = 1 To afClose.Length - 1
            afClose(i) = afClose(i - 1) * (100 + TrendLine(i)) / 100
        Next
        Dim oSystem As CSystemBase = CType(Create("VTTLBSystems110.nsl.dll", "VTTLBSystems110.CSystemMOMTLB"), CSystemBase)
        oSystem.ParameterValue(0) = 1
        Assert.Equal({mtBreak}, Signals(oSystem, Closes(afClose.Select(Function(f) f - 100).ToArray())))
    End Sub

    ''' <summary>A simple average of 1 bar is the close itself: 100 plus the trend line.</summary>
    <Fact>
    Public Sub TheMovingAverageSystemSellsTheBreakOfItsTrendLine()
        Dim oDP As CMadeDP = Closes(TrendLine)
        oDP.AverageTrueRange = 1
        Dim oSystem As CSystemBase = CType(Create("VTTLBSystemsThree110.nsl.dll", "VTTLBSystemsThree110.CSystemMATLB"), CSystemBase)
        oSystem.ParameterValue(0) = 1
        Assert.Equal({mtBreak}, Signals(oSystem, oDP))
    End Sub

    ''' <summary>
    ''' The balance of power of 1 bar is (close - open) / (high - low): bars from 0 to 2 opening at
    ''' 1 - v and closing at 1 + v give v, a tenth of the trend line.
    ''' </summary>
    <Fact>
    Public Sub TheBalanceOfPowerSystemSellsTheBreakOfItsTrendLine()
        Dim oDP As New CMadeDP(TrendLine.Select(Function(f) New Single() {1 - f / 10, 2, 0, 1 + f / 10}).ToArray())
        Dim oSystem As CSystemBase = CType(Create("VTTLBSystemsTwo110.nsl.dll", "VTTLBSystemsTwo110.CSystemBOPTLB"), CSystemBase)
        oSystem.ParameterValue(0) = 1
        Assert.Equal({mtBreak}, Signals(oSystem, oDP))
    End Sub

    ''' <summary>
    ''' An RSI of 5 bars at 50 plus twice the trend line (center 50), from bar 5, the first it has:
    ''' the break comes 5 bars later, at 30. Bars 1 to 4 move +1, -1, +1, -1 (averages of 0.5 each
    ''' before bar 5); each later close moves by the gain or loss that takes Wilder's averages of 5
    ''' bars to the target, the other average falling by a fifth.
    ''' </summary>
    <Fact>
    Public Sub TheRSISystemSellsTheBreakOfItsTrendLine()
        Dim afClose(TrendLine.Length + 4) As Single
        Dim dGain As Double = 0.5, dLoss As Double = 0.5
        afClose(0) = 100 : afClose(1) = 101 : afClose(2) = 100 : afClose(3) = 101 : afClose(4) = 100
        For i As Integer = 5 To afClose.Length - 1
            Dim dRSI As Double = 50 + 2 * TrendLine(i - 5)
            Dim dRS As Double = dRSI / (100 - dRSI)
            If dRS < dGain / dLoss Then
                Dim dChange As Double = 4 * dGain / dRS - 4 * dLoss
                afClose(i) = CSng(afClose(i - 1) - dChange)
                dGain = 4 * dGain / 5 : dLoss = (4 * dLoss + dChange) / 5
            Else
                Dim dChange As Double = 4 * dRS * dLoss - 4 * dGain
                afClose(i) = CSng(afClose(i - 1) + dChange)
                dGain = (4 * dGain + dChange) / 5 : dLoss = 4 * dLoss / 5
            End If
        Next
        Dim oSystem As CSystemBase = CType(Create("VTRSITLB110.nsl.dll", "VTRSITLB110.CSystemRSITLB"), CSystemBase)
        oSystem.ParameterValue(0) = 5
        Assert.Equal({Tuple.Create(enuSignals.enuSignalsShort, 30)}, Signals(oSystem, Closes(afClose.Select(Function(f) f - 100).ToArray())))
    End Sub

End Class
