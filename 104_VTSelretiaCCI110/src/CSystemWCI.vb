' Two CCI-based trading systems plug into the CSystemBase framework, and each exposes the same
' three overrides. CreatePlot runs the class's shared RunSignals routine over every record with
' plotting on. CreateSignals runs it over a caller-given record range with no plot object. Both
' read the parameter values by index and pass the base class's line color, style and width arrays.
' RunSignals gets the CCI from the indicator library, zeros the warm-up bars, walks the bars once
' adding long and short signals, and, when plotting, clips the CCI to ±300 and draws it.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Hook-from-extreme system. All signal state lives in locals of the shared RunSignals, so an
''' instance carries nothing from one run to the next.
''' </summary>
Public Class CciSystemHfe
	Inherits CSystemBase

	Public Sub New()
		InitializeDescription("Selretia CCI Hook From Extreme", "WCIHFE", "Reversal system: sells when the CCI hooks down from above the extreme level by more than the hook size, buys when it hooks up from below the negative level.")
		InitializeSystem(enuSystemClass.enuSystemClassOscillator)
		' Parameter order matters because both entry points read by index: 0 is the CCI period, 1
		' the extreme level and 2 the hook size, with defaults 14, 100 and 20.
		InitializeParameters(3, New String() {"CCI Periods", "Extreme Level", "Hook Size"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {14, 100, 20})
		' Entry 0 styles the CCI line, while RunSignals indexes the color array by enuSignals
		' value for the hook markers.
		InitializeDisplaySettings(3, New String() {"CCI", "Long Hook", "Short Hook"})
	End Sub
	
	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
		'
		'  ENTRY POINT FOR SIGNAL GENERATION WITH PLOT
		'
		Dim sNativeInfo As String = String.Empty
		' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers can still
		' reach the native exception record; exceptions the filter rejects are not caught here and
		' pass on to the caller.
		Try
			
			' Plotting always covers the whole series from record 0, whatever range a signal-only
			' run uses.
			Call RunSignals(0, oDP.NumRec - 1, CInt(ParameterValue(0)), CInt(ParameterValue(1)), CInt(ParameterValue(2)), oDP, oSignals, oIndicators, oPlot, True, manLineColor, manLineStyle, manLineWidth)
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			
			' Logging is the only recovery here, and any signals already added to oSignals before
			' the failure remain.
			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			
		End Try
	End Sub
	
	Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
		'
		'  ENTRY POINT FOR SIGNAL GENERATION ONLY
		'
		Dim sNativeInfo As String = String.Empty
		Try
			
			' No plot object is passed and bPlot is False, so RunSignals never touches oPlot on
			' this path.
			Call RunSignals(nStartRec, nEndRec, CInt(ParameterValue(0)), CInt(ParameterValue(1)), CInt(ParameterValue(2)), oDP, oSignals, oIndicators, Nothing, False, manLineColor, manLineStyle, manLineWidth)
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			
			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			
		End Try
	End Sub
	
	Public Overrides Function WarmupPeriod(ByRef afMaxParam As Single()) As Integer
		
		'  WarmupPeriod() - This function returns the number of records required before
		'                   a system is able to start generating meaningful signals.
		Dim sNativeInfo As String = String.Empty
		Try
			
			' The warm-up is the largest CCI period from afMaxParam(0), while RunSignals itself
			' waits two periods before its first evaluation.
			WarmupPeriod = CInt(afMaxParam(0))
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			
			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			
		End Try
	End Function
	
	''' <summary>
	''' Exits without signals when the range is no longer than two CCI periods or the CCI call
	''' fails. oPlot may be Nothing only when bPlot is False.
	''' </summary>
	Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nCCIPeriods As Integer, ByVal fExtreme As Single, ByVal fHookMagnitude As Single, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short)
		
		' **************************************************************************************************
		'   LOCAL DECLARATIONS, SUBROUTINE
		' **************************************************************************************************
		
		Dim afCCI() As Single
		' Arming flags: afRisePrev turns True on any rising bar and is cleared by a short, and
		' afFallPrev likewise for falling bars and longs. Each hook therefore needs a counter-move
		' after the previous signal on the same side.
		Dim afFallPrev As Boolean, afRisePrev As Boolean
		' Sized to nEndRec so they can be indexed by record number from 0 to nEndRec; they are
		' only handed to the plot calls.
		Dim anPlotCol(nEndRec) As Single, anPlotRow(nEndRec) As Single
		
		' CCI extreme thresholds and their labels on the indicator scale
		
		Dim afExtremes(1) As Single
		' Two reference levels at plus and minus the extreme, drawn when plotting; an extreme of
		' 100 gives lines at 100 and -100.
		Dim asExtremes(1) As String
		afExtremes(0) = fExtreme
		afExtremes(1) = -fExtreme
		asExtremes(0) = CStr(fExtreme)
		asExtremes(1) = CStr(-fExtreme)
		
		
		
		' ********************************************************************************************************
		'  EVENT-GENERATION INDICATOR AND LOCAL DECLARATIONS
		'
		'  Here the only indicator to be derived is CCI.  All such calculations are complete before
		'  the bar-to-bar processing loop is entered.
		' ********************************************************************************************************
		
		Dim nNumRecs As Integer, nFirstEvalRec As Integer
		
		' Record count handed to indCCI; a range of 0 to 99 gives 100.
		nNumRecs = nEndRec - nStartRec + 1
		
		' To eliminate the startup anomaly, we must only start evaluating CCI after two full
		' look-back ranges have elapsed.
		
		nFirstEvalRec = nStartRec + 2 * nCCIPeriods
		' Example: start 0 and 14 periods give a first evaluated record of 28, so with nEndRec of
		' 28 or less no bar is left to compare and nothing is signalled.
		If nFirstEvalRec >= nEndRec Then Exit Sub
		
		' GET CCI VALUES
		
		If Not oIndicators.indCCI(nStartRec, nNumRecs, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), nCCIPeriods, afCCI) Then Exit Sub
		
		' Eliminate the startup anomaly - force CCI back to zero for the first full look-back distance.
		
		Dim n As Integer
		
		' Zeroing uses absolute indices 0 to nFirstEvalRec - 1, so neither the hook tests nor the
		' plot see the early CCI values.
		For n = 0 To nFirstEvalRec - 1
			
			afCCI(n) = 0
			
		Next 
		
		'  INITIALIZE FULL PLOT GRAPH VALUES
		
		For n = 0 To nEndRec
			
			' Every bar's plot pair starts at 300 and -300, the same bounds the CCI is clipped to
			' before plotting.
			anPlotRow(n) = 300
			anPlotCol(n) = -300
			
		Next 
		
		' ------------------------------------------------------------------------------
		'  BAR-TO-BAR LOOP STARTS HERE
		' ------------------------------------------------------------------------------
		
		For n = nFirstEvalRec + 1 To nEndRec
			
			' Short hook: the previous CCI is above the extreme and the one-bar drop exceeds the
			' hook size. With extreme 100 and hook 20, 130 then 105 drops 25 and fires, while 130
			' then 115 drops only 15 and does not; a drop of exactly 20 is also ignored.
			If afCCI(n - 1) > fExtreme And ((afCCI(n - 1) - afCCI(n)) > fHookMagnitude) And afRisePrev Then
				
				Call oSignals.AddSignal(enuSignals.enuSignalsShort, n)
				If bPlot = True Then
					
					' The marker sits 20 points above the current CCI, and a tick is drawn from 20
					' above the previous bar's CCI down to that CCI.
					Call oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, n, afCCI(n) + 20, enuPCDChartZone.enuChartZoneSystemPlot)
					Call oPlot.PlotFullLine(n - 1, afCCI(n - 1) + 20, n, afCCI(n - 1), anColor(enuSignals.enuSignalsShort), enuLineStyle.enuLineStyleSolid, 1, anPlotCol, anPlotRow)
					
				End If
				' Disarms shorts until a later bar rises. The flag updates below still run for
				' this falling bar, so it arms longs.
				afRisePrev = False
				
			ElseIf (afCCI(n - 1) < -fExtreme) And ((afCCI(n) - afCCI(n - 1)) > fHookMagnitude) And afFallPrev Then
				
				' The long hook mirrors the short one; with extreme 100 and hook 20, a move from
				' -130 to -105 fires.
				Call oSignals.AddSignal(enuSignals.enuSignalsLong, n)
				If bPlot = True Then
					
					' Mirror of the short plot: a tick from 20 below the previous CCI up to it,
					' and a marker 20 below the current CCI.
					Call oPlot.PlotFullLine(n - 1, afCCI(n - 1) - 20, n, afCCI(n - 1), anColor(enuSignals.enuSignalsLong), enuLineStyle.enuLineStyleSolid, 1, anPlotCol, anPlotRow)
					Call oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, n, afCCI(n) - 20, enuPCDChartZone.enuChartZoneSystemPlot)
					
				End If
				afFallPrev = False
				
			End If
			
			' Flags are updated after the signal tests, so a bar's own move arms hooks only on
			' later bars; an unchanged CCI arms neither side.
			If afCCI(n) > afCCI(n - 1) Then
				
				afRisePrev = True
				
			End If
			
			If afCCI(n) < afCCI(n - 1) Then
				
				afFallPrev = True
				
			End If
			
		Next 
		
		' ------------------------------------------------------------------------------
		'  BAR-TO-BAR LOOP ENDS HERE
		' ------------------------------------------------------------------------------
		
		
		'  PROCESS INDICATOR PLOT LABELS
		
		
		If bPlot = True Then
			
			' FORCE FULL PLOT GRAPH VALUES INTO SCALE
			
			For n = 0 To nEndRec
				
				' Clipping happens only when plotting and after all signals are placed, so it
				' changes the drawn line but never a signal.
				If afCCI(n) > 300 Then afCCI(n) = 300
				If afCCI(n) < -300 Then afCCI(n) = -300
				
			Next 
			' The scale is set first, then the extreme levels, the signals and the CCI line from
			' the first evaluated record are drawn on it.
			Call oPlot.PlotFullScaleAuto(anPlotCol, anPlotRow)
			
			'  PLOT CCI EXTREME THRESHOLDS
			
			Call oPlot.PlotFullScaleCustom(2, afExtremes, asExtremes, anPlotCol, anPlotRow, False, 3)
			
			'  PLOT SIGNALS
			
			Call oPlot.PlotFullSignals(oSignals, anPlotCol, anPlotRow)
			
			'  PLOT CCI LINE IN STANDARD FASHION
			
			Call oPlot.PlotFullIndicator(nFirstEvalRec, oDP.NumRec - 1, afCCI, anColor(0), anStyle(0), anWidth(0), anPlotCol, anPlotRow)
			
		End If
		
	End Sub
	
