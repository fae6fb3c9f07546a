Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

''' <summary>
''' System trading breaks of Bollinger bands, built from a simple moving average and the standard
''' deviation of closes.
''' </summary>
Public Class CTurtleBollingerBreak
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Turtle Bollinger Breakout", "TurtleBB", "Long when the close crosses above the upper Bollinger band, short when it crosses below the lower band.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(0, "Periods", enuParamType.enuParamTypePeriod, 350)
        InitializeParameters(1, "StDev Multiplier", enuParamType.enuParamTypeFloat, 2.5)
        InitializeDisplaySettings(3, New String() {"Average", "Upper Band", "Lower Band"})
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        'Runs like the FastTradeIndicators. The additional 2 parameters are:
        '\Params: 0: Numer of Periods, 1: StDev Multiplier
        Dim sNativeInfo As String = String.Empty

        Try
            ' Plotting covers every record. CreateSignals uses the caller's range and draws
            ' nothing.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, Me.manLineColor, Me.manLineStyle, Me.manLineWidth, _
                            Me.ParameterValue(0), Me.ParameterValue(1))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        'Runs like the FastTradeIndicators. The additional 2 parameters are:
        '\Params: 0: Numer of Periods, 1: StDev Multiplier
        Dim sNativeInfo As String = String.Empty

        Try
            Call RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, Me.manLineColor, Me.manLineStyle, Me.manLineWidth, _
                            Me.ParameterValue(0), Me.ParameterValue(1))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        'Required to know total warmup period for the system

        Dim sNativeInfo As String = String.Empty

        Try
            ' Warmup is parameter 0, the period count. If an accepted exception is caught, the
            ' function returns 0.
            WarmupPeriod = CInt(afMaxParam(0))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal anColor() As Int32, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short, ByVal nPeriods As Integer, ByVal fBandWidth As Single)
        'This is a private (shared) subroutine which the Plot and CreateSignals functions can both call
        'Purpose is to not duplicate code.

        '\Params: 0: Numer of Periods, 1: StDev Multiplier
        'Calculate Bollinger Bands
        'Signal long when the close crosses above the upper band (prior day at or below, current day above)
        'Signal short when the close crosses below the lower band (prior day at or above, current day below)

        Dim nCount As Integer
        Dim iFirst As Integer
        Dim afMean() As Single
        Dim afStd() As Single
        Dim afUpper() As Single
        Dim afLower() As Single
        ' Number of bars in the inclusive range: records 0 to 99 give 100.
        iFirst = nEndRec - nStartRec + 1

        If iFirst < nPeriods + 1 Then Exit Sub

        ' Arrays are indexed by absolute record number up to nEndRec.
        ReDim afMean(nEndRec + 1)
        ReDim afStd(nEndRec + 1)
        ReDim afUpper(nEndRec + 1)
        ReDim afLower(nEndRec + 1)

        If Not oIndicators.indStdDev(nStartRec, iFirst, oDP.ArrClose, nPeriods, afStd) Then Exit Sub

        If Not oIndicators.indSimpleMovAvg(nStartRec, iFirst, oDP.ArrClose, nPeriods, afMean) Then Exit Sub

        For nCount = nStartRec + nPeriods + 1 To nEndRec
            ' The same multiplier applies on both sides. Mean 20, deviation 0.5 and multiplier 2
            ' give bands of 21 and 19.
            afUpper(nCount) = afMean(nCount) + (fBandWidth * afStd(nCount))
            afLower(nCount) = afMean(nCount) - (fBandWidth * afStd(nCount))
            ' Only the bar where the close moves from at-or-inside to beyond a band signals. At
            ' most one signal is given per bar, and long is tested first.
            If oDP.ArrClose(nCount) > afUpper(nCount) And oDP.ArrClose(nCount - 1) <= afUpper(nCount - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nCount)
            ElseIf oDP.ArrClose(nCount) < afLower(nCount) And oDP.ArrClose(nCount - 1) >= afLower(nCount - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nCount)
            End If
        Next nCount

        If bPlot = True Then
            ' Entries 0, 1 and 2 of the colour, style and width arrays belong to the mean, upper
            ' and lower lines.
            Call oPlot.PlotPriceIndicator(nPeriods + 1, nEndRec, afMean, anColor(0), anStyle(0), anWidth(0))
            Call oPlot.PlotPriceIndicator(nPeriods + 1, nEndRec, afUpper, anColor(1), anStyle(1), anWidth(1))
            Call oPlot.PlotPriceIndicator(nPeriods + 1, nEndRec, afLower, anColor(2), anStyle(2), anWidth(2))
        End If


    End Sub

End Class
