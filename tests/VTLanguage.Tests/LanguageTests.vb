Imports NorraVel
Imports VTLanguage110

''' <summary>
''' The script language run as 048 runs a script: the data, plot and plottable pushed with
''' _PushObjects, the script or language function called, the lines handed to the chart by
''' _PlotMultiple, everything popped again. Values are worked out by hand in the comments.
''' </summary>
Public Class LanguageTests

    Private Shared ReadOnly mcolIndicators As New SortedList From {{"Volume Weighted Moving Average", "VTVolumeSystemsTwo110.CVolWeightedMA"}}

    Public Sub New()
        ScriptHost.InitSDK(mcolIndicators)
    End Sub

    ' Runs a job with the series, the plot and a plottable (an indicator of the library, its line
    ' drawn green by the user) pushed, and pops them again.
    Private Shared Function Run(Of T)(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal delJob As Func(Of CPlottableBase, T)) As T
        Dim oPlottable As CPlottableBase = gdelCreatePlottable("VTIndi110.CSimpleMovAvg")
        oPlottable.LineColor(0) = Color.Green
        _modMain._PushObjects(enumVBAScriptType.enuIndicator, oDP, oPlot, Nothing, enuSignals.enuSignalsNone, -1, -1, 0, oPlottable, Nothing, Nothing)
        Try
            Return delJob(oPlottable)
        Finally
            _modMain._PopObjects()
        End Try
    End Function

    <Fact>
    Public Sub ScriptIsParsedCompiledAndRunWithItsPlot()
        Dim oStatus As New CParseStatus
        Dim sCode As String = ScriptHost.Parse(String.Join(vbCrLf, "#PARAM ""Len"", 3, 2, 50", "Dim Fast As Single", "Fast = AVG(Close, Len)", "Plot(""Fast"", Fast)",
                                                           "If Close > Fast Then", "    Return 1", "Else", "    Return 0", "End If") & vbCrLf, oStatus)

        ' AVG is the short name of Average; Plot goes bar by bar; the cross is tested per bar.
        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
        Assert.Contains(String.Join(vbCrLf,
            "            afAVERAGE_2 = Average(Close, Len)",
            "            Fast = afAVERAGE_2",
            "            For Bar = 0 To NumRec-1",
            "                Call _Plot(Bar, ""Fast"", Fast(Bar))",
            "            Next Bar"), sCode)
        Assert.Contains(String.Join(vbCrLf,
            "                If (Close(Bar) > Fast(Bar)) Then",
            "                    afReturn(Bar) = 1"), sCode)

        Dim oScript As Type = ScriptHost.Compile(sCode)
        Dim oPlot As New CRecordingPlot
        Dim afResult() As Single = Run(CMadeSeries.FromCloses(10, 11, 12, 11, 10, 12), oPlot,
            Function(oPlottable)
                Dim afOut() As Single = CType(oScript.GetMethod("Test", {GetType(Single()), GetType(Boolean)}).Invoke(Nothing, {New Single() {3}, True}), Single())
                _modPlot._PlotMultiple()
                Return afOut
            End Function)

        ' The 3-bar average is 0, 0 (no value yet), 11, 11.33, 11, 11; the close is above it on
        ' bars 0, 1, 2 and 5.
        Assert.Equal(New Single() {1, 1, 1, 0, 0, 1}, afResult)
        ' The line runs from bar 0 to the last bar, in the plottable's colour and width, since the
        ' script gave neither.
        Dim aoLine() As Object = oPlot.Calls.Single(Function(c) CStr(c(0)) = "Indicator")
        Assert.Equal({0, 5}, {aoLine(1), aoLine(2)})
        Assert.Equal(New Single() {0, 0, 11, 11.333333F, 11, 11}, CType(aoLine(3), Single()).Select(Function(f) CSng(Math.Round(f, 6))).ToArray())
        Assert.Equal(ColorTranslator.ToWin32(Color.Green), aoLine(4))
    End Sub

    <Fact>
    Public Sub FunctionsComputeOnTheSeriesAndFlagAFailure()
        Dim oDP As CMadeSeries = CMadeSeries.FromCloses(10, 11, 10, 12, 13)

        Run(oDP, Nothing,
            Function(oPlottable)
                ' RSI over 2 bars (Wilder): changes +1, -1, +2, +1. Bar 2: gain 0.5, loss 0.5 gives 50;
                ' bar 3: gain (0.5 + 2) / 2 = 1.25, loss 0.25 gives 100 - 100 / 6; bar 4: gain
                ' 1.125, loss 0.125 gives 90. The first two bars have no value: 0.
                Assert.Equal(New Single() {0, 0, 50, 83.3333F, 90}, _modIndicators.RelativeStrengthIndex(2).Select(Function(f) CSng(Math.Round(f, 4))).ToArray())
                Assert.False(_modMain._GetVBAFailure())

                ' An average longer than the series fails: the run is flagged and gets zeros.
                Assert.Equal(New Single(4) {}, _modIndicators.Average(oDP.ArrClose, 10))
                Assert.True(_modMain._GetVBAFailure())
                Return True
            End Function)
    End Sub

    <Fact>
    Public Sub PluginFunctionCreatesTheIndicatorByItsProgID()
        Dim oDP As New CMadeSeries({10, 10, 10, 10, 100}, {11, 11, 11, 11, 200}, {12, 12, 12, 12, 100})

        Run(oDP, Nothing,
            Function(oPlottable)
                ' The volume weighted average over 2 bars: 10, (11 * 200 + 10 * 100) / 300 = 10.667,
                ' (12 * 100 + 11 * 200) / 300 = 11.333.
                Assert.Equal(New Single() {10, 10.6667F, 11.3333F}, _modIndicators.VWMA(2).Select(Function(f) CSng(Math.Round(f, 4))).ToArray())
                Assert.False(_modMain._GetVBAFailure())

                ' A plug-in the list doesn't name: the run is flagged and gets zeros.
                Assert.Equal(New Single(2) {}, _modIndicators.MF(14))
                Assert.True(_modMain._GetVBAFailure())
                Return True
            End Function)
    End Sub

    <Fact>
    Public Sub PlotsOfArraysAndTrendsReachTheChart()
        Dim oPlot As New CRecordingPlot
        Dim oPlottable As CPlottableBase = Run(CMadeSeries.FromCloses(10, 11, 12, 13, 14), oPlot,
            Function(o)
                _modPlot.PushPlotFlag(True)
                _modPlot.Plot("Avg", New Single() {Single.MinValue, 5, Single.MinValue, 7, Single.MinValue}, Color.Red, 3)
                _modPlot.PlotTrendLine("Trend", 1, 5, 3, 7)
                _modPlot.PopPlotFlag()
                _modPlot._PlotMultiple()
                Return o
            End Function)

        ' The line starts and ends at its first and last value, the gap between filled in, in the
        ' script's colour and width, which also become the plottable's.
        Dim aoLine() As Object = oPlot.Calls.Single(Function(c) CStr(c(0)) = "Indicator")
        Assert.Equal({1, 3}, {aoLine(1), aoLine(2)})
        Assert.Equal(New Single() {5, 6, 7}, CType(aoLine(3), Single()).Skip(1).Take(3).ToArray())
        Assert.Equal({ColorTranslator.ToWin32(Color.Red), 3S}, {aoLine(4), aoLine(5)})
        Assert.Equal(ColorTranslator.ToWin32(Color.Red), oPlottable.LineColorChanged(0))
        ' The trend keeps its two points.
        Dim aoTrend() As Object = oPlot.Calls.Single(Function(c) CStr(c(0)) = "Line")
        Assert.Equal(New Object() {1, 5.0F, 3, 7.0F}, aoTrend.Skip(1).Take(4).ToArray())
    End Sub

    ''' <summary>
    ''' A flat line below zero gets a scale one percent either side of it, the low end under the
    ''' high one: -5 gives -5.05 to -4.95.
    ''' </summary>
    <Fact>
    Public Sub AFlatLineBelowZeroIsScaledAroundIt()
        Dim oPlot As New CRecordingPlot
        Run(CMadeSeries.FromCloses(10, 11, 12), oPlot,
            Function(o)
                _modPlot.PushPlotFlag(True)
                _modPlot.Plot("Flat", New Single() {-5, -5, -5}, Color.Red, 1)
                _modPlot.PopPlotFlag()
                _modPlot._PlotMultiple()
                Return o
            End Function)

        Dim aoScale() As Object = oPlot.Calls.Single(Function(c) CStr(c(0)) = "ScaleAuto")
        Assert.Equal(New Single() {-5.05F, -5.05F, -5.05F}, CType(aoScale(1), Single()).Select(Function(f) CSng(Math.Round(f, 4))).ToArray())
        Assert.Equal(New Single() {-4.95F, -4.95F, -4.95F}, CType(aoScale(2), Single()).Select(Function(f) CSng(Math.Round(f, 4))).ToArray())
    End Sub

End Class
