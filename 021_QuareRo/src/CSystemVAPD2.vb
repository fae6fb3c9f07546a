' Looks for divergence between the close and a volume accumulation series at the series' zigzag
' peaks and troughs. RunSignals computes the series and finds turning points with indZigZagOld at
' a fixed turn of 25. It then passes peaks, troughs, closes and the series to GenericDivergence,
' together with the Build Limit and Average Periods parameters, the display settings and the plot
' flag. When plotting, it also draws a two-level scale, the series line and the signal markers.
' CreateSignals runs the caller's range without drawing, and CreatePlot runs every record with
' drawing.
Imports System.Math
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.enuSignals

Public Class CSystemVAPD2
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Volume Accumulation Divergence", "VAPD2", "Signals where the close and the volume accumulation diverge at its zigzag peaks and troughs.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        InitializeParameters(3, New String() {"Periods", "Build Limit", "Average Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {14, 50, 50})
        InitializeDisplaySettings(2, New String() {"Volume Accumulation", "Divergence"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC As String = "WarmupPeriod"
        Dim sSTACK As String = String.Empty

        Try


            ' Warmup is the Periods parameter alone; Build Limit and Average Periods do not
            ' lengthen it.
            WarmupPeriod = afMaxParm(0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Function
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Const sPROC As String = "CreateSignals"
        Dim sSTACK As String = String.Empty

        Try


            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const sPROC As String = "CreatePlot"
        Dim sSTACK As String = String.Empty

        Try


            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Sub
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                           ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        Const sPROC As String = "RunSignals"
        Dim sSTACK As String = String.Empty

        Try
            Dim afParm(2) As Single
            Dim afVAPB() As Single
            Dim lPeaks() As Integer
            Dim lTroughs() As Integer
            Dim asParm(2) As String

            ' A negative bound or an inverted range produces nothing.
            If lEndRec < 0 Then Exit Sub
            If lStartRec < 0 Then Exit Sub
            If lStartRec > lEndRec Then Exit Sub

            Dim fTurnPercentage As Single
            Dim fMax As Single
            Dim fMin As Single
            Dim lStartIndex As Integer
            Dim lLen As Integer
            Dim lVAPBBuildLimit As Integer
            Dim lPeriods As Integer
            Dim lAvgPeriods As Integer
            Dim lMult As Integer

            lPeriods = mafParamValue(0)
            lVAPBBuildLimit = mafParamValue(1)
            lAvgPeriods = mafParamValue(2)
            lMult = 1

            lLen = lEndRec - lStartRec + 1
            ' The zigzag turning threshold is fixed at 25 and is not exposed as a parameter.
            fTurnPercentage = 25
            'Is there enough data to process our algorithm
            If lLen <= 0 Then Exit Sub

            ' The series is computed from record 0 over lEndRec + 1 records, not from lStartRec.
            ' This lets the zigzag and the divergence test see the full history up to the end of
            ' the range; for example, a range of 200 to 299 still computes 300 records.
            If Not oIndicators.indVolAccumulation(0, lEndRec + 1, oDP.ArrOpen(), _
                                oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), oDP.ArrVolume(), _
                                 lPeriods, lMult, _
                                 afVAPB) Then
                Exit Sub
            End If

            'Generate Peaks and Troughs (Out of the Market readings)
            If Not oIndicators.indZigZagOld(0, lEndRec + 1, afVAPB, afVAPB, _
                                            fTurnPercentage, _
                                            lPeaks, lTroughs) Then
                Exit Sub
            End If

            ' afVAPB is passed as the divergence series and twice more beside it, along with the
            ' full line-setting arrays and the constant 1. bPlot and oPlot are passed through, so
            ' oPlot is Nothing here when only signals are wanted.
            GenericDivergence(lStartRec, lEndRec, lVAPBBuildLimit, lAvgPeriods, lPeaks, lTroughs, _
                               oDP.ArrClose(), afVAPB, _
                               bPlot, _
                               afVAPB, _
                               afVAPB, _
                               manLineColor, manLineStyle, manLineWidth, _
                               1, _
                               oDP, oSignals, oPlot)

            'DO PLOTTING
            If bPlot Then
                ' The minimum is searched from the GetStartIndex offset onward and the maximum
                ' over the whole range. These two values are the only levels of the scale, and
                ' neither is labelled.
                lStartIndex = GetStartIndex(afVAPB)
                fMin = oIndicators.indMin(lStartRec + lStartIndex, lLen - lStartIndex, afVAPB)

                fMax = oIndicators.indMax(lStartRec, lLen, afVAPB)

                afParm(0) = fMin
                asParm(0) = ""
                afParm(1) = fMax
                asParm(1) = ""

                oPlot.PlotFullScaleCustom(2, afParm, asParm, afVAPB, afVAPB, True, _
                                            oPlot.Palette(enuPCDPalette.enuPalScale))

                oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, _
                                        afVAPB, manLineColor(0), manLineStyle(0), manLineWidth(0), _
                                        afVAPB, afVAPB)

                'Plot Signals
                oPlot.PlotFullSignals(oSignals, afVAPB, afVAPB)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)

        End Try
    End Sub
End Class
