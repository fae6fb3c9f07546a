Imports System.Collections.Generic
Imports Xunit
Imports ZenveLor

''' <summary>
''' The pattern systems of 011, 028, 049, 095 and 037, found and created in the program folder's
''' Plugins\ the way the voting engine's loader does it, trading on made series whose patterns and
''' signal bars are worked out by hand in the comments.
''' </summary>
Public Class PatternSystemTests

    Public Sub New()
        ProgramFolder.Start()
    End Sub

    <Fact>
    Public Sub TheLoaderRegistersEveryPatternSystemUnderItsShortName()
        Dim asFile() As String = {"VTPatternSystemsThree110.nsl.dll", "VTPatternSystemsFive110.nsl.dll", "VTCandlePatternSystems110.nsl.dll", "VTPatternSystemsTwo110.nsl.dll", "VTPatternSystems110.nsl.dll"}
        Dim asSystems() As String = {"PATGAP3 PATSAR PATSAU3 PATTDL PATVOL3",
                                     "PATCAN5 PATCHN3 PATCHN5 PATCON5 PATCUP3 PATCUP5 PATDM3 PATFIB5 PATGAP5 PATHNS3 PATHNS5 PATSCL3 PATSCL5 PATTBM3 PATTBM5",
                                     "PATCNEL PATCNHAM PATCNHMR PATCNIHM PATCNKCK PATCNMES PATCNPL PATCNSSS PATCNTAS PATCNTI PATCNTM PATCNTO PATCNTSC",
                                     "PATCup PATDM", "PATCAN PATCON PATFIB"}
        For i As Integer = 0 To asFile.Length - 1
            Assert.Equal(asSystems(i), String.Join(" ", Registered(asFile(i), GetType(CSystemBase)).Keys))
        Next
        ' The licence is checked by the library's id (the other three files have no library).
        Assert.Equal(217, Create(Of CLibraryBase)(asFile(0), "VTPatternSystemsThree110.CSystemsLib").LibraryID)
        Assert.Equal(208, Create(Of CLibraryBase)(asFile(2), "VTCandlePatternSystems110.CSystemsLib").LibraryID)
        ' A system that hands its parameters on to its pattern has the pattern's editable ones and
        ' then the pattern power.
        Dim oGap As CSystemBase = Create(Of CSystemBase)(asFile(0), "VTPatternSystemsThree110.CSystemPATGAP3")
        Dim oPattern As New VTPatternsThree110.CPatternGap3
        Assert.Equal(oPattern.NumParameters + 1, oGap.NumParameters)
        Assert.Equal(oPattern.ParameterName(8), oGap.ParameterName(8))
        Assert.Equal(oPattern.ParameterFixedValue(8), oGap.ParameterValue(8))
        Assert.Equal("Pattern Power", oGap.ParameterName(9))
    End Sub

    ''' <summary>
    ''' Bars 0 to 20 stand at 20; from bar 21 each bar falls from the close before it to a close
    ''' further down than the bar before (19.9, 19.7, 19.4 ... 8 at bar 35), so the bars touch and no
    ''' gap opens. The MACD histogram (8, 24, 5) is known from bar 27 and falls below zero from
    ''' there to bar 35, nine bars. Bar 36 opens a gap over bar 35: its low 10 is (10 - 9.5) / 9.5 =
    ''' 5.3% over bar 35's high 9.5 (no gap before it, so any gap is wide enough; no more than 100%).
    ''' With an offset of one bar the gap is taken at bar 37, whose high reaches bar 36's: after
    ''' five falling MACD bars or more, a breakaway gap (code B), from bar 35 to bar 37.
    ''' </summary>
    Private Shared Function GapSeries() As CMadeDP
        Dim afClose() As Single = {20, 19.9, 19.7, 19.4, 19, 18.5, 17.9, 17.2, 16.4, 15.5, 14.5, 13.4, 12.2, 10.9, 9.5, 8}
        Dim afOHLC As New List(Of Single)
        For k As Integer = 0 To 20
            afOHLC.AddRange({20, 20, 20, 20})
        Next
        For k As Integer = 1 To afClose.Length - 1
            afOHLC.AddRange({afClose(k - 1), afClose(k - 1), afClose(k), afClose(k)})
        Next
        For k As Integer = 36 To 40
            afOHLC.AddRange({10.2, 10.5, 10, 10.2})
        Next
        Return New CMadeDP(Bars(afOHLC.ToArray()))
    End Function

    ''' <summary>
    ''' 011's gap system goes long at the close of bar 37, the bar that completes the gap; with its
    ''' Maximum Gap Percent (handed on to the gap pattern) under the gap's 5.3%, it finds no gap.
    ''' </summary>
    <Fact>
    Public Sub TheGapSystemGoesLongAtTheBarThatCompletesAGapUp()
        Dim oSystem As CSystemBase = Create(Of CSystemBase)("VTPatternSystemsThree110.nsl.dll", "VTPatternSystemsThree110.CSystemPATGAP3")

        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 37)}, Signals(oSystem, GapSeries()))
        oSystem.ParameterValue(8) = 5
        Assert.Empty(Signals(oSystem, GapSeries()))
    End Sub

    ''' <summary>
    ''' 028's gap system takes one gap type by its code (1 to 4: B, M, E, C) or all (0): the
    ''' breakaway gap of GapSeries makes a long at bar 37 for all and for B, none for M.
    ''' </summary>
    <Fact>
    Public Sub TheGapSystemFiveTradesOnlyTheGapTypeItIsSetTo()
        Dim oSystem As CSystemBase = Create(Of CSystemBase)("VTPatternSystemsFive110.nsl.dll", "VTPatternSystemsFive110.CSystemPATGAP5")
        Dim aLong = {Tuple.Create(enuSignals.enuSignalsLong, 37)}

        Assert.Equal(aLong, Signals(oSystem, GapSeries()))
        oSystem.ParameterValue(0) = 1
        Assert.Equal(aLong, Signals(oSystem, GapSeries()))
        oSystem.ParameterValue(0) = 2
        Assert.Empty(Signals(oSystem, GapSeries()))
    End Sub

    ''' <summary>
    ''' 45 bars, each opening 2% over the high before it, but bar 30 only 1% over bar 29. With the
    ''' defaults (gap one bar back, twice the 20-bar average gap, or 5%) no gap is wide enough: not
    ''' from the first bar, and not from bar 31 on, as a chart's update scans, where the 1% gap is
    ''' taken against the average of the 2% gaps before it.
    ''' </summary>
    <Fact>
    Public Sub TheGapPatternTakesEachGapAgainstTheAverageOfTheGapsBeforeIt()
        Dim afOHLC As New List(Of Single)
        Dim fHigh As Single = 10
        For k As Integer = 0 To 44
            Dim fLow As Single = fHigh * CSng(If(k = 30, 1.01, 1.02))
            fHigh = fLow * 1.01F
            afOHLC.AddRange({fLow, fHigh, fLow, fHigh})
        Next
        Dim oDP As New CMadeDP(Bars(afOHLC.ToArray()))
        Dim oPattern As New VTPatternsThree110.CPatternGap3

        Assert.Empty(oPattern.FindPatterns(oDP, New VTIndi110.CIndicatorLib, Nothing, 0, 44))
        Assert.Empty(oPattern.FindPatterns(oDP, New VTIndi110.CIndicatorLib, Nothing, 31, 44))
    End Sub

    ''' <summary>
    ''' Closes rise ever faster from 20 (20 + 0.005 k * k) over bars 0 to 39, whose bars overlap, so
    ''' the MACD histogram rises from bar 27 on. Bar 40 opens 6% over bar 39's high 27.905 (a common
    ''' gap, found at bar 41 one bar on); bars 42 to 44 close at 29.2, inside the gap but over its
    ''' midpoint (29.58 + 27.905) / 2 = 28.74: no exhaustion gap.
    ''' </summary>
    <Fact>
    Public Sub AnExhaustionGapNeedsACloseUnderTheMidpointOfTheGapBars()
        Dim afOHLC As New List(Of Single)
        For k As Integer = 0 To 39
            Dim fClose As Single = 20 + 0.005F * k * k
            afOHLC.AddRange({fClose - 0.1F, fClose + 0.3F, fClose - 0.3F, fClose})
        Next
        afOHLC.AddRange({29.65, 30.1, 29.58, 30, 30, 30.3, 29.8, 30.2, 29.9, 30, 29, 29.2})
        For k As Integer = 43 To 46
            afOHLC.AddRange({29.2, 29.5, 29, 29.2})
        Next
        Dim oPattern As New VTPatternsThree110.CPatternGap3

        Dim atResults() As CPatternBase.TypePatternResult = oPattern.FindPatterns(New CMadeDP(Bars(afOHLC.ToArray())), New VTIndi110.CIndicatorLib, Nothing, 0, 46)

        Assert.Equal({"Common Gap"}, atResults.Select(Function(t) t.sDescription))
        Assert.Equal(New Date(2020, 2, 11), atResults(0).dEndDate)
    End Sub

    ''' <summary>
    ''' Closes fall a box a bar to 13 (bar 6), then rise; with box 1 and reversal 3 the falling
    ''' column holds bars 0 to 8 and the rising one starts at bar 9. Bar 7 engulfs the falling bar 6
    ''' (and with bar 8 makes a three outside up), and bar 11 engulfs the rising bar 10.
    ''' </summary>
    Private Shared Function EngulfingSeries() As CMadeDP
        Dim oDP As New CMadeDP(Bars(20, 20.5, 18.5, 19, 19, 19.5, 17.5, 18, 18, 18.5, 16.5, 17, 17, 17.5, 15.5, 16,
                                    16, 16.5, 14.5, 15, 15, 15.5, 13.5, 14, 14.5, 14.8, 12.8, 13, 12.5, 15.2, 12.2, 15,
                                    15, 16, 14.5, 15.5, 15.5, 17, 15.2, 16.8, 16.8, 17.5, 16.6, 17.4, 17.6, 17.8, 16.3, 16.5))
        oDP.PointAndFigure = New CMadePnF(12, enuDirection.enuDirectionDown, 0, enuDirection.enuDirectionUp, 9)
        Return oDP
    End Function

    ''' <summary>
    ''' 049's engulfing system: long at bar 7, short at bar 11. The pattern manager has no
    ''' statistics for engulfing lines, so they rate no star, and a system asking for one trades
    ''' none.
    ''' </summary>
    <Fact>
    Public Sub TheEngulfingSystemTradesEachEngulfingLineUpToItsPower()
        Dim oSystem As CSystemBase = Create(Of CSystemBase)("VTCandlePatternSystems110.nsl.dll", "VTCandlePatternSystems110.CSystemPATCNEL")

        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 7), Tuple.Create(enuSignals.enuSignalsShort, 11)}, Signals(oSystem, EngulfingSeries()))
        oSystem.ParameterValue(0) = enuPatternPower.enuPatternPower1
        Assert.Empty(Signals(oSystem, EngulfingSeries()))
    End Sub

    ''' <summary>
    ''' 037's candle system (C#) trades every candle pattern: the engulfing lines at bars 7 and 11
    ''' and the three outside up that bar 8 completes.
    ''' </summary>
    <Fact>
    Public Sub TheCandleSystemTradesEveryCandlePattern()
        Dim oSystem As CSystemBase = Create(Of CSystemBase)("VTPatternSystems110.nsl.dll", "VTPatternSystems110.CSystemPATCAN")

        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 7), Tuple.Create(enuSignals.enuSignalsLong, 8), Tuple.Create(enuSignals.enuSignalsShort, 11)}, Signals(oSystem, EngulfingSeries()))
    End Sub

    ''' <summary>
    ''' 095's cup and handle. Bars 0 to 20 rise to the left lip, a high of 101 at bar 20. The cup
    ''' runs from bar 21 (high 100) down to a low of 79.5 at bar 40 and back up to bar 59 (closes
    ''' 80 + 19 ((k - 40) / 19)^2, highs one over, lows half a point under); bar 60 is the right lip
    ''' (high 100, low 97). At bar 61 the top of the last 20 bars, 100, was last reached at bar 60;
    ''' left of it the cup starts at bar 21, whose high is not over 100 while bar 20's is, 39 bars
    ''' wide (30 at least). Its depth 79.5 to 100 cuts into fifths at 83.6, 87.7, 91.8 and 95.9, its
    ''' width at bars 28.8, 36.6, 44.4 and 52.2: lows under 83.6 in the second (bar 36, 80.3) and
    ''' fourth fifth (bar 45, 80.8), no high over 91.8 there nor over 87.7 in the middle one. Bar
    ''' 61's high 95 stays under 95.9 and no low since the lip under 87.7: a handle, breaking out
    ''' over 100. Bar 62 closes at 101: long at bar 62.
    ''' </summary>
    <Fact>
    Public Sub TheCupAndHandleSystemGoesLongWhenPriceLeavesTheHandle()
        Dim afOHLC As New List(Of Single)
        For k As Integer = 0 To 20
            Dim fHigh As Single = 90 + k * 0.55F
            afOHLC.AddRange({fHigh - 1, fHigh, fHigh - 2, fHigh - 0.5F})
        Next
        For k As Integer = 21 To 59
            Dim fClose As Single = 80 + 19 * CSng(((k - 40) / 19) ^ 2)
            afOHLC.AddRange({fClose, fClose + 1, fClose - 0.5F, fClose})
        Next
        afOHLC.AddRange({99, 100, 97, 99.5, 99, 95, 93, 94, 94, 102, 94, 101, 101, 102, 100, 101})
        Dim oSystem As CSystemBase = Create(Of CSystemBase)("VTPatternSystemsTwo110.nsl.dll", "VTPatternSystemsTwo110.CSystemPATCup")

        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 62)}, Signals(oSystem, New CMadeDP(Bars(afOHLC.ToArray()))))
    End Sub

    ''' <summary>
    ''' The made symbol TLBX of the chart's trendline-break test: 40 closes falling from 60 to 50
    ''' with a ripple of 1 every 8 bars, then 60 rising along 50 + 0.25 a bar in swings of 3 that
    ''' touch the line at bars 40, 55, 70 and 85, then closes 3 to 8 under it from bar 100; each bar
    ''' opens at the close before and reaches 0.3 past both. 011's trendline system finds the line
    ''' of the lows from bar 41: long at bar 87, where the bounce at 85 is known, short at bar 100,
    ''' which breaks it. A line is searched from its first point for Distance Limit (1.5) times its
    ''' length up to the bar that found it; with 1 it expires the bar after that one: no signal.
    ''' </summary>
    <Fact>
    Public Sub TheTrendlineSystemTradesTheBounceAndTheBreakOfALine()
        Dim fnRipple As Func(Of Integer, Integer, Single, Single) = Function(i, nPeriod, fHeight) fHeight * 2 * Math.Min(i Mod nPeriod, nPeriod - i Mod nPeriod) / nPeriod
        Dim afClose() As Single = Enumerable.Range(0, 108).Select(Function(i) CSng(If(i < 40, 60 - 0.25 * i + fnRipple(i, 8, 1), If(i < 100, 40 + 0.25 * i + fnRipple(i - 40, 15, 3), 65 - {3, 6, 7, 6.5, 7.5, 7, 8, 7.5}(i - 100))))).ToArray()
        Dim afOHLC As New List(Of Single)
        For i As Integer = 0 To afClose.Length - 1
            Dim fOpen As Single = afClose(Math.Max(0, i - 1))
            afOHLC.AddRange({fOpen, Math.Max(fOpen, afClose(i)) + 0.3F, Math.Min(fOpen, afClose(i)) - 0.3F, afClose(i)})
        Next
        Dim oSystem As CSystemBase = Create(Of CSystemBase)("VTPatternSystemsThree110.nsl.dll", "VTPatternSystemsThree110.CSystemPATTDL")

        Assert.Equal({Tuple.Create(enuSignals.enuSignalsLong, 87), Tuple.Create(enuSignals.enuSignalsShort, 100)}, Signals(oSystem, New CMadeDP(Bars(afOHLC.ToArray()))))
        oSystem.ParameterValue(12) = 1
        Assert.Empty(Signals(oSystem, New CMadeDP(Bars(afOHLC.ToArray()))))
    End Sub

End Class
