' Builds a band system around a close series: a simple moving average, plus and minus the standard
' deviation times the bandwidth, both computed over the Periods parameter. RunSignals takes its
' close series through CMarketIndicator.GetEntryFilterData and fills the average and deviation
' through the indicator library. It then tests each record from the later of 28 and Periods for a
' close that reverses after the previous close lay outside a band, recording short or long signals
' with a price-zone marker. CreateSignals runs it for a given range; CreatePlot runs it for all
' records and then draws the close, both bands, the average and the signals against fixed 0 to 100
' scale arrays.
Imports System.Runtime.InteropServices

Public Class CSystemMarketTiming
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        ' Short name MKTT; the four display settings are read by index when plotting: 0 for the
        ' close line, 1 for the SMA, 2 for the upper band and 3 for the lower band.
        InitializeDescription("Market Timing", "MKTT", "Short when the Market Timing Indicator turns down from above its upper band, long when it turns up from below its lower band.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassOscillator)
        ' Defaults are 20 periods and a bandwidth of 2 deviations; ValidParameters bounds both
        ' from below only.
        InitializeParameters(2, New String() {"Periods", "Bandwidth"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeFloat}, New Single() {20, 2})
        InitializeDisplaySettings(4, New String() {"Market Timing", "SMA", "Upper Band", "Lower Band"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' A fixed 28, the same value as nStdDevPeriod in RunSignals; afMaxParm is not read.
            WarmupPeriod = 28
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when FilterNativeException returns True for the exception; WarmupPeriod
            ' then returns 0, the default of its result.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function ValidParameters( _
            ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' Checks the raw Single values before any CInt, so a Periods of 0.7 fails while 1.4
            ' passes and is later rounded to 1.
            If ParameterValue(0) >= 1 And _
                    ParameterValue(1) >= 0 Then
                ValidParameters = True
            Else
                ' When both values are out of range, only the Periods message is reported.
                If ParameterValue(0) < 1 Then
                    sErrorDescription = "Periods cannot be less than one."
                Else
                    sErrorDescription = "Bandwidth cannot be less than zero."
                End If
                ValidParameters = False
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' A caught exception leaves ValidParameters at its default of False, so the parameters
            ' count as invalid.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Sub CreateSignals( _
            ByVal lStartRec As Integer, _
            ByVal lEndRec As Integer, _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty

        Try
            RunSignals(oDP, lStartRec, lEndRec, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CreatePlot( _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Recomputes over all records, 0 to NumRec - 1; with no records RunSignals returns
            ' before any drawing.
            RunSignals(oDP, 0, oDP.NumRec - 1, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    '======================================================================
    '   Procedure builds the signals datastructure.
    '
    '   Market timing based on STDDEV and SMA
    '======================================================================
    Private Sub RunSignals( _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal nStartRec As Integer, _
            ByVal nEndRec As Integer, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As ZenveLor.IOTSystemPlot, _
            ByVal bPlot As Boolean)

        Dim lRecNum As Integer
        Dim nPeriods As Integer
        Dim fBandwidth As Single
        Dim fClose() As Single
        Dim fSMA() As Single
        Dim bEntryAllowed As Boolean
        Dim fTopLine() As Single
        Dim fBottomLine() As Single
        Dim fStdDev() As Single
        Dim fScaleMin() As Single
        Dim fScaleMax() As Single

        ' Periods is rounded with CInt, so 20.5 becomes 20 because halves round to even, while the
        ' bandwidth stays a Single.
        nPeriods = CInt(ParameterValue(0))
        fBandwidth = ParameterValue(1)

        '   check for insufficient data:
        If nEndRec < nStartRec Then Exit Sub

        '   get the market entry filter data:
        Dim oMarketInd As New CMarketIndicator
        ' fClose is passed as both array arguments and is assigned nowhere else in this method, so
        ' the close series used below comes through this call; a False result ends the method
        ' before any signal or plot.
        If Not oMarketInd.GetEntryFilterData(oDP, oIndicators, _
                        fClose, fClose, _
                        bEntryAllowed) Then _
            Exit Sub
        oMarketInd = Nothing

        '   create the indicator storage:
        ReDim fSMA(nEndRec)
        ' Each array spans indices 0 to nEndRec, so values can be indexed directly by record
        ' number.
        ReDim fTopLine(nEndRec)
        ReDim fBottomLine(nEndRec)
        ReDim fStdDev(nEndRec)
        ReDim fScaleMin(nEndRec)
        ReDim fScaleMax(nEndRec)

        '...get the fSMA indicator values:
        If Not oIndicators.indSimpleMovAvg( _
                                nStartRec, nEndRec + 1, fClose, _
                                nPeriods, fSMA) Then _
            Exit Sub

        ' This only sets the earliest tested record; the deviation, like the average, is computed
        ' over nPeriods.
        Const nStdDevPeriod As Integer = 28

        '...get the StdDev indicator values:
        If Not oIndicators.indStdDev( _
                                nStartRec, nEndRec + 1, fClose, _
                                nPeriods, fStdDev) Then _
            Exit Sub

        '...sliding window analysis:
        For lRecNum = Math.Max(nStartRec, Math.Max(nStdDevPeriod, nPeriods)) To nEndRec
            '...calculate the band:
            fTopLine(lRecNum) = fSMA(lRecNum) + fStdDev(lRecNum) * fBandwidth
            ' Example: SMA 50, deviation 2 and bandwidth 1.5 give a top line of 53 and a bottom
            ' line of 47. Records before the first tested one keep 0 in both lines, yet they are
            ' still plotted from nStartRec.
            fBottomLine(lRecNum) = fSMA(lRecNum) - fStdDev(lRecNum) * fBandwidth

            '...test for signals:
            If fClose(lRecNum - 1) > fTopLine(lRecNum) And _
                    fClose(lRecNum) < fClose(lRecNum - 1) Then
                '...close turns down from above the top band - bearish
                oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsShort, lRecNum)
                ' Runs on both paths, including CreateSignals where nothing is drawn, and marks
                ' the signal at the current close in the price zone. Example: a top line of 53, a
                ' previous close of 54 and a current close of 53.5 give a short; a previous close
                ' of 53 is not above the band and gives none.
                oSignals.AddSignalToPlot( _
                    ZenveLor.enuSignals.enuSignalsShort, _
                    lRecNum, _
                    fClose(lRecNum), _
                    ZenveLor.enuPCDChartZone.enuChartZonePricePlot)
            ElseIf fClose(lRecNum - 1) < fBottomLine(lRecNum) And _
                    fClose(lRecNum) > fClose(lRecNum - 1) Then
                '...close turns up from below the bottom band - bullish
                oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, lRecNum)
                ' Mirror of the short case: with a bottom line of 47, a previous close of 46 and a
                ' current close of 46.5 give a long; when neither test passes the record gets no
                ' signal.
                oSignals.AddSignalToPlot( _
                    ZenveLor.enuSignals.enuSignalsLong, _
                    lRecNum, _
                    fClose(lRecNum), _
                    ZenveLor.enuPCDChartZone.enuChartZonePricePlot)
            Else
                '...no signal
            End If
        Next lRecNum

        ' Drawing happens only on the CreatePlot path and covers nStartRec to nEndRec, which
        ' includes the records before the first tested one.
        If bPlot Then
            '   initlz. scale arrays:
            For lRecNum = nStartRec To nEndRec
                ' Every series below, and the signal plot, is passed these same per-record limits
                ' of 0 and 100.
                fScaleMin(lRecNum) = 0.0#
                fScaleMax(lRecNum) = 100.0#
            Next lRecNum

            '...initialize the full scale array:
            oPlot.PlotFullScaleAuto(fScaleMin, fScaleMax)

            '...plot the close values:
            oPlot.PlotFullIndicator( _
                    nStartRec, nEndRec, _
                    fClose, _
                    ArrLineColor(0), ArrLineStyle(0), _
                    ArrLineWidth(0), _
                    fScaleMin, fScaleMax)

            '...plot the top band:
            oPlot.PlotFullIndicator( _
                    nStartRec, nEndRec, _
                    fTopLine, _
                    ArrLineColor(2), ArrLineStyle(2), _
                    ArrLineWidth(2), _
                    fScaleMin, fScaleMax)

            '...plot the bottom band:
            oPlot.PlotFullIndicator( _
                    nStartRec, nEndRec, _
                    fBottomLine, _
                    ArrLineColor(3), ArrLineStyle(3), _
                    ArrLineWidth(3), _
                    fScaleMin, fScaleMax)

            '...plot the SMA:
            oPlot.PlotFullIndicator( _
                    nStartRec, nEndRec, _
                    fSMA, _
                    ArrLineColor(1), ArrLineStyle(1), _
                    ArrLineWidth(1), _
                    fScaleMin, fScaleMax)

            '...plot everything:
            oPlot.PlotFullSignals(oSignals, fScaleMin, fScaleMax)
        End If

    End Sub

End Class
