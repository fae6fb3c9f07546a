' Adds a signal when the MACD of the close crosses its own exponential moving average. RunSignals
' computes the MACD and its average, then walks the bars after the warmup. It compares each bar
' with the last bar where the two lines differed. In plot mode it then draws a scale, both lines
' and the signals against shared bounds. CreateSignals runs on a range the caller gives;
' CreatePlot runs on every record.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CSystemMACM : Inherits CSystemBase
    Public Sub New()
        InitializeDescription("MACD Moving Average Crossover", "MACM", "Long when the MACD crosses above its moving average, short when it crosses below.")
        InitializeSystem(enuSystemClass.enuSystemClassMovingAverage)
        ' Unlike the MACD divergence system, index 0 here is the average period of the MACD, and
        ' indexes 1 and 2 are its short and long periods; RunSignals reads them in that order.
        InitializeParameters(3, New String() {"MACD MA Periods", "Short Periods", "Long Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {9, 12, 26})
        InitializeDisplaySettings(2, New String() {"MACD", "MACD MA"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' The warmup is the largest of all three periods; with the defaults of 9, 12 and 26 it
            ' is 26.
            Return (CInt(Math.Max(Math.Max(afMaxParm(0), _
                        afMaxParm(1)), _
                        afMaxParm(2))))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' The Catch only runs when FilterNativeException returns True; any other exception
            ' propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                            ByVal oDP As CNSDPBase, _
                                            ByVal oSignals As CSignalsBase, _
                                            ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeStack As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, _
                        oDP, oSignals, oIndicators, _
                        Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Try
            RunSignals(0, oDP.NumRec - 1, _
                        oDP, oSignals, oIndicators, _
                        oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase, _
                            ByVal bPlot As Boolean)
        Dim afMACD() As Single = Nothing
        Dim afMACDMA() As Single = Nothing

        Dim afSignal() As Single = New Single(2) {}
        Dim asDesc() As String = New String(2) {}
        Dim nShortPeriods As Integer = CInt(mafParamValue(1))
        Dim nLongPeriods As Integer = CInt(mafParamValue(2))
        Dim nMACDMAPeriods As Integer = CInt(mafParamValue(0))
        Dim nDataLength As Integer, nIndex As Integer
        Dim afpivothigh() As Single, afpivotlow() As Single
        ' Until plotting, fLow and fHigh hold the MACD and its average from the last bar where
        ' they differed; both start at 0.
        Dim fHigh As Single, fLow As Single

        nDataLength = (lEndRec - lStartRec) + 1

        ' Exits on an empty or reversed range, a negative index, or an average period below 1.
        If (nDataLength <= 0) Or (nMACDMAPeriods < 1) Then
            Exit Sub
        ElseIf lEndRec < 0 Then
            Exit Sub
        ElseIf lStartRec < 0 Then
            Exit Sub
        ElseIf lStartRec > lEndRec Then
            Exit Sub
        End If

        '/////////////////////////////////////////////////////////////////////////////////////////////////////////////
        ' calculate the MACD & MovAvg first

        If oIndicators.indMACD(lStartRec, nDataLength, oDP.ArrClose(), nShortPeriods, nLongPeriods, afMACD) = False Then Exit Sub

        ' The average is taken over the MACD array itself, so it uses the same record indexing.
        If oIndicators.indExpMovAvg(lStartRec, nDataLength, afMACD, nMACDMAPeriods, afMACDMA) = False Then Exit Sub

        '////////////////////////////////////////////////////////////////////////////////////////////////////////////////
        ' a signal is generated when MACD crosses over its MA

        For nIndex = lStartRec + WarmupPeriod(mafParamValue) To lEndRec
            ' The loop starts WarmupPeriod bars in, computed from the current parameter values
            ' rather than maxima. Each branch needs the current bar on one side and the remembered
            ' pair on the other. On the first bar both remembered values are 0, so neither branch
            ' can fire there.
            If (afMACD(nIndex) > afMACDMA(nIndex)) AndAlso _
                    (fLow < fHigh) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nIndex, _
                                    afMACD(nIndex), enuPCDChartZone.enuChartZoneSystemPlot)
            ElseIf (afMACD(nIndex) < afMACDMA(nIndex)) AndAlso _
                    (fLow > fHigh) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nIndex, _
                                    afMACD(nIndex), enuPCDChartZone.enuChartZoneSystemPlot)
            End If

            ' remember the last values where MACD and its MA differ
            If afMACD(nIndex) <> afMACDMA(nIndex) Then
                ' Bars where the lines are equal leave the pair unchanged. Worked case: MACD minus
                ' average of -0.2, 0 and +0.1 on three bars keeps the -0.2 pair through the middle
                ' bar, so the third bar still adds a long signal.
                fLow = afMACD(nIndex)
                fHigh = afMACDMA(nIndex)
            End If
        Next nIndex

        If bPlot = True Then
            nIndex = GetStartIndex(afMACD)
            ' Plotting is skipped entirely when the MACD's first plotted entry is still
            ' Single.MinValue.
            If afMACD(nIndex) <> Single.MinValue Then
                ' fLow and fHigh are reused here as the MACD's scale minimum and maximum; the
                ' crossing loop has already finished with them.
                fLow = oIndicators.indMin(lStartRec + nIndex, nDataLength - nIndex, afMACD)
                ' The arrays from indMinArray and indMaxArray over the MACD and its average are
                ' the bounds for the scale, both lines and the signals, so all of them share one
                ' vertical mapping.
                afpivotlow = oIndicators.indMinArray(lStartRec, nDataLength, afMACD, afMACDMA)
                afpivothigh = oIndicators.indMaxArray(lStartRec, nDataLength, afMACD, afMACDMA)
                fHigh = oIndicators.indMax(lStartRec, nDataLength, afMACD)

                ' asDesc is never filled, so the two ticks get no label text.
                afSignal(0) = fLow : afSignal(1) = fHigh
                oPlot.PlotFullScaleCustom(2, _
                                            afSignal, asDesc, _
                                            afpivotlow, afpivothigh, True, _
                                            oPlot.Palette(enuPCDPalette.enuPalScale))

                oPlot.PlotFullIndicator(lStartRec + nIndex, _
                                        lEndRec, _
                                        afMACD, _
                                        manLineColor(0), manLineStyle(0), manLineWidth(0), _
                                        afpivotlow, afpivothigh)

                ' The average line starts at its own GetStartIndex offset, which can differ from
                ' the MACD's.
                nIndex = GetStartIndex(afMACDMA)
                oPlot.PlotFullIndicator(lStartRec + nIndex, _
                                        lEndRec, _
                                        afMACDMA, _
                                        manLineColor(1), manLineStyle(1), manLineWidth(1), _
                                        afpivotlow, afpivothigh)

                ' CType throws if oSignals is not a CSignalsExBase; the exception then reaches the
                ' Catch filter in CreatePlot.
                oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), afpivotlow, afpivothigh)
            End If
        End If
    End Sub
End Class
