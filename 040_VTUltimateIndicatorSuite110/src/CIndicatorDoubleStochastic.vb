' Computes a double-smoothed stochastic oscillator from closing prices and draws it on a fixed 0
' to 100 scale. GetEntryFilterData does all the arithmetic through the indicator library. It takes
' a stochastic of closes and smooths it with an EMA, then takes a stochastic of that EMA over the
' same range length and smooths it again. Plot calls GetEntryFilterData and draws both returned
' lines, with scale marks at 0, 20, 80 and 100. Parameter 0 is the range length and parameter 1
' the EMA length, and ValidParameters requires both to be at least one.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CIndicatorDoubleStochastic
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Double Stochastic", "DStoch", "A stochastic of closes smoothed by an EMA, and a stochastic of that line smoothed again.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' Defaults are a 14-bar range and a 3-bar EMA; GetEntryFilterData reads both back by
        ' index.
        InitializeParameters(2, New String() {"Range Periods", "EMA Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {14, 3})
        ' Display slot 0 styles the doubly smoothed line and slot 1 the once-smoothed trigger,
        ' matching the order in which Plot draws them.
        InitializeDisplaySettings(2, New String() {"Double Stochastic", "Trigger"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sCallStack As String = String.Empty

        Try
            ' Both periods are checked together, so the message does not say which one failed.
            If ParameterValue(0) >= 1 AndAlso ParameterValue(1) >= 1 Then
                ValidParameters = True
              Else
                sErrorDescription = "Parameter value cannot be less than one."
                ValidParameters = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sCallStack As String = String.Empty

        Try
            ' This sizing only gives the ByRef arguments an initial value, because
            ' GetEntryFilterData replaces both arrays with its own result arrays.
            Dim afLongIndicator(oDP.NumRec - 1) As Single
            Dim afShortIndicator(oDP.NumRec - 1) As Single
            Dim afLowBand(oDP.NumRec - 1) As Single
            Dim afHighBand(oDP.NumRec - 1) As Single
            Dim bSeperateArrays As Boolean
            Dim i As Integer
            Dim afBand() As Single
            Dim asLand() As String

            If Not (GetEntryFilterData(oDP, oIndicators, afLongIndicator, afShortIndicator, bSeperateArrays)) Then Exit Sub

            ' Constant bands of 0 and 100 on every bar give both lines one fixed vertical scale
            ' instead of an auto-fitted one.
            For i = 0 To oDP.NumRec - 1
                afLowBand(i) = 0
                afHighBand(i) = 100
            Next i

            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLongIndicator, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0), afLowBand, afHighBand)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afShortIndicator, ArrLineColor(1), ArrLineStyle(1), ArrLineWidth(1), afLowBand, afHighBand)

            ' Four scale marks at indexes 0 to 3 match the count of 4 passed below, and each value
            ' has a text label at the same index.
            ReDim afBand(3)
            ReDim asLand(3)

            afBand(3) = 100
            afBand(2) = 80
            afBand(1) = 20
            afBand(0) = 0
            asLand(3) = "100"
            asLand(2) = "80"
            asLand(1) = "20"
            asLand(0) = "0"

            oPlot.PlotFullScaleCustom(4, afBand, asLand, afLowBand, afHighBand, False, oPlot.Palette(enuPCDPalette.enuPalScale))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sCallStack As String = String.Empty

        Try
            Dim n, i, lKPeriods, lDPeriods As Integer
            Dim fPrice() As Single
            Dim afKPercent() As Single
            Dim afK() As Single
            Dim afHighestHigh() As Single
            Dim afLowestLow() As Single
            Dim afD() As Single

            n = oDP.NumRec - 1
            lKPeriods = ParameterValue(0)
            lDPeriods = ParameterValue(1)

            ' Only closes are used, so the first range is the highest and lowest close in the
            ' window, not the bar highs and lows.
            fPrice = oDP.ArrClose

            ReDim afKPercent(n)
            ReDim afHighestHigh(n)
            ReDim afLowestLow(n)
            ReDim afK(n)
            ReDim afD(n)

            If Not oIndicators.indLowestLow(0, oDP.NumRec, fPrice, lKPeriods, afLowestLow) Then
                GetEntryFilterData = False
                Exit Function
            End If

            If Not oIndicators.indHighestHigh(0, oDP.NumRec, fPrice, lKPeriods, afHighestHigh) Then
                GetEntryFilterData = False
                Exit Function
            End If

            ' The loop starts at the first bar with a full range window, and earlier entries stay
            ' 0. Example: close 15 in a window whose lowest close is 10 and highest is 20 gives
            ' (15-10)/(20-10)*100 = 50. A flat window is skipped to avoid dividing by zero, which
            ' leaves that bar at 0.
            For i = lKPeriods - 1 To n
                If afHighestHigh(i) <> afLowestLow(i) Then
                    afKPercent(i) = (fPrice(i) - afLowestLow(i)) / (afHighestHigh(i) - afLowestLow(i)) * 100
                End If
            Next i

            ' The smoothed %K becomes the trigger line, and it is also the input to the second
            ' stochastic.
            If Not oIndicators.indExpMovAvg(0, oDP.NumRec, afKPercent, lDPeriods, afK) Then
                GetEntryFilterData = False
                Exit Function
            End If

            ' The second pass uses the same range length and overwrites the low and high arrays
            ' from the first pass.
            If Not oIndicators.indLowestLow(0, oDP.NumRec, afK, lKPeriods, afLowestLow) Then
                GetEntryFilterData = False
                Exit Function
            End If

            If Not oIndicators.indHighestHigh(0, oDP.NumRec, afK, lKPeriods, afHighestHigh) Then
                GetEntryFilterData = False
                Exit Function
            End If

            ' The loop waits for both the range window and the EMA window to fill; with 14 and 3
            ' it starts at index 13.
            For i = Math.Max(lKPeriods, lDPeriods) - 1 To n
                If afHighestHigh(i) <> afLowestLow(i) Then
                    afKPercent(i) = (afK(i) - afLowestLow(i)) / (afHighestHigh(i) - afLowestLow(i)) * 100
                End If
            Next i

            If Not oIndicators.indExpMovAvg(0, oDP.NumRec, afKPercent, lDPeriods, afD) Then
                GetEntryFilterData = False
                Exit Function
            End If

            ' The doubly smoothed line goes out as the long series and the trigger as the short
            ' series, and bSeperateArrays marks them as distinct lines.
            afLongIndicator = afD
            afShortIndicator = afK
            bSeperateArrays = True

            GetEntryFilterData = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

End Class
