Module modVolumeSystemSignals

	''' <summary>
	''' Strength is the volume-weighted average of the one-bar percent change, times sqrt(nPeriods),
	''' divided by the standard deviation of that change. afStrength must hold NumRec entries.
	''' Without smoothing, afIndicator is set to the same array as afStrength, so later writes to
	''' one show in the other. Returns False when a library call fails.
	''' </summary>
	Friend Function GetStrength(ByVal oDP As ZenveLor.CNSDPBase, _
	ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
	ByVal nPeriods As Integer, _
	ByVal nSmoothing As Integer, _
	ByRef afIndicator() As Single, _
	ByRef afStrength() As Single) As Boolean


		'****************************************************************************
		' Purpose: Calculate strength value.
		'
		' Inputs: poDP - Datapoint
		'	      plPeriods - periods for zscore
		'		  plSmoothing - Smoothing periods
		'         pfIndicator - indicator values
		'	      pfStrength - values returned from this function

		' Assumptions: 1) User ensures we have sufficient bars
		'
		' Side Affects: Sets value in afIndicator - leave alone.
		'               Changes values in afStrength
		'****************************************************************************

		Dim n As Integer
		Dim nBar As Integer

		'-- Price Data --	
		Dim adX(oDP.NumRec - 1) As Single
		Dim adPctChg(oDP.NumRec - 1) As Single
		Dim adAverage(oDP.NumRec - 1) As Single


		' Loop through the data and get the 1 bar % change
		For n = 1 To oDP.NumRec - 1
			' Bar 0 and bars after a non-positive close keep a change of 0, which avoids dividing
			' by zero.
			If (oDP.ArrClose(n - 1) > 0.0) Then
				adPctChg(n) = (oDP.ArrClose(n) / oDP.ArrClose(n - 1) - 1)
			End If
		Next n

		' Get the std W.M.A
		If Not CVolWeightedMA.indVWMA(0, oDP.NumRec, adPctChg, oDP.ArrVolume(), nPeriods, adX) Then
			Return False
		End If

		' Get the standard deviation of the percent change
		If Not oIndicators.indStdDev(0, oDP.NumRec, adPctChg, nPeriods, adAverage) Then
			Return False
		End If

		' Now we can calc the strength
		For nBar = 0 To oDP.NumRec - 1
			' Bars up to nPeriods + 1 and bars with zero deviation get 0, which avoids dividing by
			' zero and skips incomplete windows.
			If adAverage(nBar) <> 0.0 And nBar > nPeriods + 1 Then
				' Example: a weighted average of 0.002, nPeriods 25 and a deviation of 0.01 give
				' 0.002 × 5 / 0.01 = 1.0.
				afStrength(nBar) = CSng(adX(nBar) * System.Math.Sqrt(nPeriods) / adAverage(nBar))
			Else
				afStrength(nBar) = 0
			End If
		Next nBar

		' Optionally smooth
		If nSmoothing <> 0 Then
			' Smooth the strength.
			If Not oIndicators.indSimpleMovAvg( _
			0, oDP.NumRec, afStrength, nSmoothing, afIndicator) Then

				Return False
			End If
		Else
			' No smoothing, strength is the indicator.
			afIndicator = afStrength
		End If
		Return True
	End Function

	''' <summary>
	''' Marks pivots from nFirstRec onward. anPeaks and anValleys must hold NumRec entries, and each
	''' entry gets the bar index of the latest peak or valley.
	''' </summary>
	Friend Function GetWTPivots(ByVal oDP As ZenveLor.CNSDPBase, _
	ByVal afIndicator() As Single, _
	ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
	ByVal fPivotSense As Single, _
	ByVal nPeriod As Integer, _
	ByRef anPeaks() As Integer, _
	ByRef anValleys() As Integer, _
	ByVal bPrice As Boolean, _
	ByVal oPlot As ZenveLor.IOTSystemPlot, _
	ByVal bPlot As Boolean, _
	ByVal nLineColor As Integer, _
	ByVal nLineStyle As ZenveLor.enuLineStyle, _
	ByVal nLineWidth As Short) As Boolean

		'****************************************************************************
		' Purpose: This determines if there is a w.t. pivot at the current
		' 	instance in time.  The pivot direction (valley or peak) and the
		'	price line (min/max) are returned in the peaks() and valleys() long
		'	arrays; all other legacy data stays within this function.
		'
		' Inputs: oDP - Datapoint object passed from system
		'		  oIndicators - Indicator library object
		'         nPeriod - Periods for volatility calc
		'		  bPrice - TRUE - hi/low/close is used to calc vol
		'					FALSE - indicator values used to calc vol
		'					TRUE is default value
		'
		' Assumptions: Periods variable passed here based on indicator and smoothing
		'		values.
		'
		' Side Affects: poValleys and poPeaks arrays are set.
		'
		'***************************************************************************

		Const MAX_TRACK As Integer = 3

		'-- Pivot Data --
		Dim anTrackEP(MAX_TRACK) As Integer
		Dim afTrackEV(MAX_TRACK) As Single
		Dim afVol(oDP.NumRec - 1) As Single
		Dim anTrackID(MAX_TRACK) As Integer
		Dim afTrackActive(MAX_TRACK) As Single
		Dim afLastActive(oDP.NumRec - 1) As Single
		Dim afHigh() As Single
		Dim afLow() As Single
		Dim afClose() As Single
		Dim nLastDir As Integer
		Dim fPivot As Single
		Dim nThisDir As Integer
		Dim bIsPivot As Boolean
		Dim nBar As Integer
		Dim nFirstRec As Integer

		' Set data we receive
		If bPrice Then
			' Use price data to calculate volatility
			afHigh = oDP.ArrHigh()
			afLow = oDP.ArrLow()
			afClose = oDP.ArrClose()
		Else
			' Used indicator to calculate volatility
			afHigh = afIndicator
			' All three series are the indicator, so the pivot search treats high, low and close
			' as one value.
			afLow = afIndicator
			afClose = afIndicator
		End If

		' See if we have sufficient records
		nFirstRec = (2 * nPeriod) + 1

		' Needs more than 2 × nPeriod + 1 records. For example, nPeriod 10 needs at least 22. On
		' False the pivot arrays are left untouched.
		If nFirstRec >= oDP.NumRec Then
			' Do nothing
			Return False
		End If

		' Calculate the volatility if we are using price data.
		If bPrice Then
			If Not oIndicators.indWildersVolatility(0, oDP.NumRec, afHigh, afLow, afClose, nPeriod, afVol) Then
				Return False
			End If
		End If

		' Initialize the w.t pivot function especially for a complete update.
		oIndicators.indInitializeWTPivots(afHigh, afLow, afClose, _
		  nThisDir, fPivot, nLastDir, anTrackID, afTrackActive, anTrackEP, _
		  afTrackEV, bIsPivot, MAX_TRACK, nFirstRec)

		'## LOOP THROUGH SERIES ###########################################################

		For nBar = nFirstRec To oDP.NumRec - 1

			' Establish the default
			anPeaks(nBar) = -1
			anValleys(nBar) = -1

			' Now get volatility average for the period.
			If Not bPrice Then
				afVol(nBar) = 0
				' The guard keeps n - 1 at 1 or more. The sum covers the changes into bars nBar -
				' nPeriod through nBar and is divided by nPeriod.
				If nBar > nPeriod + 1 AndAlso nPeriod > 0 Then
					' Create indicator avg from current indicator value
					Dim n As Integer
					For n = nBar - nPeriod To nBar
						afVol(nBar) = afVol(nBar) + System.Math.Abs(afClose(n) - afClose(n - 1))
					Next n
					afVol(nBar) = afVol(nBar) / nPeriod
				End If
			End If

			' Check for w.t. pivot
			oIndicators.indWTPivots(afHigh(nBar), afLow(nBar), _
				afClose(nBar), afClose, nBar, _
				nThisDir, fPivot, nLastDir, anTrackID, _
				afTrackActive, anTrackEP, afTrackEV, _
				fPivotSense, bIsPivot, afVol)

			If bIsPivot Then
				' PLOT ##############################################################
				If bPlot Then
					If bPrice Then
						oPlot.PlotPriceLine(anTrackEP(0), _
							afTrackEV(0), _
							anTrackID(0), _
							afTrackActive(0), _
							nLineColor, nLineStyle, nLineWidth)
					Else
						oPlot.PlotFullLine(anTrackEP(0), _
							afTrackEV(0), _
							anTrackID(0), _
							afTrackActive(0), _
							nLineColor, nLineStyle, _
							nLineWidth, afClose, afClose)
					End If
				End If

				'## Put peaks and valleys data in valley, peak arrays
				If nThisDir = 1 Then
					anValleys(nBar) = anTrackID(0)
					' Carrying forward makes each entry hold the bar of the most recent pivot. On
					' the first loop bar this reads the caller's value at nFirstRec - 1, which
					' this function does not write.
					anPeaks(nBar) = anPeaks(nBar - 1)
					bIsPivot = False
				ElseIf nThisDir = -1 Then
					anPeaks(nBar) = anTrackEP(0)
					anValleys(nBar) = anValleys(nBar - 1)
					bIsPivot = False
				Else
					' Keep the peaks and valleys at same value.
					anValleys(nBar) = anValleys(nBar - 1)
					anPeaks(nBar) = anPeaks(nBar - 1)
				End If
			Else
				' Keep the peaks and valleys at same value.
				anValleys(nBar) = anValleys(nBar - 1)
				anPeaks(nBar) = anPeaks(nBar - 1)
			End If
		Next nBar

		Return True
	End Function

	''' <summary>
	''' Signals a bearish divergence when price makes a higher peak but the indicator a lower one,
	''' and a bullish divergence for the reverse. The pivot arrays hold bar indices as filled by
	''' GetWTPivots. anLineColor, anLineStyle and anLineWidth are read at index 1, so each needs at
	''' least two entries.
	''' </summary>
	Friend Sub VolumeSystemsDivergence(ByVal lStartRec As Integer, _
	ByVal lEndRec As Integer, _
	ByRef afIndicator() As Single, _
	ByVal afHigh() As Single, _
	ByVal afLow() As Single, _
	ByRef alTBO() As Integer, _
	ByVal nTolerance As Integer, _
	ByRef anPeaks() As Integer, _
	ByRef anValleys() As Integer, _
	ByRef anPricePeaks() As Integer, _
	ByRef anPriceValleys() As Integer, _
	ByVal bPlot As Boolean, _
	ByRef afMin() As Single, _
	ByRef afMax() As Single, _
	ByVal oSignals As ZenveLor.IOTSignals, _
	ByVal oPlot As ZenveLor.IOTSystemPlot, _
	ByVal anLineColor() As Integer, _
	ByVal anLineStyle() As ZenveLor.enuLineStyle, _
	ByVal anLineWidth() As Short)

		'****************************************************************************
		' Purpose: Check for a bearish or bullish divergence signal
		'
		' Inputs: 	plStartRec - start record
		'			plEndRec - end record
		' 			pfIndicator - Indicator to check for a signal on
		' 			pfHigh - Price high
		' 			pfLow - price low
		'			palTBO - time each bar occurred array
		' 			plTolerance - max # bars allowed between divergence pivots
		'			palPeaks - peak array returning value at the peak
		'			palValleys - valley array returning the value at the valley
		'			palPricePeaks - price peak array returning value at the peak
		'			palPriceValleys - price valley array returning the value at the valley
		'			pbPlot - True = plot the line
		'			pfMax - maximum highest value for plot line (outer limit)
		'			pfMin - minimum lowest value for plot line (outer limit)
		'			poPlot - Pointer to the system plot object

		'===================== Local Variables ================================================================
		' Name :		 Purpose
		' lThisDivValley - last valley in div logic - this is one that we are looking at currently
		' lLastDivValley - last valley found in divergence logic
		' lPrevDivValley - previous valley in divergence logic
		' lOldestDivValley - valley before the previous valley in divergence logic
		' lThisDivPeak   - last peak in div logic - this is one that we are looking at currently
		' lLastDivPeak   - last peak found in divergence logic
		' lPrevDivPeak   - previous peak in divergence logic
		' lOldestDivPeak - peak before the previous peak in divergence logic
		'*********************************************************************************************************

		Dim lLastDivValley As Integer = -1
		Dim lPrevDivValley As Integer = -1
		Dim lLastDivPeak As Integer = -1
		Dim lPrevDivPeak As Integer = -1
		Dim lOldestDivValley As Integer
		Dim lOldestDivPeak As Integer
		Dim lThisDivValley As Integer
		Dim lThisDivPeak As Integer
		Dim lLastBar As Integer
		Dim bSignal As Boolean
		Dim lPrevRec As Integer
		Dim lPrevTemp As Integer
		Dim lLastRec As Integer
		Dim lNumRec As Integer

		'Look for divergences between pivots (one pivot for both price and indicator)

		lNumRec = lEndRec - lStartRec + 1
		If lNumRec < 1 Then Return
		'## get the first record ####################################################
		For lLastBar = lStartRec + 1 To lEndRec
			' Skips bars whose high or low is Single.MinValue. lStartRec itself is never tested.
			If afHigh(lLastBar) <> Single.MinValue And afLow(lLastBar) <> Single.MinValue Then
				Exit For
			End If
		Next lLastBar

		' When no bar qualified, lLastBar is lEndRec + 1 here and the main loop does not run.
		If lLastBar <= lEndRec Then
			lLastDivPeak = anPricePeaks(lLastBar)
			lLastDivValley = anPriceValleys(lLastBar)
			If lLastDivPeak > -1 Then lPrevDivPeak = anPricePeaks(lLastDivPeak)
			If lLastDivValley > -1 Then lPrevDivValley = anPriceValleys(lLastDivValley)
		End If

		'### LOOP THROUGH SERIES ####################################################################

		Do While lLastBar <= lEndRec
			bSignal = False

			' ----- Check for bearish divergence signal ------ 
			If lLastDivPeak <> anPricePeaks(lLastBar) Then

				' Actually calc the divergence
				Pivots(lLastBar, anPriceValleys, anPricePeaks, _
					lLastDivValley, lPrevDivValley, lOldestDivValley, _
					lLastDivPeak, lPrevDivPeak, lOldestDivPeak)

				' We have enough pivots
				If lOldestDivValley >= 0 AndAlso lOldestDivPeak >= 0 Then
					If afHigh(lLastDivPeak) > afHigh(lPrevDivPeak) Then
						' Found a second price peak
						lThisDivPeak = anPeaks(lLastBar)
						' Go back and look for the last peak on the indicator
						For lPrevRec = lLastBar To 0 Step -1
							' Walks back to the nearest bar that records a different indicator
							' peak. That earlier peak is compared with the current one.
							lPrevTemp = anPeaks(lPrevRec)
							If lPrevTemp <> lThisDivPeak Then Exit For
						Next lPrevRec

						If lPrevTemp >= 0 Then
							' check to see if it is a valid signal
							If nTolerance < 0 OrElse _
							(afIndicator(lThisDivPeak) < afIndicator(lPrevTemp) AndAlso _
							Math.Abs(alTBO(lThisDivPeak) - alTBO(lLastDivPeak)) <= nTolerance AndAlso _
							Math.Abs(alTBO(lPrevTemp) - alTBO(lPrevDivPeak)) <= nTolerance) AndAlso _
							lThisDivPeak <= lLastBar Then

								' AndAlso binds tighter than OrElse, so a negative nTolerance sets
								' the flag without comparing indicator peaks, their timing or
								' lThisDivPeak.
								bSignal = True
							End If

							' A passing indicator test is not enough: price must also show three
							' rising peaks and a higher last valley.
							bSignal = (bSignal And afHigh(lPrevDivPeak) > afHigh(lOldestDivPeak)) _
							  AndAlso afLow(lLastDivValley) > afLow(lPrevDivValley)

							If Not bSignal Then
								' If it is below the tolerance but not past it still possible to have a signal
								lPrevTemp = lThisDivPeak ' record first indicator pivot
								' The forward window counts bars from the last price peak, while
								' the tolerance tests compare alTBO differences.
								lLastRec = Math.Min(lLastDivPeak + nTolerance, lEndRec)

								For lPrevRec = lLastBar To lLastRec
									If anPeaks(lPrevRec) <> anPeaks(lLastBar) Then
										lThisDivPeak = anPeaks(lPrevRec)
										bSignal = afIndicator(anPeaks(lPrevRec)) < afIndicator(lPrevTemp) _
										  AndAlso Math.Abs(alTBO(anPeaks(lPrevRec)) - alTBO(lLastDivPeak)) <= nTolerance _
										  AndAlso Math.Abs(alTBO(lPrevTemp) - alTBO(lPrevDivPeak)) <= nTolerance
										lLastDivValley = anPriceValleys(lLastBar)

										If bSignal Then
											' Rerun Pivots at the later bar so the price pivot
											' checks below use the pivots known there.
											Pivots(lPrevRec, anPriceValleys, anPricePeaks, _
											  lLastDivValley, lPrevDivValley, lOldestDivValley, _
											  lLastDivPeak, lPrevDivPeak, lOldestDivPeak)

											bSignal = (bSignal And afHigh(lPrevDivPeak) > afHigh(lOldestDivPeak)) _
											  AndAlso afLow(lLastDivValley) > afLow(lPrevDivValley)

											' Moving lLastBar places the signal on the later
											' indicator peak's bar, and the bars in between are
											' not checked again.
											If bSignal Then lLastBar = lPrevRec
											Exit For
										End If
									End If
								Next lPrevRec
							End If
							If bSignal Then
								' Plot the bearish divergence signal on the price high of the second pivot.
								oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, _
								  lLastBar, afHigh(lLastBar), _
								  ZenveLor.enuPCDChartZone.enuChartZonePricePlot)

								' The signal is added twice: at the price in the price zone, and
								' at the indicator value in the indicator zone.
								oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, _
								  lLastBar, afIndicator(lLastBar), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)

								If bPlot = True Then

									' The indicator line is drawn only for a positive tolerance,
									' while the price line is always drawn.
									If nTolerance > 0 Then
										'## plot the peaks line
										oPlot.PlotFullLine(lPrevTemp, afIndicator(lPrevTemp), _
										  lThisDivPeak, afIndicator(lThisDivPeak), _
										  anLineColor(1), anLineStyle(1), _
										  anLineWidth(1), _
										  afMin, afMax)
									End If
									' plot the line from the last peak to previous peak.
									oPlot.PlotPriceLine(lPrevDivPeak, afHigh(lPrevDivPeak), _
									lLastDivPeak, _
									afHigh(lLastDivPeak), _
									anLineColor(1), anLineStyle(1), _
									anLineWidth(1))
								End If 'If bPlot = True Then
							End If 'If bSignal Then 
						End If ' If lPrevTemp >= 0 Then
					End If '  If afhigh(lLastDivPeak) > afhigh(lPrevDivPeak) Then
				End If ' If lOldestDivValley >= 0 AndAlso lOldestDivPeak >= 0 Then
			Else

				' ----- Check for bullish divergence signal ------ 
				If lLastDivValley <> anPriceValleys(lLastBar) Then

					' Actually calc the divergence
					Pivots(lLastBar, anPriceValleys, anPricePeaks, _
					  lLastDivValley, lPrevDivValley, lOldestDivValley, _
					  lLastDivPeak, lPrevDivPeak, lOldestDivPeak)

					If lOldestDivValley >= 0 AndAlso lOldestDivPeak >= 0 Then
						If afLow(lLastDivValley) < afLow(lPrevDivValley) Then
							lThisDivValley = anValleys(lLastBar)
							' Go back and look for the last valley on the indicator
							For lPrevRec = lLastBar To 0 Step -1
								' Walks back to the nearest bar that records a different indicator
								' valley.
								lPrevTemp = anValleys(lPrevRec)
								If lPrevTemp <> anValleys(lLastBar) Then Exit For
							Next lPrevRec

							If lPrevTemp >= 0 Then
								' check to see if it is a valid signal
								If nTolerance < 0 OrElse _
								(afIndicator(lThisDivValley) > afIndicator(lPrevTemp) AndAlso _
								Math.Abs(alTBO(lThisDivValley) - alTBO(lLastDivValley)) <= nTolerance AndAlso _
								Math.Abs(alTBO(lPrevTemp) - alTBO(lPrevDivValley)) <= nTolerance) AndAlso _
								anValleys(lLastBar) <= lLastBar Then
									' As in the bearish test, a negative nTolerance sets the flag
									' without comparing indicator valleys or their timing.
									bSignal = True
								End If

								' Bullish also needs three falling price valleys and a lower last
								' peak.
								bSignal = (bSignal And afLow(lPrevDivValley) < afLow(lOldestDivValley)) _
								  AndAlso afHigh(lLastDivPeak) < afHigh(lPrevDivPeak)

								If Not bSignal Then
									' If it is below the tolerance but not past it still possible to have a signal
									lPrevTemp = lThisDivValley ' record first indicator pivot
									' The window counts bars from the last price valley; the
									' tolerance tests compare alTBO differences.
									lLastRec = Math.Min(lLastDivValley + nTolerance, lEndRec)

									For lPrevRec = lLastBar To lLastRec
										If anValleys(lPrevRec) <> anValleys(lLastBar) Then
											lThisDivValley = anValleys(lPrevRec)
											If afIndicator(anValleys(lPrevRec)) > afIndicator(lPrevTemp) _
											  AndAlso Math.Abs(alTBO(anValleys(lPrevRec)) - alTBO(lLastDivValley)) <= nTolerance _
											  AndAlso Math.Abs(alTBO(lPrevTemp) - alTBO(lPrevDivValley)) <= nTolerance Then
												bSignal = True
												If bSignal Then
													Pivots(lPrevRec, anPriceValleys, anPricePeaks, _
													  lLastDivValley, lPrevDivValley, lOldestDivValley, _
													  lLastDivPeak, lPrevDivPeak, lOldestDivPeak)

													bSignal = (bSignal And afLow(lPrevDivValley) < afLow(lOldestDivValley)) _
													  AndAlso afHigh(lLastDivPeak) < afHigh(lPrevDivPeak)

													' The signal moves to the later indicator valley's
													' bar, and the bars in between are not checked
													' again.
													If bSignal Then lLastBar = lPrevRec
												End If
												' Unlike the bearish search, this exits at the first
												' indicator valley that passes, even when the price
												' pivot checks then fail.
												Exit For
											End If
										End If
									Next lPrevRec
								End If
								If bSignal Then
									' Add a bullish signal for the system manager on the price low of the second pivot.
									oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, _
									  lLastBar, afLow(lLastBar), _
									  ZenveLor.enuPCDChartZone.enuChartZonePricePlot)

									oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, _
									  lLastBar, afIndicator(lLastBar), _
									  ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)

									If bPlot = True Then

										If nTolerance > 0 Then
											' plot the indicator values between the two valleys.
											oPlot.PlotFullLine(lPrevTemp, afIndicator(lPrevTemp), _
											  lThisDivValley, afIndicator(lThisDivValley), _
											  anLineColor(1), anLineStyle(1), _
											  anLineWidth(1), _
											  afMin, afMax)
										End If
										'Plot the line from the last valley to previous valley.
										oPlot.PlotPriceLine(lPrevDivValley, afLow(lPrevDivValley), _
										  lLastDivValley, _
										  afLow(lLastDivValley), _
										  anLineColor(1), anLineStyle(1), _
										  anLineWidth(1))

									End If ' If bPlot = True Then
								End If ' If bSignal Then
							End If ' If lPrevTemp >= 0 Then
						End If ' If afLow(lLastDivValley) < afLow(lPrevDivValley) Then
					End If ' If lOldestDivValley >= 0 AndAlso lOldestDivPeak >= 0 Then
				End If ' If lLastDivValley <> anPriceValleys(lLastBar) Then
			End If ' If lLastDivPeak <> anPricePeaks(lLastBar)

			lLastBar += 1
		Loop ' Do While lLastBar <= lEndRec
	End Sub

	''' <summary>
	''' Fills the latest, previous and oldest valley and peak indices seen at bar nRec. It relies on
	''' pivot indices growing with time, so a smaller index is an older pivot. When no smaller one
	''' exists, the scan ends holding the entry at bar 0, so callers test the oldest values for
	''' &gt;= 0.
	''' </summary>
	Private Sub Pivots(ByVal nRec As Integer, _
	ByVal anPriceValleys() As Integer, _
	ByVal anPricePeaks() As Integer, _
	ByRef lThisValley As Integer, _
	ByRef lLastValley As Integer, _
	ByRef lPrevValley As Integer, _
	ByRef lThisPeak As Integer, _
	ByRef lLastPeak As Integer, _
	ByRef lPrevPeak As Integer)

		Dim nTemp As Integer

		lThisValley = anPriceValleys(nRec)
		For nTemp = nRec To 0 Step -1
			lLastValley = anPriceValleys(nTemp)
			If lLastValley < lThisValley Then Exit For
		Next

		For nTemp = nRec To 0 Step -1
			lPrevValley = anPriceValleys(nTemp)
			If lPrevValley < lLastValley Then Exit For
		Next
		lThisPeak = anPricePeaks(nRec)
		For nTemp = nRec To 0 Step -1
			lLastPeak = anPricePeaks(nTemp)
			If lLastPeak < lThisPeak Then Exit For
		Next

		For nTemp = nRec To 0 Step -1
			lPrevPeak = anPricePeaks(nTemp)
			If lPrevPeak < lLastPeak Then Exit For
		Next

	End Sub
End Module
