' Computes a Hull moving average of closing prices and overlays it on the price chart.
' GetEntryFilterData takes a full-period and a half-period weighted average of closes and forms
' twice the half minus the full on each bar. It then smooths that raw series with a weighted
' average over the square root of the period. Plot calls GetEntryFilterData and draws the result,
' and ValidParameters requires the single period to be at least one.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CIndicatorHullMA
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Hull Moving Average", "HullMA", "Weighted average, over the square root of the period, of twice the half-period WMA less the full-period WMA of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' The default period of 16 gives a half window of 8 and a final window of 4.
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {16})
        InitializeDisplaySettings(1, New String() {"Hull MA"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sCallStack As String = String.Empty

        Try
            If ParameterValue(0) >= 1 Then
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
            Dim afLongIndicator(oDP.NumRec - 1) As Single
            Dim afShortIndicator(oDP.NumRec - 1) As Single
            Dim bSeperateArrays As Boolean

            If Not (GetEntryFilterData(oDP, oIndicators, afLongIndicator, afShortIndicator, bSeperateArrays)) Then Exit Sub

            ' Drawing starts at twice the period, which is bar 32 for the default of 16.
            oPlot.PlotPriceIndicator(2 * CInt(ParameterValue(0)), oDP.NumRec - 1, afLongIndicator, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sCallStack As String = String.Empty

        Try
            Dim i, n, lIPeriods As Integer
            Dim fPrice() As Single
            Dim afWMAFull() As Single
            Dim afWMAHalf() As Single
            Dim afRaw() As Single
            Dim afHull() As Single

            n = oDP.NumRec - 1
            lIPeriods = ParameterValue(0)
            fPrice = oDP.ArrClose
            ReDim afWMAFull(n)
            ReDim afWMAHalf(n)
            ReDim afRaw(n)

            ReDim afHull(n)

            If Not oIndicators.indWeightedMovAvg(0, oDP.NumRec, fPrice, lIPeriods, afWMAFull) Then
                GetEntryFilterData = False
                Exit Function
            End If


            ' The half period is computed with floating division, so it is a Double; for 16 it is
            ' exactly 8.
            If Not oIndicators.indWeightedMovAvg(0, oDP.NumRec, fPrice, lIPeriods / 2, afWMAHalf) Then
                GetEntryFilterData = False
                Exit Function
            End If


            ' The loop starts at the first bar with a complete full-period window, and earlier raw
            ' values stay 0. Example: a half WMA of 105 and a full WMA of 100 give 2*105-100 =
            ' 110, which pushes the line ahead of the full average.
            For i = lIPeriods - 1 To n

                afRaw(i) = 2 * afWMAHalf(i) - afWMAFull(i)

            Next i

            ' For the default of 16, the final smoothing is a 4-bar weighted average of the raw
            ' series.
            If Not oIndicators.indWeightedMovAvg(0, oDP.NumRec, afRaw, Math.Sqrt(lIPeriods), afHull) Then
                GetEntryFilterData = False
                Exit Function
            End If


            ' The same array goes out as both the long and short series, and bSeperateArrays =
            ' False marks them as one line.
            afLongIndicator = afHull
            afShortIndicator = afHull
            bSeperateArrays = False

            GetEntryFilterData = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function

End Class
