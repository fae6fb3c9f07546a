' Computes and plots a GMMA-style oscillator: at each bar, the sum of six short exponential moving
' averages of the close (3, 5, 8, 10, 12, 15 periods) minus the sum of six long ones (30, 35, 40,
' 45, 50, 60 periods). The shared indGMMAOscillator does this arithmetic. Plot smooths its result
' with an EMA over the configured period to form a signal line and draws both lines.
' GetEntryFilterData hands the raw oscillator to the host as one array used for both long and
' short filtering. Both callers log exceptions through modOTError instead of rethrowing them.
Imports ZenveLor

Public Class CGMMAOscilattor : Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("GMMA Oscillator", "GMMAOsc", "Sum of the six short-term EMAs less the sum of the six long-term EMAs, with an EMA signal line.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' The single parameter, read as mafParamValue(0), is the signal EMA period with a default
        ' of 28; Plot uses it both as the minimum record count and as the EMA length.
        InitializeParameters(1, New String() {"Signal Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {28})
        ' Display slot 0 styles the oscillator line and slot 1 the signal line, matching the
        ' manLineColor/manLineStyle indexes used in Plot.
        InitializeDisplaySettings(2, New String() {"Oscillator", "Signal"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
      Dim sExceptionInfo As String = ""
      Try

        Dim afGMMAOsc() As Single
        Dim afExpMovAvg() As Single

        If oDP.NumRec <= 0 Then Exit Sub
        ' With fewer bars than the signal period nothing is drawn, and the oscillator leaves its
        ' first 60 bars at zero in any case.
        If (oDP.NumRec < mafParamValue(0)) Then Exit Sub

        With oDP

            If (indGMMAOscillator(oIndicators, 0, .NumRec, .ArrClose, afGMMAOsc)) Then
                If oIndicators.indExpMovAvg(0, .NumRec, afGMMAOsc, mafParamValue(0), afExpMovAvg) Then
                    ' Both lines are plotted against the oscillator array, and the scale is taken
                    ' from it, so the signal shares the oscillator's vertical range.
                    Call oPlot.PlotFullIndicator(0, .NumRec - 1, afGMMAOsc, manLineColor(0), manLineStyle(0), manLineWidth(0), afGMMAOsc, afGMMAOsc)
                    Call oPlot.PlotFullIndicator(0, .NumRec - 1, afExpMovAvg, manLineColor(1), manLineStyle(1), manLineWidth(1), afGMMAOsc, afGMMAOsc)

                    Call oPlot.PlotFullScaleAuto(afGMMAOsc, afGMMAOsc)
                End If
            End If

        End With
        Exit Sub
        Catch exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo))
            Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sExceptionInfo, False)
    End Try
    End Sub

    Public Overrides Function GetEntryFilterData( _
                        ByVal oDP As CNSDPBase, _
                        ByVal oIndicators As CIndicatorLibBase, _
                        ByRef afLongIndicator() As Single, _
                        ByRef afShortIndicator() As Single, _
                        ByRef bSeperateArrays As Boolean _
                    ) As Boolean
  Dim sExceptionInfo As String = ""
  Try
    If (oDP.NumRec <= 0) Then
      GetEntryFilterData = False
      Exit Function
    End If
    
    ' On failure afShortIndicator is left as passed and the function returns False; on success the
    ' same array serves both sides, hence bSeperateArrays is False.
    GetEntryFilterData = indGMMAOscillator(oIndicators, 0, oDP.NumRec, oDP.ArrClose, afLongIndicator)
    If GetEntryFilterData Then afShortIndicator = afLongIndicator
    bSeperateArrays = False
    Exit Function
  Catch exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo))
      Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sExceptionInfo, False)
  End Try
End Function

    Friend Shared Function indGMMAOscillator( _
      ByVal oIndicators As CIndicatorLibBase, _
      ByVal lStartRec As Integer, _
      ByVal lNumRec As Integer, _
      ByRef afClose() As Single, _
      ByRef afGMMAOsc() As Single _
    ) As Boolean
        Dim lIndex As Integer
        Dim fAvgShort As Single
        Dim fAvgLong As Single
        Dim f3() As Single
        Dim f5() As Single
        Dim f8() As Single
        Dim f10() As Single
        Dim f12() As Single
        Dim f15() As Single
        Dim f30() As Single
        Dim f35() As Single
        Dim f40() As Single
        Dim f45() As Single
        Dim f50() As Single
        Dim f60() As Single

        ' The requested window must lie inside afClose; any failed check returns the default False
        ' without touching afGMMAOsc.
        If (lStartRec < 0 Or lNumRec <= 0) Then Exit Function
        If (lStartRec + lNumRec - 1 < 0) Then Exit Function
        If (lStartRec + lNumRec - 1 > UBound(afClose)) Then Exit Function

        ' The output covers indices 0 through the last requested record, and entries before
        ' lStartRec + 60 are never written, so they stay zero.
        ReDim afGMMAOsc(0 To (lStartRec + lNumRec - 1))

        ' Each EMA covers the same window, and the first one that fails aborts with False, leaving
        ' afGMMAOsc zero-filled.
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 60, f60)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 3, f3)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 5, f5)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 8, f8)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 10, f10)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 12, f12)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 15, f15)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 30, f30)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 35, f35)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 40, f40)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 45, f45)) Then
            Exit Function
        End If
        If Not (oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 50, f50)) Then
            Exit Function
        End If

        ' Starting 60 bars in gives the slowest EMA time to settle. With lStartRec 0 and lNumRec
        ' 100, indices 60 to 99 are filled and 0 to 59 stay zero. With 60 or fewer records the
        ' loop is empty, yet the result is still True.
        For lIndex = (lStartRec + 60) To (lStartRec + lNumRec - 1)
            ' Despite the names these are sums, not averages. Short EMAs all at 10.5 and long ones
            ' all at 10 give 63 - 60 = 3.
            fAvgShort = (f3(lIndex) + f5(lIndex) + f8(lIndex) + f10(lIndex) + f12(lIndex) + f15(lIndex))
            fAvgLong = (f30(lIndex) + f35(lIndex) + f40(lIndex) + f45(lIndex) + f50(lIndex) + f60(lIndex))
            afGMMAOsc(lIndex) = (fAvgShort - fAvgLong)
        Next lIndex

        indGMMAOscillator = True

    End Function
End Class
