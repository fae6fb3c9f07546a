' Computes the GMMA separation from a short and a long EMA of the close, then smooths it with a
' third EMA into the signal line. GetEntryFilterData does all the arithmetic. Plot calls it, draws
' both lines against the separation array, and lays an automatic scale over that same array. The
' period parameters go through CInt at each use, so a fractional setting rounds to the nearest
' whole number, with halves going to even.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' GMMA separation: the percentage difference between the short-term and the long-term traders'
''' averages, 100 * (EMA(Short) - EMA(Long)) / EMA(Long), with an EMA signal line.
''' </summary>
Public Class CGASepInd
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("GA Separation", "GASep", "Percentage difference between the short-term and the long-term EMA of the close, with an EMA signal line.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' With the defaults of 15, 30 and 10, the separation starts at record 29 and the signal is
        ' a 10-period EMA of it.
        InitializeParameters(3, New String() {"Short Periods", "Long Periods", "Signal Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {15, 30, 10})
        InitializeDisplaySettings(2, New String() {"Separation", "Signal"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' Only values under 1 are refused, so 1.5 passes and CInt later turns it into 2.
        If ParameterValue(0) < 1 OrElse ParameterValue(1) < 1 OrElse ParameterValue(2) < 1 Then
            sErrorDescription = "Periods cannot be less than one."
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sHeader = "CGASepInd.Plot" : Dim sNativeErrInfo As String = String.Empty
        Try
            Dim afSep() As Single = Nothing, afSignal() As Single = Nothing
            ' The literal False is passed ByRef as a temporary, so the flag the function sets is
            ' dropped here. A False return leaves the pane without lines.
            If Not GetEntryFilterData(oDP, oIndicators, afSep, afSignal, False) Then Exit Sub
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afSep, manLineColor(0), manLineStyle(0), manLineWidth(0), afSep, afSep)
            ' The signal line is given afSep, not afSignal, as its last two arguments. So both
            ' lines share the separation's arrays, the same ones PlotFullScaleAuto takes below.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afSignal, manLineColor(1), manLineStyle(1), manLineWidth(1), afSep, afSep)
            oPlot.PlotFullScaleAuto(afSep, afSep)

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Sub

    ''' <summary>
    ''' The long output is the separation and the short output its signal line. For example, EMAs
    ''' of 102 and 100 give 2. Bars before the long EMA has Long Periods values stay 0.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sHeader = "CGASepInd.GetEntryFilterData" : Dim sNativeErrInfo As String = String.Empty
        Try
            Dim afShortEMA() As Single = Nothing, afLongEMA() As Single = Nothing
            bSeperateArrays = True
            If Not oIndicators.indExpMovAvg(0, oDP.NumRec, oDP.ArrClose, CInt(ParameterValue(0)), afShortEMA) Then Return False
            If Not oIndicators.indExpMovAvg(0, oDP.NumRec, oDP.ArrClose, CInt(ParameterValue(1)), afLongEMA) Then Return False
            ReDim afLongIndicator(oDP.NumRec - 1)
            ' Math.Max makes the start follow the larger period, whichever slot holds it: 15 and
            ' 30 start at index 29. With NumRec of 0 the ReDim above gives an empty array and the
            ' loop does not run.
            For I As Integer = Math.Max(CInt(ParameterValue(0)), CInt(ParameterValue(1))) - 1 To oDP.NumRec - 1
                ' A long EMA of 0 leaves that bar at 0 instead of dividing. A short EMA of 99
                ' against a long EMA of 100 gives -1.
                If afLongEMA(I) <> 0 Then afLongIndicator(I) = 100 * (afShortEMA(I) - afLongEMA(I)) / afLongEMA(I)
            Next I
            ' The signal EMA runs from record 0 over the whole array, leading zeros included. Its
            ' success is the function's result.
            Return oIndicators.indExpMovAvg(0, oDP.NumRec, afLongIndicator, CInt(ParameterValue(2)), afShortIndicator)

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Function
End Class
