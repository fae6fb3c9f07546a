' Calculate calls the library's Aroon routine on the close, with Periods rounded by CInt. It keeps
' only the oscillator output and discards up and down. It returns False with no library call when
' there are no bars. Plot draws the oscillator on a fixed -100, 0, 100 scale, and
' GetEntryFilterData gives the same array to both the long and short sides. If
' FilterNativeException accepts an exception, it is logged and the method returns with no result.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The Aroon oscillator (Aroon up less Aroon down) of the close in the indicator's own pane; the
''' script language's AROSC names it. Entry filters get the one series for both sides.
''' </summary>
Public NotInheritable Class CAroonOscillator
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Aroon Oscillator", "AROSC", "Aroon up less Aroon down, from -100 to 100.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {25})
        InitializeDisplaySettings(1, New String() {"Aroon Oscillator"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' Periods below one are rejected. A value of 1.5 passes, and CInt in Calculate rounds it
        ' to 2.
        If mafParamValue(0) < 1 Then
            sErrorDescription = "Periods cannot be less than one (1)."
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sSource As String = String.Empty
        Try
            Dim afOsc() As Single = Nothing
            If Calculate(oDP, oIndicators, afOsc) Then
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afOsc, manLineColor(0), manLineStyle(0), manLineWidth(0), afOsc, afOsc)
                ' The marks are fixed at -100, 0 and 100 instead of following the data, and afOsc
                ' alone is passed for the range.
                oPlot.PlotFullScaleCustom(3, New Single() {-100, 0, 100}, New String() {"-100", "0", "100"}, afOsc, afOsc, False, oPlot.Palette(enuPCDPalette.enuPalScale))
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sSource As String = String.Empty
        Try
            GetEntryFilterData = Calculate(oDP, oIndicators, afLongIndicator)
            ' Both sides reference one array, which bSeperateArrays = False reports.
            afShortIndicator = afLongIndicator
            bSeperateArrays = False
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    Private Function Calculate(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afOsc() As Single) As Boolean
        ' Aroon up and down are passed in but never read after the call.
        Dim afUp() As Single = Nothing, afDown() As Single = Nothing
        If oDP.NumRec <= 0 Then Return False
        Return oIndicators.indAroonOscillator(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), afUp, afDown, afOsc)
    End Function

End Class
