' Builds Bollinger bands around an adaptive average of the close and serves them both to the chart
' and to entry filters. CalculateBands is where all the numbers are made. It first takes an
' adaptive exponential average of the close, then the adaptive deviation of the close about that
' average, then offsets the bands by Deviations multiples. Plot and GetEntryFilterData both call
' it with the same parameters. ValidParameters checks only the two periods.
Option Explicit On
Imports ZenveLor

''' <summary>
''' Bollinger bands around an adaptive moving average, Deviations times the adaptive deviation above
''' and below (the bands CSystemAdaptBOLC trades). The upper band is the long output and the lower
''' band the short one.
''' </summary>
Public NotInheritable Class CAdaptBollingerBands
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Adaptive Bollinger Bands", "ABOL", "Bands a number of adaptive deviations around an adaptive moving average of the close, whose period follows the dominant cycle.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Deviations (index 2) is not range-checked. At 0 both bands equal the average, and a
        ' negative value puts the upper band below the average wherever the deviation is positive.
        InitializeParameters(3, New String() {"Min Periods", "Max Periods", "Deviations"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {10, 30, 2})
        ' Line indices 0 to 2 map to manLineColor, manLineStyle and manLineWidth in Plot, in this
        ' order.
        InitializeDisplaySettings(3, New String() {"Average", "Upper Band", "Lower Band"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        If mafParamValue(0) < 2 Then
            sErrorDescription = "Min Periods cannot be less than two (2)."
            Return False
        End If
        ' These are the same limits CAdaptADX uses, so the defaults of 10 and 30 pass and 10 with
        ' 10 fails.
        If mafParamValue(1) <= mafParamValue(0) Then
            sErrorDescription = "Max Periods must be greater than Min Periods."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills the average and both bands for every record. For example, an average of 100 with a
    ''' deviation of 1.5 and 2 deviations gives bands at 103 and 97.
    ''' </summary>
    Private Function CalculateBands(ByVal oDP As ZenveLor.CNSDPBase, ByRef afAverage() As Single, ByRef afUpper() As Single, ByRef afLower() As Single) As Boolean
        Dim afDev() As Single = Nothing
        Dim oLib As New CAdaptiveIndicatorLib

        ' The average must be computed first because indAdaptDev takes it as an input. A failure
        ' at either step returns False before the bands are sized.
        If Not oLib.indAdaptExpMovAvg(0, oDP.NumRec, CInt(mafParamValue(0)), CInt(mafParamValue(1)), oDP.ArrClose, afAverage) Then Return False
        If Not oLib.indAdaptDev(0, oDP.NumRec, oDP.ArrClose, afAverage, CInt(mafParamValue(0)), CInt(mafParamValue(1)), afDev) Then Return False
        ' The band arrays are sized here with one entry per record. With NumRec 0, ReDim to -1
        ' gives empty arrays and the loop does not run.
        ReDim afUpper(oDP.NumRec - 1)
        ReDim afLower(oDP.NumRec - 1)
        For i As Integer = 0 To oDP.NumRec - 1
            afUpper(i) = afAverage(i) + mafParamValue(2) * afDev(i)
            afLower(i) = afAverage(i) - mafParamValue(2) * afDev(i)
        Next i
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        Dim sRuntimeErr As String = String.Empty
        Try
            Dim afAverage() As Single = Nothing, afUpper() As Single = Nothing, afLower() As Single = Nothing
            ' Drawing starts after Max Periods bars, as in CSystemAdaptBOLC.
            Dim nStart As Integer = Math.Min(CInt(mafParamValue(1)), oDP.NumRec - 1)

            ' A library failure skips all drawing.
            If Not CalculateBands(oDP, afAverage, afUpper, afLower) Then Exit Sub
            oPlot.PlotPriceIndicator(nStart, oDP.NumRec - 1, afAverage, manLineColor(0), manLineStyle(0), manLineWidth(0))
            oPlot.PlotPriceIndicator(nStart, oDP.NumRec - 1, afUpper, manLineColor(1), manLineStyle(1), manLineWidth(1))
            oPlot.PlotPriceIndicator(nStart, oDP.NumRec - 1, afLower, manLineColor(2), manLineStyle(2), manLineWidth(2))

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sRuntimeErr As String = String.Empty
        Try
            Dim afAverage() As Single = Nothing
            ' True tells the caller the outputs differ: the upper band serves longs and the lower
            ' band serves shorts.
            bSeperateArrays = True
            ' CalculateBands writes directly into the caller's ByRef arrays. The average it also
            ' produces is dropped.
            Return CalculateBands(oDP, afAverage, afLongIndicator, afShortIndicator)

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)
            ' After logging, the function ends without a Return and so yields False.
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)
        End Try
    End Function

End Class
