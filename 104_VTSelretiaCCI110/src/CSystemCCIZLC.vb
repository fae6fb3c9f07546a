Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Trading system that goes long when the CCI crosses above zero and short when it crosses below
''' zero.
''' </summary>
Public Class CSystemCCIZLC
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Selretia CCI Zero Line Cross", "WCIZLC", "Enters long when the CCI crosses up through the zero line and short when it crosses down through it.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(0, "CCI Periods", enuParamType.enuParamTypePeriod, 14)
        InitializeDisplaySettings(1, New String() {"CCI"})
    End Sub

    'NAME: Central Line Zero
    'DESCRIPTION: Enters a long position when the CCI crossed up through the central line and enters a short position when the CCI crosses down through a central line.
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sErr As String = String.Empty

        ' Plotting pass over the whole series, records 0 to NumRec - 1. CreateSignals passes
        ' Nothing for oPlot with bPlot False, and RunSignals only touches oPlot when bPlot is
        ' True.
        Try
            ' Call Run Signals subroutine
            RunSignals(0, oDP.NumRec - 1, CInt(ParameterValue(0)), oDP, oSignals, oIndicators, oPlot, True, Me.manLineColor, Me.manLineStyle, Me.manLineWidth)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    'NAME: Central Line Zero
    'DESCRIPTION: Enters a long position when the CCI crossed up through the central line and enters a short position when the CCI crosses down through a central line.
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sErr As String = String.Empty

        Try
            ' Call Run Signals subroutine
            RunSignals(nStartRec, nEndRec, CInt(ParameterValue(0)), oDP, oSignals, oIndicators, Nothing, False, Me.manLineColor, Me.manLineStyle, Me.manLineWidth)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    'NAME: Central Line Zero
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sErr As String = String.Empty

        Try


            'Determine the beginning bar for printing or calculating signals
            ' CInt rounds the maximum of parameter 0 to the nearest integer. If an exception is
            ' caught, the function returns 0.
            Return CInt(afMaxParam(0))
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Shared and stateless; every call rebuilds its arrays, and both plot arrays span records 0 to
    ''' nEndRec. The first 2 * nCCIPeriods records after nStartRec are warm-up: with nStartRec 0 and
    ''' period 14, signals can start at record 29.
    ''' </summary>
    Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nCCIPeriods As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short)

        Dim afIndicator() As Single
        Dim afHighPlotData() As Single
        Dim afLowPlotData(nEndRec) As Single
        Dim nRec As Integer
        Dim nNoOfDataToProcess As Integer
        Dim nStartPlotRec As Integer

        'Initialize indicator arrays
        ReDim afHighPlotData(nEndRec)

        'Set the number of records that have to be created
        nNoOfDataToProcess = nEndRec - nStartRec + 1

        'Set the first record that can be plotted
        nStartPlotRec = nStartRec + 2 * nCCIPeriods

        'Check to ensure there are enough records to run the calculations
        If nStartPlotRec >= nEndRec Then
            ' The signal loop begins at nStartPlotRec + 1, so at least one record past
            ' nStartPlotRec is needed. A False return from indCCI below also ends the run with no
            ' signals.
            Exit Sub
        End If

        'Load indicators arrays
        If Not oIndicators.indCCI(nStartRec, nNoOfDataToProcess, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, nCCIPeriods, afIndicator) Then Exit Sub

        'Initialize all the indicator values that cannot be plotted
        For nRec = 0 To nStartPlotRec - 1
            ' Zeroes from record 0, not from nStartRec. Zero never satisfies the strict crossing
            ' tests below, so warm-up values create no signal.
            afIndicator(nRec) = 0
        Next

        'Initalize the plot array
        For nRec = 0 To nEndRec
            ' Fixed plot range of -300 to 300 for every record.
            afHighPlotData(nRec) = 300
            afLowPlotData(nRec) = -300
        Next

        'Create signals - from startplotrec + 1> nendrec
        For nRec = nStartPlotRec + 1 To nEndRec
            ' Both tests are strict: a bar exactly at 0 breaks a crossing, so 5, 0, -3 gives no
            ' signal.
            If ((afIndicator(nRec - 1) > 0) And (afIndicator(nRec) < 0)) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
                If bPlot Then
                    ' Markers sit 20 above the CCI for shorts and 20 below it for longs.
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nRec, afIndicator(nRec) + 20, enuPCDChartZone.enuChartZoneSystemPlot)
                End If
            ElseIf ((afIndicator(nRec - 1) < 0) And (afIndicator(nRec) > 0)) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
                If bPlot Then
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nRec, afIndicator(nRec) - 20, enuPCDChartZone.enuChartZoneSystemPlot)
                End If
            End If
        Next

        'Plot if required
        If bPlot Then

            'Max all values >300 to 300
            For nRec = 0 To nEndRec
                ' Clipping runs after the signal loop, so signals use unclipped values; only the
                ' drawn line is capped.
                If (afIndicator(nRec) > 300) Then
                    afIndicator(nRec) = 300
                End If
                If (afIndicator(nRec) < -300) Then
                    afIndicator(nRec) = -300
                End If
            Next

            'Set the limits of the plot, plot signals and indicators
            oPlot.PlotFullScaleAuto(afLowPlotData, afHighPlotData)
            oPlot.PlotFullSignals(oSignals, afLowPlotData, afHighPlotData)
            'CCI color plot value
            oPlot.PlotFullIndicator(nStartPlotRec, oDP.NumRec - 1, afIndicator, anColor(0), anStyle(0), anWidth(0), afLowPlotData, afHighPlotData)
        End If
    End Sub
End Class
