' Computes a parabolic stop-and-reverse series from the highs and lows and turns trend reversals
' into signals on the price pane. CreateSignals and CreatePlot both call RunSignals, which
' validates the record range and passes everything, including the plot object and line settings,
' to CalcStopAndReverse. That single pass emits the signals and, when plotting, draws each
' finished trend as its own price-pane segment. The first reversal in a range only sets the trend
' and gives no signal.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemSAR
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Parabolic SAR", "SAR", "Long when price crosses above the parabolic stop and reverse, short when it crosses below.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' Defaults: the step grows by 0.02 per new extreme up to 0.2. No warm-up records are
        ' needed, so WarmupPeriod returns 0.
        InitializeParameters(2, New String() {"Acceleration Step", "Acceleration Maximum"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {0.02F, 0.2F})
        InitializeDisplaySettings(2, New String() {"Bullish SAR", "Bearish SAR"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nRC As Integer

            nRC = 0

            WarmupPeriod = nRC
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only for exceptions the When filter accepts, and the function then returns
            ' 0; others propagate.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Me.RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)

        Dim afSAR() As Single
        Dim fSARStep As Single
        Dim fSARMax As Single

        ' Negative or reversed ranges leave before any work, so the main loop runs at least once.
        If lEndRec < 0 Then Exit Sub
        If lStartRec < 0 Then Exit Sub
        If lStartRec > lEndRec Then Exit Sub

        fSARStep = mafParamValue(0)
        fSARMax = mafParamValue(1)

        Call CalcStopAndReverse(lStartRec, lEndRec, oDP.ArrHigh, oDP.ArrLow, afSAR, fSARStep, fSARMax, oSignals, bPlot, oPlot, manLineColor, manLineStyle, manLineWidth)

    End Sub

    ''' <summary>
    ''' nBullBear is 1 in a rising trend and -1 in a falling one, and fExtremePoint is the current
    ''' trend's extreme. nRecNum is the last record already drawn. A reversal sets nBarsFromExtreme
    ''' to -1, and the increment at the end of the loop makes it 0, so the record after a reversal
    ''' starts the new trend.
    ''' </summary>
    Private Shared Sub CalcStopAndReverse(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afArrHigh() As Single, ByVal afArrLow() As Single, ByRef afSAR() As Single, ByVal fSARStep As Single, ByVal fSARMax As Single, ByVal oSignals As ZenveLor.CSignalsBase, ByVal bPlot As Boolean, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLineColor() As Integer, ByVal anLineStyle() As ZenveLor.enuLineStyle, ByVal anLineWidth() As Short)
        Dim nBullBear As Integer
        Dim nRecNum As Integer
        Dim nBarsFromExtreme As Integer
        Dim i As Integer
        Dim fExtremePoint As Single
        Dim fLastExtremePoint As Single
        Dim fStep As Single
        Dim bFirstSignal As Boolean

        bFirstSignal = True
        fStep = 0.02
        nBullBear = 1                                          'Start bullish
        nBarsFromExtreme = 0
        ' Each range starts as a rise, with the SAR on the first low and the extreme on the first
        ' high.
        fExtremePoint = afArrHigh(nStartRec)
        fLastExtremePoint = afArrLow(nStartRec)

        ReDim afSAR(nEndRec)

        nRecNum = nStartRec
        For i = nStartRec To nEndRec
            If nBarsFromExtreme = 0 Then
                ' Every trend restarts at a step of 0.02 whatever the parameters; fSARStep only
                ' sets how much each new extreme adds.
                fStep = 0.02                                 'Reset the step
                ' The SAR jumps to fLastExtremePoint, which each trend pushes toward its own
                ' extreme once it is past its first record.
                afSAR(i) = fLastExtremePoint
                If nBullBear = 1 Then
                    fExtremePoint = afArrHigh(i)
                Else
                    fExtremePoint = afArrLow(i)
                End If
            End If
            If nBullBear = 1 Then
                ' Moves the SAR a fraction fStep of the way to the extreme: SAR 100, extreme 110
                ' and step 0.02 give 100.2.
                If nBarsFromExtreme > 0 Then
                    ' continue bullish: calculate SAR
                    afSAR(i) = afSAR(i - 1) + fStep * _
                        (fExtremePoint - afSAR(i - 1))

                    ' check for overlap and correct if necessary
                    If i > 1 Then
                        ' A rising SAR may not sit above the lows of the two previous records; if
                        ' it exceeds either, it becomes the lower of the two.
                        If (afSAR(i) > afArrLow(i - 1) Or _
                            afSAR(i) > afArrLow(i - 2)) Then
                            If afArrLow(i - 2) < afArrLow(i - 1) Then
                                afSAR(i) = afArrLow(i - 2)
                            Else
                                afSAR(i) = afArrLow(i - 1)
                            End If
                        End If
                    Else
                        ' At record 1 only record 0 precedes, so only its low caps the SAR.
                        If (afSAR(i) > afArrLow(i - 1)) Then
                            afSAR(i) = afArrLow(i - 1)
                        End If
                    End If

                    ' Each new high raises the step by fSARStep, capped at fSARMax: with defaults
                    ' it goes 0.02, 0.04 and so on up to 0.2.
                    If afArrHigh(i) > fExtremePoint Then
                        fExtremePoint = afArrHigh(i)
                        fStep += fSARStep
                        If fStep > fSARMax Then
                            fStep = fSARMax
                        End If
                    End If

                    If fExtremePoint > fLastExtremePoint Then
                        fLastExtremePoint = fExtremePoint
                    End If
                End If

                ' A low under the SAR reverses the trend, and the short is placed at that SAR. The
                ' first reversal is skipped and nothing is drawn for it, so the next segment drawn
                ' starts at nStartRec + 1.
                If afArrLow(i) < afSAR(i) Then
                    nBullBear = -1                               'Turned bearish
                    nBarsFromExtreme = -1
                    If Not bFirstSignal Then
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afSAR(i), enuPCDChartZone.enuChartZonePricePlot)
                        If bPlot Then
                            ' Draws the finished rise, from the record after the last drawn one up
                            ' to i with the reversal record included, using the first line
                            ' setting.
                            oPlot.PlotPriceIndicator(nRecNum + 1, i, afSAR, anLineColor(0), anLineStyle(0), anLineWidth(0))
                            nRecNum = i
                        End If
                    End If
                    bFirstSignal = False
                End If
            Else
                ' A falling trend mirrors the rise: the SAR moves down toward the lowest low and
                ' may not sit below the highs of the two previous records. Each new low adds
                ' fSARStep to the step.
                If nBarsFromExtreme > 0 Then
                    afSAR(i) = afSAR(i - 1) + fStep * _
                        (fExtremePoint - afSAR(i - 1))
                    If i > 1 Then
                        If (afSAR(i) < afArrHigh(i - 1) Or _
                            afSAR(i) < afArrHigh(i - 2)) Then
                            If afArrHigh(i - 2) > afArrHigh(i - 1) Then
                                afSAR(i) = afArrHigh(i - 2)
                            Else
                                afSAR(i) = afArrHigh(i - 1)
                            End If
                        End If
                    Else
                        If (afSAR(i) < afArrHigh(i - 1)) Then
                            afSAR(i) = afArrHigh(i - 1)
                        End If
                    End If

                    If afArrLow(i) < fExtremePoint Then
                        fExtremePoint = afArrLow(i)
                        fStep = fStep + fSARStep
                        If fStep > fSARMax Then
                            fStep = fSARMax
                        End If
                    End If

                    If fExtremePoint < fLastExtremePoint Then
                        fLastExtremePoint = fExtremePoint
                    End If
                End If

                ' A high above the SAR ends the fall. Except on the first reversal, this adds a
                ' long at the SAR and draws the fall with the second line setting.
                If (afArrHigh(i) > afSAR(i)) Then
                    nBullBear = 1                                'Turned bullish
                    nBarsFromExtreme = -1
                    If Not bFirstSignal Then
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afSAR(i), enuPCDChartZone.enuChartZonePricePlot)
                        If bPlot Then
                            oPlot.PlotPriceIndicator(nRecNum + 1, i, afSAR, anLineColor(1), anLineStyle(1), anLineWidth(1))
                            nRecNum = i
                        End If
                    End If
                    bFirstSignal = False
                End If
            End If
            nBarsFromExtreme = nBarsFromExtreme + 1
        Next i

        ' The unfinished last trend is drawn, in the current trend's line setting, only when at
        ' least two records follow the last drawn one.
        If bPlot Then
            ' plot the rest of SAR
            If nRecNum + 1 < nEndRec Then
                ' This holds after any loop pass, since -1 is only ever set just before the
                ' increment.
                If nBarsFromExtreme >= 0 Then
                    If nBullBear = 1 Then
                        oPlot.PlotPriceIndicator(nRecNum + 1, nEndRec, afSAR, anLineColor(0), anLineStyle(0), anLineWidth(0))
                    Else
                        oPlot.PlotPriceIndicator(nRecNum + 1, nEndRec, afSAR, anLineColor(1), anLineStyle(1), anLineWidth(1))
                    End If
                End If
            End If
        End If
    End Sub
End Class
