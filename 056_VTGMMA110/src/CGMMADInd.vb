' Computes two trend-spread series from closing prices: the summed gaps between three pairs of
' fast EMAs, and between three pairs of slow EMAs. The shared function indGMMADIndicator does the
' work for Plot, GetEntryFilterData and CGBSystem. It returns False without touching its output
' arrays when the range check or any EMA call fails. Outputs are indexed by absolute record
' number, so callers read them at the same record numbers they passed in.
Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CGMMADInd
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("GMMAD Indicator", "GMMAD", "Summed gaps between paired EMAs within the short-term group and within the long-term group.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' No parameters, because every EMA period is fixed inside indGMMADIndicator.
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
        InitializeDisplaySettings(2, New String() {"Short-Term Gaps", "Long-Term Gaps"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sHeader = "CGMMADInd.ValidParameters" : Dim sNativeErrInfo As String = String.Empty
        Try
            ' With no parameters there is nothing to reject.
            Return True

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sHeader = "CGMMADInd.Plot" : Dim sNativeErrInfo As String = String.Empty
        Try
            With oDP
                Dim afGMMD() As Single, afGMMADzScore() As Single

                ' The outputs are positional: afGMMADzScore receives the short-term gaps and
                ' afGMMD the long-term gaps. Nothing is drawn if the calculation fails.
                If indGMMADIndicator(oIndicators, 0, .NumRec, .ArrClose, afGMMADzScore, afGMMD) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afGMMADzScore, manLineColor(0), manLineStyle(0), manLineWidth(0), afGMMADzScore, afGMMADzScore)
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afGMMD, manLineColor(1), manLineStyle(1), manLineWidth(1), afGMMADzScore, afGMMADzScore)

                    ' The scale is fitted to the short-term gaps alone.
                    oPlot.PlotFullScaleAuto(afGMMADzScore, afGMMADzScore)
                End If
            End With

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sHeader = "CGMMADInd.GetEntryFilterData" : Dim sNativeErrInfo As String = String.Empty
        Try
            ' Short-term gaps fill the short array and long-term gaps the long array. The result
            ' is the calculation's own success flag.
            GetEntryFilterData = indGMMADIndicator(oIndicators, 0, oDP.NumRec, oDP.ArrClose, afShortIndicator, afLongIndicator)
            bSeperateArrays = True

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Function

    Friend Shared Function indGMMADIndicator(ByVal oIndicators As CIndicatorLibBase, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afGMMADIndS() As Single, ByRef afGMMADIndL() As Single) As Boolean
        ' Exit Function here returns the Boolean default False, so a negative start or an empty
        ' count reports failure.
        If lStartRec < 0 Or lNumRec <= 0 Then Exit Function
        If lStartRec + lNumRec - 1 < 0 Then Exit Function
        ' The last requested record must exist, so start 10 with count 91 needs UBound(afClose) of
        ' at least 100.
        If lStartRec + lNumRec - 1 > UBound(afClose) Then Exit Function

        Dim afEMA60() As Single, afEMA3() As Single, afEMA5() As Single, afEMA8() As Single, afEMA10() As Single, afEMA12() As Single, afEMA15() As Single, afEMA30() As Single
        Dim afEMA35() As Single, afEMA40() As Single, afEMA45() As Single, afEMA50() As Single
        ' All twelve EMAs cover the same range; the first failure returns False.
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 60, afEMA60) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 3, afEMA3) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 5, afEMA5) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 8, afEMA8) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 10, afEMA10) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 12, afEMA12) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 15, afEMA15) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 30, afEMA30) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 35, afEMA35) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 40, afEMA40) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 45, afEMA45) Then Exit Function
        If Not oIndicators.indExpMovAvg(lStartRec, lNumRec, afClose, 50, afEMA50) Then Exit Function

        ' ReDim sizes the arrays to the last record and zero-fills them, so every entry before
        ' lStartRec + 60 stays 0.
        ReDim afGMMADIndL(lStartRec + lNumRec - 1)
        ReDim afGMMADIndS(lStartRec + lNumRec - 1)
        ' Starts 60 records in, matching the longest EMA period used.
        For I As Integer = lStartRec + 60 To lStartRec + lNumRec - 1
            ' Each pair subtracts the slower EMA from the faster, so the sum is positive when
            ' faster averages lead. For example, 10.5 - 10.3 + (10.2 - 10.1) + (10.0 - 9.9) gives
            ' 0.4.
            afGMMADIndS(I) = afEMA3(I) - afEMA5(I) + (afEMA8(I) - afEMA10(I)) + (afEMA12(I) - afEMA15(I))
            ' Same pattern for the slow pairs 30/35, 40/45 and 50/60.
            afGMMADIndL(I) = afEMA30(I) - afEMA35(I) + (afEMA40(I) - afEMA45(I)) + (afEMA50(I) - afEMA60(I))

        Next I
        Return True
    End Function
End Class
