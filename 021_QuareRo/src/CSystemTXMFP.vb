' Builds an oscillator system that averages three trix momentum series of the close, with periods
' 8, 13 and 21, and trades turns of that average on either side of zero. CreateSignals and
' CreatePlot both route to RunSignals; CreatePlot covers every record with plotting on. RunSignals
' builds the average, fills the warmup stretch with Single.MinValue, and passes the rest to
' GenerateSignalsTXMFP, which adds long and short signals to oSignals. The system registers no
' parameters, so its warmup is a fixed 23 bars.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemTXMFP
	Inherits CSystemBase
	Public Sub New()
	    InitializeDescription("Trix-Momentum Fibonacci Peak", "TXMFP", "Averages the trix momentum of 8, 13 and 21 periods and signals its turns on either side of zero.")
	    InitializeSystem(enuSystemClass.enuSystemClassOscillator)
	    InitializeDisplaySettings(1, New String() {"Trix Momentum Average"})
	End Sub
	
	Public Overrides ReadOnly Property AdvisorText() As String
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				AdvisorText = "a Trix-Momentum Fibonacci Peak"
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
		Dim sNativeInfo As String = String.Empty
		Try
			' Fixed at 23 whatever afMaxParm holds, which lets RunSignals call this with Nothing.
			WarmupPeriod = 23
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
	
	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
		Dim sNativeInfo As String = String.Empty
		Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        'From "Futures Vol.5 No.5"
        Dim afTrix1(), afTrix2(), afTrix3(), afAvg() As Single
        Dim afScale(2) As Single
        Dim lMaxEnd, lWarmup, i As Integer
        Dim sngPeak, sngTrough As Single
        Dim asParamsTrix(2) As String

        lWarmup = WarmupPeriod(Nothing)
        lMaxEnd = lEndRec - lStartRec + 1

        ' Fewer records than the warmup leave nothing to average, so the routine returns without
        ' signals; records 0 to 21 give 22 and stop here.
        If lMaxEnd < WarmupPeriod(Nothing) Then Return

        If lEndRec < 0 Then Return
        If lStartRec < 0 Then Return
        If lStartRec > lEndRec Then Return

        ' A failure in any of the three momentum calculations ends the run with no signals and no
        ' plot.
        If Not oIndicators.indTrixMomentum(lStartRec, lMaxEnd, oDP.ArrClose(), 8, afTrix1) Then Return
        If Not oIndicators.indTrixMomentum(lStartRec, lMaxEnd, oDP.ArrClose(), 13, afTrix2) Then Return
        If Not oIndicators.indTrixMomentum(lStartRec, lMaxEnd, oDP.ArrClose(), 21, afTrix3) Then Return

        'dimension the temp arrays
        ReDim afAvg(lEndRec)

        ' ReDim sized afAvg to indices 0 through lEndRec; the slots before the averaged stretch
        ' hold Single.MinValue.
        For i = lStartRec To lStartRec + lWarmup - 1
            afAvg(i) = Single.MinValue
        Next i

        'compute the average of the three indicators
        For i = lStartRec + lWarmup - 1 To lEndRec
            afAvg(i) = (afTrix1(i) + afTrix2(i) + afTrix3(i)) / 3.0F
        Next i

        Call GenerateSignalsTXMFP(lStartRec + lWarmup, lEndRec, afAvg, oSignals)

        If bPlot Then
            i = lWarmup
            ' The trough skips the warmup slots, which would otherwise make Single.MinValue the
            ' minimum. A flat average is widened by one on each side so the scale keeps a non-zero
            ' span.
            sngTrough = oIndicators.indMin(lStartRec + i, lMaxEnd - i, afAvg)
            sngPeak = oIndicators.indMax(lStartRec, lMaxEnd, afAvg)
            If sngTrough = sngPeak Then sngTrough -= 1 : sngPeak += 1

            ' Three scale lines are drawn: zero, the trough and the peak.
            afScale(0) = 0#
            asParamsTrix(0) = 0
            afScale(1) = sngTrough
            asParamsTrix(1) = ""
            afScale(2) = sngPeak
            asParamsTrix(2) = ""

            Call oPlot.PlotFullScaleCustom(3, afScale, asParamsTrix, afAvg, afAvg, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            'CHANGE March-09-2006, the plotting range, lastrec, makes no sense
            Call oPlot.PlotFullIndicator(lStartRec + i, lEndRec, afAvg, manLineColor(0), manLineStyle(0), manLineWidth(0), afAvg, afAvg)
            Call oPlot.PlotFullSignals(oSignals, afAvg, afAvg)
        End If

    End Sub

    ''' <summary>
    ''' Reads afAvg(i - 1), so nStartRec must be at least 1. A long is added when the previous
    ''' average is below zero and the current one is higher, and a short when the previous is above
    ''' zero and the current one is lower. lastpos starts at 0 and blocks two signals in the same
    ''' direction in a row, and skipnext ignores the bar right after any signal. For example,
    ''' averages of -0.4, -0.2 and -0.1 give a long on the second bar; the third bar is skipped, and
    ''' no further long comes until a short has occurred.
    ''' </summary>
    Private Shared Sub GenerateSignalsTXMFP(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afAvg() As Single, ByVal oSignals As CSignalsBase)
        Dim i As Integer
        Dim skipnext As Boolean
        Dim lastpos As Integer

        For i = nStartRec To nEndRec
            If skipnext Then
                skipnext = False
            ElseIf lastpos <> 1 AndAlso afAvg(i - 1) < 0.0# AndAlso afAvg(i) > afAvg(i - 1) Then
                skipnext = True
                ' The signal is placed in the system plot zone at the average's value on that bar.
                Call oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afAvg(i), enuPCDChartZone.enuChartZoneSystemPlot)
                lastpos = 1
            ElseIf lastpos <> -1 AndAlso afAvg(i - 1) > 0.0# AndAlso afAvg(i) < afAvg(i - 1) Then
                skipnext = True
                Call oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afAvg(i), enuPCDChartZone.enuChartZoneSystemPlot)
                lastpos = -1
            End If
        Next i

    End Sub

End Class
