' Draws the per-bar trade signals of a chart, computes its price and volume scale, and renders the
' chart or an empty-chart message into layered picture buffers. DrawSig decodes one integer of
' flag bits and passes it to DrawPendingSignal, DrawSigOrder and DrawSignalArrow. Each of these
' sizes its shape with CalculateSignalArea and reports line and vertex counts through ByRef
' arguments, which DrawSig adds up. The long and short colours are reread from goWorld into shared
' fields before each shape is drawn. DrawChartIntoBuffers finds the visible TBO window and a
' reference price, then calls CalculateChartScale. It rebuilds the static buffers only while
' mbDirty or mbDirtyScale is set, and it redraws the live layers on every call; DrawChartNoData
' uses the same dirty flags for a chart with no data.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modSignals
Imports VTVotingEngine110

Partial Public Class CChart
	Implements IGalmeLia, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, System.IDisposable

#Region "Signal Drawing"
	''' <summary>
	''' Draws the pieces in a fixed order: a pending-order mark, then the entry and exit delay
	''' marks, then the long or short arrow, then the exit arrow. lNumLines and lNumVertices start
	''' at zero and collect the counts that each helper returns.
	''' </summary>
	Private Sub DrawSig(ByVal lSig As Integer, ByVal bPendingSignals As Boolean, ByRef fX As Single, ByRef fY As Single, ByVal bDrawReinforceSig As Boolean, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)
		'Draw just one signal, if any, and return the number of API line and vertices drawn. Good for testing individual signals.
		'lSig contains the current signal
		Dim lLongSig			As Integer
		Dim lExitSig			As Integer
		Dim lPendingSignalType	As Integer
		Dim lNumLines2			As Integer
		Dim lNumVertices2		As Integer

		lNumLines = 0
		lNumVertices = 0

		' A zero word draws nothing and returns both counts as zero.
		If lSig = 0 Then Exit Sub

		'Draw a pending long or short order first if pendingsignals option is on
		lPendingSignalType = GetThePendingSignalType(lSig)
		' The pending mark is drawn at y 0, not at fY. Afterwards bit 1 or bit 2 is cleared from
		' lSig, chosen by the sign of the pending type, so that direction is not drawn again below
		' as a plain arrow.
		If bPendingSignals And lPendingSignalType <> 0 Then
			DrawPendingSignal(lSig, fX, 0, lNumLines2, lNumVertices2)
			'Now remove the pending sig from further processing
			lSig = lSig And Not TIIf(lPendingSignalType > 0, 1, 2)
			lNumLines = lNumLines + lNumLines2
			lNumVertices = lNumVertices + lNumVertices2
		End If

		' When bit 1048576 is set, only the pending mark (if any) is drawn and the rest of the
		' word is ignored.
		If (lSig And 1048576) <> 0 Then Exit Sub

		'get long as well as exit sigs
		lLongSig = lSig And 1543
		lExitSig = lSig And 496

		' Delay marks are considered when any of bits 262144, 524288, 65536 or 131072 is set.
		' DrawSigOrder then decides which of them to show.
		If (lSig And 786432) <> 0 Or (lSig And 196608) <> 0 Then
			DrawSigOrder(lSig, fX, fY, lNumLines2, lNumVertices2)
			lNumLines = lNumLines + lNumLines2
			lNumVertices = lNumVertices + lNumVertices2
		End If

		'Draw any long or short arrow signals
		If lLongSig <> 0 Then
			' The arrow is skipped when an entry-delay bit is set without any exit-delay bit.
			' Reinforcing bits (512 or 1024) draw only when bDrawReinforceSig is on or the exit
			' group is fully set; words without those bits always draw.
			If (lSig And 196608) = 0 Or (lSig And 786432) <> 0 Then
				If bDrawReinforceSig Or lExitSig = 496 Or (lLongSig And 1536) = 0 Then
					' The whole word is passed in, and DrawSignalArrow picks only one shape by
					' DrawSigType priority. For example, a word with bits 1 and 512 draws just the
					' long arrow.
					DrawSignalArrow(lSig, fX, fY, lNumLines2, lNumVertices2)
					lNumLines = lNumLines + lNumLines2
					lNumVertices = lNumVertices + lNumVertices2
				End If
			End If
		End If

		'Draw an exit signal arrow, except when there is no flat sig and either a long or short signal which means a reversal
		If lExitSig <> 0 Then
			' Example: an exit group of 496 stops here. Bit 16 together with any long or short bit
			' is a reversal and also stops. Bit 32 with a long bit still draws the exit mark over
			' the arrow.
			If lExitSig = 496 Then
				Exit Sub	' Don't draw an exit signal if the first mask hit was an abandon order
			ElseIf lExitSig = 16 And lLongSig <> 0 Then
				Exit Sub
			Else
				' Only the exit bits are passed, so DrawSigType resolves to the exit type instead
				' of a direction.
				DrawSignalArrow(lExitSig, fX, fY, lNumLines2, lNumVertices2)
				lNumLines = lNumLines + lNumLines2
				lNumVertices = lNumVertices + lNumVertices2
			End If
		End If

	End Sub

	''' <summary>
	''' Draws the ordinary long or short triangle for the direction from GetThePendingSignalType. It
	''' then adds an ellipse in the same colour across the middle two-thirds of the signal area's
	''' width.
	''' </summary>
	Private Sub DrawPendingSignal(ByVal lSig As Integer, ByVal fX As Single, ByVal fY As Single, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)
		'	lSig contains the pending order type
		Dim fX1			As Single
		Dim fY_Renamed	As Single
		Dim fX2_Renamed	As Single
		Dim fY2_Renamed	As Single
		Dim fPixelX		As Single
		Dim fPixelY		As Single
		Dim lNumArcs	As Integer
		Dim lNumVertices2 As Integer
		Dim lNumLines2	As Integer
		Dim nPendingSignalType As Integer

		lNumLines = 0
		lNumVertices = 0

		'Draw a arrow signal for pending orders
		nPendingSignalType = GetThePendingSignalType(lSig)
		If nPendingSignalType = 0 Then Exit Sub

		' A positive pending type becomes the long value 1, and a negative one becomes the short
		' value 2.
		lSig = TIIf(nPendingSignalType > 0, 1, 2)
		DrawSignalArrow(lSig, fX, fY, lNumLines2, lNumVertices2)
		lNumLines = lNumLines + lNumLines2
		lNumVertices = lNumVertices + lNumVertices2

		' Outputs arrive in the order corner x, corner y, width, height. So fX2_Renamed and
		' fY2_Renamed are the corner, and fX1 and fY_Renamed are the width and height.
		CalculateSignalArea(fX, fY, fX2_Renamed, fY2_Renamed, fX1, fY_Renamed)

		CalculatePixelInUserScale(enuChartArea.enuChartAreaSignals, fPixelX, fPixelY)

		' Colours are reread on every draw, so a changed setting shows without a rebuild. When
		' goWorld is Nothing, the last cached colours are used.
		If goWorld IsNot Nothing Then
			mlLONGCOLOR = goWorld.LongSignalColor
			mlSHORTCOLOR = goWorld.ShortSignalColor
		End If

		' The long ellipse spans from the corner's y to two-thirds of the height, and the short
		' one spans from one-third to the full height. Example: corner y 0 and height 9 give 0 to
		' 6 for long and 3 to 9 for short.
		If lSig = 1 Then
			moPicture.Ellipse(fX2_Renamed + fX1 / 6, fY2_Renamed + 2 * fY_Renamed / 3, fX2_Renamed + 5 * fX1 / 6, fY2_Renamed, mlLONGCOLOR, -1, fPixelX, fPixelY, lNumArcs)
		Else
			moPicture.Ellipse(fX2_Renamed + fX1 / 6, fY2_Renamed + fY_Renamed, fX2_Renamed + 5 * fX1 / 6, fY2_Renamed + fY_Renamed / 3, mlSHORTCOLOR, -1, fPixelX, fPixelY, lNumArcs)
		End If

		' In non-API mode each arc reported by Ellipse is counted as four lines and four vertices.
		If moPicture.API = False Then
			lNumLines = lNumLines + lNumArcs * 4
			lNumVertices = lNumVertices + lNumArcs * 4
		End If

	End Sub

	''' <summary>
	''' Draws an upright line at fX for an entry delay and an exit-coloured diagonal across the
	''' central half of the signal area for an exit delay. Each mark is gated by its own display
	''' option, and each line adds one to lNumLines.
	''' </summary>
	Private Sub DrawSigOrder(ByVal nSig As Integer, ByVal fX As Single, ByVal fY As Single, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)
		'Draws the order pending marks
		'	nSig contains the signals
		'  fX, and fY contains the x and y coordinates of the signal arrow outside extreme corner
		Dim fX1		As Single
		Dim fY1		As Single
		Dim fWidth	As Single
		Dim fHeight	As Single
		Dim lOrder	As Integer

		lNumLines = 0
		lNumVertices = 0

		Dim lSigFromSigOrder As Integer = nSig And 251658240

		If goWorld IsNot Nothing Then
			mlLONGCOLOR = goWorld.LongSignalColor
			mlSHORTCOLOR = goWorld.ShortSignalColor
		End If

		CalculateSignalArea(fX, fY, fX1, fY1, fWidth, fHeight)

		If mbShowEntryDelays Then
			lOrder = nSig And 196608
			' Exactly one bit must be set. If both 65536 and 131072 are set, the masked value is
			' 196608 and no line is drawn. 65536 draws from fY1 to fY1+fHeight in the long colour,
			' and 131072 draws the reverse in the short colour.
			If lOrder = 65536 Or lOrder = 131072 Then
				If lOrder = 65536 Then
					moPicture.Line(0, fX, fY1, fX, fY1 + fHeight, mlLONGCOLOR)
				Else
					moPicture.Line(0, fX, fY1 + fHeight, fX, fY1, mlSHORTCOLOR)
				End If
				lNumLines = lNumLines + 1
			End If
		End If

		If mbShowExitDelays Then
			lOrder = nSig And 786432
			' Needs exactly one of 262144 or 524288. The mark is also suppressed whenever any exit
			' bit is already present, because the exit arrow will be drawn in that case.
			If (lOrder = 262144 Or lOrder = 524288) And (nSig And 496) = 0 Then
				moPicture.Line(0, fX1 + fWidth / 4, fY1 + fHeight / 4, fX1 + fWidth - fWidth / 4, fY1 + fHeight - fHeight / 4, mlEXITCOLOR)
				lNumLines = lNumLines + 1
			End If
		End If

	End Sub

	''' <summary>
	''' Returns one enuSignals value by fixed priority: bit 1 long, bit 2 short, 512 reinforcing
	''' long, 1024 reinforcing short, then a partly set exit group. Once one test matches, later
	''' bits are ignored; for example, 514 (2 + 512) returns short.
	''' </summary>
	Private Function DrawSigType(ByVal lSig As Integer) As enuSignals
		'This function returns the signal type to be drawn from a number containing flags to describe a signal
		Dim lSigType As enuSignals = enuSignals.enuSignalsNone

		' For zero the function leaves before testing any bits and returns its default value.
		If lSig = 0 Then Exit Function

		' Look for a long signal
		If (lSig And 1) <> 0 Then

			lSigType = enuSignals.enuSignalsLong

			' Look for a short signal
		ElseIf (lSig And 2) <> 0 Then

			lSigType = enuSignals.enuSignalsShort

		ElseIf (lSig And 512) <> 0 Then

			lSigType = enuSignals.enuSignalsReinforcingLong

		ElseIf (lSig And 1024) <> 0 Then

			lSigType = enuSignals.enuSignalsReinforcingShort

		ElseIf ((lSig And 496) <> 0) And ((lSig And 496) <> 496) Then

			lSigType = enuSignals.enuSignalsExit

		End If

		DrawSigType = lSigType

	End Function

	''' <summary>
	''' Long triangles have their base at the area's y origin and their apex at y plus height; short
	''' triangles are the reverse. Plain signals fill with the signal colour and reinforcing ones
	''' pass 0 as the fill. In non-API mode a triangle counts as 3 lines and 2 vertices; an exit
	''' line counts as 2 vertices, or as 1 line in API mode.
	''' </summary>
	Private Sub DrawSignalArrow(ByVal nSignal As Integer, ByVal fX As Single, ByVal fY As Single, ByRef lNumLines As Integer, ByRef lNumVertices As Integer)
		'This routine draws signals from th center top point
		'FX, and FY contains the x and y coordinates of the signal arrow outside extreme corner.
		'fX now = the right side of the signal rectangle & the box top is fY now
		Dim fX1			As Single
		Dim fY_Renamed	As Single
		Dim fX2			As Single
		Dim fY2			As Single
		Dim nDrawSig As enuSignals

		lNumLines = 0
		lNumVertices = 0

		' Outputs are corner x, corner y, width, height, so fX1 is the width and fY_Renamed is the
		' height.
		CalculateSignalArea(fX, fY, fX2, fY2, fX1, fY_Renamed)

		nDrawSig = DrawSigType(nSignal)

		If goWorld IsNot Nothing Then
			mlLONGCOLOR = goWorld.LongSignalColor
			mlSHORTCOLOR = goWorld.ShortSignalColor
		End If

		If nDrawSig = enuSignals.enuSignalsLong Or nDrawSig = enuSignals.enuSignalsReinforcingLong Then
			If nDrawSig = enuSignals.enuSignalsLong Then
				moPicture.Triangle(fX2, fY2, fX2 + fX1 / 2, fY2 + fY_Renamed, fX2 + fX1, fY2, mlLONGCOLOR, mlLONGCOLOR)
				If moPicture.API = False Then
					'The above command draws one line pattern then one area pattern
					lNumLines = 3
					lNumVertices = 2
				Else
					lNumLines = 0
					lNumVertices = 0
				End If
			Else
				' The only difference from the plain long arrow is the fill argument of 0.
				moPicture.Triangle(fX2, fY2, fX2 + fX1 / 2, fY2 + fY_Renamed, fX2 + fX1, fY2, mlLONGCOLOR, 0)
				If moPicture.API = False Then
					lNumLines = 3
					lNumVertices = 2
				Else
					lNumLines = 0
					lNumVertices = 0
				End If
			End If
		ElseIf nDrawSig = enuSignals.enuSignalsShort Or nDrawSig = enuSignals.enuSignalsReinforcingShort Then
			If nDrawSig = enuSignals.enuSignalsShort Then
				moPicture.Triangle(fX2, fY2 + fY_Renamed, fX2 + fX1 / 2, fY2, fX2 + fX1, fY2 + fY_Renamed, mlSHORTCOLOR, mlSHORTCOLOR)
				If moPicture.API = False Then
					lNumLines = 3
					lNumVertices = 2
				Else
					lNumLines = 0
					lNumVertices = 0
				End If
			Else
				moPicture.Triangle(fX2, fY2 + fY_Renamed, fX2 + fX1 / 2, fY2, fX2 + fX1, fY2 + fY_Renamed, mlSHORTCOLOR, 0)
				If moPicture.API = False Then
					lNumLines = 3
					lNumVertices = 2
				Else
					lNumLines = 0
					lNumVertices = 0
				End If
			End If
		ElseIf (nDrawSig = enuSignals.enuSignalsExit) Then
			' The exit mark is a diagonal across the central half of the area, drawn with line
			' style 38.
			moPicture.Line(38, fX2 + fX1 / 4, fY2 + fY_Renamed / 4, fX2 + fX1 - fX1 / 4, fY2 + fY_Renamed - fY_Renamed / 4, mlEXITCOLOR)
			If moPicture.API = False Then
				lNumLines = 0
				lNumVertices = 2
			Else
				lNumLines = 1
				lNumVertices = 0
			End If
		Else	' no display, undefined, or enuSignals.ePicFlat
			lNumLines = 0
			lNumVertices = 0
		End If

	End Sub

	''' <summary>
	''' Returns a signal box in user scale, centred horizontally on fMidX, with its vertical
	''' position derived from fBottomY.
	''' </summary>
	Private Sub CalculateSignalArea(ByVal fMidX As Single, ByVal fBottomY As Single, ByRef fX As Single, ByRef fY As Single, ByRef fWidth As Single, ByRef fHeight As Single)
		'Return the area in user scale that is available to draw a signal
		Dim dPixelX			As Single
		Dim dPixelY			As Single
		Dim dLeft			As Single
		Dim dTop			As Single
		Dim dRight			As Single
		Dim dBottom			As Single
		Dim dSquareSize		As Single
		Dim dBetterSquareSize As Single

		' The first pair of conversions, with the flag False, gives the per-step spans dPixelX and
		' dPixelY. The second pair, with the flag True, gives the two size values. The products dX
		' and dY then express each size in the other axis's units.
		ConvertCoordinates(enuChartArea.enuChartAreaSignals, False, 0, 0, dLeft, dTop)
		ConvertCoordinates(enuChartArea.enuChartAreaSignals, False, 1, 1, dRight, dBottom)
		dPixelX = System.Math.Abs(dRight - dLeft)
		dPixelY = System.Math.Abs(dBottom - dTop)

		ConvertCoordinates(enuChartArea.enuChartAreaSignals, True, 0, 0, dLeft, dTop)
		ConvertCoordinates(enuChartArea.enuChartAreaSignals, True, 1, 1, dRight, dBottom)
		dBetterSquareSize = System.Math.Abs(dRight - dLeft)
		dSquareSize = System.Math.Abs(dBottom - dTop)

		Dim dX As Single = dBetterSquareSize * dPixelX
		Dim dY As Single = dSquareSize * dPixelY

		' The smaller size value decides the shape. Example: size values 20 and 30 with dPixelX
		' 0.5 and dPixelY 2 give dX 10 and dY 60. Then fWidth = 60 - 2 = 58 and fHeight = (20 - 4)
		' * 2 = 32.
		If dBetterSquareSize < dSquareSize Then
			fWidth = dY - 4 * dPixelX
			fHeight = (dBetterSquareSize - 4) * dPixelY
		Else
			fWidth = (dSquareSize - 4) * dPixelX
			fHeight = dX - 4 * dPixelY
		End If

		' Each side is held to at least four per-step units, so a very small area still gives a
		' visible shape. In the example the floors are 2 and 8.
		If fWidth < dPixelX * 4 Then fWidth = dPixelX * 4
		If fHeight < dPixelY * 4 Then fHeight = dPixelY * 4

		' In the example, fX = fMidX - 29 and fY = fBottomY + 5 - 16 = fBottomY - 11.
		fX = fMidX - fWidth / 2
		fY = fBottomY + dX / 2 - fHeight / 2

	End Sub
