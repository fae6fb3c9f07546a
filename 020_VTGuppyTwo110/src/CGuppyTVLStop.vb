' Computes and draws a trailing stop that stays unarmed until the fast exponential average of
' closes rises above the slow one (longs) or falls below it (shorts), and the slow average is
' beyond the current level; it then trails the fast average. CalculateExit walks the bars after
' entry, carries the level in tExitInfo, and writes the exit bar when price touches the armed
' level. Plot replays the same rule for each trade from the signal list and splits each trade into
' an initial-stop segment and a trailing segment. PlotPolyLine gathers those segments into
' growable jagged arrays that the caller shares by reference. PlotPriceMultiPolyLine then packs
' them into rectangular arrays for one host call.
Imports System.Math
Imports ZenveLor

Public Class CGuppyTVLStop
	Inherits CStopBase

	''' <summary>
	''' Registers two period parameters, fast default 10 and slow default 30, which are read back by
	''' index through ParameterValue. It also registers two display lines whose order matches the
	''' style indices used in Plot: 0 for trailing and 1 for initial.
	''' </summary>
	Public Sub New()
		InitializeDescription("Guppy TVL Stop", "GuppyTVL", "Stop that trails the fast exponential average once it has crossed above the slow one (long) or below it (short).")
		InitializeParameters(0, "Fast EMA Periods", enuParamType.enuParamTypePeriod, 10)
		InitializeParameters(1, "Slow EMA Periods", enuParamType.enuParamTypePeriod, 30)
		InitializeDisplaySettings(2, New String() {"Trailing Stop", "Initial Stop"})
		InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
	End Sub
	
#Region " CalculateExit "
	Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, _
						ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, _
						ByVal fEntryPrice As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, _
						ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
		
		Const ksMethod As String = "CalculateExit"
		Dim sException As String = String.Empty
		
		Try
			
			Dim afFastAvg() As Single
			Dim afSlowAvg() As Single
			Dim afHigh() As Single
			Dim afLow() As Single
			
			' Sized to nExitBar + 2 entries so the averages can be indexed by absolute bar number
			' up to the exit bar.
			ReDim afFastAvg(tExitInfo.nExitBar + 1)
			ReDim afSlowAvg(tExitInfo.nExitBar + 1)
			
			' Each average starts twice its period plus one bar before entry so it has warmed up
			' by the entry bar. For example, entry 50 with period 10 starts at 29, while period 30
			' would give -11 and is clamped to 0.
			Dim lFastStart As Integer = Max(0, lEntryRec - 2 * CInt(ParameterValue(0)) - 1)
			Dim lSlowStart As Integer = Max(0, lEntryRec - 2 * CInt(ParameterValue(1)) - 1)
			
			' If either average fails, the method returns before touching tExitInfo, so the
			' caller's exit bar stays as passed in.
			If Not oIndicators.indExpMovAvg(lFastStart, tExitInfo.nExitBar - lFastStart + 1, oDP.ArrClose, CInt(ParameterValue(0)), afFastAvg) Then Exit Sub
			If Not oIndicators.indExpMovAvg(lSlowStart, tExitInfo.nExitBar - lSlowStart + 1, oDP.ArrClose, CInt(ParameterValue(1)), afSlowAvg) Then Exit Sub
			
			' Prices tested against the stop are closes when bCloseThruStop is set, otherwise lows
			' for longs and highs for shorts.
			If bCloseThruStop Then
				afHigh = oDP.ArrClose
				afLow = oDP.ArrClose
			Else
				afHigh = oDP.ArrHigh
				afLow = oDP.ArrLow
			End If
			
			Dim afUsedHigh() As Single
			Dim afUsedLow() As Single
			
			If mbUseClosePrice Then
				afUsedHigh = oDP.ArrClose
				afUsedLow = oDP.ArrClose
			Else
				afUsedHigh = oDP.ArrHigh
				afUsedLow = oDP.ArrLow
			End If
			
			Dim lRec As Integer
			
			' The level starts at the entry price but is not armed. While bActive is False no bar
			' can exit, so there is no stop until a crossover has set a trailing level.
			With tExitInfo
				.fCurrentLossLevel = fEntryPrice
				.fNextLossLevel = fEntryPrice
				.bActive = False
			End With
			
			If bLong Then
				For lRec = lEntryRec + 1 To tExitInfo.nExitBar
					
					With tExitInfo
						
						' The level computed on the previous bar takes effect here, so a new level
						' is first tested one bar after it is set.
						.fCurrentLossLevel = .fNextLossLevel
						
						' Example: the level is set to 104 on bar 51, and bar 52 has a low of
						' 103.5, which is at or below 104. The exit is recorded at bar 52 and the
						' scan ends.
						If afLow(lRec) <= .fCurrentLossLevel And .bActive Then
							.nExitBar = lRec
							.nSigExit = ZenveLor.enuStops.enuStopProfitTrail
							
							Exit Sub
						End If
						
						' Moves the level only when fast is above slow and slow is above the
						' current level. Before rounding, the new level is therefore above the old
						' one, so the stop ratchets upward.
						If afFastAvg(lRec) > afSlowAvg(lRec) And afSlowAvg(lRec) > .fCurrentLossLevel Then
							.fNextLossLevel = ZenveLor.CStopBase.RoundLevel(afFastAvg(lRec), oDP.TickSize)
							.bActive = True
						End If
						
					End With
					
				Next lRec
				
			Else
				
				For lRec = lEntryRec + 1 To tExitInfo.nExitBar
					
					With tExitInfo
						
						.fCurrentLossLevel = .fNextLossLevel
						
						' Short mirror of the long test: an armed level is hit when the tested
						' high reaches or exceeds it.
						If afHigh(lRec) >= .fCurrentLossLevel And .bActive Then
							.nExitBar = lRec
							.nSigExit = ZenveLor.enuStops.enuStopProfitTrail
							
							Exit Sub
						End If
						
						' Tightens downward only when fast is below slow and slow is below the
						' current level, so before rounding the new level is below the old one.
						If afFastAvg(lRec) < afSlowAvg(lRec) And afSlowAvg(lRec) < .fCurrentLossLevel Then
							.fNextLossLevel = ZenveLor.CStopBase.RoundLevel(afFastAvg(lRec), oDP.TickSize)
							.bActive = True
						End If
						
					End With
					
				Next lRec
				
			End If
			
		Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
			' The filter has already copied native exception details into sException before
			' unwinding, and the log entry appends them to the managed stack trace.
			ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
		End Try
	End Sub
#End Region
	
#Region "	Plot "
	
	''' <summary>
	''' Replays the stop rule over every trade from oSignals using averages of the full series. It
	''' collects up to two polyline segments per trade and draws them all in one call at the end.
	''' </summary>
	Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, _
				ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, _
				ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
		
		Const ksMethod As String = "Plot"
		Dim sException As String = String.Empty
		
		Try
			
			Dim avFastValues() As Single
			Dim avSlowValues() As Single
			Dim avUsedHigh() As Single
			Dim avUsedLow() As Single
			Dim avTrailValues() As Single
			Dim avStopValues() As Single
			
			' Arrays cover every record so levels can be stored by absolute bar index across all
			' trades.
			ReDim avFastValues(oDP.NumRec - 1)
			ReDim avSlowValues(oDP.NumRec - 1)
			ReDim avTrailValues(oDP.NumRec - 1)
			ReDim avStopValues(oDP.NumRec - 1)
			
			If Not oIndicators.indExpMovAvg(0, oDP.NumRec, oDP.ArrClose, CInt(ParameterValue(0)), avFastValues) Then Exit Sub
			If Not oIndicators.indExpMovAvg(0, oDP.NumRec, oDP.ArrClose, CInt(ParameterValue(1)), avSlowValues) Then Exit Sub
			
			' Checked after the averages; with no records there is nothing to plot.
			If oDP.NumRec <= 0 Then Exit Sub
			
			If mbUseClosePrice Then
				avUsedHigh = oDP.ArrClose
				avUsedLow = oDP.ArrClose
			Else
				avUsedHigh = oDP.ArrHigh
				avUsedLow = oDP.ArrLow
			End If
			 
			Dim lEntryRec As Integer
			Dim lExitRec As Integer
			Dim fPositionSize As Single
			Dim bLong As Boolean
			
			Dim vTradingLevel As Single
			Dim vProtectiveLevel As Single
			Dim bAlreadyExited As Boolean
			Dim lSwitchRec As Integer
			Dim lFlipRec As Integer
			Dim lRec As Integer
			
			Dim lLastFlipRec As Integer
			
			Dim afLineX()() As Single
			Dim afLineY()() As Single
			Dim anNumPoints() As Integer
			Dim anStyleIndex() As Short
			Dim nNumLines As Integer
			
			' GetNextTrade fills the entry and exit records, flip records, the value used to seed
			' the levels, and the direction. Each later call resumes from lLastFlipRec.
			Dim bNextTrade As Boolean = oSignals.GetNextTrade(0, lEntryRec, lExitRec, lLastFlipRec, lFlipRec, fPositionSize, bLong)
			
			Do While bNextTrade
				
				vTradingLevel = fPositionSize
				vProtectiveLevel = fPositionSize
				' bAlreadyExited marks that trailing has started for this trade, playing the role
				' of tExitInfo.bActive in CalculateExit. lSwitchRec records the bar where that
				' happened.
				bAlreadyExited = False
				lSwitchRec = 0
				
				avStopValues(lEntryRec) = vTradingLevel
				
				If bLong Then
					
					For lRec = lEntryRec + 1 To lExitRec
						vTradingLevel = vProtectiveLevel
						
						' Shortens lExitRec to the touch bar so the trailing segment ends where
						' the stop was hit.
						If avUsedLow(lRec) <= vTradingLevel And bAlreadyExited Then
							lExitRec = lRec
							avTrailValues(lRec) = vTradingLevel
							Exit For
						End If
						
						If avFastValues(lRec) > avSlowValues(lRec) And avSlowValues(lRec) > vTradingLevel Then
							vProtectiveLevel = ZenveLor.CStopBase.RoundLevel(avFastValues(lRec), oDP.TickSize)
							
							' On the switch bar both arrays receive the old level, so the initial
							' and trailing segments share an end point and join on the chart.
							If Not bAlreadyExited Then
								bAlreadyExited = True
								lSwitchRec = lRec
								avStopValues(lRec) = vTradingLevel
							End If
						End If
						
						' Before the switch, levels go to the initial-stop array; afterwards they
						' go to the trailing array.
						If bAlreadyExited Then
							avTrailValues(lRec) = vTradingLevel
						Else
							avStopValues(lRec) = vTradingLevel
						End If
					Next lRec
					
				Else
					
					For lRec = lEntryRec + 1 To lExitRec
						vTradingLevel = vProtectiveLevel
						
						If avUsedHigh(lRec) >= vTradingLevel And bAlreadyExited Then
							lExitRec = lRec
							avTrailValues(lRec) = vTradingLevel
							Exit For
						End If
						
						If avFastValues(lRec) < avSlowValues(lRec) And avSlowValues(lRec) < vTradingLevel Then
							vProtectiveLevel = ZenveLor.CStopBase.RoundLevel(avFastValues(lRec), oDP.TickSize)
							
							If Not bAlreadyExited Then
								bAlreadyExited = True
								lSwitchRec = lRec
								avStopValues(lRec) = vTradingLevel
							End If
						End If
						
						If bAlreadyExited Then
							avTrailValues(lRec) = vTradingLevel
						Else
							avStopValues(lRec) = vTradingLevel
						End If
					Next lRec
				End If
				
				' With no crossover the initial segment runs to the exit bar. The trailing call
				' then spans a single record, which PlotPolyLine skips.
				If lSwitchRec = 0 Then lSwitchRec = lExitRec
				' Style 1 is the initial-stop line and style 0 the trailing line, matching the
				' display setting order.
				PlotPolyLine(lEntryRec, lSwitchRec, avStopValues, 1, afLineX, afLineY, anNumPoints, anStyleIndex, nNumLines)
				If lSwitchRec > 0 Then PlotPolyLine(lSwitchRec, lExitRec, avTrailValues, 0, afLineX, afLineY, anNumPoints, anStyleIndex, nNumLines)
				
				bNextTrade = oSignals.GetNextTrade(lLastFlipRec, lEntryRec, lExitRec, lLastFlipRec, lFlipRec, fPositionSize, bLong)
			Loop
			
			' Draws every collected segment in one call across the whole record range, with
			' colors, styles and widths per style index taken from the base class arrays.
			PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, afLineX, afLineY, anNumPoints, anStyleIndex, nNumLines, manLineColor, manLineStyle, manLineWidth)
			 
		Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
			ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
		End Try
	End Sub
	
#End Region
	
#Region "   Summary"
	
	Public Overrides ReadOnly Property Summary() As String
		Get
			Const ksMethod As String = "Summary (READONLY)"
			Dim sException As String = String.Empty
			
			Try
				Return "Guppy Trailing CBL Stop."
				
			Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
				ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
			End Try
		End Get
	End Property
	
#End Region
	
#Region "	PlotPolyLine "
	
	''' <summary>
	''' Appends one polyline covering the given records to jagged arrays held by the caller. They
	''' are passed ByRef so that growth and the incremented nNumLines persist between calls.
	''' </summary>
	Public Sub PlotPolyLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afValues() As Single, ByVal nStyleIndex As Short, ByRef afX()() As Single, ByRef afY()() As Single, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByRef nNumLines As Integer)
		
		Const ksMethod As String = "PlotPolyLine"
		Dim sException As String = String.Empty
		
		Try
			
			Dim lRec As Integer
			Dim nNumRec As Integer = nEndRec - nStartRec + 1
			Dim nOriginalNumLines As Integer
			
			' A segment needs at least two points. A single-record span, such as the switch bar
			' equal to the exit bar, is dropped without changing nNumLines.
			If nNumRec <= 1 Then Exit Sub
			
			' When no lines exist yet the arrays may be unallocated, so capacity counts as zero;
			' otherwise the length of anNumPoints is the capacity.
			If nNumLines = 0 Then nOriginalNumLines = 0 Else nOriginalNumLines = anNumPoints.Length
			
			' Grows all four arrays together by 8 slots when full. For example, the ninth line
			' finds capacity 8 and grows it to 16.
			If nNumLines + 1 > nOriginalNumLines Then
				nOriginalNumLines = nOriginalNumLines + 8
				
				ReDim Preserve afX(nOriginalNumLines - 1)
				ReDim Preserve afY(nOriginalNumLines - 1)
				ReDim Preserve anNumPoints(nOriginalNumLines - 1)
				ReDim Preserve anStyleIndex(nOriginalNumLines - 1)
			End If
			
			' Each line gets its own inner array sized to its point count.
			ReDim Preserve afX(nNumLines)(nNumRec - 1)
			ReDim Preserve afY(nNumLines)(nNumRec - 1)
			
			For lRec = 0 To nNumRec - 1
				' X holds the absolute record number and Y the value stored at that record.
				afX(nNumLines)(lRec) = nStartRec + lRec
				afY(nNumLines)(lRec) = afValues(nStartRec + lRec)
			Next lRec
			
			anNumPoints(nNumLines) = nNumRec
			anStyleIndex(nNumLines) = nStyleIndex
			
			nNumLines = nNumLines + 1
			
		Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
			ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
		End Try
	End Sub
	
#End Region
	
#Region "	PlotPriceMultiPolyLine "
	
	''' <summary>
	''' Copies the jagged per-line arrays into rectangular arrays wide enough for the longest line
	''' and passes them to the host plot object.
	''' </summary>
	Public Sub PlotPriceMultiPolyLine(ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
					ByVal afX()() As Single, ByVal afY()() As Single, ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, _
					ByVal nNumLines As Integer, ByVal anLineColor() As Integer, _
					ByVal anLineStyle() As ZenveLor.enuLineStyle, ByVal anLineWidth() As Short)
		
		
		Const ksMethod As String = "PlotPriceMultiPolyLine"
		Dim sException As String = String.Empty
		
		Try
			
			Dim nNumRec As Integer = -1
			Dim afUsedX(,) As Single
			Dim afUsedY(,) As Single
			Dim lLine As Integer
			Dim lRec As Integer
			Dim anUsedNumPoints() As Integer
			
			' Returns when no segments were collected, since the loops below need at least one
			' line.
			If nNumLines = 0 Then Exit Sub
			
			For lLine = 0 To nNumLines - 1
				' Finds the longest line; for example, lines of 5 and 12 points give 12.
				If anNumPoints(lLine) > nNumRec Then nNumRec = anNumPoints(lLine)
			Next lLine
			
			' VB bounds are upper bounds, so each dimension has one spare entry. Shorter lines
			' leave zero-filled tails beyond their point counts.
			ReDim afUsedX(nNumLines, nNumRec)
			ReDim afUsedY(nNumLines, nNumRec)
			
			For lLine = 0 To nNumLines - 1
				For lRec = 0 To anNumPoints(lLine) - 1
					afUsedX(lLine, lRec) = afX(lLine)(lRec)
					afUsedY(lLine, lRec) = afY(lLine)(lRec)
				Next lRec
			Next lLine
			
			ReDim Preserve anUsedNumPoints(nNumLines - 1)
			' Trims the spare capacity left by PlotPolyLine's growth. Because these arrays are
			' passed ByVal, only the local references are rebound and the caller's arrays keep
			' their size.
			ReDim Preserve anNumPoints(nNumLines - 1)
			ReDim Preserve anStyleIndex(nNumLines - 1)
			
			oPlot.PlotPriceMultiPolyLine(afUsedX, afUsedY, anUsedNumPoints, anNumPoints, anStyleIndex, nNumLines, anLineColor, anLineStyle, anLineWidth)
			
		Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
			ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
		End Try
	End Sub
	
#End Region
	
End Class
