Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

''' <summary>
''' System whose bands are a simple moving average plus or minus separate multiples of Wilders
''' volatility, so the upper and lower bands may sit at different distances.
''' </summary>
Public Class CTurtleATRChannel
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Turtle ATR Channel", "TurtleATR", "Long when the close crosses above the moving average plus a multiple of the ATR, short when it crosses below the average less another multiple.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(0, "Periods", enuParamType.enuParamTypePeriod, 350)
        InitializeParameters(1, "Upper Multiplier", enuParamType.enuParamTypeFloat, 7)
        InitializeParameters(2, "Lower Multiplier", enuParamType.enuParamTypeFloat, 3)
        InitializeParameters(3, "ATR Periods", enuParamType.enuParamTypePeriod, 20)
        InitializeDisplaySettings(3, New String() {"Average", "Upper Band", "Lower Band"})
    End Sub


    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        'Runs like the FastTradeIndicators. The additional 4 parameters are:
        '\Params: 0: Numer of Periods, 1: Upper Multiplier, 2: Lower Multiplier, 3: ATR Periods
        Dim sNativeInfo As String = String.Empty

        Try
            ' Plotting covers every record. CreateSignals uses the caller's range and draws
            ' nothing.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, Me.manLineColor, Me.manLineStyle, Me.manLineWidth, _
                            Me.ParameterValue(0), Me.ParameterValue(1), Me.ParameterValue(2), Me.ParameterValue(3))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        'Runs like the FastTradeIndicators. The additional 4 parameters are:
        '\Params: 0: Numer of Periods, 1: Upper Multiplier, 2: Lower Multiplier, 3: ATR Periods
        Dim sNativeInfo As String = String.Empty

        Try
            Call RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, Me.manLineColor, Me.manLineStyle, Me.manLineWidth, _
                            Me.ParameterValue(0), Me.ParameterValue(1), Me.ParameterValue(2), Me.ParameterValue(3))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        '\Params: 0: SMA Periods, 1: Upper Multiplier, 2: Lower Multiplier, 3: ATR Periods

        Dim sNativeInfo As String = String.Empty

        Try
            ' The longer of parameters 0 and 3 sets the reported warmup. If an accepted exception is caught, the
            ' function returns 0.
            WarmupPeriod = CInt(System.Math.Max(afMaxParam(0), afMaxParam(3)))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal anColor() As Int32, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short, ByVal nPeriods As Integer, ByVal fUpper As Single, ByVal fLower As Single, ByVal nATRPeriods As Integer)
        'This is a private (shared) subroutine which the Plot and CreateSignals functions can both call
        'Purpose is to not duplicate code.

        '\Params: 0: Numer of Periods, 1: Upper Multiplier, 2: Lower Multiplier, 3: ATR Periods
        'Calculate the volatility via Wilders Volatility
        'Calculate the multiplied upper and Lower Lines
        'Signal long when the close crosses above the upper line
        'Signal short when the close crosses below the lower line

        Dim nCount As Integer
        Dim iFirst As Integer
        Dim afVolatility() As Single
        Dim afUpper() As Single
        Dim afLower() As Single

        Dim afMean() As Single
        ' Number of bars in the inclusive range: records 0 to 99 give 100.
        iFirst = nEndRec - nStartRec + 1

        ' A range shorter than the longer lookback plus one produces no signals and no lines.
        If iFirst < System.Math.Max(nPeriods, nATRPeriods) + 1 Then Exit Sub

        ' Arrays are indexed by absolute record number up to nEndRec, hence the size from nEndRec
        ' rather than from the bar count.
        ReDim afMean(nEndRec + 1)
        ReDim afVolatility(nEndRec + 1)
        ReDim afUpper(nEndRec + 1)
        ReDim afLower(nEndRec + 1)

        If Not oIndicators.indWildersVolatility(nStartRec, iFirst, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, nATRPeriods, afVolatility) Then Exit Sub

        If Not oIndicators.indSimpleMovAvg(nStartRec, iFirst, oDP.ArrClose, nPeriods, afMean) Then Exit Sub

        For nCount = nStartRec + System.Math.Max(nPeriods, nATRPeriods) + 1 To nEndRec
            ' With mean 50, volatility 1.5 and multipliers 2 and 1, the bands are 53 and 48.5.
            afUpper(nCount) = afMean(nCount) + (fUpper * afVolatility(nCount))
            afLower(nCount) = afMean(nCount) - (fLower * afVolatility(nCount))
            ' A signal needs the prior close at or inside the band and the current close through
            ' it, so a run of closes above the band signals once. At most one signal is given per
            ' bar, and long is tested first.
            If oDP.ArrClose(nCount) > afUpper(nCount) And oDP.ArrClose(nCount - 1) <= afUpper(nCount - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nCount)
            ElseIf oDP.ArrClose(nCount) < afLower(nCount) And oDP.ArrClose(nCount - 1) >= afLower(nCount - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nCount)
            End If
        Next nCount

        If bPlot = True Then
            ' Entries 0, 1 and 2 of the colour, style and width arrays belong to the mean, upper
            ' and lower lines, so each array needs at least three entries.
            Call oPlot.PlotPriceIndicator(System.Math.Max(nPeriods, nATRPeriods) + 1, nEndRec, afMean, anColor(0), anStyle(0), anWidth(0))
            Call oPlot.PlotPriceIndicator(System.Math.Max(nPeriods, nATRPeriods) + 1, nEndRec, afUpper, anColor(1), anStyle(1), anWidth(1))
            Call oPlot.PlotPriceIndicator(System.Math.Max(nPeriods, nATRPeriods) + 1, nEndRec, afLower, anColor(2), anStyle(2), anWidth(2))
        End If


    End Sub
End Class
