' Generates trend-reversal signals from a time-series forecast of the closes. The forecast is run
' through a MACD, and the MACD through an exponential average. Each crossing of the MACD and its
' average both tests for a signal and records a pivot for the next opposite crossing.
' CreateSignals and CreatePlot both hand off to RunSignals, the second over every record and with
' drawing turned on. WarmupPeriod sets how far past the start record the crossing scan begins, and
' GetStartIndex picks where the plotted lines begin. The class keeps no fields of its own, so
' pivots and previous values last only for one RunSignals run.
Imports ZenveLor

'*****************************************************************************************
' Class CSystemTSFTR
' Time series forecast trend reversal.  Signals trend reversals when the MACD of the
' time-series forecast crosses its moving average and the forecast has moved beyond
' the pivot recorded at the previous crossing.
'*****************************************************************************************
Public Class CSystemTSFTR
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Time Series Forecast Trend Reversal", "TSFTR", "Signals a trend reversal when the MACD of the time-series forecast crosses its exponential average and the forecast has passed the pivot set at the previous opposite crossing.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(5, New String() {"Forecast Periods", "Fast Periods", "Slow Periods", "MA Periods", "Filter Window"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {14, 12, 26, 9, 5})
        InitializeDisplaySettings(2, New String() {"Time Series Forecast", "MACD Histogram"})
    End Sub

    ''' <summary>
    ''' Returns the largest of the five parameter values, so the scan waits for the longest period;
    ''' with the defaults 14, 12, 26, 9, 5 it returns 26. The Single result is converted to Integer
    ''' on return.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeError As String = String.Empty

        Try
            WarmupPeriod = Math.Max(Math.Max(Math.Max(Math.Max(afMaxParm(0), afMaxParm(1)), afMaxParm(2)), afMaxParm(3)), afMaxParm(4))

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds signals for the requested range without drawing; oPlot is Nothing here, and RunSignals
    ''' touches it only when bPlot is True.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeError As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes over records 0 to NumRec - 1, so the plotted signals and lines cover every bar.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeError As String = String.Empty

        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Computes the three series and scans them for crossings, writing signals straight into
    ''' oSignals. When bPlot is True it then draws the forecast, the signals and the
    ''' MACD-minus-average histogram. Nothing is returned.
    ''' </summary>
    Private Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)

        Dim afFullTSF() As Single
        Dim afFullMACD() As Single
        Dim af9DayMA() As Single
        Dim af9DayMAMACD() As Single

        Dim afPlotMinMax(2) As Single
        Dim asLabels(2) As String
        Dim lMinMaxIndex As Integer
        ' These two hold the MACD and its average from the last bar on which they differed. Both
        ' start at 0, so the first scanned bar counts as coming from at or below.
        Dim fPrevTSF As Single
        Dim fPrevHist As Single
        Dim fLongPivotTSF As Single
        Dim fShortPivotTSF As Single
        Dim fLongPivotMACD As Single
        Dim fShortPivotMACD As Single

        Dim fCurHist As Single
        Dim fCurTSF As Single

        ' Pivot indexes start at 0, and a signal needs its pivot index above 0, so no signal fires
        ' until an opposite crossing has recorded a pivot.
        Dim lLongPivotIndex As Integer
        Dim lShortPivotIndex As Integer

        Dim lNumRec As Integer
        Dim nIndex As Integer
        Dim nRecIndex As Integer
        Dim nFilteredWindowValue As Integer

        Dim nTSFPeriod As Integer
        Dim nFastPeriod As Integer
        Dim nSlowPeriod As Integer
        Dim nMAPeriod As Integer
        Dim nFilterWindow As Integer

        '********************************************************************
        'Get parameter values
        '********************************************************************
        nTSFPeriod = CInt(mafParamValue(0))
        nFastPeriod = CInt(mafParamValue(1))
        nSlowPeriod = CInt(mafParamValue(2))
        nMAPeriod = CInt(mafParamValue(3))
        nFilterWindow = CInt(mafParamValue(4))

        '********************************************************************
        'Get the number of records that must be processed through the system
        '********************************************************************
        lNumRec = nEndRec - nStartRec + 1
        ' Only the fast period is checked for being below 1. A range such as 10 to 9 gives a count
        ' of 0 and leaves at once.
        If (lNumRec <= 0) Or (nFastPeriod < 1) Then
            Exit Sub
        End If
        If nEndRec < 0 Then
            Exit Sub
        End If
        If nStartRec < 0 Then
            Exit Sub
        End If
        If nStartRec > nEndRec Then
            Exit Sub
        End If

        ' The forecast call takes the end record, while the MACD and average calls below take the
        ' record count lNumRec.
        If oIndicators.indTimeSeriesForecast(nStartRec, nEndRec, nTSFPeriod, oDP.ArrClose, afFullTSF) = False Then
            Exit Sub
        End If

        ' The MACD is built from the forecast using the slow and MA periods, and its exponential
        ' average uses the fast period.
        If oIndicators.indMACD(nStartRec, lNumRec, afFullTSF, nSlowPeriod, nMAPeriod, afFullMACD) = False Then
            Exit Sub
        End If

        If oIndicators.indExpMovAvg(nStartRec, lNumRec, afFullMACD, nFastPeriod, af9DayMAMACD) = False Then
            Exit Sub
        End If

        '********************************************************************
        'Loop through each of the records relevant to this system
        '********************************************************************
        For nIndex = nStartRec + WarmupPeriod(mafParamValue) To nEndRec
            'Find minimum and see if trend change during window period
            If (afFullMACD(nIndex) >= af9DayMAMACD(nIndex)) AndAlso (fPrevHist <= fPrevTSF) Then
                ' Up-crossing branch: the MACD is at or above its average now and was at or below
                ' it last time. A long signal needs more than nFilterWindow bars since the last
                ' down-crossing pivot, and the forecast must be above that pivot's value. For
                ' example, a pivot at bar 40 with a window of 5 allows a signal from bar 46.
                If (nIndex > lShortPivotIndex + nFilterWindow) And (lShortPivotIndex > 0) And (afFullTSF(nIndex) > fShortPivotTSF) Then
                    oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, nIndex, afFullTSF(nIndex), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                End If

                ' The new short pivot is the lower forecast of the previous and current bar. At
                ' bar 60 it starts at 59, and the loop, which covers only bar 60, moves it there
                ' if the forecast at 60 is lower. Max(0, ...) keeps the index in range at bar 0.
                lShortPivotIndex = Math.Max(0, nIndex - 1)
                fShortPivotTSF = afFullTSF(lShortPivotIndex)
                For nRecIndex = Math.Max(0, nIndex - 1) + 1 To nIndex
                    If afFullTSF(nRecIndex) < afFullTSF(lShortPivotIndex) Then
                        lShortPivotIndex = nRecIndex
                        fShortPivotTSF = afFullTSF(nRecIndex)
                    End If
                Next

            ElseIf (afFullMACD(nIndex) < af9DayMAMACD(nIndex)) AndAlso (fPrevHist > fPrevTSF) Then
                ' Down-crossing mirror: a short signal needs the window to have passed since the
                ' last long pivot and the forecast below that pivot's value.
                If (nIndex > lLongPivotIndex + nFilterWindow) And (lLongPivotIndex > 0) And (afFullTSF(nIndex) < fLongPivotTSF) Then
                    oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, nIndex, afFullTSF(nIndex), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                End If

                ' The long pivot is the higher forecast of the previous and current bar, found the
                ' same way.
                lLongPivotIndex = Math.Max(0, nIndex - 1)
                fLongPivotTSF = afFullTSF(lLongPivotIndex)
                For nRecIndex = Math.Max(0, nIndex - 1) + 1 To nIndex
                    If afFullTSF(nRecIndex) > afFullTSF(lLongPivotIndex) Then
                        lLongPivotIndex = nRecIndex
                        fLongPivotTSF = afFullTSF(nRecIndex)
                    End If
                Next
            End If

            'Record prior value if not equal values
            If afFullMACD(nIndex) <> af9DayMAMACD(nIndex) Then
                ' Ties leave the previous pair unchanged, so the next crossing is judged against
                ' the last bar on which the two lines differed.
                fPrevHist = afFullMACD(nIndex)
                fPrevTSF = af9DayMAMACD(nIndex)
            End If
        Next nIndex

        If bPlot = True Then
            'too many data points along the edges or long signals skip of the trend surfer / mom swings... only show the first moveable line
            '   otherwise, it appears that the indicator and system are way off...
            nIndex = GetStartIndex(afFullTSF)

            ' GetStartIndex skips leading values that are not positive. If the forecast at that
            ' index is Single.MinValue, the forecast panel is skipped.
            If (afFullTSF(nIndex) <> Single.MinValue) Then
                ' The minimum scans from the first usable forecast and the maximum scans the whole
                ' range, so leading non-positive values do not stretch the scale.
                afPlotMinMax(0) = oIndicators.indMin(nStartRec + nIndex, lNumRec - nIndex, afFullTSF)
                afPlotMinMax(1) = oIndicators.indMax(nStartRec, lNumRec, afFullTSF)

                'Plot the buy/sell threshold indicator lines
                oPlot.PlotFullScaleCustom(2, afPlotMinMax, asLabels, afFullTSF, afFullTSF, True, oPlot.Palette(ZenveLor.enuPCDPalette.enuPalSysplot1))

                'Plot the time-series forecast
                oPlot.PlotFullIndicator(nStartRec + nIndex, nEndRec, afFullTSF, manLineColor(0), manLineStyle(0), manLineWidth(0), afFullTSF, afFullTSF)

                'Now plot any long/sell entries
                oPlot.PlotFullSignals(oSignals, afFullTSF, afFullTSF)
            End If

            'too many data points along the edges or long signals skip of the trend surfer / mom swings... only show the first moveable line
            nIndex = GetStartIndex(afFullMACD)
            ' Sized to nEndRec + 1 so record numbers index straight in. The zeros array is the
            ' histogram baseline.
            Dim afFullMomSwings(nEndRec) As Single
            Dim afHistSwingZeros(nEndRec) As Single
            For nRecIndex = nStartRec To nEndRec
                ' Each histogram bar is the MACD minus its average; for example, 1.2 against 0.9
                ' gives 0.3.
                afFullMomSwings(nRecIndex) = afFullMACD(nRecIndex) - af9DayMAMACD(nRecIndex)
            Next
            oPlot.PlotFullHistogram(nStartRec + nIndex, nEndRec, 0, afFullMomSwings, manLineColor(1), manLineStyle(1), manLineWidth(1), afHistSwingZeros, afFullMomSwings)
        End If
    End Sub

#Region "Helper Functions"
    ''' <summary>
    ''' Returns the first index whose value is above 0 and below 1E+20, or the last index when there
    ''' is none; for an empty array that is -1.
    ''' </summary>
    Private Function GetStartIndex(ByVal afData() As Single) As Integer
        Dim nIndex As Integer
        For nIndex = 0 To afData.Length - 1
            If afData(nIndex) > 0.0 And afData(nIndex) < 1.0E+20 Then
                Exit For
            End If
        Next

        If nIndex > afData.Length - 1 Then
            nIndex = afData.Length - 1
        End If

        Return nIndex
    End Function
#End Region

End Class
