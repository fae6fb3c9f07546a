' Exposes CAdaptiveIndicatorLib.indAdaptCCI as a one-line oscillator and as an entry filter. Plot
' gets its series by calling GetEntryFilterData, so the chart and the filter share one calculation
' path. ValidParameters applies the same two period limits as the other adaptive indicators here.
Option Explicit On
Imports ZenveLor

''' <summary>
''' Adaptive CCI (CAdaptiveIndicatorLib.indAdaptCCI, as the adaptive CCI systems use it), drawn with
''' levels at -100, 0 and +100. The CCI is both entry filter outputs.
''' </summary>
Public NotInheritable Class CAdaptCCI
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Adaptive CCI", "ACCI", "CCI of the typical price whose period follows the dominant cycle, between the minimum and maximum periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 30})
        InitializeDisplaySettings(1, New String() {"Adaptive CCI"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        If mafParamValue(0) < 2 Then
            sErrorDescription = "Min Periods cannot be less than two (2)."
            Return False
        End If
        ' With the defaults of 10 and 30 both checks pass. Min 1 fails the first check, and Max
        ' equal to Min fails this one.
        If mafParamValue(1) <= mafParamValue(0) Then
            sErrorDescription = "Max Periods must be greater than Min Periods."
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        Dim sRuntimeErr As String = String.Empty
        Try
            Dim afCCI() As Single = Nothing, afShort() As Single = Nothing

            ' The literal False goes to a ByRef parameter, so VB passes a temporary and the flag
            ' written back is discarded. If the call fails, or its own handler logged a fault and
            ' returned False, nothing is drawn.
            If Not GetEntryFilterData(oDP, oIndicators, afCCI, afShort, False) Then Exit Sub
            ' The CCI is passed as its own lower and upper bound arrays, so the bounds follow the
            ' data rather than the fixed 0 to 100 bounds CAdaptADX uses.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afCCI, manLineColor(0), manLineStyle(0), manLineWidth(0), afCCI, afCCI)
            ' The count of 3 matches the three levels and the three labels. The CCI again supplies
            ' the range arrays, so the levels are placed on the same data-driven scale.
            oPlot.PlotFullScaleCustom(3, New Single() {-100, 0, 100}, New String() {"-100", "0", "100"}, afCCI, afCCI, True, oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sRuntimeErr As String = String.Empty
        Try
            ' False marks one shared series for longs and shorts.
            bSeperateArrays = False
            If Not New CAdaptiveIndicatorLib().indAdaptCCI(0, oDP.NumRec, CInt(mafParamValue(0)), CInt(mafParamValue(1)), oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, afLongIndicator) Then Return False
            ' Both ByRef outputs now reference one array.
            afShortIndicator = afLongIndicator
            Return True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)
            ' After logging, the function ends without a Return and so yields False, which also
            ' stops Plot.
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)
        End Try
    End Function

End Class