End Class

''' <summary>
''' Horizontal-trendline-break system. Instead of one-bar hooks it keeps short histories of
''' confirmed CCI swing highs and lows in locals of its shared RunSignals.
''' </summary>
Public Class CciSystemHtlb
	Inherits CSystemBase

	Public Sub New()
		InitializeDescription("Selretia CCI Horizontal Trendline Break", "WCIHTLB", "Break system: tracks confirmed CCI pivots and signals when the CCI crosses a line through at least Bump Count nearly equal pivots.")
		InitializeSystem(enuSystemClass.enuSystemClassPattern)
		' Indices 0 to 4 are CCI period, pivot sense, cushion, inner threshold and bump count,
		' with defaults 14, 30, 20, 100 and 2. Both entry points pass bump count after oDP to
		' match the RunSignals signature.
		InitializeParameters(5, New String() {"CCI Periods", "Pivot Sense", "Cushion", "Inner Threshold", "Bump Count"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {14, 30, 20, 100, 2})
		InitializeDisplaySettings(3, New String() {"CCI", "Long Break", "Short Break"})
	End Sub
	
	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
		'
		'  ENTRY POINT FOR SIGNAL GENERATION WITH PLOT
		'
		Dim sNativeInfo As String = String.Empty
		Try
			
			Call RunSignals(0, oDP.NumRec - 1, CInt(ParameterValue(0)), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CInt(ParameterValue(3)), oDP, CInt(ParameterValue(4)), oSignals, oIndicators, oPlot, True, manLineColor, manLineStyle, manLineWidth)
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			
			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			
		End Try
	End Sub
	
	Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
		'
		'  ENTRY POINT FOR SIGNAL GENERATION ONLY
		'
		Dim sNativeInfo As String = String.Empty
		Try
			
			' Signal-only path: oPlot is Nothing and bPlot is False.
			Call RunSignals(nStartRec, nEndRec, CInt(ParameterValue(0)), CInt(ParameterValue(1)), CInt(ParameterValue(2)), CInt(ParameterValue(3)), oDP, CInt(ParameterValue(4)), oSignals, oIndicators, Nothing, False, manLineColor, manLineStyle, manLineWidth)
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			
			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			
		End Try
	End Sub
	
	Public Overrides Function WarmupPeriod(ByRef afMaxParam As Single()) As Integer
		
		'  WarmupPeriod() - This function returns the number of records required before
		'                   a system is able to start generating meaningful signals.
		Dim sNativeInfo As String = String.Empty
		Try
			
			' Only the largest CCI period counts here; the pivot histories fill up later inside
			' RunSignals.
			WarmupPeriod = CInt(afMaxParam(0))
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			
			Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			
		End Try
	End Function
	
	''' <summary>
	''' Each bar is first tested for a break of a level through nearly equal earlier pivots, then
	''' swing tracking runs, so a pivot confirmed on a bar affects only later bars.
	''' </summary>
	Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nCCIPeriods As Integer, ByVal nPivotSense As Integer, ByVal fCushion As Single, ByVal fInnerThreshold As Single, ByVal oDP As CNSDPBase, ByVal nBumpCount As Integer, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short)
		
		' **************************************************************************************************
		'   LOCAL DECLARATIONS, SUBROUTINE
		' **************************************************************************************************
		
		Dim afCCI() As Single
		' afThumpedHighBump is set when a downswing makes a new low and cleared by a long.
		' afThumpedLowBump is set by a new high in an upswing and cleared by a short.
		Dim afThumpedHighBump As Boolean, afThumpedLowBump As Boolean
		Dim fInnerThumpThreshold As Single, nBumpCountFound As Integer
		Dim anPlotCol(nEndRec) As Single, anPlotRow(nEndRec) As Single
		' Index 1 holds the latest confirmed pivot and higher indices hold older ones, up to 2 ×
		' bump count + 1. Index 0 is never assigned and feeds the shift as 0. With bump count 2
		' the arrays run from 0 to 5.
		Dim afHighBumpThresholds(nBumpCount * 2 + 1) As Single
		Dim anHighBumpBars(nBumpCount * 2 + 1) As Integer
		Dim afLowBumpThresholds(nBumpCount * 2 + 1) As Single
		Dim anLowBumpBars(nBumpCount * 2 + 1) As Integer
		
		
		
		' ********************************************************************************************************
		'  EVENT-GENERATION INDICATOR AND LOCAL DECLARATIONS
		'
		'  Here the only indicator to be derived is CCI.  All such calculations are complete before
		'  the bar-to-bar processing loop is entered.
		' ********************************************************************************************************
		
		Dim nNumRecs As Integer, nFirstEvalRec As Integer
		Dim n As Integer, j As Integer
		Dim afFoundHighBump As Boolean, afFoundLowBump As Boolean
		Dim fHighestHighBump As Single, fLowestLowBump As Single
		Dim nBumpCountThumpMax As Integer, nBumpCountThumpMin As Integer
		' nPivotTrend is 1 in an upswing and -1 in a downswing. fLastPivot and nLastPivotBar track
		' the current swing's running extreme until a retreat confirms it.
		Dim nPivotTrend As Integer, nLastPivotBar As Integer, fLastPivot As Single
		
		nNumRecs = nEndRec - nStartRec + 1
		
		' To eliminate the startup anomaly, we must only start evaluating CCI after two full
		' look-back ranges have elapsed.
		
		nFirstEvalRec = nStartRec + 2 * nCCIPeriods
		' Same guard as the hook system: the range must extend past two CCI periods.
		If nFirstEvalRec >= nEndRec Then Exit Sub
		
		' GET CCI VALUES
		
		If Not oIndicators.indCCI(nStartRec, nNumRecs, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), nCCIPeriods, afCCI) Then Exit Sub
		
		' Eliminate the startup anomaly - force CCI back to zero for the first full look-back distance.
		
		For n = 0 To nFirstEvalRec - 1
			
			afCCI(n) = 0
			
		Next 
		
		'  INITIALIZE FULL PLOT GRAPH VALUES
		
		For n = 0 To nEndRec
			
			anPlotRow(n) = 300
			anPlotCol(n) = -300
			
		Next 
		
		'   FIND AND SAVE THE LAST PIVOT TO DETERMINE THE INITIAL TREND AND BUMP THRESHOLDS
		
		If afCCI(nFirstEvalRec) > afCCI(nFirstEvalRec - 1) Then
			
			' The initial trend is up when the first evaluated bar rises. The previous bar was
			' zeroed above, so the seeded low threshold is -30 at bar nFirstEvalRec - 1.
			nPivotTrend = 1
			anLowBumpBars(1) = nFirstEvalRec - 1
			afLowBumpThresholds(1) = afCCI(nFirstEvalRec - 1) - 30
			fLastPivot = afCCI(nFirstEvalRec)
			nLastPivotBar = nFirstEvalRec
			
		Else
			
			' Otherwise the trend starts down, with a seeded high threshold of +30 at the zeroed
			' previous bar.
			nPivotTrend = -1
			anHighBumpBars(1) = nFirstEvalRec - 1
			afHighBumpThresholds(1) = afCCI(nFirstEvalRec - 1) + 30
			fLastPivot = afCCI(nFirstEvalRec)
			nLastPivotBar = nFirstEvalRec
			
		End If
		
		' ------------------------------------------------------------------------------
		'  BAR-TO-BAR LOOP STARTS HERE
		' ------------------------------------------------------------------------------
		
		For n = nFirstEvalRec To nEndRec
			
			' Found flags are reset on every bar, so only the current bar can fire.
			afFoundHighBump = False : afFoundLowBump = False
			
			'   SEE IF WE HAVE A BUMP FORMATION TYPE BAR - IF SO, ADD IT TO OUR KEEP LIST
			
			If afCCI(n) > afCCI(n - 1) And afCCI(n) > afHighBumpThresholds(1) And afThumpedHighBump = True Then
				
				' High candidate: a rising bar above the latest high pivot while armed. The scan
				' walks to older pivots, keeping the highest one passed, and stops at the first
				' still above the CCI. nBumpCountFound is that index, or 2 × bump count when none
				' blocks.
				fHighestHighBump = afHighBumpThresholds(1)
				nBumpCountFound = nBumpCount * 2
				For j = 2 To nBumpCount * 2
					
					If afCCI(n) < afHighBumpThresholds(j) Then
						
						nBumpCountFound = j
						Exit For
						
					Else
						
						fHighestHighBump = Max(fHighestHighBump, afHighBumpThresholds(j))
						
					End If
					
				Next 
				nBumpCountThumpMax = 0
				If nBumpCountFound > 1 Then
					
					' Counts pivots within the cushion of the highest whose older neighbouring low
					' bar lies past the warm-up, which excludes the seeded and zero-filled slots.
					For j = 1 To Min(nBumpCount * 2, nBumpCountFound - 1)
						
						If afHighBumpThresholds(j) >= (fHighestHighBump - fCushion) And anLowBumpBars(j + 1) > nFirstEvalRec Then nBumpCountThumpMax = nBumpCountThumpMax + 1
						
					Next 
					
				End If
				
				' The level is the highest pivot minus half the cushion; highest 82 and cushion 20
				' give 72.
				fInnerThumpThreshold = (2 * fHighestHighBump - fCushion) / 2
				
				' Example with bump count 2, cushion 20 and inner threshold 100: high pivots 75,
				' 82 and 120 with the CCI going from 60 to 90 stop the scan at 3 and count 75 and
				' 82, both at least 62. The level 72 is inside ±100, and 90 > 82 > 60, so a long
				' fires if the neighbouring lows lie past the warm-up.
				afFoundHighBump = (nBumpCountThumpMax >= nBumpCount) And (afCCI(n) > fHighestHighBump And fHighestHighBump > afCCI(n - 1) And afThumpedHighBump = True) And (fInnerThumpThreshold < fInnerThreshold And fInnerThumpThreshold > -fInnerThreshold)
				
			ElseIf afCCI(n) < afCCI(n - 1) And afCCI(n) < afLowBumpThresholds(1) And afThumpedLowBump = True Then
				
				' Low candidate mirrors the high one: a falling CCI, the lowest pivot passed, and
				' the first older pivot still below the CCI stops the scan.
				fLowestLowBump = afLowBumpThresholds(1)
				nBumpCountFound = nBumpCount * 2
				For j = 2 To nBumpCount * 2
					
					If afCCI(n) > afLowBumpThresholds(j) Then
						
						nBumpCountFound = j
						Exit For
						
					Else
						
						fLowestLowBump = Min(fLowestLowBump, afLowBumpThresholds(j))
						
					End If
					
				Next 
				nBumpCountThumpMin = 0
				If nBumpCountFound > 1 Then
					
					For j = 1 To Min(nBumpCount * 2, nBumpCountFound - 1)
						
						If afLowBumpThresholds(j) <= (fLowestLowBump + fCushion) And anHighBumpBars(j + 1) > nFirstEvalRec Then nBumpCountThumpMin = nBumpCountThumpMin + 1
						
					Next 
					
				End If
				
				' The level is the lowest pivot plus half the cushion; -82 and cushion 20 give
				' -72.
				fInnerThumpThreshold = (2 * fLowestLowBump + fCushion) / 2
				
				' A short needs bump count lows within the cushion, a cross below the lowest pivot
				' on this bar, and a level strictly inside ±inner threshold.
				afFoundLowBump = (nBumpCountThumpMin >= nBumpCount) And (afCCI(n) < fLowestLowBump And fLowestLowBump < afCCI(n - 1) And afThumpedLowBump = True) And (fInnerThumpThreshold < fInnerThreshold And fInnerThumpThreshold > -fInnerThreshold)
				
			End If
			
			If afFoundHighBump = True Then
				
				' Disarms long breaks until a downswing makes a new low; the branches are
				' exclusive, so each bar gives at most one signal.
				afThumpedHighBump = False
				Call oSignals.AddSignal(enuSignals.enuSignalsLong, n)
				If bPlot = True Then
					
					Call oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, n, afCCI(n) - 20, enuPCDChartZone.enuChartZoneSystemPlot)
					' The break line runs at the level from the bar stored for pivot
					' nBumpCountFound - 1 to the current bar.
					Call oPlot.PlotFullLine(anHighBumpBars(nBumpCountFound - 1), fInnerThumpThreshold, n, fInnerThumpThreshold, anColor(enuSignals.enuSignalsLong), enuLineStyle.enuLineStyleSolid, anWidth(enuSignals.enuSignalsLong), anPlotCol, anPlotRow)
					
				End If
				
			ElseIf afFoundLowBump = True Then
				
				afThumpedLowBump = False
				Call oSignals.AddSignal(enuSignals.enuSignalsShort, n)
				If bPlot = True Then
					
					Call oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, n, afCCI(n) + 20, enuPCDChartZone.enuChartZoneSystemPlot)
					Call oPlot.PlotFullLine(anLowBumpBars(nBumpCountFound - 1), fInnerThumpThreshold, n, fInnerThumpThreshold, anColor(enuSignals.enuSignalsShort), enuLineStyle.enuLineStyleSolid, anWidth(enuSignals.enuSignalsLong), anPlotCol, anPlotRow)
					
				End If
				
			End If
			
			'   SEE IF IT'S TIME TO START A NEW PIVOT SERIES
			
			If nPivotTrend > 0 Then
				
				' In an upswing a higher CCI extends the swing high and arms short breaks.
				If afCCI(n) > fLastPivot Then
					
					fLastPivot = afCCI(n)
					nLastPivotBar = n
					afThumpedLowBump = True
					
				ElseIf afCCI(n) < (fLastPivot - nPivotSense) Then
					
					' A retreat of more than pivot sense confirms the high: the history shifts
					' older, dropping the oldest slot, and the pivot enters at index 1. With sense
					' 30, a high of 85 confirms when the CCI falls below 55.
					For j = nBumpCount * 2 + 1 To 1 Step -1
						
						afHighBumpThresholds(j) = afHighBumpThresholds(j - 1)
						anHighBumpBars(j) = anHighBumpBars(j - 1)
						
					Next 
					afHighBumpThresholds(1) = fLastPivot
					anHighBumpBars(1) = nLastPivotBar
					fLastPivot = afCCI(n)
					nLastPivotBar = n
					' The current bar becomes the downswing's running low.
					nPivotTrend = -1
					
				End If
				
			ElseIf nPivotTrend < 0 Then
				
				' Downswing mirror: a lower CCI extends the low and arms long breaks, and a rise
				' of more than pivot sense confirms it.
				If afCCI(n) < fLastPivot Then
					
					fLastPivot = afCCI(n)
					nLastPivotBar = n
					afThumpedHighBump = True
					
				ElseIf afCCI(n) > (fLastPivot + nPivotSense) Then
					
					For j = nBumpCount * 2 + 1 To 1 Step -1
						
						afLowBumpThresholds(j) = afLowBumpThresholds(j - 1)
						anLowBumpBars(j) = anLowBumpBars(j - 1)
						
					Next 
					afLowBumpThresholds(1) = fLastPivot
					anLowBumpBars(1) = nLastPivotBar
					fLastPivot = afCCI(n)
					nLastPivotBar = n
					nPivotTrend = 1
					
				End If
				
			End If
			
		Next 
		
		' ------------------------------------------------------------------------------
		'  BAR-TO-BAR LOOP ENDS HERE
		' ------------------------------------------------------------------------------
		
		
		'  PROCESS INDICATOR PLOT LABELS
		
		
		If bPlot = True Then
			
			' FORCE FULL PLOT GRAPH VALUES INTO SCALE
			
			For n = 0 To nEndRec
				
				' Clipping runs after all signals, so it changes only the drawn line.
				If afCCI(n) > 300 Then afCCI(n) = 300
				If afCCI(n) < -300 Then afCCI(n) = -300
				
			Next 
			' Only the scale and CCI line are drawn here, because break lines were drawn in the
			' loop as each signal fired.
			Call oPlot.PlotFullScaleAuto(anPlotCol, anPlotRow)
			
			'  PLOT CCI LINE IN STANDARD FASHION
			
			Call oPlot.PlotFullIndicator(nFirstEvalRec, oDP.NumRec - 1, afCCI, anColor(0), anStyle(0), anWidth(0), anPlotCol, anPlotRow)
			
		End If
		
	End Sub
	
End Class
