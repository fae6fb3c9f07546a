' Builds a band around a simple moving average of the close, a chosen number of standard
' deviations wide. It signals when a volume accumulation series crosses zero on a bar whose
' high-low range spans one band edge. RunSignals computes the series, the average and the standard
' deviation over the same range, and GenerateSignalsVAPTB2 then fills the upper and lower band
' arrays and adds the signals. When plotting, the average and both bands are drawn on the price
' chart, and the series with its signals in the system pane. CreateSignals runs the caller's range
' without drawing; CreatePlot runs every record with drawing.
Imports System.Math
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.enuSignals

Public Class CSystemVAPTB2
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Volume Accumulation Deviation Band", "VAPTB2", "Signals when the volume accumulation crosses zero on a bar whose range straddles a deviation band around the moving average of the close.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(3, New String() {"MA Periods", "Deviations", "Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {20, 2, 14})
        InitializeDisplaySettings(4, New String() {"Average", "Upper Band", "Lower Band", "Volume Accumulation"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC As String = "WarmupPeriod"
        Dim sSTACK As String = String.Empty

        Try


            ' Warmup is the larger of MA Periods and Periods, so the defaults of 20 and 14 give
            ' 20; Deviations plays no part.
            WarmupPeriod = Max(CInt(afMaxParm(0)), CInt(afMaxParm(2)))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Function
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                            ByVal oDP As CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, _
                                             ByVal oIndicators As CIndicatorLibBase)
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
                           ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                           ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        Const sPROC As String = "RunSignals"
        Dim sSTACK As String = String.Empty

        Try
            Dim afMA() As Single
            Dim afStd() As Single
            Dim afDeviHigh() As Single
            Dim afDeviLow() As Single
            Dim afVAPB() As Single
            Dim afParm(2) As Single
            Dim asParm(2) As String
            Dim lStartIndex As Integer
            Dim fMin As Single
            Dim fMax As Single
            Dim lMAPeriods As Integer
            Dim fDeviations As Single
            Dim lPeriods As Integer
            Dim lMult As Integer
            Dim lLen As Integer

            If lEndRec < lStartRec Then Exit Sub

            lMAPeriods = mafParamValue(0)
            fDeviations = mafParamValue(1)
            lPeriods = mafParamValue(2)
            lMult = 1

            ' Every indicator needs more records than its period, so the defaults of 20 and 14
            ' need at least 21 records. A period below 1 also exits.
            lLen = lEndRec - lStartRec + 1
            'Is there enough data to process our algorithm
            If lLen <= 0 Or lMAPeriods < 1 Or lLen <= lMAPeriods Or _
                    lLen <= lPeriods Or lPeriods < 1 Then Exit Sub

            If Not oIndicators.indVolAccumulation(lStartRec, lLen, oDP.ArrOpen(), _
                                oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), oDP.ArrVolume(), _
                                 lPeriods, lMult, _
                                 afVAPB) Then
                Exit Sub
            End If

            ' The average and the standard deviation both use MA Periods over the close, so each
            ' band cell pairs values from the same window.
            If Not oIndicators.indSimpleMovAvg(lStartRec, lLen, oDP.ArrClose(), lMAPeriods, afMA) Then
                Exit Sub
            End If

            ' afDeviHigh and afDeviLow are still unallocated here. GenerateSignalsVAPTB2 receives
            ' them ByRef and allocates them, so it must run before the plotting below reads them.
            If Not oIndicators.indStdDev(lStartRec, lLen, oDP.ArrClose(), lMAPeriods, afStd) Then
                Exit Sub
            End If

            'Generate VAPDH, VAPDL
            GenerateSignalsVAPTB2(lMAPeriods, lStartRec, lEndRec, fDeviations, afMA, afStd, afDeviHigh, afDeviLow, _
                                afVAPB, _
                                oDP.ArrHigh(), oDP.ArrLow(), _
                                oSignals)

            'DO PLOTTING
            If bPlot Then
                lStartIndex = GetStartIndex(afVAPB)
                fMin = oIndicators.indMin(lStartRec + lStartIndex, lLen - lStartIndex, afVAPB)
                fMax = oIndicators.indMax(lStartRec, lLen, afVAPB)
                If fMin = fMax Then
                    fMin -= 1
                    fMax += 1
                End If

                ' Scale levels are zero, labelled "0", and the unlabelled data minimum and
                ' maximum, widened above if they are equal.
                afParm(0) = 0
                asParm(0) = 0
                afParm(1) = fMin
                afParm(2) = fMax

                ' Each line starts at its own GetStartIndex offset from lStartRec. Display
                ' settings 0 to 2 go to the average and band lines, and setting 3 to the series.
                lStartIndex = GetStartIndex(afMA)
                oPlot.PlotPriceIndicator(lStartRec + lStartIndex, lEndRec, afMA, manLineColor(0), manLineStyle(0), manLineWidth(0))

                lStartIndex = GetStartIndex(afDeviHigh)
                oPlot.PlotPriceIndicator(lStartRec + lStartIndex, lEndRec, afDeviHigh, manLineColor(1), manLineStyle(1), manLineWidth(1))

                lStartIndex = GetStartIndex(afDeviLow)
                oPlot.PlotPriceIndicator(lStartRec + lStartIndex, lEndRec, afDeviLow, manLineColor(2), manLineStyle(2), manLineWidth(2))

                oPlot.PlotFullScaleCustom(3, afParm, asParm, afVAPB, afVAPB, True, oPlot.Palette(enuPCDPalette.enuPalScale))

                lStartIndex = GetStartIndex(afVAPB)
                oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, _
                                        afVAPB, manLineColor(3), manLineStyle(3), manLineWidth(3), _
                                        afVAPB, afVAPB)

                'Plot Signals
                oPlot.PlotFullSignals(oSignals, afVAPB, afVAPB)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)

        End Try
    End Sub
    ''' <summary>
    ''' afDest1 is the moving average and afDest2 the standard deviation; afDest3 and afDest4
    ''' receive the upper and lower bands; lPeriods is the MA period.
    ''' </summary>
    Private Shared Sub GenerateSignalsVAPTB2(ByVal lPeriods As Integer, _
                                             ByVal lStartRec As Integer, _
                                             ByVal lEndRec As Integer, _
                                             ByVal fDeviations As Single, _
                                             ByVal afDest1() As Single, _
                                             ByVal afDest2() As Single, _
                                             ByRef afDest3() As Single, _
                                             ByRef afDest4() As Single, _
                                             ByVal afVAPDest() As Single, _
                                             ByVal afHigh() As Single, _
                                             ByVal afLow() As Single, _
                                             ByVal oSignals As CSignalsBase)

        Dim lCtr As Integer
        Dim lStartCtr As Integer

        ' Sizes the band arrays to lEndRec so they use absolute record indexing like the inputs;
        ' cells before lStartRec stay 0.
        ReDim afDest3(lEndRec)
        ReDim afDest4(lEndRec)

        'Assign empty values to leading cells
        lCtr = lStartRec
        ' Cells before a full average window get Single.MinValue, the empty marker the rest of the
        ' method tests for. With lStartRec 0 and 20 periods these are cells 0 to 18, and the
        ' lEndRec check stops short ranges from overrunning.
        Do While lCtr <= lEndRec And lCtr < lStartRec + lPeriods - 1
            afDest3(lCtr) = Single.MinValue
            afDest4(lCtr) = Single.MinValue
            lCtr += 1
        Loop

        For lCtr = lStartRec + lPeriods - 1 To lEndRec
            ' Empty inputs give empty band cells. Otherwise, an average of 100, a deviation of 3
            ' and 2 deviations give an upper band of 106 and a lower band of 94.
            If afDest2(lCtr) = Single.MinValue Or afDest1(lCtr) = Single.MinValue Then
                afDest3(lCtr) = Single.MinValue
                afDest4(lCtr) = Single.MinValue
            Else
                afDest3(lCtr) = afDest1(lCtr) + (fDeviations * afDest2(lCtr))
                afDest4(lCtr) = afDest1(lCtr) - (fDeviations * afDest2(lCtr))
            End If
        Next lCtr

        ' Finds the first bar with a filled lower band. If none is filled, the loop ends with
        ' lStartCtr at lEndRec + 1 and the signal loop does not run.
        For lStartCtr = lStartRec + lPeriods - 1 To lEndRec
            If lStartCtr <= lEndRec Then
                If afDest4(lStartCtr) <> Single.MinValue Then Exit For
            End If
        Next lStartCtr

        ' A long needs the series to move from zero or below, and not empty, to above zero, while
        ' the bar's low is strictly under the lower band and its high strictly over it. For
        ' example, a low of 93, a high of 95 and a band of 94 qualify, but a low of 94 does not. A
        ' short mirrors this with a downward cross and a bar spanning the upper band.
        For lCtr = lStartCtr To lEndRec
            If afVAPDest(lCtr) > 0 AndAlso afVAPDest(lCtr - 1) <= 0 AndAlso afVAPDest(lCtr - 1) <> Single.MinValue AndAlso _
                        afLow(lCtr) < afDest4(lCtr) AndAlso afHigh(lCtr) > afDest4(lCtr) Then
                'Buy signal
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lCtr, afVAPDest(lCtr), enuPCDChartZone.enuChartZoneSystemPlot)
                ' Each signal is added twice: once as a plotted marker at the series value and
                ' once through AddSignal.
                oSignals.AddSignal(enuSignals.enuSignalsLong, lCtr)
            ElseIf afVAPDest(lCtr) < 0 AndAlso afVAPDest(lCtr - 1) >= 0 AndAlso _
                        afLow(lCtr) < afDest3(lCtr) AndAlso afHigh(lCtr) > afDest3(lCtr) Then
                'Sell Signal
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lCtr, afVAPDest(lCtr), enuPCDChartZone.enuChartZoneSystemPlot)
                oSignals.AddSignal(enuSignals.enuSignalsShort, lCtr)
            End If
        Next lCtr

    End Sub
End Class
