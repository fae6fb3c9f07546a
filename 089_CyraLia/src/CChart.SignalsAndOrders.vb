Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports ZenveLor
Imports VTGraphs110.modPCDGraph
Imports VelnoMex
Imports VelnoMex.modUtility
Imports VTVotingEngine110
Imports VTVBA110

Partial Public Class CChart
	Implements ZenveLor.IGalmeLia, ZenveLor.IOTGraph, ZenveLor.IOTDataNotify
	Implements ZenveLor.IOTAnalyzeNotify, ZenveLor.IOTPicture
	Implements ZenveLor.IOTGraphManager, ZenveLor.IOTGraphNotify
	Implements System.IDisposable

	'============================================================================
	' Types
	'============================================================================
#Region "Private Types"
	' nothing.
#End Region

	'============================================================================
	' Constants
	'============================================================================
#Region "Private Constants"
	' nothing.
#End Region

	'============================================================================
	' Private Members
	'============================================================================
#Region "Private Members"
	' nothing.
#End Region

	'============================================================================
	' Methods
	'============================================================================
#Region "Private Drawing Methods"
	' Following code doesn't throw. Therefore we don't suppress unhandled
	' exceptions with try/catch.

	''' <summary>
	''' Draw the individual bars for the chart.
	''' </summary>
	''' <param name="lStartRec">First record to draw.</param>
	''' <param name="lEndRec">Last record to draw.</param>
	''' <param name="fBarWidth">How wide the bars should be in
	''' pixels.</param>
	''' <param name="bAPI">Called by API.</param>
	''' <param name="anNumVertices">Drawing vertices for printing performance
	''' improvement.</param>
	''' <param name="anNumLines">Drawing lines for printing performance
	''' improvement.</param>
	''' <param name="anNumArcs">Drawing arcs for printing performance
	''' improvement.</param>
	''' <param name="alTBO">TBO values for region.</param>
	''' <param name="afOpen">Open values for region.</param>
	''' <param name="afHigh">High values for region.</param>
	''' <param name="afLow">Low values for region.</param>
	''' <param name="afClose">Close values for region.</param>
	''' <param name="afOpenInt">Open Interest values for region.</param>
	''' <param name="adDate">Date values for region.</param>
	''' <param name="oDPMulti">Multi data-period.</param>
	''' <remarks></remarks>
	Private Sub DrawBars_PointAndFigure(ByVal lStartRec As Integer, _
			ByVal lEndRec As Integer, _
			ByVal fBarWidth As Single, ByVal bAPI As Boolean, _
			ByRef anNumVertices() As Integer, ByRef anNumLines() As Integer, _
			ByRef anNumArcs() As Integer, ByRef alTBO() As Integer, _
			ByRef afOpen() As Single, ByRef afHigh() As Single, _
			ByRef afLow() As Single, ByRef afClose() As Single, _
			ByRef afOpenInt() As Single, ByRef adDate() As Date, _
			ByVal oDPMulti As COTDPBase)

		Dim afMOpen() As Single
		Dim afMHigh() As Single
		Dim afMLow() As Single
		Dim afMClose() As Single
		Dim afMOI() As Single
		Dim adMDate() As Date
		Dim alMTBO() As Integer
		Dim lBarColor() As Integer
		Dim lLineColor() As Integer
		Dim lRecMulti As Integer
		Dim nColorChangeDay As Integer = -1
		Dim bDrawMultiCompression As Boolean
		Dim lRecCurr As Integer
		Dim lRecNext As Integer

		' This is the price scale's lower edge. It and fHighY are passed as the fMin and fMax
		' bounds for every box.
		Dim fBoxSize As Single = matScales(enuChartArea.enuChartAreaPrice).tUserScale.fOriginY
		Dim fHighY As Single = fBoxSize + matScales(enuChartArea.enuChartAreaPrice).tUserScale.fHeight

		'check for any special bar coloring
		Dim lRet1 As Boolean = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartZonePricePlot, "Bar", lStartRec, lEndRec, lBarColor)
		'check for any special bar outline coloring
		Dim lRet2 As Boolean = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartZonePricePlot, "Bar Edge", lStartRec, lEndRec, lLineColor)
		If Not oDPMulti Is Nothing Then
			' True only when oDPMulti has a greater periodicity than the chart, or the same
			' periodicity with a greater compression. Those bars are drawn wide behind the chart's
			' bars; otherwise several oDPMulti bars are squeezed into each chart bar after it is
			' drawn.
			bDrawMultiCompression = Not ((oDPMulti.Periodicity <= mnPeriodicity) AndAlso _
					 (oDPMulti.Periodicity <> mnPeriodicity OrElse oDPMulti.Compression <= mnCompression))
			afMOpen = oDPMulti.ArrOpen
			afMHigh = oDPMulti.ArrHigh
			afMLow = oDPMulti.ArrLow
			afMClose = oDPMulti.ArrClose
			afMOI = oDPMulti.ArrOpenInt
			alMTBO = oDPMulti.ArrTBO
			adMDate = oDPMulti.ArrDate
		End If
		For lRecCurr = lStartRec To lEndRec

			' Each record's slot at lRecCurr + 1 starts from the running total reached at
			' lRecCurr, and the drawing calls below only add to it. So anNumLines(n + 1) -
			' anNumLines(n) is what record n drew. The arrays need at least lEndRec + 2 entries,
			' and entry lStartRec must already hold the total before this range.
			anNumVertices(lRecCurr + 1) = anNumVertices(lRecCurr)
			anNumLines(lRecCurr + 1) = anNumLines(lRecCurr)
			anNumArcs(lRecCurr + 1) = anNumArcs(lRecCurr)

			'if we are multi-period/compression charts exist draw the bars on the bottoms of the chart
			If bDrawMultiCompression Then
				If Not oDPMulti Is Nothing Then
					If oDPMulti.NumRec > 0 Then
						If Not afMOpen Is Nothing Then
							' Only the first oDPMulti.NumRec dates are searched, and adMDate must
							' be in ascending order. A negative result means no oDPMulti bar
							' starts on this bar's date.
							lRecMulti = Array.BinarySearch(adMDate, 0, oDPMulti.NumRec, adDate(lRecCurr))
							' nColorChangeDay holds the last oDPMulti record drawn, so each one is
							' drawn only once, at the first chart bar on its date.
							If lRecMulti > nColorChangeDay Then
								If lRecMulti >= 0 Then
									nColorChangeDay = lRecMulti
									lRecNext = Array.BinarySearch(adDate, 0, lEndRec + 1, oDPMulti.TradePeriodPC.NextTradeDate(adDate(lRecCurr)))
									If lRecNext < 0 Then
										' A negative BinarySearch result is the bitwise complement
										' of the insertion point. Xor -1 turns it back into the
										' index of the first later record, the next period's first
										' bar, so one is taken off; the result is then clamped to
										' the valid records.
										lRecNext = (lRecNext Xor -1) - 1
										If lRecNext < 0 Then lRecNext = 0
										If lRecNext > moDP.NumRec - 1 Then lRecNext = moDP.NumRec - 1
										If lRecNext > afOpen.Length - 1 Then lRecNext = afOpen.Length - 1
									Else
										' An exact match is the first record of the next oDPMulti
										' period, so step back to the last record of the current
										' one.
										lRecNext -= 1
									End If
									Dim lLeft As Single
									Dim lX As Single

									' lLeft is a half width reaching from this bar to lRecNext.
									' With fBarWidth 3, TBO 100 here and 120 at lRecNext, lLeft =
									' 3 + 10 = 13 and lX = 110. The boxes then span 97 to 123,
									' covering the outer edges of both bars.
									lLeft = fBarWidth + (alTBO(lRecNext) - alTBO(lRecCurr)) / 2.0F
									lX = alTBO(lRecCurr) - fBarWidth + lLeft
									DrawBars_PointAndFigurePure(afMOI(lRecMulti), lX, afMOpen(lRecMulti),
											afMHigh(lRecMulti), afMLow(lRecMulti), afMClose(lRecMulti), lRecCurr, lLeft, fBoxSize, fHighY,
											 mlMultiColorPriceUpBar, mlMultiColorPriceDownBar, _
											 mlMultiColorPriceBarEdgeUp, mlMultiColorPriceBarEdgeDown, _
											False, Nothing, _
											False, Nothing, bAPI, anNumVertices, anNumLines, _
											anNumArcs)
								End If
							End If
						End If
					End If
				End If
			End If

			DrawBars_PointAndFigurePure(afOpenInt(lRecCurr), alTBO(lRecCurr), _
				afOpen(lRecCurr), afHigh(lRecCurr), _
				afLow(lRecCurr), afClose(lRecCurr), lRecCurr, _
				 fBarWidth, fBoxSize, fHighY, mlColorPriceUpBar, mlColorPriceDownBar, _
				 mlColorPriceBarEdgeUp, mlColorPriceBarEdgeDown, _
				lRet1, lBarColor, _
				lRet2, lLineColor, bAPI, anNumVertices, anNumLines, _
				anNumArcs)

			If Not bDrawMultiCompression Then
				If Not oDPMulti Is Nothing Then
					If oDPMulti.NumRec > 0 Then
						If Not afMOpen Is Nothing Then
							' Here the whole adMDate array is searched, and nColorChangeDay
							' becomes the last oDPMulti record before the chart's next trading
							' date.
							lRecMulti = Array.BinarySearch(adMDate, adDate(lRecCurr))
							nColorChangeDay = Array.BinarySearch(adMDate, moDP.TradePeriodPC.NextTradeDate(adDate(lRecCurr)))
							If lRecMulti >= 0 And nColorChangeDay < 0 Then
								nColorChangeDay = (nColorChangeDay Xor -1) - 1
								If nColorChangeDay < 0 Then nColorChangeDay = 0
								If nColorChangeDay > oDPMulti.NumRec - 1 Then nColorChangeDay = oDPMulti.NumRec - 1
								If nColorChangeDay > afMOpen.Length - 1 Then nColorChangeDay = afMOpen.Length - 1
							Else
								' An exact match is the start of the next chart bar, so step back
								' one. This branch also runs when lRecMulti is negative; the check
								' below then skips drawing.
								nColorChangeDay = nColorChangeDay - 1
							End If
							If lRecMulti >= 0 And nColorChangeDay >= 0 And nColorChangeDay >= lRecMulti Then
								Dim lLeft As Single
								Dim lX As Single
								Dim fPosX As Single
								Dim lMULTICOUNT As Integer

								' The chart bar's full width of 2 * fBarWidth is shared evenly
								' among the oDPMulti records. With fBarWidth 6 and records 4 to 6,
								' lLeft = 2 and the centres fall at TBO - 4, TBO and TBO + 4. Each
								' is 2 wide each side, filling TBO - 6 to TBO + 6.
								lLeft = fBarWidth / (nColorChangeDay - lRecMulti + 1)
								For lMULTICOUNT = lRecMulti To nColorChangeDay
									' A single record would divide by zero below. It gets fPosX 0
									' because lLeft equals fBarWidth, so it sits centred on the
									' bar.
									If (nColorChangeDay - lRecMulti) = 0 Then
										fPosX = -fBarWidth + lLeft
									Else
										fPosX = -fBarWidth + lLeft + CSng((2 * fBarWidth - 2 * lLeft) * ((lMULTICOUNT - lRecMulti) / (nColorChangeDay - lRecMulti)))
									End If
									lX = alTBO(lRecCurr) + fPosX
									DrawBars_PointAndFigurePure(afMOI(lMULTICOUNT), lX, afMOpen(lMULTICOUNT),
											afMHigh(lMULTICOUNT), afMLow(lMULTICOUNT), afMClose(lMULTICOUNT), lRecCurr, lLeft, fBoxSize, fHighY, _
											 mlMultiColorPriceUpBar, mlMultiColorPriceDownBar, _
											 mlMultiColorPriceBarEdgeUp, mlMultiColorPriceBarEdgeDown, _
											 False, Nothing, False, Nothing, bAPI, anNumVertices, _
											 anNumLines, anNumArcs)
								Next
							End If
						End If
					End If
				End If
			End If
		Next 'for each bar
	End Sub

	''' <summary>
	''' Private method used to draw the individual bars for the chart.
	''' </summary>
	''' <param name="fBoxSize">DrawScale size.</param>
	''' <param name="fTBO">TBO x position.</param>
	''' <param name="fOpen">Open value at TBO x.</param>
	''' <param name="fHigh">High value at TBO x.</param>
	''' <param name="fLow">Low value at TBO x.</param>
	''' <param name="fClose">Close value at TBO x.</param>
	''' <param name="nRec">Index of the TBO being drawn.</param>
	''' <param name="fBarWidth">Width of the bar.</param>
	''' <param name="nColorPriceUpBar">Color of up bar body.</param>
	''' <param name="nColorPriceDownBar">Color of down bar body.</param>
	''' <param name="nColorPriceBarEdgeUp">Edge of up bar.</param>
	''' <param name="nColorPriceBarEdgeDown">Edge of down bar.</param>
	''' <param name="bBarColorFound">Set to True if specific coloring has been
	''' 	defined for the bar body.</param>
	''' <param name="anFillColors">Color array which holds body color for all
	''' the ticks in the current selection.</param>
	''' <param name="bBarEdgeColorFound">Set to True if specific coloring has
	''' 	been defined for the barEdge coloring.</param>
	''' <param name="anOutlineColors">Color array which holds barEdge color for
	''' all the ticks in the current selection.</param>
	''' <param name="bAPI">Call by API.</param>
	''' <param name="anNumVertices">Drawing vertices for printing performance
	''' improvement.</param>
	''' <param name="anNumLines">Drawing lines for printing performance
	''' improvement.</param>
	''' <param name="anNumArcs">Drawing arcs for printing performance
	''' improvement.</param>
	''' <remarks>
	''' </remarks>
	Private Sub DrawBars_PointAndFigurePure(ByVal fBoxSize As Single, ByVal fTBO As Single, _
			ByVal fOpen As Single, ByVal fHigh As Single, _
			ByVal fLow As Single, ByVal fClose As Single, ByVal nRec As Integer, _
			ByVal fBarWidth As Single, ByVal fMin As Single, _
			ByVal fMax As Single, ByVal nColorPriceUpBar As Integer, _
			ByVal nColorPriceDownBar As Integer, ByVal nColorPriceBarEdgeUp As Integer, _
			ByVal nColorPriceBarEdgeDown As Integer, ByVal bBarColorFound As Boolean, _
			ByVal anFillColors() As Integer, ByVal bBarEdgeColorFound As Boolean, _
			ByVal anOutlineColors() As Integer, ByVal bAPI As Boolean, _
			ByRef anNumVertices() As Integer, ByRef anNumLines() As Integer, _
			ByRef anNumArcs() As Integer)
		' A zero box size would give the loop below a zero step that never advances. Returning
		' here also leaves the drawing state untouched.
		If fBoxSize = 0 Then Exit Sub
		Dim bUp As Boolean
		' A bar whose close equals its open counts as up.
		bUp = fClose >= fOpen

		Dim nColor As Integer
		Dim nOutline As Integer
		Dim fHIGH_PX As Single 'Price coordinate for high on screen
		Dim fLOW_PX As Single 'Price coordinate for low on screen

		nColor = TIIf(bUp, nColorPriceUpBar, nColorPriceDownBar)
		If bBarColorFound Then
			If anFillColors(nRec) <> -1 Then nColor = CUtility.ReverseColor(anFillColors(nRec))
		End If

		nOutline = TIIf(fClose >= fOpen, nColorPriceBarEdgeUp, nColorPriceBarEdgeDown)
		If bBarEdgeColorFound Then
			If anOutlineColors(nRec) <> -1 Then nOutline = CUtility.ReverseColor(anOutlineColors(nRec))
		End If

		Dim lNumArcs As Integer
		Dim lLineWidth As Short
		Dim eDrawMode As enuPCDDrawMode
		lLineWidth = mnLineWidth
		eDrawMode = DrawMode
		' Drawing state is switched for the boxes; only LineWidth and DrawMode are saved and put
		' back at the end.
		DrawMode = enuPCDDrawMode.enuDrawMergePen
		DrawScale = 1
		LineStyle = enuLineStyle.enuLineStyleSolid
		LineWidth = 2

		CalculatePixelInUserScale(enuChartArea.enuChartAreaPrice, fHIGH_PX, fLOW_PX)

		Dim fFirstBox As Single
		Dim fLastBox As Single
		Dim fBoxSizeUSD As Single
		Dim fPoint As Single
		' An up column stacks boxes from open up to close, a down column from close up to open,
		' and the last box starts one box below the top. With open 10, close 13 and box size 1,
		' boxes start at 10, 11 and 12, and the last one ends at 13.
		fFirstBox = TIIf(bUp, fOpen, fClose)
		fLastBox = TIIf(bUp, fClose, fOpen) - fBoxSize
		fBoxSizeUSD = fBoxSize
		' Draw each box in the point and figure
		For fPoint = fFirstBox To fLastBox Step fBoxSizeUSD
			' Boxes reaching above the visible top or starting below the visible bottom are
			' dropped whole, not clipped.
			If fPoint + fBoxSize > fMax Then Continue For
			If fPoint < fMin Then Continue For
			If bUp Then
				moPicture.Line(0, fTBO - fBarWidth, fPoint, fTBO + fBarWidth, _
					fPoint + fBoxSize, nColor)
				moPicture.Line(0, fTBO + fBarWidth, fPoint, fTBO - fBarWidth, _
					fPoint + fBoxSize, nColor)
				' Each X box is two crossing lines, and the arcs of O boxes are counted as lines
				' too.
				anNumLines(nRec + 1) += 2
			Else
				moPicture.Arc(fTBO - fBarWidth, fPoint + fBoxSize, fTBO + fBarWidth, _
						fPoint, 0, 0, nColor, fHIGH_PX, fLOW_PX, lNumArcs)
				anNumLines(nRec + 1) += lNumArcs
			End If
		Next
		LineWidth = lLineWidth
		DrawMode = eDrawMode
	End Sub

	''' <summary>
	''' Draw the individual bars for the chart.
	''' </summary>
	''' <param name="lEndTBO">Last record to draw, cap it just in case.</param>
	''' <param name="lNumRec">Number of records.</param>
	''' <param name="bLastbar">Determine whether to draw just the last bar or all the bars in a buffer.</param>
	''' <param name="alTBO">TBO values for region.</param>
	''' <param name="afVolume">Volume values for region.</param>
	''' <param name="afOpen">Open values for region.</param>
	''' <param name="afClose">Close values for region.</param>
	''' <remarks>
	''' </remarks>
	Private Sub DrawVolume(ByVal lEndTBO As Integer, ByVal lNumRec As Integer, _
			ByVal bLastbar As Boolean, ByRef alTBO() As Integer, _
			ByRef afVolume() As Single, ByRef afOpen() As Single, _
			ByRef afClose() As Single)

		'Dont do anything if needed costs,signals,volume bar etc are not visible.
		If Not mbVolumeVisible Then Exit Sub
		If Not mbShowVolumeData Then Exit Sub

		'Array of color indexes.
		Dim lColor() As Integer
		Dim bRet As Boolean ' value returned by get COLOR array call
		Dim lNewColor As Integer ' Holds any color the bar may be.
		Dim lEndBar As Integer
		Dim lBar As Integer
		Dim lBarFirst As Integer

		If lNumRec <= 0 Then Exit Sub

		' if the bar needs to be drawn just on the last bar 
		' (or as each incoming tick is recieved)
		' erase the last bar and draw a new one in its place.
		If bLastbar Then
			' Only the bar at lEndTBO is redrawn. Clearing mlVolumeBuffer2 first erases the
			' version drawn on the previous update.
			lBarFirst = moDP.FindRecordByTBO(lEndTBO)
			lEndBar = lBarFirst
			moPicture.ClearBuffer(mlVolumeBuffer2)
			moPicture.EnableBuffer(mlVolumeBuffer2, True, mlVolumeScale)
			' This check comes after the buffer is cleared, so an out-of-range record leaves the
			' buffer empty.
			If lEndBar < 0 Or lEndBar > lNumRec Then Exit Sub
		Else
			' No need to redraw the bar on a 'equal bar' 
			' because it will match the body of the past bar.
			lBarFirst = 0
			' The last record is left out here; the bLastbar path draws it alone in
			' mlVolumeBuffer2.
			lEndBar = lNumRec - 2
			moPicture.ClearBuffer(mlVolumeBuffer)
			moPicture.EnableBuffer(mlVolumeBuffer, True, mlVolumeScale)
		End If

		' Skip drawing  if in mode 10 and 11 i.e. Pravahan drawing.
		If goGlobals.Mode = enuMode.enuModePravahan2 Or goGlobals.Mode = enuMode.enuModePravahan3 Then
			' The buffers were already cleared above, so these modes show no volume bars.
			Exit Sub
		End If

		'check for any special bar coloring
		bRet = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartZoneVolumePlot, "Volume", lBarFirst, lEndBar, lColor)

		' Draw each volume bar.
		For lBar = lBarFirst To lEndBar
			' Unlike the price bars, a bar whose close equals its open gets the down colour.
			If afClose(lBar) > afOpen(lBar) Then
				lNewColor = mlColorVolumeUp
			Else
				lNewColor = mlColorVolumeDown
			End If

			If bRet = True Then
				' A value of -1 in the colour array means no override for that record.
				If lColor(lBar) <> -1 Then
					lNewColor = CUtility.ReverseColor(lColor(lBar))
				End If
			End If

			' This draws a vertical line at the bar's TBO from zero up to its volume.
			moPicture.Line(0, alTBO(lBar), 0, alTBO(lBar), afVolume(lBar), lNewColor)
		Next
	End Sub

	''' <summary>
	''' Draws the Bar Chart Signals.
	''' </summary>
	''' <param name="lEndTBO">Final record to draw</param>
	''' <param name="lNumRec">Total number of records</param>
	''' <remarks>
	''' </remarks>
	Private Sub DrawSID(ByVal lEndTBO As Integer, _
			ByVal lNumRec As Integer)

		' The buffer is cleared and both arrays are re-sized to lNumRec + 1 zeroed entries before
		' any early exit. A hidden or too-small chart therefore shows no old signals, and the
		' counters start from zero.
		moPicture.ClearBuffer(mlSignalsBuffer)
		moPicture.EnableBuffer(mlSignalsBuffer, True, mlSignalsScale)

		ReDim malSignalLines(lNumRec)
		ReDim malSignalVertices(lNumRec)

		If matScales(0).tDevScale.fWidth < mfSMALLESTWIDTH Or _
		  matScales(0).tDevScale.fHeight < 75 Or lNumRec <= 0 Then Exit Sub

		If Not mbSignalsVisible Then Exit Sub

		Dim alTBO() As Integer
		Dim alSig() As Integer
		Dim anSigAlign() As Short ' Signal Alignment Array
		Dim anWantSig() As Short ' Indicator Raw Signals.
		Dim anSigRec() As Integer
		Dim axNetSignals As ZenveLor.INSVotingSignals
		Dim alNumSignals As Integer

		'the call to the voting engine is made here, the draw routine 
		'only needs a array of signals.
		If Not moAnalyze Is Nothing Then
			' Without moAnalyze, axNetSignals stays Nothing and no signals are drawn.
			axNetSignals = moAnalyze.SignalsPC(goVote.BestStrategy, mnPeriodicity, mnCompression)
		End If

		If Not axNetSignals Is Nothing Then
			'we can only plot as many signals as there are records
			alNumSignals = axNetSignals.VotedSignals(mnPeriodicity, mnCompression, anSigRec, alSig, anSigAlign, anWantSig)

			'if the number of signal records is > the # of price records...
			If alNumSignals > 0 Then
				' Here alSig holds record numbers: it is compared with NumRec and passed on as the
				' record array, while anSigRec carries the signal flags. If the last signal lies
				' at or past the price data, the list is cut to the signals before it, which
				' relies on the records being in ascending order.
				If moDP.NumRec <= alSig(alNumSignals - 1) Then
					alNumSignals = ReCalculateNumSigs(alNumSignals, alSig)
					'... resize the arrays
					ReDim Preserve alSig(alNumSignals - 1)
					ReDim Preserve anSigRec(alNumSignals - 1)
					ReDim Preserve anSigAlign(lNumRec - 1)
					ReDim Preserve anWantSig(lNumRec - 1)
				End If
			End If

			' This call may drop signals it cannot map, and it shrinks the arrays and alNumSignals
			' to match.
			If Not GetTBOArraySignals(mnPeriodicity, mnCompression, anSigRec, alSig, alNumSignals, alTBO) Then Exit Sub

			' Draw New Style with Box type signals.
			DrawSignals(0, lNumRec - 1, alTBO, anSigRec, alSig, alNumSignals, malSignalLines, malSignalVertices)
		End If

	End Sub

	''' <summary>
	''' Because the results of getting voted signals are queried on the Price Data Table.
	''' in both cases we "number of signals" will be the number of entries in the Price Table
	''' this is a back up procedure to control the upper limit of the arrays 
	''' used by signals and tradingInstruction (even though there is an option that doesn't 
	''' call for TI arrays).
	''' </summary>
	''' <param name="lNumSignals">Voting Engine #Signals.</param>
	''' <param name="anRec">Signal Rec Array.</param>
	''' <returns>Current # of signals</returns>
	''' <remarks>
	''' </remarks>
	Private Function ReCalculateNumSigs(ByVal lNumSignals As Integer, ByRef anRec() As Integer) As Integer
		Dim n As Integer
		Dim lNewNumSignals As Integer
		' This returns the count of leading records below NumRec, assuming ascending order. With
		' NumRec 100 and records 10, 50, 100 and 120, the result is 2.
		For n = 0 To lNumSignals - 1
			If moDP.NumRec <= anRec(n) Then
				lNewNumSignals = n
				Return lNewNumSignals
			End If
		Next n

		lNewNumSignals = lNumSignals
		Return lNewNumSignals
	End Function

	''' <summary>
	''' Given the numeric array of a key enuDataItem filled with Signal value fill a
	''' course based on the specified Periodicity and compression, assumed saves for
	''' performance enhancements by avoiding nested a number of lookups, This routine
	''' assumes that all frequency validations are done elsewhere.
	''' </summary>
	''' <param name="nPeriodicity">Specified Periodicity.</param>
	''' <param name="nCompression">Specified Compression.</param>
	''' <param name="anSig">Current Signal Array.</param>
	''' <param name="anRec">Current tick array.</param>
	''' <param name="lNumSig">Number of Signals in array.</param>
	''' <param name="alTBO">Array of recs corresponding to the current interval.</param>
	''' <returns>On Sucess a record course is built and returned in alRec
	''' On Failure a true false.</returns>
	''' <remarks>
	''' </remarks>
	Private Function GetTBOArraySignals(ByVal nPeriodicity As enuPeriodicity, _
			ByVal nCompression As Short, ByRef anSig() As Integer, _
			ByRef anRec() As Integer, ByRef lNumSig As Integer, _
			ByRef alTBO() As Integer) As Boolean

		Dim lFirstSig As Integer
		Dim rDP As CNSDPBase
		Dim lTempRec As Integer
		Dim lRec As Integer
		Dim lSig As Integer
		Dim lLine As Integer

		Try
			GetTBOArraySignals = False
			' With no signals, alTBO is left untouched and False is returned.
			If lNumSig = 0 Then Exit Function
			' lLine only marks progress for the error log in the Catch block.
			lLine = 1

			'size the TBO array to the number of signals
			ReDim alTBO(lNumSig - 1)

			'simplest case 100% Data Management
			If nPeriodicity = moDP.Periodicity And nCompression = moDP.Compression Then
				lLine = 2
				'just fill them in directly
				For lRec = 0 To lNumSig - 1
					lTempRec = anRec(lRec)
					'store the tick
					alTBO(lRec) = moDP.TBO(lTempRec)
				Next
				lLine = 3
				GetTBOArraySignals = True
				Exit Function
			End If


			'get a reference to the data period
			lLine = 10
			rDP = moDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, nPeriodicity, nCompression)
			If rDP Is Nothing Then
				Exit Function
			End If
			lLine = 11


			'convert all of the signals from mlDP records to records on this course
			For lFirstSig = 0 To lNumSig - 1
				lLine = 12

				'look up the record on the
				lTempRec = moDP.FindRecordByDate(rDP.Date(anRec(lFirstSig)))
				'if the record lookup worked
				If lTempRec >= 0 Then
					lLine = 13
					'copy the new record and the entire structure
					alTBO(lSig) = moDP.TBO(lTempRec)
					anSig(lSig) = anSig(lFirstSig)
					anRec(lSig) = lTempRec
					'increase the signal counter
					lSig += 1
				End If
			Next lFirstSig


			lLine = 14
			'now redimension the arrays if we lost any signals
			'in the conversion
			If lSig > 0 Then
				' If every signal was dropped, the arrays keep their old size, but lNumSig becomes
				' 0 and the function returns False.
				If lNumSig <> lSig Then
					ReDim Preserve alTBO(lSig - 1)
					ReDim Preserve anSig(lSig - 1)
					ReDim Preserve anRec(lSig - 1)
				End If
			End If
			lNumSig = lSig

			lLine = 15
			'if there are signals in the array
			GetTBOArraySignals = lNumSig > 0
		Catch ex As Exception
			modOTError.Log("CChart.GetTBOArraySignals Label: " & lLine & _
				"; " & lTempRec & "; " & moDP.NumRec & "; " & lNumSig _
				& "; " & UBound(anRec, 1))
			Throw ex
		End Try
	End Function

	''' <summary>
	''' Fill SignalDrawLineInfo struct with entries and exits for current signal
	''' </summary>
	''' <param name="nCurSigIndex">Current signal indexed start at 0</param>
	''' <param name="lTBOEntry">TBO of the entry point</param>
	''' <param name="lTBOExit">TBO of the exit point</param>
	''' <param name="lTotalLineNum">Current total number of drawing lines</param>
	''' <param name="lTotalVertices">Current total number of drawing vertices</param>
	''' <remarks>
	''' </remarks>
	Private Sub FillSignalDrawLineInfo(ByVal nCurSigIndex As Integer, _
			ByVal lTBOEntry As Integer, ByVal lTBOExit As Integer, _
			ByVal lTotalLineNum As Integer, ByVal lTotalVertices As Integer, _
			ByRef anRec() As Integer, ByRef alSig() As Integer, _
			ByRef alSigLines() As Integer, ByRef alSigVertices() As Integer)

		Dim n As Integer
		Dim bNeedToResolveConflict As Boolean
		Dim bReinforced As Boolean

		' The first signal has no predecessor, and nCurSigIndex - 1 is read below.
		If nCurSigIndex <= 0 Then Exit Sub

		' If no vertices and no lines
		If lTotalVertices = 0 And lTotalLineNum = 0 Then Exit Sub

		If lTBOEntry >= lTBOExit Then Exit Sub

		If moDP.FindRecordByTBO(lTBOEntry) > anRec(nCurSigIndex) Then Exit Sub

		' Check if the signal is of Reinforced Type.
		bReinforced = ((alSig(nCurSigIndex) And &HF000000) = &H7000000)
		' Check if there are any entries and exits conflict issues
		For n = anRec(nCurSigIndex) To anRec(nCurSigIndex - 1) Step -1
			If bReinforced Then Exit For

			If (alSig(nCurSigIndex - 1) And &H600) = 0 Then
				If alSigLines(n) <> 0 Then
					bNeedToResolveConflict = True
					Exit For
				End If
			Else
				' bars Standard
				bNeedToResolveConflict = True
				Exit For
			End If
		Next n

		If bNeedToResolveConflict Or bReinforced Then
			If bReinforced Then
				' Fill everything
				For n = moDP.FindRecordByTBO(lTBOExit) + 1 To moDP.FindRecordByTBO(lTBOEntry) + 1 Step -1
					alSigLines(n) = lTotalLineNum
					alSigVertices(n) = lTotalVertices
				Next n
			ElseIf (alSig(nCurSigIndex - 1) And &H600) = 0 Then
				' Fill only until conflist
				For n = anRec(nCurSigIndex) To anRec(nCurSigIndex - 1) Step -1
					If alSigLines(n) <> 0 Then Exit For
					alSigLines(n) = lTotalLineNum
					alSigVertices(n) = lTotalVertices
				Next n
			Else
				' Fill everything
				For n = moDP.FindRecordByTBO(lTBOExit) + 1 To moDP.FindRecordByTBO(lTBOEntry) + 1 Step -1
					alSigLines(n) = lTotalLineNum
					alSigVertices(n) = lTotalVertices
				Next n
			End If
		End If

		If Not bNeedToResolveConflict Then
			' Fill only until conflist
			For n = anRec(nCurSigIndex) To anRec(nCurSigIndex - 1) Step -1
				If alSigLines(n) <> 0 Then Exit For
				alSigLines(n) = lTotalLineNum
				alSigVertices(n) = lTotalVertices
			Next n
		End If

	End Sub

	''' <summary>
	''' Draws the Bar Chart Signals.
	''' </summary>
	''' <param name="lStartRec">First record to draw.</param>
	''' <param name="lEndRec">Last record to draw.</param>
	''' <param name="alTBO">TBO values for region.</param>
	''' <param name="alSig">Array of signals for region.</param>
	''' <param name="anRec">Array of TBO recs corresponding signals for region.</param>
	''' <param name="lNumSigs">How many signals in the above arrays.</param>
	''' <param name="alSignalLines">Signal lines for printing performance 
	''' improvement.</param>
	''' <param name="alSignalVertices">Signal vertices for printing 
	''' performance improvement.</param>
	''' <remarks>
	''' </remarks>
	Private Sub DrawSignals(ByVal lStartRec As Integer, _
			ByVal lEndRec As Integer, ByRef alTBO() As Integer, _
			ByRef alSig() As Integer, ByRef anRec() As Integer, _
			ByVal lNumSigs As Integer, ByRef alSignalLines() As Integer, _
			ByRef alSignalVertices() As Integer)
		Dim bBadSig As Boolean
		Dim bPendingSignals As Boolean
		Dim bDropDown As Boolean
		Dim bInitialized As Boolean
		Dim lExitIndex As Integer
		Dim lCurTBO As Integer
		Dim lNewExitIndex As Integer
		Dim lNewEntryIndex As Integer

		Dim fTBOEntry As Integer
		Dim fTBOExit As Integer

		Dim lTotalLineNum As Integer
		Dim lTotalVertices As Integer
		Dim lSigLineNum As Integer
		Dim lSigVertices As Integer
		Dim ln As Integer

		' Totals continue from the value already stored for lStartRec.
		lTotalLineNum = alSignalLines(lStartRec)
		lTotalVertices = alSignalVertices(lStartRec)

		' Find the valid beginning index.
		For ln = 0 To lNumSigs - 1
			If anRec(ln) > lStartRec Then
				Exit For
			End If
		Next

		For ln = 0 To lNumSigs - 1
			lCurTBO = alTBO(ln)
			bPendingSignals = IsPendingSignal(lCurTBO, alSig(ln))

			' Draw Signal Glyphs and get the number of vertices drawn.
			If alSig(ln) <> 0 And lCurTBO >= mlTBOLeftDate And _
			  lCurTBO <= mlTBORightDate Then
				Call DrawSig(alSig(ln), bPendingSignals, lCurTBO, 0, _
							mbShowReinforcedSignals, lSigLineNum, _
							lSigVertices)

				lTotalLineNum = lTotalLineNum + lSigLineNum
				lTotalVertices = lTotalVertices + lSigVertices
			End If

			' Trading and order lines join a signal to an earlier one, so the first signal only
			' gets its glyph.
			If ln > 0 Then
				' Check for the Trading Line First.
				If GetTradingLine(ln, alSig, alTBO, lNumSigs, fTBOEntry, _
						fTBOExit, bPendingSignals, bInitialized, bDropDown) Then

					Call DrawTradingLine(bInitialized, fTBOEntry, fTBOExit, _
						lCurTBO, 0, bDropDown, lSigLineNum, lSigVertices)

					lExitIndex = 0

					lTotalLineNum = lTotalLineNum + lSigLineNum
					lTotalVertices = lTotalVertices + lSigVertices

					' Fill the Signal area before the Trading area.
					Call FillSignalDrawLineInfo(ln, fTBOEntry, fTBOExit, lTotalLineNum, _
						lTotalVertices, anRec, alSig, alSignalLines, alSignalVertices)
				End If

				' Check for Entry Delay Line.
				If mbShowEntryDelays Then
					If GetEntryOrderLine(ln, alSig, alTBO, lNumSigs, _
							fTBOEntry, fTBOExit, bInitialized) Then

						Call DrawOrderLine(bInitialized, False, fTBOEntry, fTBOExit, _
							lCurTBO, 0, lSigLineNum, lSigVertices)

						lNewEntryIndex = 0
						lTotalLineNum = lTotalLineNum + lSigLineNum
						lTotalVertices = lTotalVertices + lSigVertices

						' Fill the Signal area before the Trading area.
						Call FillSignalDrawLineInfo(ln, fTBOEntry, fTBOExit, lTotalLineNum, _
							lTotalVertices, anRec, alSig, alSignalLines, alSignalVertices)
					End If
				End If

				' Check for Exit Delay typeline.
				If mbShowExitDelays Then
					If GetExitOrderLine(ln, alSig, alTBO, lNumSigs, _
									fTBOEntry, fTBOExit, bInitialized) Then

						Call DrawOrderLine(bInitialized, True, fTBOEntry, fTBOExit, _
							lCurTBO, 0, lSigLineNum, lSigVertices)

						lNewExitIndex = 0
						lTotalLineNum = lTotalLineNum + lSigLineNum
						lTotalVertices = lTotalVertices + lSigVertices

						' Fill the Signal area before the Trading area.
						Call FillSignalDrawLineInfo(ln, fTBOEntry, fTBOExit, lTotalLineNum, _
							lTotalVertices, anRec, alSig, alSignalLines, alSignalVertices)
					End If
				End If
			End If

			' Look for the trade confirmation signal if exist 
			If (alSig(ln) And &H1F0) > 0 Then
				lExitIndex = ln
			End If

			If mbShowExitDelays And ((alSig(ln) And &HC0000) <> 0) Then
				lNewExitIndex = ln
			End If

			If mbShowEntryDelays And ((alSig(ln) And &H30000) <> 0) Then
				lNewEntryIndex = ln
			End If

			' Also Set it up for the rendering methods.
			alSignalLines(anRec(ln) + 1) = lTotalLineNum
			alSignalVertices(anRec(ln) + 1) = lTotalVertices
		Next

		If Not bBadSig Then
			' Records between signals were left at zero. Copying the previous entry forward makes
			' every slot from the first signal's record to lEndRec + 1 hold a cumulative total.
			' Slots already filled are left as they are.
			For ln = anRec(0) + 1 To lEndRec + 1
				If alSignalLines(ln) = 0 Then
					alSignalLines(ln) = alSignalLines(ln - 1)
					alSignalVertices(ln) = alSignalVertices(ln - 1)
				End If
			Next ln
		End If
	End Sub

	''' <summary>
	''' Get the current Selected Order Line.
	''' </summary>
	''' <param name="n">Current Signal Ordinal Position.</param>
	''' <param name="anSig">Array of signals in the current view.</param>
	''' <param name="alTBO">Array of Record Positions.</param>
	''' <param name="lNumSignals">Number of current signals.</param>
	''' <param name="lTBO1">TBO of the Last Window Pos.</param>
	''' <param name="lTBO2">TBO of the Current Entry Pos.</param>
	''' <param name="bLong">True if it is the long Order line.</param>
	''' <returns>Returns true if there exists a current order line starting on 
	''' the screen between "start" and "end".</returns>
	''' <remarks>
	'''	<b>The function should return the previous TBO Left Date 
	'''	(should there be a previous trading instruction Entry, if this TI terminates
	'''	a position, or if end is off the screen.</b></remarks>
	Private Function GetExitOrderLine(ByVal n As Integer, _
			ByRef anSig() As Integer, ByRef alTBO() As Integer, _
			ByVal lNumSignals As Integer, ByRef lTBO1 As Integer, _
			ByRef lTBO2 As Integer, ByRef bLong As Boolean) As Boolean

		' First signal should not be a delay point (entry & exit).
		If n <= 0 Then GetExitOrderLine = False : Exit Function

		' It ain't a trading line if the entry is not in the view.
		' Skip the exit order line if the current signal had exited at open.
		If ((anSig(n) And &HC0000) <> 0) And ((anSig(n) And &H1F0) = 0) Then
			' Check if last one was entry.
			If (anSig(n - 1) And &H1F0) <> 0 Then

				If alTBO(n - 1) < mlTBOLeftDate Then
					lTBO1 = mlTBOLeftDate
				Else
					lTBO1 = alTBO(n - 1)
				End If

				' Otherwise if entry is before start then start at the start.
				If alTBO(n) > mlTBORightDate Then
					lTBO2 = mlTBORightDate
				Else
					lTBO2 = alTBO(n)
				End If

				' Direction comes from bit &H40000, but DrawOrderLine uses the exit colour for
				' exit lines regardless.
				bLong = ((anSig(n) And &H40000) <> 0)

				GetExitOrderLine = True
			Else
				GetExitOrderLine = False
			End If
		Else
			GetExitOrderLine = False
		End If

	End Function

	''' <summary>
	''' Get the current Entry Order Line.
	''' </summary>
	''' <param name="n">Current Signal Ordinal Position.</param>
	''' <param name="anSig">Array of signals in the current view.</param>
	''' <param name="alTBO">Array of Record Positions.</param>
	''' <param name="lNumSignals">Number of current signals.</param>
	''' <param name="lTBO1">TBO of the Last Window Pos.</param>
	''' <param name="lTBO2">TBO of the Current Entry Pos.</param>
	''' <param name="bLong">True if it is the long Order line.</param>
	''' <returns>Returns true if there exists a current order line starting on 
	''' the screen between "start" and "end".</returns>
	''' <remarks>
	'''	<b>The function should return the previous TBO Left Date 
	'''	(should there be a previous trading instruction Entry, if this TI terminates
	'''	a position, or if end is off the screen.</b></remarks>
	Private Function GetEntryOrderLine(ByVal n As Integer, _
			ByRef anSig() As Integer, ByRef alTBO() As Integer, _
			ByVal lNumSignals As Integer, ByRef lTBO1 As Integer, _
			ByRef lTBO2 As Integer, ByRef bLong As Boolean) As Boolean

		If n <= 0 Then GetEntryOrderLine = False : Exit Function

		' Only signals with entry-delay bits &H30000 get an entry order line, and only when the
		' previous signal has an entry bit in &H7.
		If ((anSig(n) And &H30000) <> 0) Then
			If (anSig(n - 1) And &H7) = 0 Then
				GetEntryOrderLine = False
				Exit Function
			End If

			' The delayed entry must lie right of the left edge, and both ends are clamped to the
			' visible window.
			If alTBO(n) > mlTBOLeftDate Then
				If alTBO(n - 1) < mlTBOLeftDate Then
					lTBO1 = mlTBOLeftDate
				Else
					lTBO1 = alTBO(n - 1)
				End If

				If alTBO(n) > mlTBORightDate Then
					lTBO2 = mlTBORightDate
				Else
					lTBO2 = alTBO(n)
				End If

				bLong = ((anSig(n - 1) And &H1) <> 0)

				GetEntryOrderLine = True
			Else
				GetEntryOrderLine = False
			End If
		Else
			GetEntryOrderLine = False
		End If

	End Function

	''' <summary>
	''' Draw gap and actual order ie long red line, short green line.
	''' </summary>
	''' <param name="bLong">Buy or sell signals.</param>
	''' <param name="bExit">Exit type.</param>
	''' <param name="fTBOEntry">Start of the line.</param>
	''' <param name="fTBOExit">End of the line.</param>
	''' <param name="fX">Current X (TBO).</param>
	''' <param name="fY">Unused parameter.</param>
	''' <param name="lNumLines">Line drawn with a little gap between lines
	''' used for performance improvement.</param>
	''' <param name="lNumVertices">No vertices drawn</param>
	''' <remarks>
	''' Draws the order lines.
	''' </remarks>
	Private Sub DrawOrderLine(ByVal bLong As Boolean, ByVal bExit As Boolean, _
			ByVal fTBOEntry As Single, ByVal fTBOExit As Single, _
			ByVal fX As Single, ByVal fY As Single, _
			ByRef lNumLines As Integer, ByRef lNumVertices As Integer)

		Dim fWidth As Single
		Dim fHeight As Single
		Dim fxRt As Single
		Dim fyTop As Single
		Dim lcolor As Integer
		Dim fyMid As Single

		' Colours are read again on every call, so changes take effect on the next draw.
		mlLONGCOLOR = goWorld.LongSignalColor
		mlSHORTCOLOR = goWorld.ShortSignalColor

		'init the number of drawing vertices
		lNumLines = 0
		lNumVertices = 0

		If fTBOEntry < 0 Or fTBOExit < 0 Then Exit Sub
		If fTBOEntry >= fTBOExit Then Exit Sub
		CalculateSignalArea(fX, fY, fWidth, fyTop, fxRt, fHeight)
		'get the color it should be drawn
		If bExit Then
			' Exit order lines run at mid height; entry lines run at the bottom for long and the
			' top for short, like the trading line.
			lcolor = mlEXITCOLOR
			fyMid = fyTop + fHeight / 2
		Else
			lcolor = TIIf(bLong, mlLONGCOLOR, mlSHORTCOLOR)

			'get the mid of the height pixel
			fyMid = TIIf(bLong, fyTop + fHeight, fyTop)
		End If
		'draw the trading line
		Call DrawDashedLine(fTBOEntry, fyMid, fTBOExit, fyMid, lcolor, lNumLines)
	End Sub

	''' <summary>
	''' Draw Solid Line between TBO.
	''' </summary>
	''' <param name="bLong">Buy or sell signals.</param>
	''' <param name="fTBOEntry">Start of the line.</param>
	''' <param name="fTBOExit">End of the line.</param>
	''' <param name="fX">Current X (TBO).</param>
	''' <param name="fYmid">MidY height of the signal.</param>
	''' <param name="bDropDown">Exit and Sell Check box.</param>
	''' <param name="lNumLines">Line drawn with a little gap between lines 
	''' used for performance improvement.</param>
	''' <param name="lNumVertices">No vertices drawn.</param>
	''' <remarks>
	''' Draws the Trading line
	''' </remarks>
	Private Sub DrawTradingLine(ByVal bLong As Boolean, _
			ByVal fTBOEntry As Single, ByVal fTBOExit As Single, _
			ByVal fX As Single, ByVal fYmid As Single, ByVal bDropDown As Boolean, _
			ByRef lNumLines As Integer, ByRef lNumVertices As Integer)

		Dim fWidth As Single
		Dim fHeight As Single
		Dim fxRt As Single
		Dim fyTop As Single
		Dim lcolor As Integer
		Dim fy As Single

		'init the number of drawing vertices
		lNumLines = 0
		lNumVertices = 0
		If fTBOEntry < 0 Or fTBOExit < 0 Then Exit Sub
		If fTBOEntry >= fTBOExit Then Exit Sub

		CalculateSignalArea(fX, fYmid, fWidth, fyTop, fxRt, fHeight)

		'get the color it should be drawn
		mlLONGCOLOR = goWorld.LongSignalColor
		mlSHORTCOLOR = goWorld.ShortSignalColor

		lcolor = TIIf(bLong, mlLONGCOLOR, mlSHORTCOLOR)

		'get the mid of the height pixel for the signal
		fy = TIIf(bLong, fyTop + fHeight, fyTop)

		'draw the trading line
		Call moPicture.Line(0, fTBOEntry, fy, fTBOExit, fy, lcolor)
		lNumLines = lNumLines + 1

		'draw the drop down line if it's a dropdown
		If bDropDown Then
			' The drop-down joins the line's end to the middle of the signal area at the exit.
			Call moPicture.Line(0, fTBOExit, fy, fTBOExit, _
				fyTop + fHeight / 2, lcolor)
			lNumLines = lNumLines + 1
		End If
	End Sub

	''' <summary>
	''' Get the current Trading Line starting on the screen between 'start' and 'end'.
	''' This funtion is used to set lTBO1 and lTBO2 in all cases except dropDown and sell.
	''' </summary>
	''' <param name="n">Current Ordinal Position.</param>
	''' <param name="anSig">Array of signals in the current view.</param>
	''' <param name="alTBO">Array of Record Positions.</param>
	''' <param name="lNumSignals">Number of current signals.</param>
	''' <param name="lTBO1">TBO of the Last Window Pos.</param>
	''' <param name="lTBO2">TBO of the Current Entry Pos.</param>
	''' <param name="bPendingSignals">Check if the Pending signal are suppressed.</param>
	''' <param name="bLong">Flag to determine Long and Short Type.</param>
	''' <param name="bDropDown">Flag to indicate if the conditions are ok 
	''' for a half line.</param>
	''' <returns>Returns True if there exists a current trading Line.</returns>
	''' <remarks>
	''' <b>The function should return the previous TBO Left Date
	''' (should there be a previous trading instruction Entry,
	''' if this TI terminates a position,
	''' or if end is off the screen.</b>
	''' </remarks>
	Private Function GetTradingLine(ByVal n As Integer, _
			ByRef anSig() As Integer, ByRef alTBO() As Integer, _
			ByVal lNumSignals As Integer, ByRef lTBO1 As Integer, _
			ByRef lTBO2 As Integer, ByVal bPendingSignals As Boolean, _
			ByRef bLong As Boolean, ByRef bDropDown As Boolean) As Boolean
		Dim lSignalMask As Integer
		Dim lTmpSignalMask As Integer
		Dim lExitType As Integer
		Dim lEntryType As Integer

		If n <= 0 Then Exit Function

		' With exit delays shown, the mask also accepts the delay exit bits &HC0000 but drops &H40
		' from the standard exit bits &H1F0.
		lSignalMask = TIIf(mbShowExitDelays, &HC01B0, &H1F0)

		' If no exit signals found then get out.
		If (anSig(n) And lSignalMask) = 0 Then Exit Function

		' In case of Entries being suppressed most likely a previous entry
		If ((anSig(n) And &H3800) <> 0 And (anSig(n) And &H1F0) <> 0) Then Exit Function

		' In case Gaps are Suppressed
		If mbShowEntryDelays Then
			If ((anSig(n) And &HF000000) <> 0) And ((anSig(n) And &H100000) <> 0) Then
				If Not bPendingSignals Or GetThePendingSignalType(anSig(n)) = 0 Then _
					Exit Function
			End If
		End If

		' Store the current signals in the temp var for comparision.
		If mbShowEntryDelays Then
			' Find the last entry.
			For lTmpSignalMask = n To 0 Step -1
				'If ExitAt Open then we want to exit the loop as soon as we see the next exit
				'thus UNDOing the last known Entry. When ExitAtOpen the gap between the - and OPEN
				'must not be red as if it were dropdown.
				If ((anSig(lTmpSignalMask) And &H1F0) = &H10) AndAlso lTmpSignalMask < n Then Exit For

				' Find only an entry Gap followed by entry standard.
				If (anSig(lTmpSignalMask) And &H30000) <> 0 And (anSig(lTmpSignalMask) And &H3800) = 0 Then
					Exit For
				End If
			Next lTmpSignalMask
		Else
			' Find the last entry.
			For lTmpSignalMask = n - 1 To 0 Step -1
				'If ExitAt Open then we want to exit the loop as soon as we see the next exit
				'thus UNDOing the last known Entry. When ExitAtOpen the gap between the - and OPEN
				'must not be red as if it were dropdown.
				If ((anSig(lTmpSignalMask) And &H1F0) = &H10) AndAlso lTmpSignalMask < n Then Exit For

				' Find only entry standard.
				If (anSig(lTmpSignalMask) And &H7) <> 0 And (anSig(lTmpSignalMask) And &H30000) = 0 Then
					Exit For
				End If
			Next lTmpSignalMask
		End If


		' If the search ran past the first signal, the loop variable ends at -1 and no line is
		' drawn.
		If lTmpSignalMask < 0 Then Exit Function

		If mbShowEntryDelays Then
			' And binds tighter than Or, so bLong is True when either bit &H1 or bit &H10000 is
			' set.
			bLong = (anSig(lTmpSignalMask) And &H1 Or anSig(lTmpSignalMask) And &H10000)
		Else
			bLong = (anSig(lTmpSignalMask) And &H1 Or anSig(lTmpSignalMask) And &H10000)
		End If

		lExitType = (anSig(n) And &H1F0)
		lEntryType = (anSig(n) And &HF000000)

		' Find if its a DropDown Type or a Sell.
		bDropDown = (lEntryType <> &HF000000) And (lExitType <> &H1F0)

		lTBO1 = alTBO(lTmpSignalMask)
		lTBO2 = alTBO(n)

		If lTBO1 <> lTBO2 Then
			' An exit past the right edge is clamped and loses its drop-down, since the exit point
			' is not on screen.
			If lTBO2 > mlTBORightDate Then
				lTBO2 = mlTBORightDate
				bDropDown = False
			End If
			If lTBO1 < mlTBOLeftDate Then
				lTBO1 = mlTBOLeftDate
			End If
		Else
			Return False
		End If

		GetTradingLine = True
	End Function
#End Region

End Class
