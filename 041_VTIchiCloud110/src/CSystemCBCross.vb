' Generates long and short signals from crosses between two Ichimoku lines. CConversionLine and
' CBaseLine fill per-bar arrays, and RunSignals compares each bar with the one before it.
' CreateSignals and CreatePlot both go through RunSignals; the plot path covers every record and
' also draws both lines.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemCBCross
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Ichimoku Conversion/Base Cross", "IchiCBCross", "Long when the conversion line crosses above the base line, short when it crosses below.")
        InitializeSystem(enuSystemClass.enuSystemClassMovingAverage)
        InitializeParameters(2, New String() {"Conversion Periods", "Base Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {9, 26})
        InitializeDisplaySettings(2, New String() {"Conversion Line", "Base Line"})
    End Sub

    ''' <summary>
    ''' Both lines exist only after the longer of the two periods, so the defaults of 9 and 26 give
    ''' 26.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sException As String = String.Empty
        Try
            WarmupPeriod = Max(CInt(ParameterValue(0)), CInt(ParameterValue(1)))
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                                         ByVal lEndRec As Integer, _
                                         ByVal oDP As CNSDPBase, _
                                         ByVal oSignals As CSignalsBase, _
                                         ByVal oIndicators As CIndicatorLibBase)
        Dim sException As String = String.Empty
        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase)
        Dim sException As String = String.Empty
        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each indicator takes its period from this system's parameters, and the same array is passed
    ''' as both output arguments. If either GetEntryFilterData call returns False, no signals are
    ''' made. oPlot is used only when bPlot is set, which lets CreateSignals pass Nothing.
    ''' </summary>
    Private Sub RunSignals(ByVal lStartRec As Integer, _
                           ByVal lEndRec As Integer, _
                           ByVal oDP As CNSDPBase, _
                           ByVal oSignals As IOTSignals, _
                           ByVal oIndicators As CIndicatorLibBase, _
                           ByVal oPlot As IOTSystemPlot, _
                           ByVal bPlot As Boolean)
        Dim oCnvLine As CConversionLine = New CConversionLine
        Dim oBaseLine As CBaseLine = New CBaseLine
        Dim bGoLong As Boolean
        Dim i As Integer
        Dim afCnv() As Single
        Dim afBaseLine() As Single

        If lStartRec > lEndRec OrElse lEndRec < 0 Then Exit Sub

        oCnvLine.ParameterValue(0) = CInt(Me.ParameterValue(0))
        oBaseLine.ParameterValue(0) = CInt(Me.ParameterValue(1))

        ReDim afCnv(oDP.NumRec - 1)
        ReDim afBaseLine(oDP.NumRec - 1)

        If Not oCnvLine.GetEntryFilterData(oDP, oIndicators, afCnv, afCnv, bGoLong) Then Exit Sub
        If Not oBaseLine.GetEntryFilterData(oDP, oIndicators, afBaseLine, afBaseLine, bGoLong) Then Exit Sub
        If bPlot Then
            oPlot.PlotPriceIndicator(lStartRec, lEndRec, afCnv, manLineColor(0), manLineStyle(0), manLineWidth(0))
            oPlot.PlotPriceIndicator(lStartRec, lEndRec, afBaseLine, manLineColor(1), manLineStyle(1), manLineWidth(1))
        End If

        ' The loop starts at bar 1 or later because every test reads bar i - 1. Example:
        ' conversion 10 against base 10 on the prior bar, then 10.5 against 10.2, gives a long at
        ' i, while equal values on the current bar give no signal. The long marker is placed at
        ' the prior base value and the short marker at the prior conversion value.
        For i = Max(1, lStartRec) To lEndRec
            If afCnv(i) > afBaseLine(i) AndAlso afCnv(i - 1) <= afBaseLine(i - 1) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afBaseLine(i - 1), enuPCDChartZone.enuChartZonePricePlot)
            ElseIf afCnv(i) < afBaseLine(i) AndAlso afCnv(i - 1) >= afBaseLine(i - 1) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afCnv(i - 1), enuPCDChartZone.enuChartZonePricePlot)
            End If
        Next

    End Sub
End Class
