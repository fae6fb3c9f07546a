' Produces volatility-breakout signals. An indicator routine builds buy-trigger and sell-trigger
' series from high, low and close over Periods bars, scaled by Range. Each bar whose close reaches
' a trigger gets a signal. CreateSignals and CreatePlot both call RunSignals, which runs the
' shared GenerateSignalsVTYB and, when plotting, draws both trigger lines and the signals on the
' price chart. Since every qualifying bar signals, a close that stays beyond a trigger repeats the
' signal bar after bar.
Imports System.Runtime.InteropServices
Imports ZenveLor
Public Class CSystemVTYB
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Volatility Breakout", "VTYB", "Long on each bar whose close reaches the upper volatility trigger, short on each bar reaching the lower one.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(2, New String() {"Periods", "Range"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {10, 1})
        InitializeDisplaySettings(2, New String() {"Buy Trigger", "Sell Trigger"})
    End Sub

    'Return the warmup period for this style of system
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sTrace As String = String.Empty

        Try

            ' Warmup is one bar more than Periods, so 11 with the default 10. If the catch below
            ' runs, the function returns 0.
            WarmupPeriod = CInt(afMaxParm(0)) + 1

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                      "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)

        End Try


    End Function

    'THIS SUB CALLED WHEN GENERATING SIGNALS AND SUBSYSTEM UNKNOWN
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                                       ByVal lEndRec As Integer, _
                                       ByVal oDP As CNSDPBase, _
                                       ByVal oSignals As CSignalsBase, _
                                       ByVal oIndicators As CIndicatorLibBase)
        Dim sTrace As String = String.Empty

        Try

            ' Signals only: no plot object and bPlot False.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)

        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase)
        Dim sTrace As String = String.Empty

        Try

            ' Plotting always uses the full series from record 0.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)

        End Try

    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, _
                           ByVal lEndRec As Integer, _
                           ByVal oDP As CNSDPBase, _
                           ByVal oSignals As CSignalsBase, _
                           ByVal oIndicators As CIndicatorLibBase, _
                           ByVal oPlot As CSystemPlotBase, _
                           ByVal bPlot As Boolean)
        Dim afBuyTrigger() As Single, afSellTrigger() As Single, afRange() As Single
        Dim lPeriods As Integer, lRecs As Integer


        ' Only Periods is read here; Range, mafParamValue(1), goes straight to the indicator as
        ' fRange.
        lPeriods = mafParamValue(0)

        lRecs = lEndRec - lStartRec + 1
        ' At least Periods + 1 records are needed, so the first signal bar, lStartRec + lPeriods,
        ' lies inside the range.
        If lRecs <= 0 Or lRecs <= lPeriods Then Exit Sub

        'Calculate the indicator array after generating the signals and regen
        'General Signals
        If Not GenerateSignalsVTYB(lPeriods, lStartRec, lEndRec, mafParamValue(1), _
                                   afBuyTrigger, afSellTrigger, afRange, _
                                   oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, _
                                   oSignals, oIndicators) Then Exit Sub

        'PLOTS
        If bPlot Then
            ' Trigger lines start on the first bar that can signal, lStartRec + lPeriods.
            oPlot.PlotPriceIndicator(lStartRec + lPeriods, lEndRec, afBuyTrigger, _
                                     manLineColor(0), manLineStyle(0), manLineWidth(0))
            oPlot.PlotPriceIndicator(lStartRec + lPeriods, lEndRec, afSellTrigger, _
                                     manLineColor(1), manLineStyle(1), manLineWidth(1))
            oPlot.PlotVolumeSignals(oSignals)
        End If

    End Sub
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'GENERATE SIGNALS BASED ON LARRY WILLIAMS VOLATILITY BREAKOUT RANGE
    'OUTPUT:
    'DESTINATION 1 WITH VOLATILITY BREAKOUT, BUY
    'DESTINATION 2 WITH VOLATILITY BREAKOUT, SELL
    'DESTINATION afVolatilityBreakoutRange - RANGE USED
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Shared Function GenerateSignalsVTYB(ByVal lPeriods As Integer, _
                                                ByVal lStartRec As Integer, _
                                                ByVal lEndRec As Integer, _
                                                ByVal fRange As Single, _
                                                ByRef afDest1() As Single, _
                                                ByRef afDest2() As Single, _
                                                ByRef afRange() As Single, _
                                                ByVal afHigh() As Single, _
                                                ByVal afLow() As Single, _
                                                ByVal afClose() As Single, _
                                                ByVal oSignals As CSignalsBase, _
                                                ByVal oIndicators As CIndicatorLibBase) As Boolean
        Dim lR As Integer

        ' afDest1 and afDest2 come back as the buy and sell triggers that RunSignals plots, and
        ' afRange as the range. If the routine fails, the function exits with its default False,
        ' no signals are added and RunSignals skips plotting.
        If Not oIndicators.indVolatilityBreakoutRange(lStartRec, lEndRec - lStartRec + 1, _
                                                      afHigh, afLow, afClose, _
                                                      lPeriods, fRange, _
                                                      afDest1, afDest2, afRange) Then Exit Function
        ' The loop starts at the same bar as the plotted trigger lines.
        For lR = lStartRec + lPeriods To lEndRec
            'INDICATORS SHOULD BE BASED ON AVAILABLE DATA
            If afClose(lR) >= afDest1(lR) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lR, afDest1(lR), enuPCDChartZone.enuChartZonePricePlot)
            ElseIf afClose(lR) <= afDest2(lR) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lR, afDest2(lR), enuPCDChartZone.enuChartZonePricePlot)
            End If
        Next lR

        ' True is set only after the loop; every earlier exit leaves False.
        GenerateSignalsVTYB = True
    End Function
End Class
