' Builds a trix divergence trading system. The constructor registers three parameters (smoothing,
' fast average and slow average) and two display entries. CreateSignals and CreatePlot both feed
' RunSignals: the first over the requested record range with plotting off, the second over every
' record with plotting on. RunSignals computes a trix of the close, marks its turning points with
' a 25 percent zig-zag, and passes those turns to GenericDivergence along with the close. When
' plotting, it then draws a scale, the trix line and the signals.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemTRXD
	Inherits CSystemBase
	Public Sub New()
	    InitializeDescription("Trix Divergence", "TRXD", "Signals where the close and the trix diverge at the trix's zigzag peaks and valleys.")
	    InitializeSystem(enuSystemClass.enuSystemClassDivergence)
	    InitializeParameters(3, New String() {"Smoothing", "Fast Average", "Slow Average"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {12, 50, 50})
	    InitializeDisplaySettings(2, New String() {"Trix", "Divergence"})
	End Sub
	
	''' <summary>
	''' The warmup is the first element of afMaxParm, converted to Integer; under Option Strict Off
	''' the Single is rounded, so 12.6 gives 13.
	''' </summary>
	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        ' Only exceptions the native filter accepts are caught and logged, with the native text
        ' appended after the managed stack; any other exception passes on to the caller.
        Try
            WarmupPeriod = afMaxParm(0)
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
            'Final adjustment Dec-28-2006
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        'Guide To Divergence Trading, Futures, Oct-95
        Dim nSmooth, nFastAverage, nSlowAverage As Integer
        Dim afTrix1 As Single(), afTrix2(2) As Single
        Dim nSignTrix1 As Integer()
        Dim nTrixToUse1 As Integer()
        Dim asParamsTrix(2) As String
        Dim nPercentReversal As Single
        Dim sngPeak, sngTrough As Single
        Dim nStartIndex As Integer
        Dim nMaxEnd As Integer

        'Sufficient data exists to generate signals only after the warmup period
        If lEndRec < lStartRec Then Return

        ' Parameter slots follow the order the constructor registered: 0 smoothing, 1 fast
        ' average, 2 slow average.
        nSmooth = CInt(mafParamValue(0))
        nFastAverage = CInt(mafParamValue(1))
        nSlowAverage = CInt(mafParamValue(2))

        ' nMaxEnd counts the records in the range, so records 10 to 109 give 100.
        nMaxEnd = lEndRec - lStartRec + 1

        'Use a 25 percent reversal as a trigger
        nPercentReversal = 25.0#

        ' There must be more records than the smoothing period, so with a smoothing of 12 at least
        ' 13 records are needed; a smoothing below 1 also ends the run without signals.
        If nMaxEnd <= 0 Or nMaxEnd <= nSmooth Or nSmooth < 1 Then Return

        'Calculate an index trix
        If Not oIndicators.indTrix(lStartRec, nMaxEnd, oDP.ArrClose(), nSmooth, afTrix1) Then Return

        'Determine a zig-zag based on one trix
        If Not oIndicators.indZigZagOld(0, lEndRec + 1, afTrix1, afTrix1, nPercentReversal, nSignTrix1, nTrixToUse1) Then Return

        'From the zig-zag determined above, calculate the divergences
        Call GenericDivergence(lStartRec, lEndRec, nFastAverage, nSlowAverage, nSignTrix1, nTrixToUse1, oDP.ArrClose, afTrix1, bPlot, afTrix1, afTrix1, manLineColor, manLineStyle, manLineWidth, 1, oDP, oSignals, oPlot)

        If bPlot Then
            ' The scale minimum is taken only from the offset GetStartIndex reports onward, and
            ' the trix line starts at that same offset, while the maximum is taken over the whole
            ' range.
            nStartIndex = GetStartIndex(afTrix1)
            sngTrough = oIndicators.indMin(lStartRec + nStartIndex, nMaxEnd - nStartIndex, afTrix1)
            sngPeak = oIndicators.indMax(lStartRec, nMaxEnd, afTrix1)

            afTrix2(0) = sngTrough
            asParamsTrix(0) = ""
            afTrix2(1) = sngPeak
            asParamsTrix(1) = ""

            ' Two scale lines with empty labels are drawn, one at the trough and one at the peak.
            Call oPlot.PlotFullScaleCustom(2, afTrix2, asParamsTrix, afTrix1, afTrix1, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            'CHANGE March-09-2006, the plotting range, lastrec, makes no sense
            Call oPlot.PlotFullIndicator(lStartRec + nStartIndex, lEndRec, afTrix1, manLineColor(0), manLineStyle(0), manLineWidth(0), afTrix1, afTrix1)
            Call oPlot.PlotFullSignals(oSignals, afTrix1, afTrix1)
        End If

	End Sub

End Class
