' Computes and draws a stop that follows a countback line from CGuppyCBL.CalculateCountback, taken
' over lows for longs and highs for shorts using the Count parameter. The level may move only on
' bars that make a new highest high (long) or lowest low (short) since entry, and only in the
' trade's favour. CalculateExit tests each bar after entry against the level set on that same bar
' and writes the exit into tExitInfo. Plot repeats the rule for every trade from the signal list
' and draws the stop as a staircase of horizontal and vertical segments.
Imports System.Math
Imports ZenveLor

Public Class CGuppyTrailingCBLStop
	Inherits CStopBase

	''' <summary>
	''' Registers one integer parameter, Count, default 3, which is passed to the countback
	''' calculation. It also registers one display line whose color, style and width Plot uses at
	''' index 0.
	''' </summary>
	Public Sub New()
		InitializeDescription("Guppy Trailing CBL Stop", "GuppyTrailingCBL", "Stop that trails the countback line, moved only on bars that set a new extreme since entry.")
		InitializeParameters(0, "Count", enuParamType.enuParamTypeInteger, 3)
		InitializeDisplaySettings(1, New String() {"Trailing CBL Stop"})
		InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, True, True, False, INSStops.enuEntryCalcOptions.enuHighLow, False)
	End Sub
	
#Region "	CalculateExit "
	
	Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, _
						ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, _
						ByVal fEntryPrice As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, _
						ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
		
		
		Const ksMethod As String = "CalculateExit"
		Dim sException As String = String.Empty
		
		Try
			
			' Sized to the whole record set so countback values are indexed by absolute bar.
			Dim afCBL(oDP.NumRec - 1) As Single
			
			Dim fStopLevel As Single = fEntryPrice
			Dim fProtectiveLevel As Single = fEntryPrice
			Dim lRec As Integer
			
			Dim fExitHighLow As Single
			Dim avTestedHigh() As Single
			Dim avTestedLow() As Single
			
			' Prices that can trigger the exit are closes when bCloseThruStop is set, otherwise
			' the bar's low or high.
			If bCloseThruStop Then
				avTestedHigh = oDP.ArrClose
				avTestedLow = oDP.ArrClose
			Else
				avTestedHigh = oDP.ArrHigh
				avTestedLow = oDP.ArrLow
			End If
			
			Dim avUsedHigh() As Single
			Dim avUsedLow() As Single
			
			' Prices that feed the countback and the new-extreme test are closes when
			' mbUseClosePrice is set, otherwise highs and lows.
			If mbUseClosePrice Then
				avUsedHigh = oDP.ArrClose
				avUsedLow = oDP.ArrClose
			Else
				avUsedHigh = oDP.ArrHigh
				avUsedLow = oDP.ArrLow
			End If
			
			If bLong Then
				' Runs the countback over used lows from the entry bar through the exit bar; the
				' flag is False here and True on the short side.
				CGuppyCBL.CalculateCountback(lEntryRec, tExitInfo.nExitBar - lEntryRec + 1, avUsedLow, CInt(MyBase.ParameterValue(0)), False, afCBL)
				
				' The stop starts at the unrounded countback value on the entry bar.
				fStopLevel = afCBL(lEntryRec)
				fProtectiveLevel = afCBL(lEntryRec)
				' Tracks the highest used high since entry; the stop may only move on a bar that
				' exceeds it.
				fExitHighLow = avUsedHigh(lEntryRec)
				
				For lRec = lEntryRec + 1 To tExitInfo.nExitBar
					
					' Example: the entry high is 50 and the stop 47. A bar with high 51 is a new
					' high and its countback of 48 is above 47, so the stop becomes 48 rounded to
					' the tick. A later bar with high 50.5 cannot move the stop, even if its
					' countback is higher.
					If avUsedHigh(lRec) > fExitHighLow Then
						fExitHighLow = avUsedHigh(lRec)
						
						If afCBL(lRec) > fProtectiveLevel Then
							fProtectiveLevel = RoundLevel(afCBL(lRec), oDP.TickSize)
						End If
					End If
					
					' The level set on this bar is tested on the same bar, unlike the one-bar
					' delay in the TVL stop's CalculateExit.
					fStopLevel = fProtectiveLevel
					
					' On a hit, the exit bar and trailing-stop signal are written and bActive is
					' set. With no hit, tExitInfo is left as passed in.
					If avTestedLow(lRec) <= fStopLevel Then
						tExitInfo.nExitBar = lRec
						tExitInfo.nSigExit = ZenveLor.enuStops.enuStopProfitTrail
						tExitInfo.bActive = True
						
						Exit Sub
					End If
				Next lRec
				
			Else
				
				CGuppyCBL.CalculateCountback(lEntryRec, tExitInfo.nExitBar - lEntryRec + 1, avUsedHigh, CInt(MyBase.ParameterValue(0)), True, afCBL)
				
				fStopLevel = afCBL(lEntryRec)
				fProtectiveLevel = afCBL(lEntryRec)
				fExitHighLow = avUsedLow(lEntryRec)
				
				For lRec = lEntryRec + 1 To tExitInfo.nExitBar
					
					' Short mirror: only a new lowest low since entry lets a lower countback value
					' tighten the stop.
					If avUsedLow(lRec) < fExitHighLow Then
						fExitHighLow = avUsedLow(lRec)
						
						If afCBL(lRec) < fProtectiveLevel Then
							fProtectiveLevel = RoundLevel(afCBL(lRec), oDP.TickSize)
						End If
					End If
					
					fStopLevel = fProtectiveLevel
					
					If avTestedHigh(lRec) >= fStopLevel Then
						tExitInfo.nExitBar = lRec
						tExitInfo.nSigExit = ZenveLor.enuStops.enuStopProfitTrail
						tExitInfo.bActive = True
						
						Exit Sub
					End If
				Next lRec
				
			End If
			
		Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
			ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
		End Try
	End Sub
	
#End Region
	
#Region "	Plot "
	
	''' <summary>
	''' Draws the stop for every trade from oSignals. It uses countback lines computed once over the
	''' full series, one from lows for longs and one from highs for shorts.
	''' </summary>
	Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, _
				ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, _
				ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
		
		Const ksMethod As String = "Plot"
		Dim sException As String = String.Empty
		
		Try
			
			Dim avCBL(oDP.NumRec - 1) As Single
			Dim avSlowCBL(oDP.NumRec - 1) As Single
			
			' Exits when there are no records; the countback arrays above are then empty.
			If oDP.NumRec <= 0 Then Exit Sub
			
			Dim avStopValues(oDP.NumRec - 1) As Single
			Dim avLowValues() As Single
			Dim avHighValues() As Single
			
			If mbUseClosePrice Then
				avHighValues = oDP.ArrClose
				avLowValues = oDP.ArrClose
			Else
				avHighValues = oDP.ArrHigh
				avLowValues = oDP.ArrLow
			End If
			
			' If either countback calculation reports failure, nothing is drawn.
			If Not CGuppyCBL.CalculateCountback(0, oDP.NumRec, avLowValues, CInt(MyBase.ParameterValue(0)), False, avCBL) Then Exit Sub
			If Not CGuppyCBL.CalculateCountback(0, oDP.NumRec, avHighValues, CInt(MyBase.ParameterValue(0)), True, avSlowCBL) Then Exit Sub
			
			Dim lEntryRec As Integer
			Dim lExitRec As Integer
			Dim fPositionSize As Single
			Dim bLong As Boolean
			
			Dim fStopLevel As Single
			Dim fCBLHighLow As Single
			Dim fCBLProtectiveLevel As Single
			Dim lFlipRec As Integer
			Dim lLastFlipRec As Integer
			Dim lStepRec As Integer
			Dim lRec As Integer
			
			Dim bNextTrade As Boolean = oSignals.GetNextTrade(0, lEntryRec, lExitRec, lLastFlipRec, lFlipRec, fPositionSize, bLong)
			
			Do While bNextTrade
				
				If bLong Then
					
					fStopLevel = avCBL(lEntryRec)
					fCBLProtectiveLevel = avCBL(lEntryRec)
					avStopValues(lEntryRec) = fStopLevel
					fCBLHighLow = avHighValues(lEntryRec)
					' lStepRec is the bar where the current horizontal step began.
					lStepRec = lEntryRec
					
					For lRec = lEntryRec + 1 To lExitRec
						
						If avHighValues(lRec) > fCBLHighLow Then
							fCBLHighLow = avHighValues(lRec)
							
							If avCBL(lRec) > fCBLProtectiveLevel Then
								fCBLProtectiveLevel = RoundLevel(avCBL(lRec), oDP.TickSize)
								
								' Closes the current step with a horizontal line at its old level
								' up to this bar, then draws a vertical line from the old level to
								' the new countback value. The drawn values are raw countback
								' values, while the stop tested below uses the rounded level.
								oPlot.PlotPriceLine(lStepRec, avCBL(lStepRec), lRec, avCBL(lStepRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
								oPlot.PlotPriceLine(lRec, avCBL(lStepRec), lRec, avCBL(lRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
								
								lStepRec = lRec
							End If
						End If
						
						fStopLevel = fCBLProtectiveLevel
						
						' Ends the trade at the touch bar and extends the last step to it.
						If avLowValues(lRec) <= fStopLevel Then
							lExitRec = lRec
							avStopValues(lRec) = fStopLevel
							oPlot.PlotPriceLine(lStepRec, avCBL(lStepRec), lRec, avCBL(lStepRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
							Exit For
						Else
							' When the scan reaches the last record without a hit, the open step
							' is drawn to the end of the data.
							If lRec = oDP.NumRec - 1 Then oPlot.PlotPriceLine(lStepRec, avCBL(lStepRec), lRec, avCBL(lStepRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
						End If
						
						avStopValues(lRec) = fStopLevel
						 
					Next lRec
					
				Else
					
					' Shorts use the countback computed from highs.
					fStopLevel = avSlowCBL(lEntryRec)
					fCBLProtectiveLevel = avSlowCBL(lEntryRec)
					avStopValues(lEntryRec) = fStopLevel
					fCBLHighLow = avLowValues(lEntryRec)
					lStepRec = lEntryRec
					
					For lRec = lEntryRec + 1 To lExitRec
						
						If avLowValues(lRec) < fCBLHighLow Then
							fCBLHighLow = avLowValues(lRec)
							
							If avSlowCBL(lRec) < fCBLProtectiveLevel Then
								fCBLProtectiveLevel = RoundLevel(avSlowCBL(lRec), oDP.TickSize)
								
								oPlot.PlotPriceLine(lStepRec, avSlowCBL(lStepRec), lRec, avSlowCBL(lStepRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
								oPlot.PlotPriceLine(lRec, avSlowCBL(lStepRec), lRec, avSlowCBL(lRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
								
								lStepRec = lRec
							End If
						End If
						
						fStopLevel = fCBLProtectiveLevel
						
						If avHighValues(lRec) >= fStopLevel Then
							lExitRec = lRec
							avStopValues(lRec) = fStopLevel
							oPlot.PlotPriceLine(lStepRec, avSlowCBL(lStepRec), lRec, avSlowCBL(lStepRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
							Exit For
						Else
							If lRec = oDP.NumRec - 1 Then oPlot.PlotPriceLine(lStepRec, avSlowCBL(lStepRec), lRec, avSlowCBL(lStepRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
						End If
						
						avStopValues(lRec) = fStopLevel
						 
					Next lRec
					
				End If
				
				' Resumes the signal scan from the last flip record.
				bNextTrade = oSignals.GetNextTrade(lLastFlipRec, lEntryRec, lExitRec, lLastFlipRec, lFlipRec, fPositionSize, bLong)
			Loop
			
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
	
End Class
