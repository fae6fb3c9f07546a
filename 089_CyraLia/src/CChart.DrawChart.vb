Option Explicit On

Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports C1.Win.C1TrueDBGrid
Imports ADODB
Imports stdole
Imports System.Collections.Generic

Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110
Imports VTVBA110
Imports VTPatternEngine110
Imports VTProcess110
Imports VTGraphs110

Partial Public Class CChart
	Implements IGalmeLia
	Implements IOTGraph
	Implements IOTDataNotify
	Implements IOTAnalyzeNotify
	Implements IOTPicture
	Implements IOTGraphManager
	Implements IOTGraphNotify
	Implements IDisposable

#Region " Chart Drawing "

	''' <summary>
	''' nMultiTimeframe is ByRef, so the caller gets the clamped offset back. A return of Nothing
	''' can also mean the clamp brought the offset to zero.
	''' </summary>
	Private Shared Function GetMultiTimeframeDP(ByVal oMainDP As COTDPBase, ByVal bValidDPsOnly As Boolean, _
		 ByRef nMultiTimeframe As Integer) As COTDPBase
		' Returns a job's data processor for a requested timeframe in relationship to the supplied DP.
		' Note that nMultiTimeframe must be the index or number of the higher or lower timeframe relative to the supplied DP.
		' It cannot be a periodicity and compression and should not be an absolute index into the
		' DPs list. If bValidDPsOnly is True, only DPs that can be used as MultiTimeframe data
		' providers, given the supplied DP, are used in the list. If this code changes, the above
		' comments should be updated.

		Dim oDP As CNSDPBase
		Dim oPeriod As CPeriod
		Dim satPeriodicities() As CPeriod
		Dim soPeriodicities As SortedList(Of CPeriod, CPeriod)
		Dim nPos As Integer
		Dim nBaseDPIndex As Integer = -1
		Dim nTargetIndex As Integer

		' Don't allow zero timeframe offsets
		If (nMultiTimeframe = 0) Then Return Nothing
		If (oMainDP Is Nothing) Then Return Nothing

		' Get the list of all available periodicities/compressions (attached to the goDataServer)
		soPeriodicities = goDataServer.PeriodicitiesEx()
		' The array is sized for every periodicity, then cut down to the entries kept.
		ReDim satPeriodicities(soPeriodicities.Count - 1)

		' Finds the active DP in the list of periodicities and fill a valid periodicity array for use.
		For Each oPeriod In soPeriodicities.Values
			' nBaseDPIndex takes the slot the base period will fill. The base DP always validates
			' against itself, because equal compressions leave remainder 0, so that slot is
			' filled.
			If (oPeriod.Periodicity = CType(oMainDP, CNSDPBase).Periodicity) And (oPeriod.Compression = CType(oMainDP, CNSDPBase).Compression) Then nBaseDPIndex = nPos
			oDP = CType(oMainDP, CNSDPBase).GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oPeriod.Periodicity, oPeriod.Compression)
			' The filter depends on the direction of the request, so the same list can differ for
			' positive and negative offsets.
			If (ValidateMultiTimeframe(oMainDP, oDP, (nMultiTimeframe > 0)) Or Not bValidDPsOnly) Then
				satPeriodicities(nPos) = oPeriod
				nPos += 1
			End If
		Next
		ReDim Preserve satPeriodicities(nPos - 1)
		If (nBaseDPIndex < 0) Then Return Nothing

		' Clamp the timeframe offset to the bounds of the valid periodicity list.
		If (nBaseDPIndex + nMultiTimeframe) < 0 Then
			' This clamps to the list ends. With the base at index 2 in a 5-entry list, +4 becomes
			' +2 (target 4) and -5 becomes -2 (target 0).
			nMultiTimeframe = -(nBaseDPIndex)
		ElseIf (nBaseDPIndex + nMultiTimeframe) > (satPeriodicities.Length - 1) Then
			nMultiTimeframe = (satPeriodicities.Length - 1) - nBaseDPIndex
		End If
		' If the base is already at the end requested, the clamp gives 0 and no DP is returned.
		If (nMultiTimeframe = 0) Then Return Nothing

		' Find the list index in the valid periodicity array.
		nTargetIndex = nBaseDPIndex + nMultiTimeframe
		oPeriod = satPeriodicities(nTargetIndex)
		oDP = CType(oMainDP, CNSDPBase).GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oPeriod.Periodicity, oPeriod.Compression)
		Return oDP
	End Function

	''' <summary>
	''' A multi DP is valid only when the lower timeframe divides evenly into the higher one. This
	''' check sees only DP periodicity and compression, never bar data. A Nothing multi DP returns
	''' False; the IIf calls above touch only references, so they run safely first.
	''' </summary>
	Private Shared Function ValidateMultiTimeframe(ByVal oBaseDP As COTDPBase, ByVal oMultiDP As COTDPBase, _
	 ByVal bHigherTimeframe As Boolean) As Boolean
		' Returns True if oMultiDP is valid as a multi-timeframe data provider for oBaseDP.
		' If bHigherTimeframe is True, the multi DP is the higher timeframe, otherwise the base DP is.
		' The lower timeframe must divide evenly into the higher timeframe.
		Dim oHigherDP As COTDPBase = CType(IIf(bHigherTimeframe, oMultiDP, oBaseDP), COTDPBase)
		Dim oLowerDP As COTDPBase = CType(IIf(bHigherTimeframe, oBaseDP, oMultiDP), COTDPBase)

		' Returns false if there is no multi-timeframe DP
		If (oMultiDP Is Nothing) Then Return False

		If (CType(oHigherDP, CNSDPBase).Periodicity = CType(oLowerDP, CNSDPBase).Periodicity) Then
			' Returns false if compressions cannot divide evenly.
			If (CType(oHigherDP, CNSDPBase).Compression Mod CType(oLowerDP, CNSDPBase).Compression) Then Return False
		Else
			' Returns false if the lower timeframe DP has a non-time-based periodicity.
			If (VelnoMex.CPeriod.IsNonTimeBased(CType(oLowerDP, CNSDPBase).Periodicity)) Then Return False
			' Returns false if the lower timeframe does not divide evenly into the higher timeframe.
			Select Case CType(oHigherDP, CNSDPBase).Periodicity
				Case enuPeriodicity.enuPeriodHours
				Case enuPeriodicity.enuPeriodMinutes
					If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodHours) Then
						' An intraday higher timeframe over a session-based lower one needs the
						' session count to divide by the lower compression. With 6 sessions, a
						' compression of 2 or 3 passes and 4 fails.
						If (oHigherDP.TradePeriodPC.NumSessions Mod CType(oLowerDP, CNSDPBase).Compression) Then Return False
					End If
				Case enuPeriodicity.enuPeriodDaily
					If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodMinutes) Then Return False
					If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodHours) And (CType(oLowerDP, CNSDPBase).Compression > 1) Then Return False
				Case enuPeriodicity.enuPeriodWeekly
					If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodDaily) And (CType(oLowerDP, CNSDPBase).Compression > 1) Then Return False
					If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodMinutes) Then Return False
					If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodHours) And (CType(oLowerDP, CNSDPBase).Compression > 1) Then Return False
				Case enuPeriodicity.enuPeriodMonthly
					If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodWeekly) Then
						' Weekly bars fit a month only through 4 Mod compression. Compressions 1,
						' 2 and 4 pass; 3 fails.
						If (4 Mod CType(oLowerDP, CNSDPBase).Compression) Then Return False
					ElseIf (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodDaily) Then
						' Daily bars fit a month through its 22 trading days (as CPeriod orders a
						' month): compressions 1, 2, 11 and 22 pass; 3 fails.
						If (22 Mod CType(oLowerDP, CNSDPBase).Compression) Then Return False
					Else
						If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodMinutes) Then Return False
						If (CType(oLowerDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodHours) And (CType(oLowerDP, CNSDPBase).Compression > 1) Then Return False
					End If
			End Select
		End If
		' Higher periodicities with no Case above, and pairs not rejected, count as valid.
		Return True
	End Function

	Private Sub DrawChart(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)

		Dim ldtDates() As Date
		Dim lfClose() As Single
		Dim lfHigh() As Single
		Dim lfLow() As Single
		Dim lfOpen() As Single
		Dim lfVolume() As Single
		Dim lfOpenInt() As Single
		Dim lanTBO() As Integer
		Dim lnNumSessions As Integer
		Dim lnRightRecNum As Integer
		Dim lnLeftRecNum As Integer

		' The date data is the same for all data providers.
		ldtDates = CType(moDP, CNSDPBase).ArrDate

		' Close must be drawn no matter what, so use the Close array from the NS data provider.
		lfClose = CType(moDP, CNSDPBase).ArrClose

		lfOpen = CType(moDP, CNSDPBase).ArrOpen
		lfHigh = CType(moDP, CNSDPBase).ArrHigh
		lfLow = CType(moDP, CNSDPBase).ArrLow
		lfVolume = CType(moDP, CNSDPBase).ArrVolume
		lfOpenInt = CType(moDP, CNSDPBase).ArrOpenInt

		' Get the trade breaks.
		lanTBO = moDP.ArrTBO

		' Get the number of records we're displaying now
		lnNumSessions = CType(moDP, CNSDPBase).NumRec

		' Set the dirty flag if the last bar is out of the scale range or is a new bar.
		If lfClose(lnNumSessions - 1) > mfChartMaxAbs Or _
		 lfClose(lnNumSessions - 1) < mfChartMinAbs Or _
		 lfVolume(lnNumSessions - 1) > mfVolumeMaxAbs Or _
		 (dtLastBarDate <> ldtDates(lnNumSessions - 1)) Then
			' Storing the date makes a new bar mark the chart dirty only once.
			dtLastBarDate = ldtDates(lnNumSessions - 1)
			Call SetDirty("DrawChart")
		End If

		'***************************************************************************************************

		' Redim the buffer index if we've loaded/deloaded a dataset.
		If (ma_mlArrayX Is Nothing) OrElse ((CType(moDP, CNSDPBase).NumRec + 1) <> ma_mlArrayX.Length) Then
			' ReDim to NumRec gives NumRec + 1 elements. The extra slot holds the end position of
			' the last record, and the length test above relies on this.
			ReDim ma_mlArrayX(CType(moDP, CNSDPBase).NumRec)
			ReDim ma_mlArrayOpen(CType(moDP, CNSDPBase).NumRec)
			ReDim ma_mlArrayStatus(CType(moDP, CNSDPBase).NumRec)
		End If

		' Recalculate the software buffer on each entry to DrawChart.
		DrawChartIntoBuffers(fX, fY, fWidth, fHeight, moPicture.API, ma_mlArrayX, ma_mlArrayOpen, ma_mlArrayStatus, _
		 lnNumSessions, lanTBO, lfOpen, lfHigh, lfLow, lfClose, lfVolume, lfOpenInt, ldtDates, mlTBOLeftDate, mlTBORightDate, _
		 mfChartMinAbs, mfChartMaxAbs, mfVolumeMaxAbs)

		If (moDP Is Nothing) Then Exit Sub

		' Get the new record boundaries for left and right most record
		' The record numbers refer to the array moDP.ArrTBO()

		' Find left and right record.
		lnLeftRecNum = moDP.FindRecordByTBO(mlTBOLeftDate)
		lnRightRecNum = moDP.FindRecordByTBO(mlTBORightDate)

		' If only the left index is invalid, start at the first record.
		If (lnLeftRecNum < 0) And (lnRightRecNum >= 0) And (lnNumSessions > 0) Then
			lnLeftRecNum = 0
		End If

		' Compensate for the confirmation offset.
		If (lnLeftRecNum >= 0) AndAlso (moDP.TBO(lnLeftRecNum) < mlTBOLeftDate) Then lnLeftRecNum += 1

		' Draw the chart only if both indexes are valid
		If (lnLeftRecNum >= 0) And (lnRightRecNum >= 0) And ((lnRightRecNum - lnLeftRecNum) >= 0) And (mlNumRec + mfAdjustDateScale >= 1) Then

			' Redraw part of the screen bitmap which is in the screen buffer.
			' This could be many bars when first displayed or called from a Refresh event;
			' or it might be one or a dozen bars when called by an OnData event. Let
			' the picture decide how to handle this.

			If (mnChartType = enuChartType.enuChartTypeLine) And (CType(moDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodTicks) Then
				moPicture.EnableBuffer(mlBarBuffer, True, mlBarScale)
			Else
				moPicture.EnableBuffer(mlBarBuffer, True, mlBarScale)
			End If
			moPicture.EnableBuffer(mlVolumeBuffer, True, mlVolumeScale)
			moPicture.EnableBuffer(mlSignalsBuffer, True, mlSignalsScale)

			' Bars and volume are not drawn in engine or debug mode. Signals and the other buffers
			' still are.
			If (goGlobals.Mode <> enuMode.enuModeEngine) And (goGlobals.Mode <> enuMode.enuModeDebug) Then
				' For candle charts, the open-offset range starts one record later than the X and
				' status ranges.
				Dim lnOffset As Integer = TIIf(mnChartType = enuChartType.enuChartTypeCandle, 1, 0)
				moPicture.DrawBufferEx(mlBarBuffer, ma_mlArrayX(lnLeftRecNum), ma_mlArrayX(lnRightRecNum + 1) - ma_mlArrayX(lnLeftRecNum), ma_mlArrayOpen(lnLeftRecNum + lnOffset), ma_mlArrayOpen(lnRightRecNum + 1) - ma_mlArrayOpen(lnLeftRecNum + lnOffset), ma_mlArrayStatus(lnLeftRecNum), ma_mlArrayStatus(lnRightRecNum + 1) - ma_mlArrayStatus(lnLeftRecNum))

				If ((mbVolumeVisible = True) And (mbShowVolumeData = True)) Then
					' The volume buffer is addressed by record index, one unit per record.
					moPicture.DrawBufferEx(mlVolumeBuffer, 0, 0, lnLeftRecNum * 1, (lnRightRecNum - lnLeftRecNum) * 1, 0, 0)
				End If
			End If

			' Draw the lines joining the buy and sell signals
			If (mbSignalsVisible = True) Then
				If Not (malSignalVertices Is Nothing) Then
					' This reads index lnRightRecNum + 1, so the signal arrays need one more entry
					' than the last record.
					moPicture.DrawBufferEx(mlSignalsBuffer, malSignalVertices(lnLeftRecNum), malSignalVertices(lnRightRecNum + 1) - malSignalVertices(lnLeftRecNum), malSignalLines(lnLeftRecNum), malSignalLines(lnRightRecNum + 1) - malSignalLines(lnLeftRecNum), 0, 0)
				End If
			End If

			' Redraw the last bar if it is on screen so we can update the values
			If (moDP.TBO(lnRightRecNum) >= mlTBOLeftDate) And (moDP.TBO(lnRightRecNum) <= mlTBORightDate) Then
				' Prevent the price and volume axis disappearing when the user interface is refreshed (e.g. when tick data is added).
				moPicture.DrawBuffer(mlBarBuffer2)
				moPicture.DrawBuffer(mlVolumeBuffer2)
				moPicture.DrawBuffer(mlPriceScaleBuffer2)
			End If

		End If

		'***************************************************************************************************
		' Undrawn buffers have to be drawn over the chart again, as they will be cleared
		' by a new software bitmap loading into the hardware buffer.

		' Draw the back buffer color
		moPicture.DrawBuffer(mlBackBuffer)

		' Draw the price grid
		moPicture.DrawBuffer(mlPriceGridBuffer)

		' Draw the price scale
		moPicture.DrawBuffer(mlPriceScaleBuffer)

		' Draw the Locked rectangle
		moPicture.DrawBuffer(mlLocksBuffer)

		' Draw the Bid and Ask
		moPicture.DrawBuffer(mlBidAskBuffer)

		' Draw the Highest, Lowest, Open and Last values
		moPicture.DrawBuffer(mlDataValuesBuffer)

		' Draw Chart text
		moPicture.DrawBuffer(mlFrontBuffer)

		' Draw the Graph buffer
		moPicture.DrawBuffer(mlGraphBuffer)

		' Draw the fibonnaci lines
		moPicture.DrawBuffer(mlFibonacciBuffer)

		' Trade scope
		moPicture.DrawBuffer(mlTradeScopeBuffer)

		'Information Link
		moPicture.DrawBuffer(mlInformationLinkBuffer)


		' The earnings and broker buffers are drawn after every other buffer. Changing this order
		' changes which layer ends up on top.
		moPicture.DrawBuffer(mlEarningsBuffer)

		goBrokerManager.DrawBuffers(msChartID)

	End Sub


	Private Sub DrawInformationLink()
		Dim fY As Single
		Dim fX As Single
		Dim fWidth As Single
		Dim fHeight As Single
		Dim nArea As enuChartArea
		Dim tFont As IFontDisp
		Dim sI As String

		sI = "i"

		' The buffer is cleared before the authorization check, so the icon goes away for users
		' who are not authorized.
		moPicture.ClearBuffer(mlInformationLinkBuffer)
		' Buffer that holds the information link icon
		If Not goSecurity.AuthorizedGXTrader Then Exit Sub
		moPicture.EnableBuffer(mlInformationLinkBuffer, True, 0)
		nArea = enuChartArea.enuChartAreaInformationLink
		fX = matScales(nArea).tDevScale.fOriginX
		fY = matScales(nArea).tDevScale.fOriginY
		fWidth = matScales(nArea).tDevScale.fWidth
		fHeight = matScales(nArea).tDevScale.fHeight

		tFont = New StdFont
		tFont.Name = "Times New Roman"
		tFont.Size = 10
		tFont.Bold = True

		moPicture.Ellipse(fX, fY, fX + fWidth, fY + fHeight, -10067, -10067, 0, 0, 0)
		moPicture.Text(sI, fX + 2, fY - 1, 8, fHeight, -1, tFont, enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter)

	End Sub

	Private Sub DrawGraphs()
		' Draw all graphs on the information plot.
		Dim lnRightRecNum As Integer
		Dim lnLeftRecNum As Integer
		Dim tVisScale As tScale
		Dim eArea As enuPCDChartZone
		Dim dtDebugStartTime As Date

		Dim nStep As Integer
		Dim oGraph As IOTGraph

		Try

			If moDP Is Nothing Then Exit Sub
			' Graphs are rebuilt only when flagged dirty; otherwise only the scale is reset below.
			If mbDirtyGraphs Then
				nStep = 1
				' Get the new record boundaries
				lnLeftRecNum = moDP.FindRecordByTBO(mlTBOLeftDate)
				If lnLeftRecNum < 0 Then lnLeftRecNum = 0
				lnRightRecNum = moDP.FindRecordByTBO(mlTBORightDate)

				' When no right record exists, the method exits with mbDirtyGraphs still True, so
				' the next call tries again.
				If lnRightRecNum < 0 Then Exit Sub

				' Clear the Graph Buffer
				moPicture.ClearBuffer(mlGraphBuffer)

				' Draw new Graph Buffer into software buffer
				moPicture.EnableBuffer(mlGraphBuffer, True, 0)

				nStep = 2
				' Draw active drawtool first so it will be visible over other graphs
				If Not moActiveGraph Is Nothing Then
					If IsValidGraph(moActiveGraph) Then
						' Only draw active graph if not a member of this chart.
						If Not mcolGraphs.Contains(moActiveGraph) Then
							tVisScale = matScales(moActiveGraph.GraphScale).tDevScale
							Call MakeScreenScale(tVisScale)
							' mlGraphScale is set to the graph's scale before each Draw call.
							mlGraphScale = moActiveGraph.GraphScale
							moActiveGraph.Draw(tVisScale.fOriginX, tVisScale.fOriginY, tVisScale.fWidth, tVisScale.fHeight, lnLeftRecNum, lnRightRecNum)
							moPicture.EnableBuffer(mlGraphBuffer, True, 0)
						End If
					End If
				End If

				nStep = 3

				dtDebugStartTime = Now

				For Each oGraph In mcolGraphs
					If IsValidGraph(oGraph) Then
						' Only draw graphs that are visible in this template.
						If IsGraphInThisTemplatePanes(oGraph) Then
							mlGraphScale = oGraph.GraphScale
							tVisScale = matScales(oGraph.GraphScale).tDevScale
							Call MakeScreenScale(tVisScale)
							oGraph.Draw(tVisScale.fOriginX, tVisScale.fOriginY, tVisScale.fWidth, tVisScale.fHeight, lnLeftRecNum, lnRightRecNum)
							moPicture.EnableBuffer(mlGraphBuffer, True, 0)
						End If
					End If
				Next
				nStep = 4

				DrawFullPaneCaption(enuChartArea.enuChartAreaPrice)
				DrawFullPaneCaption(enuChartArea.enuChartAreaVolume)
				' Each indicator zone is cast directly to enuChartArea, so the two enumerations
				' must keep matching values.
				For eArea = enuPCDChartZone.enuChartZonePlot1 To enuPCDChartZone.enuChartZonePlot16
					If matPlotInfo(eArea).bVisible Then
						DrawFullPaneCaption(CType(eArea, enuChartArea))
					End If
				Next

				nStep = 5
				If (mbDebug) Or (gbDebug) Then
					moPicture.Text("Number of allocated scales: " & mlNumScales - 66, 300, 100, 0, 0, mlColorText, moFont, enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatNoPrefix)
					moPicture.Text("Number of graphs: " & mcolGraphs.Count, 300, 120, 0, 0, mlColorText, moFont, enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatNoPrefix)
					moPicture.Text("PlotTime: " & Format((Now - dtDebugStartTime).TotalMilliseconds / 1000, "0.00") & " sec", 300, 140, 0, 0, mlColorText, moFont, enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatNoPrefix)
				End If
				mbDirtyGraphs = False
			End If

			nStep = 6

			' The scale is always put back to ZMin after drawing, even on calls that draw nothing.
			mlGraphScale = enuChartArea.enuChartAreaZMin

		Catch ex As Exception
			' nStep records which stage failed, and the exception is re-raised after logging.
			Log("DrawGraphs Label: " & nStep)
			If Not oGraph Is Nothing Then Log("DrawGraphs oGraph: " & oGraph.Name)
			Throw ex
		End Try

	End Sub

	Private Sub DrawFullPaneCaption(ByVal nArea As enuChartArea)

		Dim lnWidth As Single
		Dim lnPos As Single
		Dim lnColor As Integer
		Dim bDrawnPanelDesc As Boolean
		Dim tVisScale As tScale
		Dim oPlottable As IZalviRo
		Dim sCaption As String

		' A hidden volume pane gets no caption. A hidden price pane or indicator pane still goes
		' on.
		If Not matPlotInfo(nArea).bVisible Then
			If nArea = enuChartArea.enuChartAreaPrice Then
			ElseIf nArea = enuChartArea.enuChartAreaVolume Then
				Exit Sub
			End If
		End If

		If matPlotInfo(nArea).colPlottable Is Nothing Then Exit Sub

		' Get the screen coordinates of the graph's area
		tVisScale = matScales(nArea).tDevScale
		MakeScreenScale(tVisScale)

		' Draw labels into the plot area
		lnPos = tVisScale.fOriginX + 2
		For Each oPlottable In matPlotInfo(nArea).colPlottable

			' Plottables that are not CPlottableBase cannot turn captions off, so they are always
			' captioned.
			If (Not TypeOf oPlottable Is CPlottableBase) OrElse (CType(oPlottable, CPlottableBase).DisplayCaption) Then	' Some objects do not support configurable captions and are forced visible.
				If (InStr(oPlottable.Name, "Voted Signals") = 0) AndAlso (InStr(oPlottable.Name, "Dynamic Target") = 0) Then
					' Print the title text with short parameter and symbol to the screen.
					sCaption = oPlottable.ShortNameParam

					' Append only if there is something to be appended.
					If Len(oPlottable.Symbol) > 0 Then sCaption &= "(" & oPlottable.Symbol & ")"

					' Add values to captions if the crosshair's on.
					If mbCrosshairs Then
						If (mnCrossHairRec >= 0) Then
							' This works with normal (top level) Plots, but also with moving averages.
							If Not (oPlottable.Parent Is Nothing) AndAlso (mnCrossHairRec >= 0) AndAlso (mnCrossHairRec < CType(moDP, CNSDPBase).NumRec) AndAlso (Not oPlottable.Heatmap) AndAlso (String.Compare(oPlottable.Name, "Spectrum", True) <> 0) Then
								Dim sValues As String = ""
								Dim oPlot As CSystemPlot = CType(oPlottable.Parent, CSystemPlot)
								Dim dtTime As Single = moDP.TBO(mnCrossHairRec)
								For nIndex As Integer = 1 To oPlot.NumGraphs
									Dim oGraph As IOTGraph = oPlot.GetGraph(nIndex)
									If Not (oGraph Is Nothing) AndAlso (TypeOf oGraph Is CSystemPlotObj) Then ' Select the line objects.
										Dim oLine As CSystemPlotObj = CType(oGraph, CSystemPlotObj)
										Dim fValue As Single
										If oLine.GetLineValue(mnCrossHairRec, dtTime, fValue) Then	' For a moving average.
											If nArea = enuChartArea.enuChartAreaPrice Then
												sValues &= CUtility.FormatPrice(fValue) & ", "
											ElseIf nArea = enuChartArea.enuChartAreaVolume Then
												sValues &= CUtility.FormatVolume(fValue) & ", "
											Else
												sValues &= CUtility.FormatNumberEx(fValue) & ", "
											End If
										End If
									End If
								Next
								' Each value ends with ", ", so a length over 2 means at least one
								' value. The last separator is trimmed.
								If sValues.Length > 2 Then
									sCaption &= ": " & sValues.Substring(0, sValues.Length - 2)
								End If
							End If
						End If
					End If

					lnWidth = moPicture.TextWidth(sCaption & " ")
					' A caption that does not fit is skipped, but lnPos still moves on. Every
					' later caption in the pane is then skipped too.
					If lnPos + lnWidth >= tVisScale.fOriginX + tVisScale.fWidth Then
						' The caption must not be drawn, it exceeds the available width in the chart.
					Else
						If oPlottable.NumLines >= 1 Then
							' Use the color for the first line of this plottable.
							lnColor = oPlottable.LineColor(0) And &HFFFFFF
							lnColor = lnColor Or &HFF000000
						Else
							' No visible plots are available so use the default caption text color.
							lnColor = mlColorText
						End If
						moPicture.Text(sCaption, lnPos, tVisScale.fOriginY, 0, 0, lnColor, moFont, enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatNoPrefix)
					End If

					' Captions are spaced 15 screen pixels apart.
					lnPos = lnPos + lnWidth + (15 * mfOnePixelSizeX)

				End If
			End If
			' This is set even for skipped names. The pane's own caption is used only when
			' colPlottable is empty.
			bDrawnPanelDesc = True
		Next

		If Not bDrawnPanelDesc And Not matPlotInfo(nArea).sCaption = "" Then
			lnWidth = moPicture.TextWidth(matPlotInfo(nArea).sCaption & " ")
			If lnPos + lnWidth >= tVisScale.fOriginX + tVisScale.fWidth Then
				' The caption must not be drawn, it exceeds the available width in the chart.
			Else
				moPicture.Text(matPlotInfo(nArea).sCaption, lnPos, tVisScale.fOriginY, 0, 0, mlColorText, moFont, enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatNoPrefix)
			End If
		End If

	End Sub

	Private Function IsGraphInThisTemplatePanes(ByVal oGraph As IOTGraph) As Boolean
		' Return True if graph is in a plot area of this template

		If TypeOf oGraph Is CDrawTrendline Then
			If StrComp(CType(oGraph, CDrawTrendline).Template, moTemplate.Name, vbTextCompare) <> 0 Then
				' A trendline from another template is hidden only in panes 17 to 32. It still
				' shows in every other pane.
				If (oGraph.GraphScale <= enuChartArea.enuChartAreaPane32) AndAlso (oGraph.GraphScale >= enuChartArea.enuChartAreaPane17) Then
					Return False
				End If
			End If
		End If

		Return True
	End Function

	Private Sub ClearEmptyGraphs()
		' Remove all empty graphs from this chart's plot area.
		Dim colEmptyGraphs As New List(Of IOTGraph)
		Dim bIsHTF As Boolean = False
		Dim nHTFChartCompression As Integer
		Dim eHTFChartPeriodicity As enuPeriodicity
		Dim oGraph As IOTGraph

		If moDP Is Nothing Then Exit Sub
		If mcolGraphs.Count = 0 Then Exit Sub

		For Each oGraph In mcolGraphs
			If IsDrawingTooolGraph(oGraph) Then
				' Compare the drawing tool's periodicity and compression with the chart's.
				Try
					' Property ids -9998 and -9997 are read as the drawing tool's periodicity and
					' compression.
					eHTFChartPeriodicity = CType(oGraph.GetProperties(-9998), enuPeriodicity)
					nHTFChartCompression = CInt(oGraph.GetProperties(-9997))
					If CType(moDP, CNSDPBase).Period.TimeBased Then
						' for time-based data providers
						bIsHTF = ((CType(moDP, CNSDPBase).Periodicity > eHTFChartPeriodicity) OrElse (CType(moDP, CNSDPBase).Periodicity = eHTFChartPeriodicity And CType(moDP, CNSDPBase).Compression > nHTFChartCompression))
					Else
						' for tick-data data providers
						bIsHTF = ((CType(moDP, CNSDPBase).Periodicity <> eHTFChartPeriodicity) AndAlso (CType(moDP, CNSDPBase).Compression <> nHTFChartCompression))
					End If
					' Drawing tools on a higher timeframe are kept even when empty. If the lookup
					' fails, it is logged and the empty check still applies.
					If bIsHTF Then Continue For	' do not delete
				Catch ex As Exception
					Log("ClearEmptyGraphs: Failed to determine higher timeframe condition for graph type {0}", oGraph.Type)
				End Try
			End If
			If oGraph.IsEmpty Then colEmptyGraphs.Add(oGraph)
		Next

		For Each oGraph In colEmptyGraphs
			mcolGraphs.Remove(oGraph)
			GraphDeleted(oGraph)
		Next

		' The flag is set when graphs were removed; a flag that was already True stays True.
		mbDirtyGraphs = mbDirtyGraphs OrElse (colEmptyGraphs.Count > 0)

	End Sub

#End Region

#Region " Navigation "

	Public Function DateOffsetPixelToTBO() As Integer

		Dim sNativeExceptionInfo As String = String.Empty

		Try

			' When the width is zero, or a filtered exception is logged, the function returns 0.
			If ((matScales(0).tDevScale.fWidth > 0)) Then

				' Compensate for the adjusted date offset
				Dim nAdjustDateOffsetPixels As Integer = -mnAdjustDateOffsetPixels * (mlNumRec / matScales(0).tDevScale.fWidth)

				' Subtract the horizontal date offset
				nAdjustDateOffsetPixels -= mnHorizontalOffset

				Return nAdjustDateOffsetPixels
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
		End Try

	End Function

	' Reset the scale and offset multipliers
	Public Sub ResetAdjustedScales(ByVal bResetDateScale As Boolean, ByVal bResetPrice As Boolean)


		Const FUNCTION_NAME As String = "ResetAdjustedScales"

		Dim sNativeExceptionInfo As String = String.Empty

		Try

			If (bResetDateScale) Then
				' Reset the date scale multiple
				mfAdjustDateScale = 0

				' Reset the date offset multiple
				mfAdjustDateOffset = -mnHorizontalOffset
				' The date offsets reset to -mnHorizontalOffset, not zero, so the auto-scale check
				' below passes only when that offset is 0.
				mfAdjustDateOffsetLabmode = -mnHorizontalOffset
			End If

			If (bResetPrice) Then
				' Reset the price scale and offset
				mfAdjustPriceScale = 0
				mfAdjustPriceOffset = 0
				Call SetDirty("Price scale adjusted")
			End If

			If (mfAdjustDateScale = 0 And mfAdjustDateOffset = 0 And mfAdjustDateOffsetLabmode = 0 And _
			 mfAdjustPriceScale = 0 And mfAdjustPriceOffset = 0) Then
				' Auto-scale is only ever locked here, never unlocked.
				mbLockAutoScale = True
			End If

			Call SetDirty(FUNCTION_NAME)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
		End Try

	End Sub

#End Region

End Class
