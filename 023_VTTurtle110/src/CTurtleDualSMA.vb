Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

''' <summary>
''' System signalling when the first simple moving average crosses the second.
''' </summary>
Public Class CTurtleDualSMA
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Turtle Dual Moving Average", "TurtleSMA", "Long when the first simple moving average crosses above the second, short when it crosses below.")
        InitializeSystem(enuSystemClass.enuSystemClassMovingAverage)
        InitializeParameters(0, "First Periods", enuParamType.enuParamTypePeriod, 100)
        InitializeParameters(1, "Second Periods", enuParamType.enuParamTypePeriod, 350)
        InitializeDisplaySettings(2, New String() {"First Average", "Second Average"})
    End Sub


    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        'Runs like the FastTradeIndicators. The additional 2 parameters are:
        '\Params: 0: First Periods, 1: Second Periods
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
        '\Params: 0: First Periods, 1: Second Periods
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
            ' Warmup is parameter 1, the second period, plus one bar. If an accepted exception is
            ' caught, the function returns 0.
            WarmupPeriod = CInt(afMaxParam(1)) + 1

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal anColor() As Int32, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short, ByVal nFPeriods As Integer, ByVal nSPeriods As Integer)
        'This is a private (shared) subroutine which the Plot and CreateSignals functions can both call
        'Purpose is to not duplicate code.

        '\Params: 0: First SMA Periods, 1: Second SMA Periods
        'Calculate the two moving averages
        'Signal long when the first moving average crosses above the second moving average
        'Signal short when the first moving average crosses below the second moving average

        Dim nCount As Integer
        Dim iFirst As Integer
        Dim afSMA1() As Single
        Dim afSMA2() As Single


        iFirst = nEndRec - nStartRec + 1

        ' Only the second period sets the minimum range length and the first bar tested.
        If iFirst < nSPeriods + 1 Then Exit Sub

        ' Arrays are indexed by absolute record number up to nEndRec.
        ReDim afSMA1(nEndRec + 1)
        ReDim afSMA2(nEndRec + 1)

        If Not oIndicators.indSimpleMovAvg(nStartRec, iFirst, oDP.ArrClose, nFPeriods, afSMA1) Then Exit Sub

        If Not oIndicators.indSimpleMovAvg(nStartRec, iFirst, oDP.ArrClose, nSPeriods, afSMA2) Then Exit Sub

        For nCount = nStartRec + nSPeriods + 1 To nEndRec
            ' Prior values 10.0 and 10.2 followed by 10.3 and 10.25 give a long. Equal averages on
            ' the current bar give no signal, while equality on the prior bar counts as the
            ' starting side.
            If afSMA1(nCount) > afSMA2(nCount) And afSMA1(nCount - 1) <= afSMA2(nCount - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nCount)
            ElseIf afSMA1(nCount) < afSMA2(nCount) And afSMA1(nCount - 1) >= afSMA2(nCount - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nCount)
            End If
        Next nCount

        If bPlot = True Then
            ' Entries 0 and 1 of the colour, style and width arrays belong to the first and second
            ' averages.
            Call oPlot.PlotPriceIndicator(nSPeriods + 1, nEndRec, afSMA1, anColor(0), anStyle(0), anWidth(0))
            Call oPlot.PlotPriceIndicator(nSPeriods + 1, nEndRec, afSMA2, anColor(1), anStyle(1), anWidth(1))
        End If

    End Sub
End Class
