' Produces Ichimoku signals from an ATR band around leading span B rather than span A. Longs are
' sought only while span B is above span A, and shorts only while span B is below it. Both public
' entry points route into RunSignals. RunSignals configures a CIchiCloud from the first four
' parameters, loads both spans, builds the two bands and two distance series, optionally draws
' four lines, runs a highest-high lookback on each distance series, and then scans the requested
' records for breakout and pullback entries.
Option Strict On
Option Explicit On

Imports ZenveLor

Public Class CSystemRedCouldBounce
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Ichimoku Red Cloud Bounce", "IchiRedCloudBounce", "Signals when the close breaks through, or pulls back to and closes outside, the bands an ATR multiple around leading span B.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' Indices 0 to 3 configure the cloud, 4 multiplies the ATR and 5 sets the lookback length;
        ' RunSignals and WarmupPeriod rely on this order.
        InitializeParameters(6, New String() {"Conversion Periods", "Base Periods", "Span B Periods", "Lead Shift", "ATR Multiple", "Lookback"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {9, 26, 52, 26, 1, 10})
        ' Slots 0 to 3 are the span A, span B, upper band and lower band lines drawn in
        ' RunSignals.
        InitializeDisplaySettings(4, New String() {"Span A", "Span B", "Upper Band", "Lower Band"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeError As String = String.Empty

        Try
            ' Only bar-count parameters are compared, so the float ATR multiple is skipped; the
            ' defaults give a warmup of 52.
            WarmupPeriod = Math.Max(CInt(Me.ParameterValue(5)), _
                           Math.Max(CInt(Me.ParameterValue(0)), _
                           Math.Max(CInt(Me.ParameterValue(1)), _
                           Math.Max(CInt(Me.ParameterValue(2)), CInt(Me.ParameterValue(3))))))
        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            ' Reached only when the native-exception filter accepts the exception, in which case
            ' the function returns 0.
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(lStartRec As Integer, lEndRec As Integer, oDP As CNSDPBase, oSignals As CSignalsBase, oIndicators As CIndicatorLibBase)
        Dim sNativeError As String = String.Empty

        Try
            ' Signal-only pass: no plot object, and lines are not drawn.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(oDP As CNSDPBase, oSignals As CSignalsBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotBase)
        Dim sNativeError As String = String.Empty

        Try
            ' The plot pass covers every record and adds signals across that whole range as well.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' oPlot is touched only when bPlot is True, so it may be Nothing otherwise.
    ''' </summary>
    Private Sub RunSignals( _
                                lStartRec As Integer, _
                                lEndRec As Integer, _
                                oDP As CNSDPBase, _
                                oSignals As IOTSignals, _
                                oIndicators As CIndicatorLibBase, _
                                oPlot As IOTSystemPlot, _
                                bPlot As Boolean _
                                  )
        Dim fClose() As Single
        Dim fHigh() As Single
        Dim fKijunLLx() As Single
        Dim fKijunLL() As Single
        Dim fLow() As Single
        Dim fSSBLL() As Single
        Dim fKijunHHx() As Single
        Dim fKijunHH() As Single
        Dim fSSA() As Single
        Dim fSSB() As Single
        Dim fSSAHH() As Single
        Dim bLLHH As Boolean
        Dim fATR As Single
        Dim i As Integer
        Dim oCloud As New CIchiCloud

        ' A reversed range, or one ending before record 0, yields nothing.
        If lStartRec > lEndRec Then
            Exit Sub
        End If

        If lEndRec < 0 Then Exit Sub

        ' CInt rounds each parameter to the nearest integer, with halves going to the even
        ' neighbour; the ATR multiple and the lookback are not passed to the cloud.
        DirectCast(oCloud, CPlottableBase).ParameterValue(0) = CInt(Me.ParameterValue(0))
        DirectCast(oCloud, CPlottableBase).ParameterValue(1) = CInt(Me.ParameterValue(1))
        DirectCast(oCloud, CPlottableBase).ParameterValue(2) = CInt(Me.ParameterValue(2))
        DirectCast(oCloud, CPlottableBase).ParameterValue(3) = CInt(Me.ParameterValue(3))

        ' Every array covers all records, so an array index is the record number.
        ReDim fSSA(oDP.NumRec - 1)
        ReDim fSSB(oDP.NumRec - 1)
        ReDim fKijunLL(oDP.NumRec - 1)
        ReDim fKijunHH(oDP.NumRec - 1)
        ReDim fKijunLLx(oDP.NumRec - 1)
        ReDim fKijunHHx(oDP.NumRec - 1)
        ReDim fSSAHH(oDP.NumRec - 1)
        ReDim fSSBLL(oDP.NumRec - 1)

        'Get the data needed by the system
        If Not oCloud.GetEntryFilterData(oDP, oIndicators, fSSA, fSSB, bLLHH) Then
            ' Without spans from the cloud, no bands or signals are produced.
            Exit Sub
        End If

        fClose = oDP.ArrClose()
        fLow = oDP.ArrLow()
        fHigh = oDP.ArrHigh()

        ' Here fSSAHH and fSSBLL hold span B plus and minus the band width. For example, SSB 50,
        ' ATR 4 and multiple 0.5 give fATR 2, an upper band of 52 and a lower band of 48. The loop
        ' starts at 0 so that earlier records are filled for the lookback and the i - 1 checks.
        For i = 0 To lEndRec
            fATR = oDP.ATR(i) * Me.ParameterValue(4)

            ' long
            fSSAHH(i) = fSSB(i) + fATR

            ' short
            fSSBLL(i) = fSSB(i) - fATR

            ' Optimization Only
            fKijunLL(i) = fLow(i) - fSSAHH(i)
            ' fKijunLL is positive when the low clears the upper band (a low of 53 gives 1), and
            ' fKijunHH is positive when the high is under the lower band (a high of 45 gives 3).
            fKijunHH(i) = fSSBLL(i) - fHigh(i)
        Next

        If bPlot = True Then
            ' Drawing happens before the lookbacks, so the lines show even if a lookback fails.
            Call oPlot.PlotPriceIndicator(lStartRec, lEndRec, fSSA, ManLineColor(0), ManLineStyle(0), ManLineWidth(0))
            Call oPlot.PlotPriceIndicator(lStartRec, lEndRec, fSSB, ManLineColor(1), ManLineStyle(1), ManLineWidth(1))
            Call oPlot.PlotPriceIndicator(lStartRec, lEndRec, fSSAHH, ManLineColor(2), ManLineStyle(2), ManLineWidth(2))
            Call oPlot.PlotPriceIndicator(lStartRec, lEndRec, fSSBLL, ManLineColor(3), ManLineStyle(3), ManLineWidth(3))
        End If

        ' Optimization Only
        If oIndicators.indHighestHigh(0, oDP.NumRec, fKijunLL, CInt(Me.ParameterValue(5)), fKijunLLx) = False Then
            ' Either lookback failing ends the run with no signals.
            Exit Sub
        End If

        If oIndicators.indHighestHigh(0, oDP.NumRec, fKijunHH, CInt(Me.ParameterValue(5)), fKijunHHx) = False Then
            Exit Sub
        End If

        ' Starts at 1 at the earliest, since each rule reads record i - 1.
        For i = Math.Max(1, lStartRec) To lEndRec
            ' The current record's width is also applied to the prior span B value in the
            ' prior-bar tests.
            fATR = oDP.ATR(i) * Me.ParameterValue(4)

            ' Equal spans match neither branch, so no signal is added.
            If fSSA(i) < fSSB(i) Then       ' SSA below SSB
                ' A trend long needs a positive lookback value, the prior close at or under prior
                ' span B plus the width, and this close above the upper band. Otherwise, a
                ' pullback long needs the prior low above that level, this low reaching the band
                ' and this close above it; for example, a prior low of 53 over 52, a low of 51.5
                ' under 52.2 and a close of 53.
                If fKijunLLx(i) > 0 AndAlso fClose(i - 1) <= fSSB(i - 1) + fATR AndAlso fClose(i) > fSSAHH(i) Then
                    'Uptrend
                    Call oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, fSSB(i), enuPCDChartZone.enuChartZonePricePlot)
                ElseIf fLow(i - 1) > fSSB(i - 1) + fATR AndAlso fLow(i) <= fSSAHH(i) AndAlso fClose(i) > fSSAHH(i) Then
                    'Pullback
                    Call oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, fSSB(i), enuPCDChartZone.enuChartZonePricePlot)
                Else
                    Continue For
                End If
            ElseIf fSSA(i) > fSSB(i) Then   ' SSB below SSA
                ' Trend sell mirrors the buy: the prior close at or above SSB less the band and this
                ' close below the lower band.
                If fKijunHHx(i) > 0 AndAlso fClose(i - 1) >= fSSB(i - 1) - fATR AndAlso fClose(i) < fSSBLL(i) Then
                    'Downtrend
                    Call oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, fSSA(i), enuPCDChartZone.enuChartZonePricePlot)
                ElseIf fHigh(i - 1) < fSSB(i - 1) - fATR AndAlso fHigh(i) >= fSSBLL(i) AndAlso fClose(i) < fSSBLL(i) Then
                    'Pullback
                    Call oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, fSSA(i), enuPCDChartZone.enuChartZonePricePlot)
                Else
                    ' Reached when neither sell holds. A pullback sell needs the prior high under
                    ' prior span B less the width, this high reaching the lower band and this
                    ' close under it.
                    Continue For
                End If
            End If
        Next
    End Sub
End Class
