Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq

Imports ZenveLor
Imports VTGraphs110
Imports VTPatternEngine110
Imports VTProcess110
Imports VelnoMex
Imports VTVBA110
Imports VTVotingEngine110


Partial Public Class CChart
	Implements IGalmeLia, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, _
		   IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

	''' <summary>
	''' Save the plots associated with the chart to its associated chart template.
	''' </summary>
	Public Sub SavePlotsToTemplate()
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim bCreate As Boolean
			Dim oTemplateCollection As CPlotTemplateCollectionCore
			Dim oChildren As ZenveLor.INSCollection
			Dim bIsFirstInstance As Boolean, imptr As Integer, lClipBoardInstance As Integer
			Dim oPlot As CSystemPlot, sCollectionProgID As String, sClipBoardProgID As String

			oChildren = New VelnoMex.CNSCollection
			oTemplateCollection = New CPlotTemplateCollectionCore
			bIsFirstInstance = True

			lClipBoardInstance = 0

			'Create a collection of unique clip board progIDs
			For Each oPlot In mcolPlots
				' Build a list of distinct progIDs, compared without case; plots with an empty
				' progID are skipped.
				sClipBoardProgID = oPlot.ProgID
				bCreate = True

				'Check for a meaningful progID
				If Len(sClipBoardProgID) = 0 Then
					bCreate = False
				Else

					For imptr = 0 To oChildren.Count - 1
						sCollectionProgID = oChildren(imptr)
						'See if identical progIDs exist in the collection
						If StrComp(sClipBoardProgID, sCollectionProgID, CompareMethod.Text) = 0 Then
							'a plot with the same progID has aready been added so
							'don't add it again
							bCreate = False
							Exit For
						End If
					Next imptr

				End If
				'Create a list of unique progIDs
				If bCreate Then
					' The key is the running count of distinct progIDs.
					oChildren.Add(lClipBoardInstance, sClipBoardProgID)
					lClipBoardInstance += 1
				End If
			Next oPlot

			For imptr = 0 To oChildren.Count - 1
				bIsFirstInstance = True
				'How many instances of the same progID exist?
				'Use the key because it stores the true instance number
				sClipBoardProgID = oChildren.Item(oChildren.Key(imptr))
				For Each oPlot In mcolPlots
					If oPlot.GetChild IsNot Nothing Then
						If StrComp(oPlot.ProgID, sClipBoardProgID, CompareMethod.Text) = 0 Then
							'Find the highest instance number for a given progID with present progID
							lClipBoardInstance = GetNextSubProgID(sClipBoardProgID, bIsFirstInstance)
							If lClipBoardInstance >= 0 Then
								bIsFirstInstance = False
								'Add a clone of the original plot to the collection with
								'subprogID...this is important because the array store of
								'CPlotTemplates track how many instances of a plot is stored
								'in a plot collection
								oTemplateCollection.Add(oPlot.PlotArea, oPlot.PlotType, CChartTemplate.ClonePlottable(oPlot.GetChild, oPlot.ProgID), oPlot.ProgID, lClipBoardInstance)
							End If
						End If
					End If
				Next oPlot
			Next imptr

			'Ensure that all necessary blank charts are added to the collection
			For Each oPlot In mcolPlots
				'Is there a system plot defined without a plottable interface?
				If oPlot.GetChild Is Nothing And (oPlot.PlotType = enuPlotType.enuPlotTypeSystem Or oPlot.PlotType = enuPlotType.enuPlotTypeIndicator Or oPlot.PlotType = enuPlotType.enuPlotTypePatterns) Then
					'These plot types without plot objects need to be added to the collection
					oTemplateCollection.Add(oPlot.PlotType)
				End If
			Next oPlot

			' Plots must be set on the template before Save writes it.
			Try
				moTemplate.SetPlots(oTemplateCollection)
				moTemplate.Save()
			Finally
				If oTemplateCollection IsNot Nothing Then
					oTemplateCollection.Dispose()
				End If
			End Try

			If oChildren IsNot Nothing Then
				oChildren.Clear()
			End If

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
			' Only exceptions the native filter accepts are caught and logged here; nothing is
			' rethrown.
			LogError(e, Err().Number, Err().Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try
	End Sub

#Region " Graph Specific Functions - begin "
	Private Function FindPlotByGraph(ByVal oGraph As IOTGraph) As IOTSystemPlotEx
		For Each plt As IOTSystemPlotEx In mcolPlots
			' Only CSystemPlot instances are searched; Nothing means no plot holds the graph.
			If TypeOf plt Is CSystemPlot Then
				If plt.ContainsGraph(oGraph) Then
					Return plt
				End If
			End If
		Next

		Return Nothing
	End Function

	Private Sub GraphActivate(ByVal oGraphActive As IOTGraph)
		moActiveGraph = oGraphActive
		If moActiveGraph IsNot Nothing Then
			moActiveGraph.Selected = True
		End If
	End Sub

	Private Sub GraphDeActivate()
		If moActiveGraph IsNot Nothing Then
			moActiveGraph.Selected = False
			' This flag makes the next crosshair click just reset state rather than toggle.
			mbWasSelectedGraph = True
			moActiveGraph = Nothing
		End If

		DeSelectGraphs()
		DeSelectPlots()
	End Sub

	Private Sub ToggleCrosshairsStates()
		' Three states cycle On, Hold, Off. In two-state mode On and Off swap, and any other
		' value, Hold included, goes to Off.
		If mbEnable3StatesCrosshairs Then
			Select Case mnCrosshairsState
				Case enuCrosshairsStates.enuCrosshairsOn
					mnCrosshairsState = enuCrosshairsStates.enuCrosshairsHold
				Case enuCrosshairsStates.enuCrosshairsHold
					mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOff
				Case enuCrosshairsStates.enuCrosshairsOff
					mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOn
				Case Else
					mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOff
			End Select
		Else
			'2 states
			Select Case mnCrosshairsState
				Case enuCrosshairsStates.enuCrosshairsOn
					mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOff
				Case enuCrosshairsStates.enuCrosshairsOff
					mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOn
				Case Else
					mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOff
			End Select
		End If

		' Visibility comes from the state's numeric value; any value above zero shows the
		' crosshairs.
		If mnCrosshairsState > 0 Then
			mbCrosshairs = True
		Else
			mbCrosshairs = False
		End If

		goOTProcessCallback.SetCrosshairVisible(Me, mbCrosshairs)

	End Sub

	Private Sub SetDataValuesWinPosition(ByVal fX As Single, ByVal fY As Single)
		If IsInDataValuesWindow(fX, fY) Then
			mnUseDataValuesWinPos = mnOptionDataValuesWinPos
		Else
			mnUseDataValuesWinPos = mnDefaultDataValuesWinPos
		End If
	End Sub

	Private Function ProcessCrosshairsMouseUp(ByVal fX As Single, ByVal fY As Single) As Boolean
		Dim bOldCrosshairs As Boolean

		' With crosshairs disabled in options, a click still goes through while they show, so
		' they can be turned off.
		If Not mbCrosshairs AndAlso goGlobals.goIni.LoadData("Options", "CrossHairsDisabled", False) Then
			Return False
		End If

		bOldCrosshairs = mbCrosshairs
		SetDirty("CrossHair click")

		' A click that follows a plot or graph selection, a graph deletion or a right click
		' only clears those flags and hides the crosshairs; it does not toggle them.
		If mbWasSelectedPlot Or mbWasSelectedGraph Or mbWasDeleteGraph Or mbWasRightClicked Then
			mbWasSelectedPlot = False
			mbWasSelectedGraph = False
			mbWasDeleteGraph = False
			mbWasRightClicked = False
			mbCrosshairs = False
			goOTProcessCallback.SetCrosshairVisible(Me, mbCrosshairs)

			mnUseDataValuesWinPos = enuDataValuesWinPos.enuTopLeftWin
			mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOff
		Else
			SetDataValuesWinPosition(fX, fY)
			ToggleCrosshairsStates()
		End If

		' In Hold the crosshairs keep their earlier position.
		If mnCrosshairsState <> enuCrosshairsStates.enuCrosshairsHold Then
			mfCrosshairsX = fX
			mfCrosshairsY = fY
		End If

		moPicture.SetCrossHairs(mbCrosshairs, mfCrosshairsX)

		' True only when visibility changed.
		Return (bOldCrosshairs <> mbCrosshairs)

	End Function

	Private Function IsInDataValuesWindow(ByVal fX As Single, ByVal fY As Single) As Boolean
		With Me
			Dim fWidth As Single
			Dim fLeft, fTop, fRight, fBottom As Single
			Dim fHeight As Single
			Dim nOffset As Integer

			'Same as new line which emulates CProjection RenderText function
			fWidth = .GetTextWidthDataWindow(moDP.NumRec, moDP.ArrDate, True)

			' With no text width there is no box to hit.
			If fWidth = 0 Then Return False

			'# of pixel from right of plot to start of text.  This number was determined through
			'trial and error in order to match where the data value window text should be placed
			nOffset = CInt(moPicture.TextWidth("Volume")) + 11

			fHeight = moPicture.TextHeight("Open")
			' The box holds 8 text lines, or 10 in debug, plus 2 pixels. Example: a text
			' height of 12 gives 98.
			fHeight = fHeight * TIIf(gbDebug Or mbDebug, 10, 8) + 2

			' A box that doesn't fit inside the price pane counts as not hit.
			If nOffset + fWidth > matScales(enuChartArea.Price).tDevScale.fWidth Then Return False
			If fHeight > Math.Abs(matScales(enuChartArea.Price).tDevScale.fHeight) Then Return False

			'Determine origin and convert to pixels
			fLeft = matScales(enuChartArea.Price).tDevScale.fOriginX - mfLeftMargin * mfOnePixelSizeX
			' Device heights are negative here (see the Math.Abs above), so origin plus height
			' is the pane's top edge, one pixel lower.
			fTop = matScales(enuChartArea.Price).tDevScale.fOriginY + matScales(enuChartArea.Price).tDevScale.fHeight + mfOnePixelSizeY

			fRight = fLeft + nOffset + fWidth
			fBottom = fTop + fHeight

			If fX >= fLeft And fX <= fRight And fY >= fTop And fY <= fBottom Then
				Return True
			Else
				Return False
			End If
		End With
	End Function

	Private Sub SetMousePointer(ByVal nMousePtr As enuMousePointers)
		' Work only on a change of pointer, and turn leave tracking on so the window hears
		' when the mouse leaves.
		If goMouse.DefaultMousePointer <> nMousePtr Then
			goMouse.DefaultMousePointer = nMousePtr
			TrackMouse(True)
		End If
	End Sub

	Private Sub SetWEMousePointer()
		SetMousePointer(enuMousePointers.enuSizeWE)
	End Sub

	Private Sub SetNSMousePointer()
		SetMousePointer(enuMousePointers.enuSizeNS)
	End Sub

	Private Sub SetDefaultMousePointer()
		SetMousePointer(enuMousePointers.enuDefault)
	End Sub

	Private Sub UpdateMousePointer(ByVal nButton As enuMouseButtons, ByVal bEventHandled As Boolean, ByVal fX As Single, ByVal fY As Single)
		If goGlobals.Mode = enuMode.nMODE_ELEMENTS Then Exit Sub

		Select Case nButton
			' Button presses leave the pointer as it is; only moves and unknown buttons change
			' it.
			Case enuMouseButtons.enuLeftButton   'this event is before the MouseDown has been processed, so we don't know WHICH button is actually down
			Case enuMouseButtons.enuRightButton
			Case enuMouseButtons.enuNoButton			 'mouseMove

				' Checks run in order and the first match wins: dates area, margin sizing,
				' price scale, then pane borders.
				If IsInDatesArea(fX, fY) And goGlobals.Mode <> enuMode.nMODE_PRINTING And goGlobals.Mode <> enuMode.nMODE_DEALPRINTING Then
					SetWEMousePointer()
					'NOT in Zoom...NOT in PrintPlainPaper?NOT in PrintFixedPlainPaper!calculate margin positions
				ElseIf DetermineMarginToSize(True, AreaFromPoint(fX, fY), fX, fY) Then
					SetWEMousePointer()
				ElseIf IsInPriceScaleArea(fX, fY) And Not bEventHandled Then
					SetNSMousePointer()
					'USING THE ABSOLUTE VALUE OF THE CURSOR MAY CAUSE PROBLEMS CONVERTING COORDINATES BACK AND FORTH
					'if cursor is above the top of pf1, fCurY would == 0, which converts to some value for pf1 value...bad!
				ElseIf DeterminePanesToSize(True, AreaFromPoint(fX, fY), fX, fY) Then
					SetNSMousePointer()
				Else
					SetDefaultMousePointer()
				End If

			Case enuMouseButtons.enuMiddleButton
			Case Else
				SetDefaultMousePointer()
		End Select

	End Sub

	Private Sub TrackMouse(ByVal bSetTracking As Boolean)
		Dim lFlags As Integer, lRet As Integer
		Dim tTrackEvent As tTRACKMOUSEEVENT

		If moPicture Is Nothing Then Exit Sub
		If Not moPicture.API Then Exit Sub

		' TrackMouseEvent requires cbSize to hold the structure's size.
		tTrackEvent.cbSize = Len(tTrackEvent)
		tTrackEvent.hWnd = moPicture.hWnd
		tTrackEvent.dwFlags = TME_QUERY

		lRet = TrackMouseEvent(tTrackEvent)

		If lRet Then
			' Act only when the queried state differs from the one wanted: start leave
			' tracking when it is off, or cancel it when it is on.
			If (bSetTracking And tTrackEvent.dwFlags <> TME_LEAVE) Or (Not (bSetTracking) And tTrackEvent.dwFlags = TME_LEAVE) Then
				' Canceling needs TME_LEAVE together with TME_CANCEL.
				lFlags = TIIf(bSetTracking, TME_LEAVE, TME_LEAVE Or TME_CANCEL)

				' The query overwrote the structure, so size and window are set again before
				' the second call.
				tTrackEvent.cbSize = Len(tTrackEvent)
				tTrackEvent.hWnd = moPicture.hWnd
				tTrackEvent.dwFlags = lFlags

				lRet = TrackMouseEvent(tTrackEvent)

				If lRet = 0 Then
				End If
			End If
		End If
	End Sub

	Private Sub RequestMoreData()
		Dim lStart As Integer, lOffset As Integer
		Dim dStart As Date
		Dim lDiff As Integer

		'always adjust by preset so such out of range data request in CNSDPBase.GetData
		If moDP.NumRec <= 0 Then Exit Sub

		' Example: a right date at TBO 1000 with no offset, 200 bars shown and no scale
		' adjustment gives lOffset 1000 and lStart 801, the first bar of the window.
		lOffset = moDP.TradePeriodPC.ConvertDateToTBO(mdRightDate) - CInt(mfAdjustDateOffset)

		lStart = lOffset + 1 - (mlNumRec + CInt(mfAdjustDateScale))

		dStart = moDP.TradePeriodPC.ConvertTBOToDate(lStart)

		If Not moDP.TradePeriodPC.IsValidDate(dStart) Then Exit Sub

		' Older data is requested only when the window starts before the first loaded record.
		If dStart < moDP.Date(0) Then
			lDiff = Math.Abs(moDP.TradePeriodPC.NumTradeBarsBetween(dStart, goGlobals.OT_Now)) + 25
			moRTData.RequestMissingDataEx(mnPeriodicity, mnCompression, dStart)
		End If
	End Sub

	Private Sub DeleteAllGraphsInArea(ByVal nPlotArea As enuPCDChartZone)
		Dim oGraph As IOTGraph
		Dim bGraphDeleted As Boolean
		Dim cGraphsToDelete As New Collection

		' Graphs are gathered first and removed afterwards, since removing from mcolGraphs
		' while looping over it would break the loop.
		For Each oGraph In mcolGraphs
			If IsPersistentGraph(oGraph.Type) Then
				If nPlotArea = oGraph.GraphScale Or nPlotArea = enuPCDChartZone.enuChartZoneNone Then
					cGraphsToDelete.Add(oGraph)
					bGraphDeleted = True
				End If
			End If
		Next oGraph

		For Each oGraph In cGraphsToDelete
			mcolGraphs.Remove(oGraph)
			GraphDeleted(oGraph)
		Next oGraph

		cGraphsToDelete.Clear()
		cGraphsToDelete = Nothing

		' Deactivation runs only when something was deleted.
		If bGraphDeleted Then
			GraphDeActivate()
		End If
	End Sub

	Public Function IsGraphInChartArea(ByVal nPlotArea As enuPCDChartZone) As Boolean
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			' Only allow persistent graphs to be in the chart stacking
			If nPlotArea < enuPCDChartZone.enuChartZonePricePlot OrElse nPlotArea > enuPCDChartZone.enuChartZoneChevron Then
				Return False
			End If

			For Each oGraph As IOTGraph In mcolGraphs
				If IsPersistentGraph(oGraph.Type) Then
					If nPlotArea = oGraph.GraphScale Or nPlotArea = enuPCDChartZone.enuChartZoneNone Then
						Return True
					End If
				End If
			Next oGraph

			Return False

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
			' Log Standard OmniTrader Error stuff here.
			LogError(e, Err().Number, Err().Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try
	End Function

	Private Function IsMultiPlotsInChartArea(ByVal nChartArea As enuPCDChartZone) As Boolean
		Dim imptr As Integer

		imptr = 0
		For Each oSystemPlot As IOTSystemPlotEx In mcolPlots
			If oSystemPlot.GetChild IsNot Nothing Then
				If TypeOf oSystemPlot.GetChild() Is IZalviRo Then
					If oSystemPlot.PlotArea = nChartArea Then
						imptr = imptr + 1
						' Stop at the second plottable plot in the area.
						If imptr > 1 Then
							Return True
						End If
					End If
				End If
			End If
		Next oSystemPlot

		Return False
	End Function

	Private Function Min(ByVal lStartTBO As Integer, ByVal lEndTBO As Integer, ByVal lNumRec As Integer, ByRef afData() As Single) As Single
		' Returns Minimum Value between lStartTBO and lEndTBO
		' WARNING: could return Zero
		Dim n, lHi, lLo As Integer

		' A reversed range returns the default of zero.
		If lStartTBO > lEndTBO Then Exit Function

           ' A TBO that isn't found falls back to record 0; if the end isn't found, the loop
           ' doesn't run and the start record's value is returned.
           lLo = moDP.FindRecordByTBO(lStartTBO)
           If lLo < 0 Then
               lLo = 0
           End If

           lHi = moDP.FindRecordByTBO(lEndTBO)
           If lHi < 0 Then
               lHi = 0
           End If

           'assign 1st value from range for now
           Min = afData(lLo)

		'now assign min value if any lower in range
		For n = lLo + 1 To lHi
               If afData(n) < Min Then
                   Min = afData(n)
               End If
           Next n

	End Function

	Private Function Max(ByVal lStartTBO As Integer, ByVal lEndTBO As Integer, ByVal lNumRec As Integer, ByRef afData() As Single) As Single
		' Returns Maximum Value between lStartTBO and lEndTBO
		' WARNING: could return Zero
		Dim n, lHi, lLo As Integer

		If lStartTBO > lEndTBO Then Exit Function

           ' Same fallback as in Min: records not found become index 0.
           lLo = moDP.FindRecordByTBO(lStartTBO)
           If lLo < 0 Then
               lLo = 0
           End If

           lHi = moDP.FindRecordByTBO(lEndTBO)
           If lHi < 0 Then
               lHi = 0
           End If

           'assign 1st value from range for now
           Max = afData(lLo)

		'now assign max value if any higher in range
		For n = lLo + 1 To lHi
               If afData(n) > Max Then
                   Max = afData(n)
               End If
           Next n

	End Function

	Private Sub SetChartScale(ByVal nArea As enuChartArea, ByVal bUserCoordinates As Boolean, ByVal bLogScale As Boolean, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)

		If bUserCoordinates Then
			' The log flag is stored only with the user scale.
			matScales(nArea).bLogScale = bLogScale
			CUtility.SetScale(matScales(nArea).tUserScale, fX, fY, fWidth, fHeight)
		Else
			CUtility.SetScale(matScales(nArea).tDevScale, fX, fY, fWidth, fHeight)
		End If
	End Sub    'SetChartScale

	Public Sub ConvertCoordinates(ByVal nArea As enuChartArea, ByVal bFromUserCoordinates As Boolean, ByVal fFromX As Single, ByVal fFromY As Single, ByRef fToX As Single, ByRef fToY As Single)
		Dim sNativeExceptionInfo As String = String.Empty

		Try
			' The log flag applies on the user side, whichever way the conversion runs.
			If bFromUserCoordinates Then
				CUtility.ScaleCoordinates(matScales(nArea).tUserScale, matScales(nArea).bLogScale, matScales(nArea).tDevScale, False, fFromX, fFromY, fToX, fToY)
			Else
				CUtility.ScaleCoordinates(matScales(nArea).tDevScale, False, matScales(nArea).tUserScale, matScales(nArea).bLogScale, fFromX, fFromY, fToX, fToY)
			End If

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
			' Log Standard OmniTrader Error stuff here.
			LogError(e, Err().Number, Err().Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try
	End Sub

	Private Sub RenderLine(ByVal nArea As enuChartArea, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer, Optional ByVal bPixelAdjustHeight As Boolean = False, Optional ByVal nFlags As enuLineFlags = 0)
		Dim fX As Single, fWidth As Single, fY As Single, fHeight As Single

		ConvertCoordinates(nArea, True, fX1, fY1, fX, fY)
		' The second point's device coordinates go into fWidth and fHeight and are passed to
		' Line as the end point.
		ConvertCoordinates(nArea, True, fX2, fY2, fWidth, fHeight)
		' If both ends land on the same device Y, the line is spread half a pixel up and half
		' down.
		If bPixelAdjustHeight And (fY = fHeight) Then
			fY = fY - 0.5! : fHeight = fHeight + 0.5!
		End If
           moPicture.Line(nFlags, fX, fY, fWidth, fHeight, lColor)
	End Sub

	Private Function Clip(ByVal nArea As enuChartArea, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean
		Dim fX As Single, fY As Single

		ConvertCoordinates(nArea, True, fUserX, fUserY, fX, fY)
		' True when the offset box crosses any device edge. The top edge is origin plus the
		' negative height; the bottom is the origin.
		Clip = (fX + fHPixelOffset < matScales(nArea).tDevScale.fOriginX) Or (fX + fHPixelOffset + fDevWidth > matScales(nArea).tDevScale.fOriginX + matScales(nArea).tDevScale.fWidth) Or (fY + fVPixelOffset < matScales(nArea).tDevScale.fOriginY + matScales(nArea).tDevScale.fHeight) Or (fY + fVPixelOffset + fDevHeight > matScales(nArea).tDevScale.fOriginY)
	End Function

	Private Sub RenderText(ByVal nArea As enuChartArea, ByVal sText As String, ByVal fX1 As Single, ByVal fY1 As Single, ByVal lColor As Integer, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single, ByVal nFormat As enuTextFormat)
		Dim fX As Single, fY As Single

		ConvertCoordinates(nArea, True, fX1, fY1, fX, fY)
		'Combine constant with variables which come from the UserCoordinates
		moPicture.Text(sText, fX + fHPixelOffset, fY + fVPixelOffset, matScales(nArea).tDevScale.fWidth, Math.Abs(matScales(nArea).tDevScale.fHeight), lColor, moFont, nFormat)

	End Sub

	Private Sub FixFullPlotSize(ByVal fTotalUsableHeight As Single)
		Dim imptr As Integer
		Dim nPixelModifier As Single
		Dim nOriginalPriceHeight As Single
		Dim fHeightMultiplier As Single
		Dim nSmallPricePlotHeight As Integer

		mnNumFullPlots = 0
		nPixelModifier = 0

		'Determine the number of IZalviRo interface enabled plots
		For imptr = 17 To 32
			If matPlotInfo(imptr).bVisible Then
				'Increment our full plot counter
				mnNumFullPlots = mnNumFullPlots + 1
				'The price plot has been included due to the IZalviRo interface,
				'so keep track of the combined percentage
				nOriginalPriceHeight = nOriginalPriceHeight + matPlotInfo(imptr).fHeightPercent

			End If

		Next imptr

		' Pane 6 takes the combined share of the visible full plots, so its height below spans
		' all of them.
		matPlotInfo(6).fHeightPercent = nOriginalPriceHeight

           If mbVolumeVisible = False Or mbShowVolumeData = False Then
               matPlotInfo(3).fHeightPercent = 0
           End If

		' The total uses the full plots' combined share, which now also sits in pane 6, plus
		' panes 1 and 3.
		nOriginalPriceHeight = nOriginalPriceHeight + matPlotInfo(1).fHeightPercent + matPlotInfo(3).fHeightPercent

		If Not (mbShowDateScale) Then
			matPlotInfo(8).fHeightPercent = 0
		End If

		' The divisor is the total taken after a hidden volume share was zeroed; the date
		' share never counts in it. Example: full plots 0.6 and 0.6, pane 1 at 0.4 and
		' volume at 0.4 give 2.0, a multiplier of 0.5, and full plots of 0.3 each. A total of
		' zero divides by zero.
		fHeightMultiplier = 1 / nOriginalPriceHeight

		'Ensure our heights are always "normal"
		For imptr = 17 To 32
			If matPlotInfo(imptr).bVisible Then
				matPlotInfo(imptr).fHeightPercent = matPlotInfo(imptr).fHeightPercent * fHeightMultiplier
				matPlotInfo(imptr).nHeight = fTotalUsableHeight * matPlotInfo(imptr).fHeightPercent

				' Each visible full plot gets at least 10 pixels; the extra is tallied so it
				' can come off pane 1.
				If matPlotInfo(imptr).nHeight < 10 Then
					nPixelModifier = nPixelModifier + (10 - matPlotInfo(imptr).nHeight)
					matPlotInfo(imptr).nHeight = 10
				End If
			End If
		Next imptr

		matPlotInfo(3).fHeightPercent = matPlotInfo(3).fHeightPercent * fHeightMultiplier
		matPlotInfo(1).fHeightPercent = matPlotInfo(1).fHeightPercent * fHeightMultiplier
		matPlotInfo(6).fHeightPercent = matPlotInfo(6).fHeightPercent * fHeightMultiplier

		matPlotInfo(1).nHeight = (fTotalUsableHeight * matPlotInfo(1).fHeightPercent)
		matPlotInfo(3).nHeight = (fTotalUsableHeight * matPlotInfo(3).fHeightPercent)
		matPlotInfo(6).nHeight = (fTotalUsableHeight * matPlotInfo(6).fHeightPercent)

		'If the volume pane's height is less than the MIN_VOLUME_PIXELS constant then set the volume pane's height to MIN_VOLUME_PIXELS
           If mbVolumeVisible And mbShowVolumeData Then
               If matPlotInfo(3).nHeight < mnMINVOLUMEPIXELS Then
                   nPixelModifier = nPixelModifier + mnMINVOLUMEPIXELS - matPlotInfo(3).nHeight
                   matPlotInfo(3).nHeight = mnMINVOLUMEPIXELS
               End If
           End If

		' Pane 1 gives up every pixel added to reach the minimums. Example: one full plot
		' computed at 6 pixels and raised to 10, plus a volume pane 5 below its minimum, takes
		' 9 pixels from pane 1.
		matPlotInfo(1).nHeight = matPlotInfo(1).nHeight - nPixelModifier

	End Sub
#End Region

End Class
