' Signals when a fast exponential average of the close crosses a slow one, with markers on the
' price chart. RunSignals computes both averages over the same range. It then walks the records
' from the point where the longer period is first complete, comparing each record with the last
' record on which the two averages differed. WarmupPeriod reports the larger of the two period
' parameters.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemMV2C
	Inherits CSystemBase
	Public Sub New()
	    InitializeDescription("Two Moving Average Crossover", "MV2C", "Long when the fast exponential average of the close crosses above the slow one, short when it crosses below.")
	    InitializeSystem(enuSystemClass.enuSystemClassMovingAverage)
	    ' Slot 0 of mafParamValue is the fast period and slot 1 the slow period.
	    InitializeParameters(2, New String() {"Fast Periods", "Slow Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 30})
	    InitializeDisplaySettings(2, New String() {"Fast Average", "Slow Average"})
	End Sub
	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			' The longer period wins whichever slot holds it, e.g. 30 for the defaults 10 and 30.
			If afMaxParm(0) >= afMaxParm(1) Then
				WarmupPeriod = CInt(afMaxParm(0))
			Else
				WarmupPeriod = CInt(afMaxParm(1))
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			' Reached only when FilterNativeException accepts the exception; the filter fills
			' sNatErrInfo before unwinding. A logged failure leaves the warm-up at 0.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
		End Try
	End Function
	
	Public Overrides Sub CreateSignals(ByVal lStartRec As Integer ,ByVal lEndRec As Integer , _
 ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As _
CIndicatorLibBase) 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
		End Try
	End Sub
	
	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals _
 As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As _
CSystemPlotBase) 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
		End Try
	End Sub
	
	Private Sub RunSignals(ByVal lStartRec As Integer ,ByVal lEndRec As Integer ,  _
ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators  _
As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean) 
		Dim afSlowMA() As Single 
		Dim afFastMA() As Single 
		Dim afOldFastMA As Single
		Dim afOldSlowMA As Single
		Dim lSignalLen As Integer
		Dim lFastLen As Integer 
		Dim lSlowLen As Integer 
		Dim lStartIndex As Integer
		Dim lTotalLen As Integer
		Dim i As Integer
		
		'Read in the parameters
		lFastLen = CInt(mafParamValue(0))
		lSlowLen = CInt(mafParamValue(1))
		
		lSignalLen = lEndRec - lStartRec + 1
		' Empty or reversed ranges, negative record numbers and periods below 1 all end the run
		' before any averages are computed.
		If lSignalLen <= 0 Or lFastLen < 1 Or lSlowLen < 1 Then Exit Sub
		If lEndRec < 0 Then Exit Sub
		If lStartRec < 0 Then Exit Sub
		If lStartRec > lEndRec Then Exit Sub
		
		'Create the Moving Averages
		If Not oIndicators.indExpMovAvg(lStartRec, lSignalLen , oDP.ArrClose(), lFastLen, afFastMA) Then Exit Sub
		If Not oIndicators.indExpMovAvg(lStartRec, lSignalLen , oDP.ArrClose(), lSlowLen, afSlowMA) Then Exit Sub
		
		'Create Signals
		If lFastLen > lSlowLen Then
			lTotalLen = lFastLen
		Else
			lTotalLen = lSlowLen
		End If
		
		' With start 0 and periods 10 and 30 the first record checked is 29.
		lStartIndex = lStartRec + lTotalLen - 1
		For i = lStartIndex To lEndRec
			' The previous values start at 0 and are equal, so the first record checked can never
			' signal; a crossing needs an earlier record where the averages differed.
			If afOldFastMA < afOldSlowMA AndAlso afFastMA(i) > afSlowMA(i) Then
				' Longs are marked at the fast average and shorts at the slow average, both in the
				' price zone.
				oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afFastMA(i), enuPCDChartZone.enuChartZonePricePlot)
			ElseIf afOldFastMA > afOldSlowMA AndAlso afFastMA(i) < afSlowMA(i) Then
				oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afSlowMA(i), enuPCDChartZone.enuChartZonePricePlot)
			End If
			' Records where the averages are equal do not replace the previous pair, so a cross
			' that touches equality still counts: fast 9 and slow 10, then 10 and 10, then 11 and
			' 10 gives a long on the third record.
			If afFastMA(i) <> afSlowMA(i) Then
				afOldFastMA = afFastMA(i)
				afOldSlowMA = afSlowMA(i)
			End If
		Next i
		
		If bPlot Then
			'Plot the system
			lStartIndex = GetStartIndex(afFastMA)
			' Each line starts at its own GetStartIndex offset and takes colour, style and width
			' from display slot 0 or 1.
			oPlot.PlotPriceIndicator(lStartRec + lStartIndex, lEndRec, afFastMA, manLineColor(0), manLineStyle(0), manLineWidth(0))

			lStartIndex = GetStartIndex(afSlowMA)
			oPlot.PlotPriceIndicator(lStartRec + lStartIndex, lEndRec, afSlowMA, manLineColor(1), manLineStyle(1), manLineWidth(1))
		End If
	End Sub
End Class
