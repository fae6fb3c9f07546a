' Plot and GetEntryFilterData each call the library's Aroon routine on the close, with Periods
' rounded by CInt. The routine takes output arrays for Aroon up, Aroon down and the oscillator,
' but the oscillator output is never used here. Both methods skip the call when there are no bars.
' Plot draws up and down on a fixed 0, 50, 100 scale, and entry filters get the two lines as
' separate arrays.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Aroon up and down of the close in the indicator's own pane, on a 0 to 100 scale; the script
''' language's AR_UP and AR_DOWN name it. Entry filters get Aroon up for longs and Aroon down for
''' shorts.
''' </summary>
Public NotInheritable Class CAroon
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Aroon", "AR", "How recently the close made its highest (Aroon up) and lowest (Aroon down) value of the periods, from 0 to 100.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {25})
        InitializeDisplaySettings(2, New String() {"Aroon Up", "Aroon Down"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' A Periods value of 0.5 fails this check, while 1.5 passes and CInt gives 2.
        If mafParamValue(0) < 1 Then
            sErrorDescription = "Periods cannot be less than one (1)."
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sSource As String = String.Empty
        Try
            Dim afUp() As Single = Nothing, afDown() As Single = Nothing, afOsc() As Single = Nothing
            ' AndAlso skips the library call when there are no bars, so nothing is plotted for an
            ' empty data set.
            If oDP.NumRec > 0 AndAlso oIndicators.indAroonOscillator(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), afUp, afDown, afOsc) Then
                ' Both lines get afDown and afUp in the two bound positions, so they share one
                ' vertical range.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afUp, manLineColor(0), manLineStyle(0), manLineWidth(0), afDown, afUp)
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afDown, manLineColor(1), manLineStyle(1), manLineWidth(1), afDown, afUp)
                ' The scale marks are fixed at 0, 50 and 100 rather than taken from the data.
                oPlot.PlotFullScaleCustom(3, New Single() {0, 50, 100}, New String() {"0", "50", "100"}, afDown, afUp, False, oPlot.Palette(enuPCDPalette.enuPalScale))
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sSource As String = String.Empty
        Try
            Dim afOsc() As Single = Nothing
            ' This is set before the empty check, so it is True even when the function returns
            ' False.
            bSeperateArrays = True
            If oDP.NumRec <= 0 Then Return False
            ' Aroon up goes to the long side and Aroon down to the short side, each in its own
            ' array.
            Return oIndicators.indAroonOscillator(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), afLongIndicator, afShortIndicator, afOsc)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

End Class
