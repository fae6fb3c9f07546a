Imports Xunit
Imports ZenveLor

''' <summary>
''' Patterns made as the pattern manager makes them, by CreateObject on their ProgID, and run on
''' made series whose patterns were worked out by hand.
''' </summary>
Public Class PatternTests

    Private Shared Function Bars(ByVal ParamArray afOHLC() As Single) As Single()()
        Dim aaf(afOHLC.Length \ 4 - 1)() As Single
        For i As Integer = 0 To aaf.Length - 1
            aaf(i) = New Single() {afOHLC(4 * i), afOHLC(4 * i + 1), afOHLC(4 * i + 2), afOHLC(4 * i + 3)}
        Next
        Return aaf
    End Function

    ''' <summary>
    ''' Closes fall a box a bar to 13 (bar 6), then rise; with box 1 and reversal 3 the falling
    ''' column holds bars 0 to 8 and the rising one starts at bar 9 (close 16.8). Bar 7 engulfs
    ''' the falling bar 6 in the falling column, and bar 11 engulfs the rising bar 10 in the rising
    ''' column.
    ''' </summary>
    Private Shared Function EngulfingSeries() As CMadeDP
        Dim oDP As New CMadeDP(Bars(20, 20.5, 18.5, 19, 19, 19.5, 17.5, 18, 18, 18.5, 16.5, 17, 17, 17.5, 15.5, 16,
                                    16, 16.5, 14.5, 15, 15, 15.5, 13.5, 14, 14.5, 14.8, 12.8, 13, 12.5, 15.2, 12.2, 15,
                                    15, 16, 14.5, 15.5, 15.5, 17, 15.2, 16.8, 16.8, 17.5, 16.6, 17.4, 17.6, 17.8, 16.3, 16.5))
        oDP.PointAndFigure = New CMadePnF(12, enuDirection.enuDirectionDown, 0, enuDirection.enuDirectionUp, 9)
        Return oDP
    End Function

    <Fact>
    Public Sub EngulfingCandlesAreFoundAtTheBarsThatEngulf()
        Dim oPattern As CPatternBase = CreateObject("CyvoVio.CPatternCandleEL")
        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindPatterns(EngulfingSeries(), Nothing, Nothing, 0, 11)

        Assert.Equal(2, atResults.Length)
        Assert.Equal(New Date(2020, 1, 7), atResults(0).dStartDate)
        Assert.Equal(New Date(2020, 1, 8), atResults(0).dEndDate)
        Assert.Equal(CPatternBase.enuSignalSign.enuLong, atResults(0).nDirection)
        Assert.StartsWith("M-EL2-", atResults(0).sPatternKey)
        Assert.Equal("Engulfing Lines", atResults(0).sDescription)
        Assert.Equal("Engulfing Lines", atResults(0).sPatternName)
        Assert.Equal(New Date(2020, 1, 11), atResults(1).dStartDate)
        Assert.Equal(New Date(2020, 1, 12), atResults(1).dEndDate)
        Assert.Equal(CPatternBase.enuSignalSign.enuShort, atResults(1).nDirection)
        Assert.StartsWith("M-ES2-", atResults(1).sPatternKey)
    End Sub

    ''' <summary>
    ''' Bars fall a box a bar (closes 18.8 to 11.8) over bars 0 to 7; bar 8 opens a gap of
    ''' (14 - 13) / 13 = 7.7% above bar 7 and reverses the column up, and bar 9 rises past bar 8.
    ''' The gap opens from the eighth box of a falling column: a breakaway gap four boxes past the
    ''' minimum of 3, coded B, 4, 9 (twice the percentage, capped), seven bars since the reversal.
    ''' </summary>
    <Fact>
    Public Sub GapIsFoundAndClassedByTheColumnItOpensFrom()
        Dim afOHLC As New List(Of Single)
        For k As Integer = 0 To 7
            afOHLC.AddRange(New Single() {19.5F - k, 20 - k, 18.6F - k, 18.8F - k})
        Next
        afOHLC.AddRange(New Single() {14.2, 15, 14, 14.8, 14.8, 15.8, 14.5, 15.6, 15.6, 16.4, 15.2, 16.2, 16.2, 17, 15.9, 16.8})
        Dim oDP As New CMadeDP(Bars(afOHLC.ToArray()))
        oDP.PointAndFigure = New CMadePnF(12, enuDirection.enuDirectionDown, 0, enuDirection.enuDirectionUp, 8)

        Dim oPattern As CPatternBase = CreateObject("CyvoVio.CPatternGap")
        oPattern.ParameterValue(5) = 5 ' average gap over 5 bars, so the scan starts at bar 6
        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindPatterns(oDP, Nothing, Nothing, 0, 11)

        Assert.Single(atResults)
        Assert.Equal(New Date(2020, 1, 8), atResults(0).dStartDate)
        Assert.Equal(New Date(2020, 1, 10), atResults(0).dEndDate)
        Assert.Equal(CPatternBase.enuSignalSign.enuLong, atResults(0).nDirection)
        Assert.Equal("L-G-B49-7", atResults(0).sPatternKey)
        Assert.Equal("Breakaway Gap", atResults(0).sDescription)
    End Sub

    ''' <summary>
    ''' Sixteen rising bars in one rising column, each opening 1% above the bar before, but bar 14 3%
    ''' above bar 13. Against an average gap of 1% only the gap into bar 14 is more than twice the
    ''' average: a scan from bar 12 on, as a chart's update runs it, finds that one measured gap,
    ''' ending at bar 15, as the scan from the first bar does.
    ''' </summary>
    <Fact>
    Public Sub RangedGapScanFindsTheGapsOfTheFullScan()
        Dim afOHLC As New List(Of Single)
        Dim fLow As Single = 10
        For k As Integer = 0 To 15
            afOHLC.AddRange(New Single() {fLow + 0.1F, fLow + 0.5F, fLow, fLow + 0.4F})
            fLow = (fLow + 0.5F) * CSng(If(k = 13, 1.03, 1.01))
        Next
        Dim oDP As New CMadeDP(Bars(afOHLC.ToArray()))
        oDP.PointAndFigure = New CMadePnF(16, enuDirection.enuDirectionUp, 0)

        Dim oPattern As CPatternBase = CreateObject("CyvoVio.CPatternGap")
        oPattern.ParameterValue(5) = 5
        Dim atFull() As CPatternBase.TypePatternResult = oPattern.FindPatterns(oDP, Nothing, Nothing, 0, 15)
        Dim atRanged() As CPatternBase.TypePatternResult = oPattern.FindPatterns(oDP, Nothing, Nothing, 12, 15)

        Assert.Single(atRanged)
        Assert.Equal(New Date(2020, 1, 16), atRanged(0).dEndDate)
        Assert.Equal("Measured Gap", atRanged(0).sDescription)
        Assert.Equal(atFull.Where(Function(r) r.dEndDate >= New Date(2020, 1, 13)).Select(Function(r) r.dEndDate), atRanged.Select(Function(r) r.dEndDate))
    End Sub

    ''' <summary>
    ''' Bars whose bodies are 0.4 around the given midpoints (falling bars before the lowest
    ''' midpoint, rising ones from it), then one bar closing at fBreakClose; the true range is 1.
    ''' </summary>
    Private Shared Function BandSeries(ByVal afMid() As Single, ByVal fBreakClose As Single) As CMadeDP
        Dim afOHLC As New List(Of Single)
        Dim nTurn As Integer = Array.IndexOf(afMid, afMid.Min())
        For k As Integer = 0 To afMid.Length - 1
            Dim fHalf As Single = CSng(IIf(k < nTurn, -0.2, 0.2))
            afOHLC.AddRange(New Single() {afMid(k) - fHalf, afMid(k) + 0.5F, afMid(k) - 0.5F, afMid(k) + fHalf})
        Next
        Dim fLast As Single = afMid(afMid.Length - 1)
        afOHLC.AddRange(New Single() {fLast, Math.Max(fLast, fBreakClose) + 0.1F, Math.Min(fLast, fBreakClose) - 0.1F, fBreakClose})
        Dim oDP As New CMadeDP(Bars(afOHLC.ToArray()))
        oDP.AverageTrueRange = 1
        Return oDP
    End Function

    ''' <summary>
    ''' Bars 0 to 4 fall from 20 to 16; bars 5 to 19 alternate between midpoints 10.5 and 10.7
    ''' (bodies within 10.3 and 10.9), and bar 20 closes at 12. The longest run within 3 ATRs
    ''' starts at bar 5, so the range runs from bar 5, forms at bar 19 and breaks out upward at
    ''' bar 20: 15 bars (short term, length code 3), 0.6 ATRs high (height code 1).
    ''' </summary>
    <Fact>
    Public Sub RangeIsFoundFromItsFirstBarToItsBreakout()
        Dim afMid As New List(Of Single) From {20, 19, 18, 17, 16}
        For k As Integer = 5 To 19
            afMid.Add(CSng(IIf(k Mod 2 = 0, 10.5, 10.7)))
        Next
        Dim oPattern As CPatternBase = CreateObject("VTPatternsFour110.CPatternRanges")
        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindPatterns(BandSeries(afMid.ToArray(), 12), Nothing, Nothing, 0, 20)

        Assert.Single(atResults)
        Assert.Equal(New Date(2020, 1, 6), atResults(0).dStartDate)
        Assert.Equal(New Date(2020, 1, 20), atResults(0).dFormDate)
        Assert.Equal(New Date(2020, 1, 21), atResults(0).dEndDate)
        Assert.Equal(CPatternBase.enuSignalSign.enuLong, atResults(0).nDirection)
        Assert.Equal("S-RNG-3-1", atResults(0).sPatternKey)
    End Sub

    ''' <summary>
    ''' Midpoints rise half a point a bar from 10 (bars 0 to 19), so the closes' line rises 9.5
    ''' over the run while the bodies keep within 0.4 of it; bar 20 closes at 18, below the lower
    ''' edge (about 19.8 there): a rising channel of 20 bars broken downward.
    ''' </summary>
    <Fact>
    Public Sub RisingChannelIsBrokenDownward()
        Dim afMid(19) As Single
        For k As Integer = 0 To 19
            afMid(k) = 10 + 0.5F * k
        Next
        Dim oPattern As CPatternBase = CreateObject("VTPatternsFour110.CPatternChannels")
        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindPatterns(BandSeries(afMid, 18), Nothing, Nothing, 0, 20)

        Assert.Single(atResults)
        Assert.Equal(New Date(2020, 1, 1), atResults(0).dStartDate)
        Assert.Equal(New Date(2020, 1, 21), atResults(0).dEndDate)
        Assert.Equal(CPatternBase.enuSignalSign.enuShort, atResults(0).nDirection)
        Assert.StartsWith("M-CHR-4-", atResults(0).sPatternKey)
        Assert.Equal("Rising Channel", atResults(0).sDescription)
    End Sub

    ''' <summary>
    ''' Midpoints round down from 20 at bar 0 to 16 at bar 10 and back up to 19.24 at bar 19
    ''' (16 + 4 ((k - 10) / 10)^2); bar 20 closes at 21, above the lip at bar 0 (body top 20.2):
    ''' an ascending scallop of 20 bars, 4.4 ATRs deep, broken upward.
    ''' </summary>
    <Fact>
    Public Sub AscendingScallopIsBrokenAboveItsLip()
        Dim afMid(19) As Single
        For k As Integer = 0 To 19
            afMid(k) = 16 + 4 * CSng(((k - 10) / 10) ^ 2)
        Next
        Dim oPattern As CPatternBase = CreateObject("VTPatternsFour110.CPatternScallops")
        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindPatterns(BandSeries(afMid, 21), Nothing, Nothing, 0, 20)

        Assert.Single(atResults)
        Assert.Equal(New Date(2020, 1, 1), atResults(0).dStartDate)
        Assert.Equal(New Date(2020, 1, 21), atResults(0).dEndDate)
        Assert.Equal(CPatternBase.enuSignalSign.enuLong, atResults(0).nDirection)
        Assert.Equal("M-SCA-4-4", atResults(0).sPatternKey)
    End Sub

    ''' <summary>
    ''' Midpoints stand at 12.5 (bars 0 to 4), round down to 10 at bar 15 and up to 12.03 at bar 24
    ''' (10 + 2.5 ((k - 15) / 10)^2). Bar 25 closes at 12.7, above the bottom's band, level with
    ''' the left lip at bar 7; bars 26 and 27 dip to a handle and bar 28 breaks out of it. Bars 29
    ''' and 30 dip again before bar 31 rises: one cup of 18 bars, formed at bar 25 and ended at bar
    ''' 28, and no second pattern formed at the breakout bar.
    ''' </summary>
    Private Shared Function CupSeries() As CMadeDP
        Dim afOHLC As New List(Of Single)
        For k As Integer = 0 To 24
            Dim fMid As Single = CSng(If(k < 5, 12.5, 10 + 2.5 * ((k - 15) / 10) ^ 2))
            Dim fHalf As Single = CSng(If(k < 15, 0.2, -0.2))
            afOHLC.AddRange({fMid + fHalf, fMid + 0.3F, fMid - 0.3F, fMid - fHalf})
        Next
        Dim afBodies() As Single = {12.3, 12.7, 12, 11.6, 11.6, 12, 12.2, 12.9, 12.1, 11.7, 11.7, 12.1, 12.3, 13.2, 13.2, 13.6}
        For k As Integer = 0 To afBodies.Length - 1 Step 2
            afOHLC.AddRange({afBodies(k), Math.Max(afBodies(k), afBodies(k + 1)) + 0.1F, Math.Min(afBodies(k), afBodies(k + 1)) - 0.1F, afBodies(k + 1)})
        Next
        Dim oDP As New CMadeDP(Bars(afOHLC.ToArray()))
        oDP.AverageTrueRange = 1
        Return oDP
    End Function

    <Fact>
    Public Sub CupAndHandleIsFoundOnceUpToItsBreakout()
        Dim oDP As CMadeDP = CupSeries()
        Dim oPattern As CPatternBase = CreateObject("VTPatternsFour110.CPatternCupHandle")
        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindPatterns(oDP, Nothing, Nothing, 0, oDP.NumRec - 1)

        Assert.Single(atResults)
        Assert.Equal(New Date(2020, 1, 8), atResults(0).dStartDate)
        Assert.Equal(New Date(2020, 1, 26), atResults(0).dFormDate)
        Assert.Equal(New Date(2020, 1, 29), atResults(0).dEndDate)
        Assert.Equal(18, atResults(0).afMeasurements(0))
    End Sub

    ''' <summary>
    ''' Plotting every cup on the same bars draws the one found: its curve runs from the left lip
    ''' (bar 7) to the form bar (bar 25).
    ''' </summary>
    <Fact>
    Public Sub CupAndHandleIsPlottedFromItsLipToItsFormBar()
        Dim oPlot As New CRecordingPlot
        CType(CreateObject("VTPatternsFour110.CPatternCupHandle"), CPatternBase).PlotAllPatterns(CupSeries(), Nothing, oPlot)

        Assert.Equal(New Object() {"PriceIndicator", 7, 25}, Assert.Single(oPlot.Calls).Take(3).ToArray())
    End Sub

    ''' <summary>
    ''' Closes stand at 90, swing twice to 105 and back, climb to 130 (bar 35) and fall 2.5 a bar to
    ''' 50 (bar 67); twice they rise to 62 in three bars and sink back to 50 in nine (bars 79 and
    ''' 91), and then climb through 62 (bar 95). Bars open at the close before and reach half a
    ''' point past both. With a pivot sense of 1.5 ATRs the three lows of 49.5, twelve bars apart,
    ''' lie under highs of 62.5, and the top of 130.5 before them anchors the pattern: it stands
    ''' over 49.5 + 5 x 13. The triple detector alone (a double bottom ends there too) finds a
    ''' triple bottom, confirmed at bar 95.
    ''' </summary>
    <Fact>
    Public Sub TripleBottomIsAnchoredOnTheFallBeforeIt()
        Dim afClose As New List(Of Single)(Enumerable.Repeat(90.0F, 16))
        For k As Integer = 1 To 2
            afClose.AddRange({95, 100, 105, 100, 95, 90})
        Next
        For k As Integer = 1 To 8
            afClose.Add(90 + 5 * k)
        Next
        For k As Integer = 1 To 32
            afClose.Add(130 - 2.5F * k)
        Next
        For k As Integer = 1 To 2
            afClose.AddRange({54, 58, 62, 61, 60, 59, 58, 57, 56, 54, 52, 50})
        Next
        afClose.AddRange({54, 58, 62, 66, 70})
        Dim afOHLC As New List(Of Single)
        For k As Integer = 0 To afClose.Count - 1
            Dim fOpen As Single = afClose(Math.Max(k - 1, 0))
            afOHLC.AddRange({fOpen, Math.Max(fOpen, afClose(k)) + 0.5F, Math.Min(fOpen, afClose(k)) - 0.5F, afClose(k)})
        Next
        Dim oDP As New CMadeDP(Bars(afOHLC.ToArray()))

        Dim oPattern As CPatternBase = CreateObject("VTPatternsFour110.CPatternTopBottom")
        CType(oPattern, VTPatternsFour110.CPatternTopBottom).TopBottomType = VTPatternsFour110.CPatternTopBottom.enuTopBottomType.enuTriple
        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindPatterns(oDP, New VTIndi110.CIndicatorLib, Nothing, 0, oDP.NumRec - 1)

        Dim tTriple As CPatternBase.TypePatternResult = Assert.Single(atResults, Function(r) r.sPatternKey.StartsWith("M-TB-"))
        Assert.Equal(New Date(2020, 1, 1).AddDays(95), tTriple.dEndDate)
        Assert.Equal(CPatternBase.enuSignalSign.enuLong, tTriple.nDirection)
        Assert.Equal("Triple Bottom", tTriple.sDescription)
    End Sub

    ''' <summary>
    ''' Closes stand at 150, climb to 195 (bar 18) and fall 2.5 a bar to 100 (bar 56); four
    ''' times they rise to 112 in three bars and sink back to 100 in nine, and the fourth time they
    ''' fall on to 84. Bars open at the close before and reach half a point past both. The range
    ''' of 99.5 to 112.5 after the fall from 195 breaks on its lower side, the side the fall came
    ''' to: a rectangle that breaks, not one that reverses. The pattern's default break type finds
    ''' breaks only, and a search for bounces only finds none.
    ''' </summary>
    <Theory>
    <InlineData(CyvoVio.CTrendline.enuExtendStop.StopAtBreak, 1)>
    <InlineData(CyvoVio.CTrendline.enuExtendStop.StopAtBounce, 0)>
    Public Sub ConsolidationIsFoundByItsBreakType(ByVal nBreakType As CyvoVio.CTrendline.enuExtendStop, ByVal nFound As Integer)
        Dim afClose As New List(Of Single)(Enumerable.Repeat(150.0F, 10))
        For k As Integer = 1 To 9
            afClose.Add(150 + 5 * k)
        Next
        For k As Integer = 1 To 38
            afClose.Add(195 - 2.5F * k)
        Next
        For k As Integer = 1 To 4
            afClose.AddRange({104, 108, 112, 111, 110, 109, 108, 107, 106, 104, 102, 100})
        Next
        afClose.AddRange({96, 92, 88, 84})
        Dim afOHLC As New List(Of Single)
        For k As Integer = 0 To afClose.Count - 1
            Dim fOpen As Single = afClose(Math.Max(k - 1, 0))
            afOHLC.AddRange({fOpen, Math.Max(fOpen, afClose(k)) + 0.5F, Math.Min(fOpen, afClose(k)) - 0.5F, afClose(k)})
        Next
        Dim oDP As New CMadeDP(Bars(afOHLC.ToArray()))

        Dim oPattern As CPatternBase = CreateObject("CyvoVio.CPatternConsolidations")
        oPattern.ParameterValue(CyvoVio.CPatternConsolidations.enuPARMS.enuParmBreakType) = nBreakType
        Dim atResults() As CPatternBase.TypePatternResult = If(oPattern.FindPatterns(oDP, New VTIndi110.CIndicatorLib, Nothing, 0, oDP.NumRec - 1), {})

        Assert.Equal(nFound, atResults.Length)
        If nFound = 0 Then Return
        Assert.Equal(New Date(2020, 1, 19), atResults(0).dStartDate)
        Assert.Equal(CPatternBase.enuSignalSign.enuShort, atResults(0).nDirection)
        Assert.StartsWith("S-ZZPM-C-", atResults(0).sPatternKey)
        Assert.Equal("Rectangle", atResults(0).sDescription)
    End Sub

End Class
