' Builds the Hurst Cycle Trader system from two shifted moving-average band objects, one fast and
' one slow, configured from the system's fifteen parameters. Their band lines are smoothed, and
' each bar is flagged as a long or short candidate when the close sits near the fast band and both
' bands agree within a multiple of the ATR. The flags then go to a trend line object along with
' the signals and plot objects. CreateSignals and CreatePlot both run through RunHurst, and only
' the plot path goes on to draw the fast and slow cycle lines.
Imports ZenveLor

Public Class CSystemHURST
	Inherits ZenveLor.CSystemBase

	''' <summary>
	''' Parameters are registered in the order RunHurst reads them by index, fast before slow in
	''' each pair. The four display lines give indices 0 to 3 for the colors, widths and styles of
	''' the two trend lines and the fast and slow cycle plots.
	''' </summary>
	Public Sub New()
		InitializeDescription("Hurst Cycle Trader", "HURST", "Long near the lower and short beyond the upper of fast and slow shifted moving average envelopes that agree, filtered by valid curved trend line breaks.")
		InitializeSystem(enuSystemClass.enuSystemClassTrend)
		InitializeParameters(15, New String() {"Fast Duration", "Slow Duration", "Fast Cycle Period", "Slow Cycle Period", "Fast ATR Width", "Slow ATR Width", "Shift", "Long Width Multiple", "Short Width Multiple", "Trend Line Min Bars", "Trend Line Max Bars", "Trend Line R-Squared", "Band Deviation", "MA Type", "ATR Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {10, 20, 5, 10, 1.5, 2.5, 5, 0.5, 0.5, 5, 32, 0.95, 1, 0, -1})
		InitializeDisplaySettings(4, New String() {"Short Trend Line", "Long Trend Line", "Fast Cycle", "Slow Cycle"})
	End Sub
	
	''' <summary>
	''' The summed parameters are Slow Duration, Slow Cycle Period and Shift, the same sum RunHurst
	''' uses for the first bar it tests; with the defaults, 20 + 10 + 5 gives 35.
	''' </summary>
	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
		Const FUNCTION_NAME As String = "WarmupPeriod"
		Dim sError As String = String.Empty
		
		Try
			
			With Me
				' Sums the maximum values of parameters 1, 3 and 6. The Single sum converts to
				' Integer with banker's rounding.
				WarmupPeriod = (afMaxParm(1) + afMaxParm(3) + afMaxParm(6))
			End With
			
			
			Exit Function
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
		End Try
		
	End Function
	
	Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
		Const FUNCTION_NAME As String = "CreateSignals"
		Dim sError As String = String.Empty
		Try
			
			' Signal generation passes no plot object and bPlot False, so RunHurst returns right
			' after the trend line step.
			RunHurst(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
			
			Exit Sub
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
		End Try
		
	End Sub
	
	Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
		Const FUNCTION_NAME As String = "CreatePlot"
		Dim sError As String = String.Empty
		Try
			
			' Plotting always covers records 0 to NumRec - 1, whatever range the signals were
			' built for.
			RunHurst(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
			
			Exit Sub
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
		End Try
		
	End Sub
	
	''' <summary>
	''' nStartRec and nEndRec bound the bars tested for crossings and handed to the trend line, but
	''' the bands and their averages are computed from record 0. An invalid range, or a duration or
	''' cycle period below 1, returns before any signal is produced.
	''' </summary>
	Private Sub RunHurst(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)
		
		Dim bLong() As Boolean
		Dim bShort() As Boolean
		
		Dim afChan() As Single
		Dim afLLineS() As Single
		Dim afTrafS() As Single
		Dim afSLineS() As Single
		Dim afLineS() As Single
		Dim afPeakS() As Single
		Dim afCycS() As Single
		Dim afLLineF() As Single
		Dim afTrafF() As Single
		Dim afSLineF() As Single
		Dim afLineF() As Single
		Dim afPeakF() As Single
		Dim afCycF() As Single
		Dim afFore() As Single
		
		Dim bEntryFilter As Boolean
		
		Dim fATR As Single
		Dim fClose As Single
		
		Dim lCount As Integer
		Dim lIndex As Integer
		
		'system parameter(s)
		
		'slow
		Dim lDurS As Integer
		Dim lCyclePeriodS As Integer
		Dim fATRWidthS As Single
		
		'fast
		Dim lDurF As Integer
		Dim lCyclePeriodF As Integer
		Dim fATRWidthF As Single
		
		Dim lShift As Integer
		
		Dim fBandDev As Single
		
		Dim fTrendLineRSquaredVal As Single
		Dim fLongWidthMult As Single
		Dim fShortWidthMult As Single
		
		Dim lTrendLineMinBars As Integer
		Dim lTrendLineMaxBars As Integer
		
		Dim oSlowMA As CShiftedMA
		Dim oFastMA As CShiftedMA
		Dim oTrendLine As CValidTrendLine
		
		' Parameters come in fast/slow pairs, so index 1 is the slow duration and index 0 the fast
		' one; cycle period (3/2) and ATR width (5/4) follow the same pattern.
		lDurS = CInt(Me.ParameterValue(1))
		lDurF = CInt(Me.ParameterValue(0))
		lCyclePeriodS = CInt(Me.ParameterValue(3))
		lCyclePeriodF = CInt(Me.ParameterValue(2))
		fATRWidthS = Me.ParameterValue(5)
		fATRWidthF = Me.ParameterValue(4)
		lShift = CInt(Me.ParameterValue(6))
		fLongWidthMult = Me.ParameterValue(7)
		fShortWidthMult = Me.ParameterValue(8)
		
		oTrendLine = New CValidTrendLine
		
		lTrendLineMinBars = CInt(Me.ParameterValue(9))
		lTrendLineMaxBars = CInt(Me.ParameterValue(10))
		fTrendLineRSquaredVal = Me.ParameterValue(11)
		fBandDev = Me.ParameterValue(12)
		
		oSlowMA = New CShiftedMA
		oFastMA = New CShiftedMA
		
		ReDim afCycF(oDP.NumRec - 1)
		ReDim afPeakF(oDP.NumRec - 1)
		ReDim afCycS(oDP.NumRec - 1)
		ReDim afPeakS(oDP.NumRec - 1)
		
		'don't process bogus request(s)
		lCount = nEndRec - nStartRec + 1
		If lCount <= 0 Then Exit Sub
		If nEndRec < 0 Then Exit Sub
		If nStartRec < 0 Then Exit Sub
		If nStartRec > nEndRec Then Exit Sub
		
		ReDim afChan(oDP.NumRec - 1)
		ReDim afFore(oDP.NumRec - 1)
		
		'Bad cycle parameter(s)?
		If lCyclePeriodS < 1 Or lDurS < 1 Then Exit Sub
		' Both MAs must pass this check; a failure in either one stops the whole run.
		If lCyclePeriodF < 1 Or lDurF < 1 Then Exit Sub
		
		'get trend lines over entire data series
		ReDim afSLineF(oDP.NumRec - 1)
		ReDim afLLineF(oDP.NumRec - 1)
		ReDim afSLineS(oDP.NumRec - 1)
		ReDim afLLineS(oDP.NumRec - 1)
		
		ReDim bLong(oDP.NumRec - 1)
		ReDim bShort(oDP.NumRec - 1)
		
		ReDim afLineF(oDP.NumRec - 1)
		ReDim afTrafF(oDP.NumRec - 1)
		ReDim afLineS(oDP.NumRec - 1)
		ReDim afTrafS(oDP.NumRec - 1)
		
		' Both MAs share the shift, the MA type (parameter 13) and the ATR periods (parameter 14),
		' and they differ only in duration, cycle period and ATR width.
		oSlowMA.ParameterValue(0) = lDurS
		oSlowMA.ParameterValue(1) = lCyclePeriodS
		oSlowMA.ParameterValue(2) = fATRWidthS
		oSlowMA.ParameterValue(3) = lShift
		oSlowMA.ParameterValue(4) = CInt(Me.ParameterValue(13))
		oSlowMA.ParameterValue(5) = CInt(Me.ParameterValue(14))
		
		oFastMA.ParameterValue(0) = lDurF
		oFastMA.ParameterValue(1) = lCyclePeriodF
		oFastMA.ParameterValue(2) = fATRWidthF
		oFastMA.ParameterValue(3) = lShift
		oFastMA.ParameterValue(4) = CInt(Me.ParameterValue(13))
		oFastMA.ParameterValue(5) = CInt(Me.ParameterValue(14))
		
		' CalculateBands fills the Line and Traf arrays that the smoothing below reads, so it must
		' run first.
		oSlowMA.CalculateBands(oDP, oIndicators, afLineS, afTrafS)
		oFastMA.CalculateBands(oDP, oIndicators, afLineF, afTrafF)
		
		' Each band line gets a 3-bar simple average. Longs test the smoothed Traf lines
		' (afLLine*) and shorts the smoothed Line values (afSLine*). The averages run from record 0,
		' as the bands do, so the first bars of a range that starts later are smoothed too.
		oIndicators.indSimpleMovAvg(0, nEndRec + 1, afLineF, 3, afSLineF)
		oIndicators.indSimpleMovAvg(0, nEndRec + 1, afTrafF, 3, afLLineF)
		
		oIndicators.indSimpleMovAvg(0, nEndRec + 1, afLineS, 3, afSLineS)
		oIndicators.indSimpleMovAvg(0, nEndRec + 1, afTrafS, 3, afLLineS)
		
		
		'FIND CROSSINGS OF THE BANDS
		For lIndex = Math.Max(nStartRec, lDurS + lShift + lCyclePeriodS) To nEndRec
			' Bars before the slow warmup keep the False that ReDim gave them, so no flag exists
			' there.
			fATR = oDP.ATR(lIndex)
			fClose = oDP.Close(lIndex)
			' Example with ATR 2, Long Width Multiple 0.5 and Band Deviation 1: a long needs the
			' close less than 1 above the smoothed fast Traf line, and any close below it
			' qualifies. The smoothed slow and fast Traf lines must also be no more than 2 apart.
			bLong(lIndex) = ((fClose - afLLineF(lIndex)) < (fLongWidthMult * fATR)) AndAlso (Math.Abs(afLLineS(lIndex) - afLLineF(lIndex)) <= (fATR * fBandDev))
			' With the same ATR 2 and Short Width Multiple 0.5, a short needs the close more than
			' 1 above the smoothed fast Line, with the smoothed slow and fast Lines within 2 of
			' each other.
			bShort(lIndex) = ((fClose - afSLineF(lIndex)) > (fShortWidthMult * fATR)) AndAlso (Math.Abs(afSLineS(lIndex) - afSLineF(lIndex)) <= (fATR * fBandDev))
		Next 
		
		
		'FILTER CROSSINGS
		oTrendLine.SetTrendLineParameters(lTrendLineMinBars, lTrendLineMaxBars, fTrendLineRSquaredVal)
		
		'get valid trendlines by filtering
		oTrendLine.SetSignalParameters(0, 0, 0)
		oTrendLine.SetAnnotate(0)
		
		' The whole flag arrays are passed along with the requested range, and display indices 0
		' and 1 style the two trend lines; oPlot is Nothing on the signal path.
		oTrendLine.CalcTrendline(nStartRec, nEndRec, oDP, oSignals, oPlot, True, bLong, bShort, manLineColor(0), manLineWidth(0), manLineStyle(0), manLineColor(1), manLineWidth(1), manLineStyle(1))
		
		If (Not bPlot) Then Exit Sub
		
		' The slow cycle and peak lines use display index 3 and start at nStartRec plus the slow
		' warmup, which equals the loop's first bar because CreatePlot passes 0. Nothing is drawn
		' when GetEntryFilterData returns False.
		If (oSlowMA.GetEntryFilterData(oDP, oIndicators, afCycS, afPeakS, bEntryFilter)) Then
			
			oPlot.PlotPriceIndicator(nStartRec + lDurS + lShift + lCyclePeriodS, nEndRec, afCycS, manLineColor(3), manLineStyle(3), manLineWidth(3))
			oPlot.PlotPriceIndicator(nStartRec + lDurS + lShift + lCyclePeriodS, nEndRec, afPeakS, manLineColor(3), manLineStyle(3), manLineWidth(3))
			
		End If
		
		
		' The fast lines use display index 2 and the shorter fast warmup: 10 + 5 + 5 = 20 with the
		' defaults.
		If (oFastMA.GetEntryFilterData(oDP, oIndicators, afCycF, afPeakF, bEntryFilter)) Then
			
			oPlot.PlotPriceIndicator(nStartRec + lDurF + lShift + lCyclePeriodF, nEndRec, afCycF, manLineColor(2), manLineStyle(2), manLineWidth(2))
			oPlot.PlotPriceIndicator(nStartRec + lDurF + lShift + lCyclePeriodF, nEndRec, afPeakF, manLineColor(2), manLineStyle(2), manLineWidth(2))
			
		End If
		
		
	End Sub
	
End Class