#End Region

	''' <summary>
	''' Finds the visible price minimum and maximum and the maximum volume between the two TBO
	''' bounds. It then widens them for target projection, trade scope and margins, and finally
	''' applies the user's price offset and zoom.
	''' </summary>
	Private Sub CalculateChartScale(ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByVal lTBOLeftDate As Integer, ByVal lTBORightDate As Integer, ByRef fMin As Single, ByRef fMax As Single, ByRef fMaxVolume As Single)

		Dim fSlack As Single
		Dim bHasCalcTradeScope As Boolean
		Dim tTradeScopeResults As CTradeScopeResult

		fMaxVolume = Max(lTBOLeftDate, lTBORightDate, lNumRec, afVolume)

		' Outside the equity and performance modes, zero volume becomes 1000. Equity mode clamps
		' negatives to zero and rounds up to the next hundred: 250 gives (1 + 2) * 100 = 300, and
		' 300 gives 400. Performance mode always uses 1.
		If goGlobals.Mode <> enuMode.eEquityCurveMode And goGlobals.Mode <> enuMode.ePerformanceCurveMode Then
			If fMaxVolume = 0 Then
				fMaxVolume = 1000
			End If
		ElseIf goGlobals.Mode = enuMode.eEquityCurveMode Then
			If fMaxVolume < 0 Then
				fMaxVolume = 0
			End If
			fMaxVolume = ((1 + CLng(fMaxVolume) \ 100) * 100)
		Else
			fMaxVolume = 1
		End If

		fMin = Min(lTBOLeftDate, lTBORightDate, lNumRec, afLow)
		fMax = Max(lTBOLeftDate, lTBORightDate, lNumRec, afHigh)

		'adjust the template scale to a percent of the price range if targeting is on.
		If moTemplate.TargetMode <> enuTargetMode.enuNone Then
			fSlack = Math.Abs(fMax - fMin)
			fMin = fMin - ((fSlack * moTemplate.VerticalProjection) / 100)
			fMax = fMax + ((fSlack * moTemplate.VerticalProjection) / 100)
		End If

		' Trade-scope widening needs a scope name other than "None" and AdjustVerticalScale
		' switched on. Only the returned results object is checked, not the Boolean that
		' GetResults returns.
		If Not (moTemplate.TradeScope.Length > 0) Then GoTo SkipTradeScope
		If moTemplate.TradeScope = "None" Then GoTo SkipTradeScope
		If moTemplate.AdjustVerticalScale = False Then GoTo SkipTradeScope

		bHasCalcTradeScope = goTradeScopeMgr.GetResults(moDP, moTemplate.TradeScope, moTemplate.SymbolTradeScope, moDP.NumRec - 1, tTradeScopeResults)

		If tTradeScopeResults Is Nothing Then GoTo SkipTradeScope

		' The range grows by one boundary step past the outer boundaries. Example: boundaries 10,
		' 12, 14 allow fMin down to 8 and fMax up to 16.
		If tTradeScopeResults.PriceBoundaries.Length > 1 Then
			fMin = Math.Min(fMin, tTradeScopeResults.PriceBoundaries(0) - (tTradeScopeResults.PriceBoundaries(1) - tTradeScopeResults.PriceBoundaries(0)))
		End If

		If tTradeScopeResults.PriceBoundaries.Length > 1 Then
			fMax = Math.Max(fMax, tTradeScopeResults.PriceBoundaries(tTradeScopeResults.PriceBoundaries.Length - 1) + (tTradeScopeResults.PriceBoundaries(tTradeScopeResults.PriceBoundaries.Length - 1) - tTradeScopeResults.PriceBoundaries(tTradeScopeResults.PriceBoundaries.Length - 2)))
		End If

SkipTradeScope:

		Dim fNewMin As Single
		Dim fNewMax As Single
		If mbLogScale = False Then
			' A flat range is opened up from the last close, so lNumRec must be at least 1. A zero
			' close gives 0 to 1; a close of 50 gives 47.5 to 50 * mfVOLUMESLACK.
			If fMin = 0 And fMax = 0 Then
				If afClose(lNumRec - 1) = 0 Then
					fMax = 1.0#
				Else
					fMin = afClose(lNumRec - 1) * 0.95F
					fMax = afClose(lNumRec - 1) * mfVOLUMESLACK
				End If
			ElseIf fMin = fMax Then
				fMin = fMin * 0.95F
				fMax = fMax * mfVOLUMESLACK
			Else
				'Add a little margin
				fMin = fMin - (fMax - fMin) * 0.01F
				fMax = fMax + (fMax - fMin) * 0.01F
			End If

			' With offset 0 and scale 0 in the example, the result is 99 - 1.0201 = 97.9799 for
			' the minimum, and likewise upward for the maximum.
			fNewMin = fMin + mfAdjustPriceOffset - ((fMax - fMin) * (0.01F + mfAdjustPriceScale))
			fNewMax = fMax + mfAdjustPriceOffset + ((fMax - fMin) * (0.01F + mfAdjustPriceScale))
		Else
			' Log scale adds no 1% range margin. Instead it moves each bound by 1% of its own
			' value: 10 and 100 become 9.9 and 101 when offset and scale are 0.
			fNewMin = fMin + mfAdjustPriceOffset - ((fMax - fMin) * mfAdjustPriceScale) - (fMin * 0.01F)
			fNewMax = fMax + mfAdjustPriceOffset + ((fMax - fMin) * mfAdjustPriceScale) + (fMax * 0.01F)
		End If

		fMin = fNewMin
		fMax = fNewMax

	End Sub

	''' <summary>
	''' Draws the frame, title, controls and a centred message when there are no bars to show. When
	''' neither dirty flag is set, it only presents the existing buffers again.
	''' </summary>
	Private Sub DrawChartNoData(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal sCustomMessage As String)
		Dim fNullTimeScale As Single
		Dim fNullPriceScale As Single
		Dim fNullVolumeScale As Single
		Dim lNullTBO As Integer
		Dim lNumScales As Integer
		Dim alNumVertices() As Integer
		Dim fTextWidth As Single

		If mbDirty = False And mbDirtyScale = False Then GoTo DrawNullBuffers

		' Uses the same argument slots as DrawChartIntoBuffers: range 0 to 1, reference price and
		' maximum volume 1, and TBO window 0 to 1.
		fNullTimeScale = 1.0#
		fNullPriceScale = 1.0#
		lNumScales = 1
		moPicture.ClearBuffer(mlBackBuffer)

		' With no device size for the first scale, drawing is skipped, but the dirty flags are
		' still cleared below.
		If matScales(0).tDevScale.fWidth <= 0 Or matScales(0).tDevScale.fHeight <= 0 Then GoTo SkipDraw

		CalculateAreas(fX, fY, fWidth, fHeight, fNullVolumeScale, fNullTimeScale, fNullTimeScale, fNullPriceScale, lNullTBO, lNumScales, False)
		CreatePictureScales()

		moPicture.EnableBuffer(mlBackBuffer, True, 0)
		DrawDividers(fX, fY, fWidth, fHeight, 0, 0, False, alNumVertices)
		DrawTitle(True)
		DrawControls()
		DrawLocks()

		' A minimized window keeps the frame but gets no message text.
		If mnWindowState = FormWindowState.Minimized Then GoTo SkipDraw

		Dim sNoDataMsg As String
		' Message priority is the caller's text, then the mode-specific equity or performance
		' message, then the group tick-chart notice, then the generic no-data message.
		If sCustomMessage <> String.Empty Then
			sNoDataMsg = sCustomMessage
		ElseIf goGlobals.Mode = enuMode.eEquityCurveMode Then
			sNoDataMsg = (TL("No Equity Curves Available"))
		ElseIf goGlobals.Mode = enuMode.ePerformanceCurveMode Then
			sNoDataMsg = (TL("No Strategy Performance Curves Available"))
		ElseIf moDP IsNot Nothing AndAlso moDP.SymbolType = enuSymbolType.enuSymbolTypeGroup AndAlso moDP.Period.Periodicity = enuPeriodicity.enuPeriodAll Then
			sNoDataMsg = (TL("Tick Charts Not Suported For Groups"))
		Else
			sNoDataMsg = (TL("No Historical Data Available"))
		End If

		fTextWidth = moPicture.TextWidth(sNoDataMsg)

		' The text is drawn only when it plus 25 units fits inside the width of scale 1. It is
		' shifted left by half its width to centre it.
		If fTextWidth + 25 < matScales(1).tDevScale.fWidth Then
			RenderText(enuChartArea.enuChartAreaPrice, sNoDataMsg, 0.5#, 0.5#, mlColorTitle, -fTextWidth / 2, 0, enuTextFormat.enuTextFormatVCenter)
		End If

' Flags are cleared on every path that reaches here, so the next call only presents the buffers
' again until something marks the chart dirty.
SkipDraw:
		mbDirty = False
		mbDirtyScale = False

DrawNullBuffers:

		moPicture.DrawBuffer(mlBackBuffer)
		moPicture.DrawBuffer(mlLocksBuffer)
		moPicture.DrawBuffer(mlBidAskBuffer)

	End Sub

	''' <summary>
	''' Fixes the visible TBO window, the reference price and the scale, then fills the picture
	''' buffers. Static layers are rebuilt only while mbDirty or mbDirtyScale is set, and live
	''' layers are redrawn on every call. It also returns the window and scale bounds to the caller
	''' through ByRef arguments.
	''' </summary>
	Private Sub DrawChartIntoBuffers(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal bAPI As Boolean, ByRef anNumVertices() As Integer, ByRef anNumLines() As Integer, ByRef anNumArcs() As Integer, ByVal lNumRec As Integer, ByRef alTBO() As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef adDate() As Date, ByRef lTBOLeftDate As Integer, ByRef lTBORightDate As Integer, ByRef fMin As Single, ByRef fMax As Single, ByRef fMaxVolume As Single)
		Dim bSDC As Boolean
		Dim bPriceChanged As Boolean
		Dim fBarWidth As Single
		Dim fPrice As Single
		Dim lBasePeriods As Integer
		Dim lNewBasePeriods As Integer
		Dim bBorderCopied As Boolean

		Dim lBTORightDate As Integer
		Dim oMFDP As IOTDP
		Dim oBasePeriodDP As COTDPBase

		' Without a template nothing is drawn, and the ByRef outputs are left unchanged.
		If moTemplate Is Nothing Then Exit Sub

		'Load any strategy level templates
		If moTemplate.StrategyTemplate = True Then
			Dim tempStratTemp As CChartTemplate
			tempStratTemp = goChartTemplateMgr.GetStrategyTemplate(moDP.Symbol, moDP.Country, moDP.Exchange, moDP.SymbolType, moDP.Periodicity, moDP.Compression)
			If Not tempStratTemp Is Nothing Then
				moTemplate = tempStratTemp
				ApplyTemplate(False, True, CChartTemplate.enuTemplateUpdate.enuAllPlots, False)
				moPicture.Refresh()     'improve perceived performance here
			End If
		End If

		'Set common variables
		With moPicture
			.SetGraphFont(moFont)
		End With

		' Example: with mlNumRec 100 and all adjustments 0, the left bound is the right bound -
		' 99, a window of 100 periods including both ends.
		lTBORightDate = moDP.TradePeriodPC.ConvertDateToTBO(mdRightDate) - CInt(CSng(mfAdjustDateOffset + TIIf(mfAdjustDateOffsetLabmode > 0, mfAdjustDateOffsetLabmode, 0)))
		lTBOLeftDate = CInt(CSng(lTBORightDate + 1 - (mlNumRec + mfAdjustDateScale) - TIIf(mfAdjustDateOffsetLabmode < 0, mfAdjustDateOffsetLabmode, 0)))
		' Outside simulation and lab modes, bSDC is true when the newest record's TBO lies inside
		' the window.
		If goGlobals.Mode <> enuMode.SIMULATION_MODE And goGlobals.Mode <> enuMode.LAB_MODE Then
			bSDC = moDP.TBO(moDP.NumRec - 1) <= lTBORightDate
		Else
			' In simulation and lab modes, the right edge follows the record at OT_Now. That
			' record is found by open date for time-based periods and by close date otherwise.
			If moDP.Period.TimeBased Then
				lNewBasePeriods = moDP.FindRecordByDate(goGlobals.OT_Now)
			Else
				lNewBasePeriods = moDP.FindRecordByCloseDate(goGlobals.OT_Now)
			End If

			If lNewBasePeriods >= 0 Then
				'Equity/ Pract curve right edge will be updated with each new trade

				If moDP.TBO(lNewBasePeriods) <> lTBORightDate Then
					lTBORightDate = moDP.TBO(lNewBasePeriods)
				End If

				'if dates are different then the MFDP probably hasn't been updated yet
				If moDP.Date(lNewBasePeriods) <> mdRightDate Then
					RightDate = moDP.Date(lNewBasePeriods)
					Exit Sub
				End If

				bSDC = moDP.TBO(lNewBasePeriods) <= lTBORightDate
			End If
		End If
		'Calculate the reference position for latest SDC
		lBasePeriods = moDP.FindRecordByTBO(lTBORightDate)

		If lBasePeriods >= 0 And lBasePeriods < lNumRec Then
			fPrice = afClose(lBasePeriods)	 'Set to be fully aligned with the equity curves.
			If moDP.Period.TimeBased = False Then
				' Bars that are not time-based take the reference price from the base-periodicity
				' data at the matching date. At LabModeBegin that date is OT_Now, and on the
				' newest bar it is the last base record. An index out of range falls back to the
				' last base close.
				If moDP.Period.Periodicity <> enuPeriodicity.enuPeriodAll AndAlso moDP.Period.BasePeriodicity <> enuPeriodicity.enuPeriodAll Then
					oMFDP = moRTData.DPObject(moDP.Period.BasePeriodicity, moDP.Period.BaseCompression)
					If Not oMFDP Is Nothing Then
						If oMFDP.NumRec > 0 Then
							If goGlobals.LabModeBegin Or lBasePeriods < lNumRec - 1 Then
								If goGlobals.LabModeBegin Then
									lNewBasePeriods = CType(oMFDP, CNSDPBase).FindRecordByDate(goGlobals.OT_Now)
								Else
									lNewBasePeriods = CType(oMFDP, CNSDPBase).FindRecordByDate(moDP.CloseDate(lBasePeriods))
								End If
							Else
								lNewBasePeriods = oMFDP.NumRec - 1
							End If

							If lNewBasePeriods >= 0 AndAlso lNewBasePeriods < oMFDP.NumRec Then
								fPrice = oMFDP.Close(lNewBasePeriods)
							Else
								fPrice = oMFDP.Close(oMFDP.NumRec - 1)
							End If
						End If
					End If
				End If
			End If
		Else
			fPrice = fMin
		End If

		oBasePeriodDP = GetMultiTimeframeDP(moDP, True, mnMultiTimeframe)
		' mbDirtyScale clears the back and front buffers. mbDirty also clears the bar and volume
		' buffers so they can be rebuilt.
		If mbDirty Or mbDirtyScale Then
			mbCrosshairsPrevVisible = False
			moPicture.ClearBuffer(mlBackBuffer)
			moPicture.ClearBuffer(mlFrontBuffer)

			If mbDirty Then
				moPicture.ClearBuffer(mlBarBuffer)
				moPicture.ClearBuffer(mlVolumeBuffer)
			End If

			' Scales and static layers are built only when the first scale has a positive size and
			' the visible record count is positive.
			If matScales(0).tDevScale.fWidth > 0 And matScales(0).tDevScale.fHeight > 0 And (mlNumRec + mfAdjustDateScale) > 0 Then

				' For line charts the scan starts one record further left than the window.
				CalculateChartScale(lNumRec, afHigh, afLow, afClose, afVolume, lTBOLeftDate - TIIf(mnChartType = enuChartType.enuChartTypeLine, 1, 0), lTBORightDate, fMin, fMax, fMaxVolume)

				''''''
				' If the chart is not built based on time the calculate backedge
				' corresponding to the time into the past by mfAdjustDateOffsetLabmode
				' this only applies if adjustdateoffset < 0 ( into the past )
				' when backedge is corrected for time the screen will go blank for records
				' after now this is necessary for Equity curve and Practice which are based on
				' transactions that occur after the present time, no data will have a tbo after this
				' point so there will be no drawing beyond that point, instead we will be drawing NOW indicator
				' plus blank space after the NOW indicator .
				''''''
				lBTORightDate = lTBORightDate - DateOffsetPixelToTBO() - CInt(TIIf(mfAdjustDateOffsetLabmode < 0, mfAdjustDateOffsetLabmode, 0))

				CalculateAreas(fX, fY, fWidth, fHeight, fMin, fMax, fPrice, fMaxVolume, lTBOLeftDate, lBTORightDate, False)

				CreatePictureScales()

				fBarWidth = CalculateBarWidth()

				' The bar width is compared with the one last used. Example: last 10 and new 8
				' give 2 / 8 = 0.25, which is above 0.2, so the chart is marked dirty again.
				If fBarWidth > 0 AndAlso (Math.Abs(mfLastBarWidth - fBarWidth) / fBarWidth) > 0.2 Then SetDirty("Barwidth adjustment")

				If moPicture Is Nothing Then Exit Sub

				moPicture.EnableBuffer(mlBackBuffer, True, 0)
				DrawDividers(fX, fY, fWidth, fHeight, lTBORightDate, lNumRec, False, alTBO)
				DrawClouds(fX, fY, fWidth, fHeight, lTBORightDate, lNumRec)

				If mbBacktestMarksVisible Then
					If Not moAnalyze Is Nothing Then
						mdBacktestStart = moAnalyze.BTStartDate(mnPeriodicity, mnCompression)
						mdBacktestEnd = moAnalyze.BTEndDate(mnPeriodicity, mnCompression)
					End If
					DrawTestIntervalMarks(mdBacktestStart, mdBacktestEnd, lTBORightDate, alTBO, fBarWidth)
				End If

				If mbForwardTestMarksVisible Then
					If Not moAnalyze Is Nothing Then
						mdForwardTestStart = moAnalyze.ForwardTestStart(mnPeriodicity, mnCompression)
						mdForwardTestEnd = moAnalyze.ForwardTestEnd(mnPeriodicity, mnCompression)
					End If
					DrawTestIntervalMarks(mdForwardTestStart, mdForwardTestEnd, lTBORightDate, alTBO, fBarWidth)
				End If

				DrawTitle(True)
				DrawControls()

				DrawVolumeScale(goGlobals.Mode <> enuMode.ePerformanceCurveMode, fMaxVolume)

				' The date scale is drawn twice, with the fourth argument True only when there is
				' no moDateScaleTimeframe.
				If moDateScaleTimeframe Is Nothing Then DrawDateScale(lTBOLeftDate, lTBORightDate, True, True, matScales(1).tDevScale.fWidth)
				DrawDateScale(lTBOLeftDate, lTBORightDate, True, False, matScales(1).tDevScale.fWidth)
				DrawPriceScale(True, False, System.Math.Abs(matScales(2).tDevScale.fHeight), fMin, fMax, fPrice, bSDC)

				' Bars and volume are redrawn into their static buffers only when the data is
				' dirty. A change of scale alone keeps the existing bar buffer.
				If mbDirty Then

					DrawBars(lTBORightDate, lNumRec, False, bAPI, anNumVertices, anNumLines, _
						anNumArcs, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, adDate, _
						alTBO, fBarWidth, oBasePeriodDP)

					DrawVolume(lTBORightDate, lNumRec, False, alTBO, afVolume, afOpen, afClose)
				End If
				DrawFibonacciLevels()
				Call DrawTradeScope(moTemplate.TradeScope, moTemplate.SymbolTradeScope, _
						   moTemplate.TradeScopeLowColor, moTemplate.TradeScopeMiddleColor, moTemplate.TradeScopeHighColor, _
						   moTemplate.TradeScopeLowColorValue, moTemplate.TradeScopeMiddleColorValue, moTemplate.TradeScopeHighColorValue, -1)
			End If 'if scales exist
			' Both flags are cleared even when the scale check above failed.
			mbDirty = False
			mbDirtyScale = False
		End If

		' Live layers are drawn on every call. Bars here use mfLastBarWidth, because fBarWidth is
		' only computed on dirty passes.
		DrawPriceScale(True, True, System.Math.Abs(matScales(2).tDevScale.fHeight), fMin, fMax, fPrice, bSDC)
		DrawBars(lTBORightDate, lNumRec, True, bAPI, anNumVertices, anNumLines, _
					anNumArcs, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, adDate, _
					alTBO, mfLastBarWidth, oBasePeriodDP)

		DrawVolume(lTBORightDate, lNumRec, True, alTBO, afVolume, afOpen, afClose)
		DrawSID(lTBORightDate, lNumRec)
		DrawHistoryBar(lTBOLeftDate, lTBORightDate, fMaxVolume)
		DrawLocks()
		DrawRTStats(True)
		DrawEarnings(0, lNumRec - 1)
		DrawGraphs()
		'default need to clear line style when done drawing a signal
		mnLineStyle = enuLineStyle.enuLineStyleSolid
		moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
		mbCrosshairsPrevVisible = False

		' The data-values window is drawn only in non-API mode.
		If moPicture.API = False Then DrawDataValuesWindow(lNumRec, afOpen, afHigh, afLow, afClose, afVolume, adDate, bBorderCopied, bPriceChanged)

	End Sub

End Class
