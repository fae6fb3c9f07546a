' Draws a Tirone Levels study: the user drags out a horizontal span over chart bars, and three
' horizontal lines are drawn across it. The lines sit one third below the highest high, at the
' midpoint, and one third above the lowest low of the bars in that span. Endpoint X values are
' kept in TBO units while in use, and stored as dates in the settings blob so they can be mapped
' back onto whatever data provider Initialize or SetSettings is given. MouseDown hit-tests and
' snapshots the endpoints, MouseMove moves one end or the whole span, and MouseUp erases the XOR
' preview, rounds to whole bars, redraws and reports changes through GraphChange. Draw caches the
' three level prices that DoSelection later uses for hit testing.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex.modGraphUtils

<ComClass("A13442A4-06F5-4B1B-AC0C-A5EC1ACA2D0B", "04D44E76-F618-468C-B8EA-BE64465BEF3D")>
Public Class CDrawTironeLevels : Inherits CGraphBase

	'private variables for efficiency on first access to PCD, DP, etc...
	Private moPCD As IOTPicture
	Private mnSelect As enuSelect       'peer point selected
	Private mbSelected As Boolean       'entire line is selected
	''' <summary>
	''' False until a first click places the line, or until loaded settings mark it real; a non-real
	''' line takes defaults in Initialize and treats the first click as its anchor.
	''' </summary>
	Private mbRealLine As Boolean
	Private mbMouseIn As Boolean        'mouse is over the line
	Private moSettings As CDrawSettingsTironeLevels

	'values common to draw and settings
	Private mfX1 As Single            'coordinates in TBO values
	Private mfX2 As Single
	Private mfY1 As Single
	Private mfY2 As Single
	'values used to save original data when moving
	Private mfX1Orig As Single
	Private mfX2Orig As Single
	Private mfY1Orig As Single
	Private mfY2Orig As Single
	'internal working fields
	Private mfX As Single
	Private mfY As Single
	'when resizing a graph, calls to Draw are not passing the coordinates. We
	'need to save them and use them for repaints triggered by mouse moves
	Private mfOri_X As Single
	Private mfOri_Y As Single
	Private mfWidth As Single
	Private mfHeight As Single

	''' <summary>
	''' Level prices from the most recent Draw; DoSelection converts these to device units to
	''' hit-test the three lines, so they are stale until Draw has run.
	''' </summary>
	Private mfYTop As Single
	Private mfYCenter As Single
	Private mfYLow As Single

	Private Enum enuSelect As Integer
		enuSelectNone = 0
		enuSelectPoint1 = 1
		enuSelectPoint2 = 2
		enuSelectAll = 3
	End Enum

	''' <summary>
	''' Exits early with no picture, no data provider or no records, so CalculateTironeLines always
	''' has at least one record to index. While the mouse is held (mbMouseIn) it draws with an XOR
	''' pen, so drawing the same lines a second time removes them; MouseUp relies on this.
	''' </summary>
	Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
		Dim sHandlerStack As String = ""
		Dim fY1 As Single
		Dim fY2 As Single
		Dim fY3 As Single

		Try

			If moPCD Is Nothing Or moDP Is Nothing OrElse moDP.NumRec = 0 Then Exit Sub

			'save passed coordinates for repeating repaints
			mfOri_X = fOri_X
			mfOri_Y = fOri_Y
			mfWidth = fWidth
			mfHeight = fHeight

			' Handles are drawn before the degenerate check, so a selected zero-length line still
			' shows its endpoint markers.
			If mbSelected Then DrawSelection()
			If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

			'convert from object to local enum
			Dim nLineStyle As enuLineStyle
			Dim nDrawMode As enuPCDDrawMode = moPCD.DrawMode
			nLineStyle = CType(moSettings.lLineStyle, enuLineStyle)
			' XOR while dragging lets each preview be erased by repainting it; the copy pen is
			' used for the final, persistent drawing.
			moPCD.DrawMode = CType(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
			moPCD.DrawScale = mlScale
			moPCD.ForeColor = moSettings.lColor
			moPCD.LineStyle = nLineStyle
			moPCD.LineWidth = CShort(moSettings.lLineWidth)

			CalculateTironeLines(fY1, fY2, fY3)
			mfYTop = fY1
			mfYCenter = fY2
			mfYLow = fY3

			' Both endpoint prices are pinned to the middle level, so the handles drawn by
			' DrawSelection and tested by DoSelection sit on the centre line, and GetSettings
			' saves that price. A vertical drag of one end is therefore overwritten on the next
			' Draw.
			mfY2 = mfYCenter
			mfY1 = mfYCenter

			'draw the three lines
			moPCD.Line(0, mfX1, fY1, mfX2, fY1, moSettings.lColor)
			' The centre line uses a fixed colour value instead of the configured colour, so it
			' stands apart from the outer two.
			moPCD.Line(0, mfX1, fY2, mfX2, fY2, 255)
			moPCD.Line(0, mfX1, fY3, mfX2, fY3, moSettings.lColor)

			' DrawScale and DrawMode are put back so later drawing on the shared picture is not
			' done in this item's scale or XOR mode.
			moPCD.DrawScale = 0
			moPCD.DrawMode = nDrawMode

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Sub

	''' <summary>
	''' Date properties are converted from TBO back to dates only when a data provider is attached;
	''' otherwise the current time is returned. Unknown ids give 0, and the alert property is always
	''' False. If a filtered exception is caught, the function returns Nothing.
	''' </summary>
	Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
		Dim sHandlerStack As String = ""

		Try

			Select Case CInt(nPropId)
				Case enuTrendlineProp.enuLinePropStyle : Return moSettings.lLineStyle
				Case enuTrendlineProp.enuLinePropWidth : Return moSettings.lLineWidth
				Case enuTrendlineProp.enuLinePropColor : Return moSettings.lColor
				Case enuTrendlineProp.enuLinePropDate1 : If Not moDP Is Nothing Then Return ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression) Else Return Now
				Case enuTrendlineProp.enuLinePropDate2 : If Not moDP Is Nothing Then Return ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression) Else Return Now
				Case enuTrendlineProp.enuLinePropPrice1 : Return mfY1
				Case enuTrendlineProp.enuLinePropPrice2 : Return mfY2
				Case enuTrendlineProp.enuLinePropTag : Return moSettings.lTag
				Case enuGraphProp.enuGraphType : Return moSettings.GraphType
				Case enuGraphProp.enuGraphPropChartZone : Return moSettings.nChartZone
				Case enuGraphProp.enuGraphPropDataPeriod : Return moSettings.nPeriod
				Case enuGraphProp.enuGraphPropDataCompression : Return moSettings.nCompression
				Case enuGraphProp.enuGraphTPExchange : Return moSettings.sTPExchange
				Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : Return moSettings.bShowAcrossTimeframes
				Case enuTrendlineProp.enuLinePropAlert : Return False
				Case Else : Return 0
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

	Public Overrides Function GetSettings() As Byte()
		Dim sHandlerStack As String = ""

		Try

			' An empty study produces no blob at all, so callers must handle Nothing.
			If IsEmpty Then Return Nothing

			If Not moDP Is Nothing Then
				'if timeframes are the same as the original, save the original dates, too
				If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
					moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
				End If
				moSettings.fY1 = mfY1
				moSettings.fY2 = mfY2
			End If

			' Stored as a byte and read back with CBool in SetSettings, so any nonzero value
			' restores a real line.
			moSettings.nRealLine = CByte(mbRealLine)
			Return moSettings.WriteToBinary()

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

	Public Overrides Function GetTag() As Object
		Dim sHandlerStack As String = ""

		Try

			Return moSettings.lTag

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

	''' <summary>
	''' Must run after SetSettings for a loaded line: SetSettings may have had no data provider, and
	''' the date-to-TBO conversion is then done here.
	''' </summary>
	Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
		Dim sHandlerStack As String = ""

		Dim oSett As Object = Nothing

		Try

			moDP = oDP
			moPCD = oPicture
			If moDP Is Nothing Then Exit Sub

			'if not real line, let's get defaults
			If Not mbRealLine Then
				' Default settings, if the picture supplies a blob for this graph type, override
				' appearance only (see SetDefaultSettings). Otherwise the palette's graph-line
				' colour is used. The timeframe and exchange are always stamped from the current
				' provider.
				If moPCD.GetDefaultSettings(moSettings.GraphType, oSett) Then
					SetDefaultSettings(CType(oSett, Byte()))
				Else
					moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
				End If
				moSettings.nPeriod = moDP.Periodicity
				moSettings.nCompression = moDP.Compression
				moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
			Else
				'if 'real' line, calculate coordinates in TBO scale from original dates
				If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
					mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
					mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
					mfY1 = moSettings.fY1
					mfY2 = moSettings.fY2
				Else
					mbRealLine = False
				End If
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Sub

	Public Overrides ReadOnly Property IsEmpty() As Boolean
		Get
			Dim sHandlerStack As String = ""

			Try

				' With a data provider attached, this is True only when the line is not selected
				' and either X is at or below zero or both endpoints coincide. Without a provider
				' it is always False.
				Return Not moDP Is Nothing And (Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2)))

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

			End Try

		End Get
	End Property

	''' <summary>
	''' The rectangle is built from fX1..fY2 in TBO and price units, and the date window is
	''' normalised so dMinX ≤ dMaxX. The function returns True when a stored date lies outside the
	''' window or the compression is not positive. When neither endpoint falls inside the rectangle,
	''' or the segment misses it, the result is False if the stored timeframe differs from the
	''' provider's and True if it matches. Otherwise the stored dates and prices are rewritten to
	''' the clipped segment, and the function returns False.
	''' </summary>
	Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
		Dim sHandlerStack As String = ""

		Try

			If dMinX > dMaxX Then Dim dTemp As Date : dTemp = dMinX : dMinX = dMaxX : dMaxX = dTemp
			Dim oPt0 As TypePoint, oPt1 As TypePoint, oPtMin As TypePoint, oPtMax As TypePoint
			oPtMin.dX = Math.Min(fX1, fX2) : oPtMin.dY = Math.Min(fY1, fY2) 'bottom-left corner of current rectangle
			oPtMax.dX = Math.Max(fX1, fX2) : oPtMax.dY = Math.Max(fY1, fY2) 'top-right corner of current rectangle

			'CDrawItem when compared to drawn area is wider. Now compare with drawn area (in, out or overlapping)
			With moSettings
				If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Then
					Return True
				End If
				If .nCompression <= 0 Then Return True
				' Across-timeframes lines convert their dates with the provider's own periodicity
				' and compression; others use the timeframe they were drawn in.
				If .bShowAcrossTimeframes Then
					oPt0.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression) : oPt0.dY = .fY1
					oPt1.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression) : oPt1.dY = .fY2
				Else
					oPt0.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression) : oPt0.dY = .fY1
					oPt1.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression) : oPt1.dY = .fY2
				End If

				Dim bFirstInside As Boolean = PointInRect(oPt0, oPtMin, oPtMax, True)
				Dim bSecondInside As Boolean = PointInRect(oPt1, oPtMin, oPtMax, True)

				'none of the ends is inside
				If Not (bFirstInside Or bSecondInside) Then
					If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
						Return False
					Else
						Return True
					End If
				End If

			End With

			Dim oRetPt0 As TypePoint, oRetPt1 As TypePoint
			' Reached only when at least one endpoint lies inside the rectangle, as the branch
			' above returns otherwise.
			If Not IntersectLineRect(oPt0, oPt1, oPtMin, oPtMax, oRetPt0, oRetPt1) Then
				If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
					Return False
				Else
					Return True
				End If
			End If

			'there is an intersection: convert back to date and value
			With moSettings
				If .bShowAcrossTimeframes Then
					.dX1 = oDP.ConvertTBOToDate(CInt(oRetPt0.dX), oDP.Periodicity, oDP.Compression) : .fY1 = CSng(oRetPt0.dY)
					.dX2 = oDP.ConvertTBOToDate(CInt(oRetPt1.dX), oDP.Periodicity, oDP.Compression) : .fY2 = CSng(oRetPt1.dY)
				Else
					.dX1 = oDP.ConvertTBOToDate(CInt(oRetPt0.dX), .nPeriod, .nCompression) : .fY1 = CSng(oRetPt0.dY)
					.dX2 = oDP.ConvertTBOToDate(CInt(oRetPt1.dX), .nPeriod, .nCompression) : .fY2 = CSng(oRetPt1.dY)
				End If
			End With

			Return False

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

	''' <summary>
	''' The view rectangle is cached first, so the redraws MouseUp makes later use the same
	''' geometry.
	''' </summary>
	Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sHandlerStack As String = ""

		Dim nSelect As enuSelect

		Try

			'save passed coordinates for repeating repaints
			mfOri_X = fOri_X
			mfOri_Y = fOri_Y
			mfWidth = fWidth
			mfHeight = fHeight

			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

			'if the mouse is already in it means somehow there is no MouseUp
			'run one immediately to restore status
			If mbMouseIn Then
				' A leftover drag is closed with a full MouseUp, which erases the XOR preview and
				' commits the last position, before the new hit test.
				MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
				mbMouseIn = False
			End If
			' The hit test runs before mbRealLine is set below, so a non-real line gets
			' enuSelectPoint2, and the drag that follows stretches the second endpoint away from
			' the click point.
			nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

			' Only the left button starts a drag; other buttons still report and set selection
			' without touching coordinates.
			If (nButton And enuMouseButtons.enuLeftButton) <> 0 Then
				'store original values
				mfX1Orig = mfX1
				mfX2Orig = mfX2
				mfY1Orig = mfY1
				mfY2Orig = mfY2

				mnSelect = nSelect
				mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

				'convert to user values
				mfX = moPCD.XDevToUser(fX, mlScale)
				mfY = moPCD.YDevToUser(fY, mlScale)

				If Not mbRealLine Then
					'first click in the picturebox with a non-real line
					'make the line real and make it "entire line selected"
					mbRealLine = True
					mfX1 = mfX
					mfX2 = mfX
					mfY1 = mfY
					mfY2 = mfY
				End If

			End If

			MouseDown = nSelect <> enuSelect.enuSelectNone
			Selected = nSelect <> enuSelect.enuSelectNone

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

	Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sHandlerStack As String = ""

		Dim fX1 As Single
		Dim fY1 As Single

		Try

			If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

			MouseMove = True

			' The price magnet snaps only when a single endpoint is dragged; moving the whole span
			' keeps the raw offset.
			Dim bSnap As Boolean = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)
			moPCD.PointDevToUser(fX, fY, fX1, fY1, bSnap, mlScale)

			Select Case mnSelect
				Case enuSelect.enuSelectPoint1
					mfX1 = fX1
					mfY1 = fY1
				Case enuSelect.enuSelectPoint2
					mfX2 = fX1
					mfY2 = fY1
				' The span is shifted by the delta since the previous event: with mfX = 50 and the
				' pointer now at 52, both X values move by 2 and mfX becomes 52.
				Case enuSelect.enuSelectAll
					mfX1 = mfX1 + (fX1 - mfX)
					mfY1 = mfY1 + (fY1 - mfY)
					mfX2 = mfX2 + (fX1 - mfX)
					mfY2 = mfY2 + (fY1 - mfY)
			End Select

			mfX = fX1
			mfY = fY1

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

	Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sHandlerStack As String = ""

		Try

			If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

			'mimicking mousemove then redraw will actually erase the remnant
			Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
			mbMouseIn = False

			'round coordinates for the line to begin and end in the middle (TBO value) of the bar
			'as close as possible to the clicked point
			mfX1 = CSng(Math.Round(mfX1))
			mfX2 = CSng(Math.Round(mfX2))

			' With mbMouseIn now False, this paints the final lines with the copy pen.
			Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
			mnSelect = enuSelect.enuSelectNone

			If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Then
				moPCD.GraphChange(Me)
			End If

			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

	Public Overrides ReadOnly Property Name() As String
		Get
			Dim sHandlerStack As String = ""

			Try

				' The label uses the settings class name followed by the symbol when a provider is
				' attached.
				Dim sName As String = "CDrawSettingsTironeLevels: "
				If Not moDP Is Nothing Then sName = sName & moDP.Symbol
				Return sName

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

			End Try

		End Get
	End Property

	Public Overrides Property Selected() As Boolean
		Get
			Dim sHandlerStack As String = ""

			Try

				Return mbSelected

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

			End Try

		End Get
		Set(ByVal Value As Boolean)
			' The selection markers are repainted only when the state actually changes.
			Dim bChanged As Boolean

			bChanged = mbSelected <> Value
			mbSelected = Value
			If bChanged Then DrawSelection()

		End Set
	End Property

	Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
		Dim sHandlerStack As String = ""

		Dim bNotify As Boolean

		Try

			' Values are converted with CInt, CSng, CDate and so on, so an object of the wrong
			' type raises a conversion error inside the handler.
			Select Case CInt(nPropId)
				Case enuTrendlineProp.enuLinePropStyle : moSettings.lLineStyle = CInt(Value)
				Case enuTrendlineProp.enuLinePropWidth : moSettings.lLineWidth = CInt(Value)
				Case enuTrendlineProp.enuLinePropColor : moSettings.lColor = CInt(Value)
				' Without a data provider, date assignments are dropped because there is no
				' timeframe to map them onto.
				Case enuTrendlineProp.enuLinePropDate1 : If Not moDP Is Nothing Then mfX1 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
				Case enuTrendlineProp.enuLinePropDate2 : If Not moDP Is Nothing Then mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
				Case enuTrendlineProp.enuLinePropPrice1 : mfY1 = CSng(Value)
				Case enuTrendlineProp.enuLinePropPrice2 : mfY2 = CSng(Value)
				Case enuTrendlineProp.enuLinePropTag : moSettings.lTag = CInt(Value)
				Case enuGraphProp.enuGraphType : moSettings.GraphType = CType(CInt(Value), enuGraphType)
				Case enuGraphProp.enuGraphPropChartZone : moSettings.nChartZone = CType(CInt(Value), enuPCDChartZone)
				Case enuGraphProp.enuGraphPropDataPeriod : moSettings.nPeriod = CType(CInt(Value), enuPeriodicity)
				Case enuGraphProp.enuGraphPropDataCompression : moSettings.nCompression = CShort(Value)
				Case enuGraphProp.enuGraphTPExchange : moSettings.sTPExchange = CStr(Value)
				' Only this property asks the picture to refresh through GraphChange, since it
				' changes how the stored dates map to bars.
				Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : moSettings.bShowAcrossTimeframes = CBool(Value) : bNotify = True
			End Select

			If bNotify And Not moPCD Is Nothing Then moPCD.GraphChange(Me)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Sub

	Public Overrides Sub SetSettings(ByVal oValue() As Byte)
		Dim sHandlerStack As String = ""

		Try

			moSettings.LoadFromBinary(oValue)
			mbRealLine = CBool(moSettings.nRealLine)
			' If no provider is attached yet, conversion is left to Initialize, which repeats this
			' step for real lines.
			If mbRealLine And Not moDP Is Nothing _
				And moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
				mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
				mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
				mfY1 = moSettings.fY1
				mfY2 = moSettings.fY2
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Sub

	Public Overrides Sub SetTag(ByVal oValue As Object)
		Dim sHandlerStack As String = ""

		Try

			moSettings.lTag = CInt(oValue)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Sub

	''' <summary>
	''' The type is fixed for this class and is independent of the GraphType value held in settings.
	''' </summary>
	Public Overrides ReadOnly Property Type() As enuGraphType
		Get
			Dim sHandlerStack As String = ""

			Try

				Return enuGraphType.enuGraphTypeTironeLevels

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

			End Try

		End Get
	End Property

	Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sHandlerStack As String = ""

		Try

			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			' bBoxes is False, so only a hit on one of the three level lines counts, not the
			' endpoint handles.
			Delete = (DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

	Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
		Dim sHandlerStack As String = ""

		Try

			' The dialog is modal and is disposed by Using; its SettingsChanged flag becomes the
			' result.
			Using frmG As New frmTrendLineSet
				frmG.Initialize(Me, moPCD)
				frmG.Text = TL("Tirone Levels Study Settings")
				frmG.ShowDialog()
				Return frmG.SettingsChanged
			End Using

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sHandlerStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHandlerStack, False)

		End Try

	End Function

#Region "PRIVATE METHODS"

	''' <summary>
	''' Endpoints are converted to device units, and each marker spans ±3 units around its endpoint,
	''' matching the 3-unit handle tolerance in DoSelection. Pen mode, style and width are saved and
	''' restored, while DrawScale is left at 0. The second marker is skipped for pitchfork graph
	''' types.
	''' </summary>
	Private Sub DrawSelection()

		Dim fX1 As Single, fY1 As Single, fX2 As Single, fY2 As Single

		fX1 = moPCD.XUserToDev(mfX1, mlScale) : fY1 = moPCD.YUserToDev(mfY1, mlScale)
		fX2 = moPCD.XUserToDev(mfX2, mlScale) : fY2 = moPCD.YUserToDev(mfY2, mlScale)

		Dim nMode As enuPCDDrawMode = moPCD.DrawMode
		Dim nLineStyle As enuLineStyle = moPCD.LineStyle
		Dim nLineWidth As Short = moPCD.LineWidth

		'draw highlights
		moPCD.DrawMode = CType(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
		moPCD.LineStyle = CType(0, enuLineStyle)
		moPCD.LineWidth = CShort(1)
		moPCD.ForeColor = moSettings.lColor

		moPCD.DrawScale = 0
		moPCD.Line(22, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, HighLightColor(moPCD.BackColor))
		If moSettings.GraphType <> enuGraphType.enuGraphTypePitchfork Then moPCD.Line(22, fX2 - 3, fY2 - 3, fX2 + 3, fY2 + 3, HighLightColor(moPCD.BackColor))

		moPCD.LineStyle = nLineStyle
		moPCD.LineWidth = nLineWidth
		moPCD.DrawMode = nMode

	End Sub

	''' <summary>
	''' Only colour, line style, width and the across-timeframes flag are taken from the default
	''' blob; timeframe, exchange and coordinates stay as Initialize sets them.
	''' </summary>
	Private Sub SetDefaultSettings(ByRef abySettings() As Byte)

		Dim oSettings As New CDrawSettingsTironeLevels
		oSettings.LoadFromBinary(abySettings)

		With moSettings
			.lColor = oSettings.lColor
			.lLineStyle = oSettings.lLineStyle
			.lLineWidth = oSettings.lLineWidth
			.bShowAcrossTimeframes = oSettings.bShowAcrossTimeframes
		End With

	End Sub

	''' <summary>
	''' A non-real line always answers enuSelectPoint2, so any click starts drawing. Clicks outside
	''' the plot rectangle give enuSelectNone. Handles are tested before lines, and each must be
	''' within 3 device units on both axes: with point 1 at (100, 200), a click at (102, 198)
	''' selects it. Failing that, a click within 4 units of any of the three level segments selects
	''' the whole span.
	''' </summary>
	Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect

		Dim fY1 As Single, fY2 As Single, fYTop As Single, fYCenter As Single, fYLow As Single

		DoSelection = enuSelect.enuSelectNone
		If Not mbRealLine Then
			Return enuSelect.enuSelectPoint2
		Else

			Dim fX1 As Single, fX2 As Single, fMinX As Single, fMaxX As Single, fMinY As Single, fMaxY As Single

			'convert from user units to device
			fX1 = moPCD.XUserToDev(mfX1, mlScale) : fY1 = moPCD.YUserToDev(mfY1, mlScale)
			fX2 = moPCD.XUserToDev(mfX2, mlScale) : fY2 = moPCD.YUserToDev(mfY2, mlScale)
			fYTop = moPCD.YUserToDev(mfYTop, mlScale)
			fYCenter = moPCD.YUserToDev(mfYCenter, mlScale)
			fYLow = moPCD.YUserToDev(mfYLow, mlScale)
			fMinX = fOri_X : fMinY = fOri_Y : fMaxX = fOri_X + fWidth : fMaxY = fOri_Y + fHeight

			'if not in rectangle, don't bother
			If x < Math.Min(fMinX, fMaxX) Or x > Math.Max(fMinX, fMaxX) Or y < Math.Min(fMinY, fMaxY) Or y > Math.Max(fMinY, fMaxY) Then Exit Function

			If bBoxes And Math.Abs(x - fX1) <= 3 And Math.Abs(y - fY1) <= 3 Then
				DoSelection = enuSelect.enuSelectPoint1
			ElseIf bBoxes And Math.Abs(x - fX2) <= 3 And Math.Abs(y - fY2) <= 3 Then
				DoSelection = enuSelect.enuSelectPoint2
				'if not on one of the lines, don't bother
			ElseIf PointOnSegment(x, y, fX1, fYTop, fX2, fYTop, 4) OrElse _
				PointOnSegment(x, y, fX1, fYCenter, fX2, fYCenter, 4) OrElse _
				PointOnSegment(x, y, fX1, fYLow, fX2, fYLow, 4) Then
				Return enuSelect.enuSelectAll
			End If
		End If

	End Function

	''' <summary>
	''' Both TBO ends are mapped to record indexes and clamped to 0..NumRec−1, and the bars between
	''' them are scanned inclusively in either order for the highest high and lowest low. With high
	''' 120 and low 90, the range is 30, which gives a top level of 110, a centre of 105 and a low
	''' level of 100.
	''' </summary>
	Private Sub CalculateTironeLines(ByRef fY1 As Single, ByRef fY2 As Single, ByRef fY3 As Single)

		Dim fHigh As Single
		Dim fLow As Single
		Dim i As Integer
		Dim nRec1 As Integer, nRec2 As Integer

		'find records at start and end
		nRec1 = moDP.FindRecordByTBO(CInt(mfX1))
		nRec2 = moDP.FindRecordByTBO(CInt(mfX2))

		If nRec1 < 0 Then nRec1 = 0
		If nRec2 < 0 Then nRec2 = 0
		If nRec1 >= moDP.NumRec Then nRec1 = moDP.NumRec - 1
		If nRec2 >= moDP.NumRec Then nRec2 = moDP.NumRec - 1
		' When both ends map to the same record the levels come from that single bar.

		fHigh = moDP.High(nRec1)
		fLow = moDP.Low(nRec1)
		For i = Math.Min(nRec1, nRec2) To Math.Max(nRec2, nRec1)
			If fHigh < moDP.High(i) Then fHigh = moDP.High(i)
			If fLow > moDP.Low(i) Then fLow = moDP.Low(i)
		Next

		fY1 = fHigh - ((fHigh - fLow) / 3)
		fY2 = fLow + ((fHigh - fLow) / 2)
		fY3 = fLow + ((fHigh - fLow) / 3)

	End Sub
#End Region

	''' <summary>
	''' The settings object is created here so that SetSettings, Initialize and every property
	''' accessor always have one to use.
	''' </summary>
	Public Sub New()
		MyBase.New()
		moSettings = New CDrawSettingsTironeLevels()
	End Sub

End Class
