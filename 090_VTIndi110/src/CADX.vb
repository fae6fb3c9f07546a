' Calculate is the only route to the library's ADX routine. It rejects an empty data set, then
' passes high, low and close along with the Periods value rounded by CInt. Plot draws the ADX and
' ADXR lines against bounds they share, while GetEntryFilterData hands back only the ADX. If
' FilterNativeException accepts an exception, either public method logs it and returns with no
' result; any other exception reaches the caller.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Wilder's average directional index with its rating (ADXR) in the indicator's own pane; the
''' script language's ADX and ADX_R name it. Entry filters get the ADX for both sides.
''' </summary>
Public NotInheritable Class CADX
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Average Directional Index", "ADX", "Wilder's average directional index, the smoothed spread of +DI and -DI, with its rating ADXR.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {14})
        InitializeDisplaySettings(2, New String() {"ADX", "ADXR"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' The raw Single is checked before rounding. So 1.9 is rejected, while 2.5 passes and CInt
        ' in Calculate turns it into 2, because CInt rounds halves to even.
        If mafParamValue(0) < 2 Then
            sErrorDescription = "Periods cannot be less than two (2)."
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sSource As String = String.Empty
        Try
            Dim afADX() As Single = Nothing, afADXR() As Single = Nothing
            If Calculate(oDP, oIndicators, afADX, afADXR) Then
                ' Both bound arrays are built from the ADX and the ADXR together, then passed to
                ' both plot calls and to the scale, so the two lines share one vertical range.
                Dim afMin() As Single = oIndicators.indMinArray(0, oDP.NumRec, afADX, afADXR)
                Dim afMax() As Single = oIndicators.indMaxArray(0, oDP.NumRec, afADX, afADXR)
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afADX, manLineColor(0), manLineStyle(0), manLineWidth(0), afMin, afMax)
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afADXR, manLineColor(1), manLineStyle(1), manLineWidth(1), afMin, afMax)
                oPlot.PlotFullScaleAuto(afMin, afMax)
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sSource As String = String.Empty
        Try
            Dim afADXR() As Single = Nothing
            ' The ADXR is computed but discarded, and only the ADX goes to the filter.
            GetEntryFilterData = Calculate(oDP, oIndicators, afLongIndicator, afADXR)
            ' Arrays are references, so both sides now point to the same array, and
            ' bSeperateArrays = False says so.
            afShortIndicator = afLongIndicator
            bSeperateArrays = False
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    Private Function Calculate(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afADX() As Single, ByRef afADXR() As Single) As Boolean
        Dim afPlusDI() As Single = Nothing, afMinusDI() As Single = Nothing
        ' Returns False before calling the library when there are no bars, so Plot draws nothing
        ' for an empty data set.
        If oDP.NumRec <= 0 Then Return False
        ' afPlusDI and afMinusDI are passed in but never read after the call.
        Return oIndicators.indADX(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, CInt(mafParamValue(0)), afADX, afADXR, afPlusDI, afMinusDI)
    End Function

End Class
