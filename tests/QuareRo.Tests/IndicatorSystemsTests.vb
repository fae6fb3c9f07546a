Imports System.Collections.Generic
Imports System.IO
Imports Xunit
Imports ZenveLor

''' <summary>
''' Systems that compute through the indicator library, 090's CIndicatorLib, which the program
''' creates and hands to every system. Built only with WithIndicators (see the project file).
''' </summary>
Public Class IndicatorSystemsTests

    Private Shared Function CreateIndicators() As CIndicatorLibBase
        Dim sDll As String = Path.Combine(Path.GetDirectoryName(SystemsTests.msDll), "VTIndicators110.dll")
        Return CType(Activator.CreateInstanceFrom(sDll, "VTIndi110.CIndicatorLib").Unwrap(), CIndicatorLibBase)
    End Function

    ''' <summary>
    ''' Closes fall by 1 from 20 over bars 0-9, so the 2-bar exponential average stays below the
    ''' 4-bar one, then jump to 30 on bars 10 and 11. The fast average (about 23.8 on bar 10)
    ''' passes the slow one (about 19.5) on bar 10 only.
    ''' </summary>
    <Fact>
    Public Sub TheFastAverageCrossingAboveTheSlowOneIsLong()
        Dim oSystem As CSystemBase = SystemsTests.CreateSystem("MV2C")
        oSystem.ParameterValue(0) = 2
        oSystem.ParameterValue(1) = 4
        Dim oDP As CMadeSeries = CMadeSeries.FromCloses(20, 19, 18, 17, 16, 15, 14, 13, 12, 11, 30, 30)

        Assert.Equal(New String() {"Long 10"}, SystemsTests.RunSystem(oSystem, oDP, CreateIndicators()))
    End Sub

    ''' <summary>
    ''' The 1-bar rate of change of closes 100, 100, 100, 120, 120, 120, 132, 132 is 0, 0, 20, 0,
    ''' 0, 10, 0 from bar 1: peaks of 20 on bar 3 and 10 on bar 6, each known from the next bar,
    ''' where it has fallen back by more than 25 percent. On bar 7 the price at the newer peak (132)
    ''' is above that at the older (120) while the rate of change is below: a short divergence.
    ''' The valleys (prices 100, then 120) do not diverge.
    ''' </summary>
    <Fact>
    Public Sub AHigherPriceAtALowerRateOfChangePeakIsAShortDivergence()
        Dim oSystem As CSystemBase = SystemsTests.CreateSystem("ROCD")
        oSystem.ParameterValue(0) = 1
        Dim oDP As CMadeSeries = CMadeSeries.FromCloses(100, 100, 100, 120, 120, 120, 132, 132)

        Assert.Equal(New String() {"Short 7"}, SystemsTests.RunSystem(oSystem, oDP, CreateIndicators()))
    End Sub

    ''' <summary>
    ''' Closes stay at 100 over bars 0-43, rise to 112 on bar 47, fall to 88 on bar 54 and rise
    ''' again. The 5-bar CCI leaps from 0 to 167 on bar 44 and turns down above 100 on bar 45 (143),
    ''' falls back below 100 on bar 48 (62) and below -100 on bar 50 (-151), turns up below it on bar
    ''' 51 (-124) and climbs back above -100 on bar 53 (-95). The mean of the 8, 13 and 21-bar CCIs
    ''' turns down from 467 on bar 45 and up from -166 on bar 53. Every CCI system sells on the high
    ''' side and buys on the low side: the peak systems at the turns, the crossover at the crossings
    ''' back.
    ''' </summary>
    <Theory>
    <InlineData("CCIP", 5, "Short 45, Long 51")>
    <InlineData("CCIFP", 100, "Short 45, Long 53")>
    <InlineData("CCIC", 5, "Short 48, Long 53")>
    Public Sub ACciSystemSellsOnTheHighSideAndBuysOnTheLowSide(ByVal sShortName As String, ByVal fParameter As Single, ByVal sSignals As String)
        Dim oSystem As CSystemBase = SystemsTests.CreateSystem(sShortName)
        oSystem.ParameterValue(0) = fParameter
        Dim afClose As New List(Of Single)
        For i As Integer = 0 To 43
            afClose.Add(100)
        Next
        afClose.AddRange(New Single() {102, 105, 109, 112, 111, 108, 103, 97, 92, 89, 88, 90, 93, 95})

        Assert.Equal(sSignals, String.Join(", ", SystemsTests.RunSystem(oSystem, CMadeSeries.FromCloses(afClose.ToArray()), CreateIndicators())))
    End Sub

    ''' <summary>
    ''' Each scale line of a Williams %R pane is labelled with the value it stands at. The crossover
    ''' system draws fixed lines at -80 and -20 on the raw %R; the peak system draws %R plus 100, so
    ''' its levels 30 and 80 (%R -30 and -80) stand at 70 and 20.
    ''' </summary>
    <Theory>
    <InlineData("WLRC", 20, 80, "-80=-80, -20=-20")>
    <InlineData("WLRP", 30, 80, "70=70, 20=20")>
    Public Sub AWilliamsRScaleLineIsLabelledWithItsValue(ByVal sShortName As String, ByVal fBullLevel As Single, ByVal fBearLevel As Single, ByVal sLines As String)
        Dim oSystem As CSystemBase = SystemsTests.CreateSystem(sShortName)
        oSystem.ParameterValue(1) = fBullLevel
        oSystem.ParameterValue(2) = fBearLevel
        Dim oPlot As New CRecordingPlot
        oSystem.CreatePlot(CMadeSeries.FromCloses(10, 12, 11, 13, 12, 14, 13, 15, 14, 16, 15, 17, 16, 18, 17, 19, 18, 20, 19, 21), New CSignalRecorder, CreateIndicators(), oPlot)

        Dim aoScale() As Object = oPlot.Calls.Single(Function(c) CStr(c(0)) = "ScaleCustom")
        Dim afValues() As Single = CType(aoScale(2), Single()), asText() As String = CType(aoScale(3), String())
        Assert.Equal(sLines, String.Join(", ", Enumerable.Range(0, CShort(aoScale(1))).Select(Function(i) afValues(i) & "=" & asText(i))))
    End Sub

End Class
