' Computes a trend-versus-cycle oscillator from each bar's high-low midpoint and offers it both as
' a chart and as entry-filter data. Plot and GetEntryFilterData each read the four parameters by
' index, build the midpoint series and pass it to indMarketMode. indMarketMode band-pass filters
' the series, keeps the latest filter peak and trough, and averages all three. It then divides the
' averaged filter by the averaged peak or trough times Trend Level. The parameter and display
' slots are fixed by the order set in the constructor, and every other method reads them by those
' indices.
Imports System.Math
Imports ZenveLor

Public Class CMarketMode
    Inherits CIndicatorBase

    ''' <summary>
    ''' Parameter slots 0 to 3 are Min Periods, Max Periods, Trend Level and Smoothing, with
    ''' defaults 10, 30, 1.5 and 3. Display slots 0 to 3 give the colour, style and width indices
    ''' that Plot uses for the oscillator, the upper line, the lower line and the zero line.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Market Mode", "MMI", "Trend or cycle mode of the bar midpoint: beyond +1 or -1 the market trends, near 0 it cycles.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(4, New String() {"Min Periods", "Max Periods", "Trend Level", "Smoothing"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {10, 30, 1.5, 3})
        InitializeDisplaySettings(4, New String() {"Market Mode", "Upper Trend Line", "Lower Trend Line", "Zero Line"})
    End Sub


    ''' <summary>
    ''' Checks run in order, and the first failing one sets sErrorDescription and returns False, so
    ''' only one message is reported. For example, Min 10 with Max 10 passes the first two checks
    ''' and fails the third. Smoothing of 0 passes and means indMarketMode skips its final
    ''' averaging.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sSource As String = String.Empty

        Try
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Min Periods cannot be less than two (2)."
                Return False
            End If
            If mafParamValue(1) < 3 Then
                sErrorDescription = "Max Periods cannot be less than three (3)."
                Return False
            End If
            If mafParamValue(1) <= mafParamValue(0) Then
                sErrorDescription = "Max Periods must be greater than Min Periods."
                Return False
            End If
            If mafParamValue(2) <= 0 Then
                sErrorDescription = "Trend Level must be positive."
                Return False
            End If
            If mafParamValue(3) < 0 Then
                sErrorDescription = "Smoothing cannot be less than zero."
                Return False
            End If
            Return True  '  All checks passed.
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ' Reached only for exceptions the native-exception filter accepts, with sSource passed
            ' to the filter and then added to the logged text. The function then ends without a
            ' Return, so the caller gets False.
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Draws the oscillator, fixed lines at +1 and -1, and a zero line. If indMarketMode refuses
    ''' the data, for instance with fewer than 50 bars, the sub exits before drawing anything.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                                 ByVal oIndicators As CIndicatorLibBase, _
                                 ByVal oPlot As CSystemPlotExBase, _
                                 ByVal oSignals As CVoteLineBase)
        Dim sSource As String = String.Empty

        Try
            Dim nMinPer As Integer = CInt(ParameterValue(0))
            Dim nMaxPer As Integer = CInt(ParameterValue(1))
            Dim fTrendCut As Single = ParameterValue(2)
            Dim nSmoothing As Integer = CInt(ParameterValue(3))

            Dim afAveHighLow(oDP.NumRec - 1) As Single
            Dim record As Integer
            For record = 0 To oDP.NumRec - 1
                ' The bar midpoint is the only price input; a high of 101 and a low of 99 give
                ' 100.
                afAveHighLow(record) = (oDP.ArrHigh()(record) + oDP.ArrLow()(record)) / 2
            Next

            Dim afIndicatorVal(oDP.NumRec - 1) As Single
            Dim afLowerGuide(oDP.NumRec - 1) As Single
            Dim afUpperGuide(oDP.NumRec - 1) As Single
            Dim afUpperLine(oDP.NumRec - 1) As Single
            Dim afLowerLine(oDP.NumRec - 1) As Single

            ' indMarketMode ReDims its ByRef output, so afIndicatorVal ends up as the array
            ' created there rather than the one allocated above.
            If Not indMarketMode(oIndicators, 0, oDP.NumRec, nMinPer, nMaxPer, fTrendCut, nSmoothing, afAveHighLow, _
                                    afIndicatorVal) Then
                Exit Sub
            End If
            For record = 0 To oDP.NumRec - 1
                ' The guides set the chart scale to at least ±1.25 and at most ±2. A value of 0.3
                ' gives guides of -1.25 and 1.25, a value of 3 is capped at 2, and -1.5 stays at
                ' -1.5.
                afLowerGuide(record) = Max(Min(afIndicatorVal(record), -1.25), -2)    'lower bounding line
                afUpperGuide(record) = Min(Max(afIndicatorVal(record), 1.25), 2)   'upper bounding line
                ' The lines stay at ±1 whatever Trend Level is, because indMarketMode already
                ' divides by Trend Level; a larger level shrinks the oscillator instead of moving
                ' the lines.
                afUpperLine(record) = 1                          'trend definition upper line
                afLowerLine(record) = -1                         'trend definition lower line
            Next

            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicatorVal, manLineColor(0), manLineStyle(0), manLineWidth(0), afLowerGuide, afUpperGuide)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afUpperLine, manLineColor(1), manLineStyle(1), manLineWidth(1), afLowerGuide, afUpperGuide)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLowerLine, manLineColor(2), manLineStyle(2), manLineWidth(2), afLowerGuide, afUpperGuide)
            ' Draws a flat line at 0 from the first record to the last, using display slot 3.
            oPlot.PlotFullLine(0, 0, oDP.NumRec - 1, 0, manLineColor(3), manLineStyle(3), manLineWidth(3), afLowerGuide, afUpperGuide)
            oPlot.PlotFullScaleAuto(afLowerGuide, afUpperGuide)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, _
            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Produces the same oscillator as Plot for use as an entry filter, with one series serving
    ''' both the long and short sides.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                                    ByVal oIndicators As CIndicatorLibBase, _
                                                    ByRef afLongIndicator() As Single, _
                                                    ByRef afShortIndicator() As Single, _
                                                    ByRef bSeperateArrays As Boolean) As Boolean
        Dim sSource As String = String.Empty

        Try
            Dim nMinPer As Integer = CInt(ParameterValue(0))
            Dim nMaxPer As Integer = CInt(ParameterValue(1))
            Dim fTrendCut As Single = ParameterValue(2)
            Dim nSmoothing As Integer = CInt(ParameterValue(3))

            Dim afAveHighLow(oDP.NumRec - 1) As Single
            Dim record As Integer
            For record = 0 To oDP.NumRec - 1
                afAveHighLow(record) = (oDP.ArrHigh()(record) + oDP.ArrLow()(record)) / 2
            Next
            Dim afLowerGuide(oDP.NumRec - 1) As Single
            Dim afUpperGuide(oDP.NumRec - 1) As Single
            Dim afUpperLine(oDP.NumRec - 1) As Single
            Dim afLowerLine(oDP.NumRec - 1) As Single

            ' afLongIndicator is ByRef here and in indMarketMode, so the caller's variable
            ' receives the array that indMarketMode ReDims. A False return means no usable data.
            If Not indMarketMode(oIndicators, 0, oDP.NumRec, nMinPer, nMaxPer, fTrendCut, nSmoothing, afAveHighLow, _
                                    afLongIndicator) Then
                Return False
            End If

            bSeperateArrays = False
            ' Array assignment shares the reference, so both outputs are the same array, and
            ' bSeperateArrays = False reports this.
            afShortIndicator = afLongIndicator
            Return True
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills afMarketMode for records lStartRec to lStartRec + lNumRec - 1 and returns True. It
    ''' returns False when there are too few records, the periods are too small, or the final
    ''' smoothing fails. afValues must hold at least lStartRec + lNumRec entries, and the ByRef
    ''' output is replaced rather than filled in place.
    ''' </summary>
    Public Function indMarketMode(ByVal oIndicators As CIndicatorLibBase, _
                                   ByVal lStartRec As Integer, _
                                   ByVal lNumRec As Integer, _
                                   ByVal nMinPer As Integer, _
                                   ByVal nMaxPer As Integer, _
                                   ByVal fTrendCut As Single, _
                                   ByVal nSmoothing As Integer, _
                                   ByRef afValues() As Single, _
                                   ByRef afMarketMode() As Single) As Boolean
        Dim sSource As String = String.Empty

        Try
            ReDim afMarketMode(lStartRec + lNumRec - 1)

            ' With the defaults 10 and 30, the average length is 20 and the bandwidth is 30 / 20 -
            ' 1 = 0.5.
            Dim nAveLength As Single = (nMinPer + nMaxPer) / 2 'average length
            Dim nBandwidth As Single = nMaxPer / nAveLength - 1       'bandwidth
            ' For a length of 20, the cosine term is Cos(0.314) ≈ 0.951.
            Dim nConstCos As Single = CSng(Cos(6.28 / (nAveLength)))    'constant cosine term for constant period
            ' With bandwidth 0.5 and length 20, the argument is 12.56 × 0.5 / 20 = 0.314, so the
            ' phase term is 1 / 0.951 ≈ 1.051. Alpha on the next line is then 1.051 - Sqrt(1.051²
            ' - 1) ≈ 0.727.
            Dim nPhaseShift As Single = 1 / Cos(12.56 * nBandwidth / (nAveLength))  'constant phase shift
            Dim nConstAlpha As Single = CSng(nPhaseShift - Sqrt(nPhaseShift * nPhaseShift - 1)) 'constant alpha coefficient
            Dim afMAfilt1(lStartRec + lNumRec - 1) As Single
            Dim afMAfilt2(lStartRec + lNumRec - 1) As Single
            Dim afPeaks1(lStartRec + lNumRec - 1) As Single
            Dim afPeaks2(lStartRec + lNumRec - 1) As Single
            Dim afPeriods1(lStartRec + lNumRec - 1) As Single
            Dim afPeriods2(lStartRec + lNumRec - 1) As Single
            Dim afFilt(lStartRec + lNumRec - 1) As Single
            Dim record As Integer

            '*******************************************************************************
            '  requires at least 50 records
            '*******************************************************************************
            If lNumRec < 50 Then
                '  not enough records requested
                Return False
            End If
            ' The filter average spans Min + Max records and the peak averages span 50, so fewer
            ' records cannot fill those windows; periods of 40 and 80 need 120 records.
            If lNumRec < 2 * nAveLength Then
                '  lNumRecs must be at least two times nAveLength
                Return False
            End If
            '*******************************************************************************
            '  check minimum periods
            '*******************************************************************************
            If nMinPer < 2 Then
                '  minimum periods is too small
                Return False
            End If
            '*******************************************************************************
            '  check maximum periods
            '*******************************************************************************
            If nMaxPer < 3 Then
                '*  maximum periods is too small
                Return False
            End If
            '*******************************************************************************
            '  determine complementary filters
            '*******************************************************************************
            For record = Max(2, lStartRec) To lStartRec + lNumRec - 1
                ' A two-pole recursive filter applied to the two-bar change in the midpoint. It
                ' reads the two previous filter values, so the loop starts no earlier than record
                ' 2, and any entries not yet computed read as zero.
                afFilt(record) = 0.5 * (1 - nConstAlpha) * (afValues(record) - afValues(record - 2)) + nConstCos * (1 + nConstAlpha) * afFilt(record - 1) - nConstAlpha * afFilt(record - 2)
                ' The filter turned down at the previous record, so that value is a local peak and
                ' becomes the latest peak. For example, the filter sequence 1, 3, 2 stores 3.
                If afFilt(record) < afFilt(record - 1) And afFilt(record - 1) >= afFilt(record - 2) Then       '  if decreasing
                    afPeaks1(record) = afFilt(record - 1)
                    afPeaks2(record) = afPeaks2(record - 1)
                Else
                    ' The filter turned up at the previous record, so that value becomes the
                    ' latest trough. Each of afPeaks1 and afPeaks2 stays 0 until its first turn is
                    ' found.
                    If afFilt(record) > afFilt(record - 1) And afFilt(record - 1) <= afFilt(record - 2) Then    '  if increasing
                        afPeaks2(record) = afFilt(record - 1)
                        afPeaks1(record) = afPeaks1(record - 1)
                    Else
                        ' Neither a peak nor a trough occurs here, so both carry their last values
                        ' forward and keep a value at every record for the averages.
                        afPeaks1(record) = afPeaks1(record - 1)
                        afPeaks2(record) = afPeaks2(record - 1)
                    End If
                End If
            Next
            '*******************************************************************************
            '  get moving averages
            '*******************************************************************************
            oIndicators.indSimpleMovAvg(lStartRec, lNumRec, afFilt, CInt(2 * nAveLength), afMAfilt1) 'for complementary filter 1 output
            ' Peaks and troughs are averaged over a fixed 50 records whatever the period
            ' parameters are, which is why the 50-record minimum exists.
            oIndicators.indSimpleMovAvg(lStartRec, lNumRec, afPeaks1, 50, afPeriods1)             'for complementary filter 1 periods
            oIndicators.indSimpleMovAvg(lStartRec, lNumRec, afPeaks2, 50, afPeriods2)             'for complementary filter 2 periods
            '*******************************************************************************
            '  get final output
            '*******************************************************************************
            For record = lStartRec To lStartRec + lNumRec - 1
                If afMAfilt1(record) > 0 And afPeriods1(record) > 0 Then
                    ' Uptrend example: an average filter of 0.6, an average peak of 0.4 and a
                    ' Trend Level of 1.5 give 0.6 / 0.6 = 1, exactly on the upper line.
                    afMarketMode(record) = afMAfilt1(record) / (afPeriods1(record) * fTrendCut)       'market mode for uptrend
                Else
                    If afMAfilt1(record) < 0 And afPeriods2(record) < 0 Then                           'market mode for downtrend
                        ' Both averages are negative, so the result is negative. An average filter
                        ' of -0.6, an average trough of -0.4 and a level of 1.5 give 0.6 / -0.6 =
                        ' -1.
                        afMarketMode(record) = -afMAfilt1(record) / (afPeriods2(record) * fTrendCut)
                    Else
                        ' Mixed signs land here, such as a positive filter average while the peak
                        ' average is still 0.
                        afMarketMode(record) = 0                               'if cycle in no trend, set market mode = 0
                    End If
                End If
            Next
            If nSmoothing > 0 Then
                ' Smoothing of 0 skips this step. Otherwise a simple average of nSmoothing records
                ' is taken, and its failure fails the whole call.
                If Not oIndicators.indSimpleMovAvg(lStartRec, lNumRec, afMarketMode, nSmoothing, afMAfilt2) Then
                    Return False
                End If
                ' Points the ByRef output at the smoothed array, so the caller receives afMAfilt2
                ' itself.
                afMarketMode = afMAfilt2
            End If

            Return True
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
End Class
