' Draws and edits a Fibonacci arc study on a chart: a dashed line from point 1 to point 2, plus
' one half-circle per ratio in mafRatios, centred on point 2, with a radius of that ratio times
' the line's length in device pixels. The two points live in mfX1/mfY1/mfX2/mfY2 as user
' coordinates. GetSettings turns the X values into dates inside moSettings for storage, and
' Initialize and SetSettings turn stored dates back into X values. Initialize must run first,
' because it supplies the picture and data object that drawing, hit testing and editing all need.
' Mouse editing runs in order: MouseDown hit-tests through DoSelection and snapshots the points,
' MouseMove moves one or both points, and MouseUp rounds X, redraws and reports any change. Draw
' caches each arc's device bounds in mafDevArcs, and DoSelection reads them, so arc hits follow
' the most recent Draw.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex.modGraphUtils

<ComClass("E94BF583-4158-4D0E-92E3-6E6B2C938FCC", "EE1EC338-D0C6-4682-96B0-82D349905664")> Public Class CDrawFibonacciArc
	Inherits CGraphBase

	''' <summary>
	''' Picture used for all drawing and for converting between user and device coordinates. It is
	''' set by Initialize, and most public members exit early while it is Nothing.
	''' </summary>
	Private moPCD As IOTPicture
	''' <summary>
	''' Part grabbed by the last left-button MouseDown, which decides what MouseMove changes.
	''' MouseUp resets it to none.
	''' </summary>
	Private mnSelect As enuSelect
	''' <summary>
	''' Whether the end-point handles are shown. Draw paints them before the arcs whenever this is
	''' set.
	''' </summary>
	Private mbSelected As Boolean
	''' <summary>
	''' False until the first left click places the points, or until loaded settings mark the study
	''' as real. While it is False, DoSelection always reports point 2. It is persisted through the
	''' nRealLine setting.
	''' </summary>
	Private mbRealLine As Boolean
	''' <summary>
	''' True while a drag is in progress. Drawing then uses the XOR pen, so drawing the same image
	''' twice erases it.
	''' </summary>
	Private mbMouseIn As Boolean
	Private moSettings As CDrawsettingsFibonacciArc

	''' <summary>
	''' The two anchor points in user coordinates; point 2 is the centre of every arc.
	''' </summary>
	Private mfX1 As Single
	Private mfX2 As Single
	Private mfY1 As Single
	Private mfY2 As Single
	Private mafRatios() As Single
	''' <summary>
	''' One row per ratio holding device-space bounds: left, top-side Y, right, other-side Y. Every
	''' Draw rewrites it and DoSelection reads it.
	''' </summary>
	Private mafDevArcs(,) As Single

	''' <summary>
	''' Copy of the points taken at MouseDown, compared in MouseUp to decide whether to report a
	''' change.
	''' </summary>
	Private mfX1Orig As Single
	Private mfX2Orig As Single
	Private mfY1Orig As Single
	Private mfY2Orig As Single
	''' <summary>
	''' Last mouse position in user units, so a whole-study drag can apply the difference from the
	''' previous event.
	''' </summary>
	Private mfX As Single
	Private mfY As Single
	''' <summary>
	''' Last viewport passed to Draw or MouseDown, reused when MouseUp redraws.
	''' </summary>
	Private mfOri_X As Single
	Private mfOri_Y As Single
	Private mfWidth As Single
	Private mfHeight As Single

	Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
		Dim sNativeErr As String = String.Empty

		Try
			' Nothing is drawn without a picture, without data, or when the data has no records.
			If moPCD Is Nothing Or moDP Is Nothing OrElse moDP.NumRec = 0 Then Exit Sub

			mfOri_X = fOri_X
			mfOri_Y = fOri_Y
			mfWidth = fWidth
			mfHeight = fHeight

			' Handles are painted before the zero-length check, so a selected study whose points
			' coincide still shows them.
			If mbSelected Then
				DrawSelection()
			End If

			' Coinciding points give a zero radius, so no arcs or line are drawn.
			If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

			Dim eDrawMode As enuPCDDrawMode = moPCD.DrawMode
			Dim eLineStyle As enuLineStyle = CType(moSettings.lLineStyle, enuLineStyle)

			' During a drag the XOR pen is used, so the first Draw in MouseUp erases the image the
			' drag left behind.
			moPCD.DrawMode = DirectCast(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
			moPCD.DrawScale = mlScale
			moPCD.ForeColor = moSettings.lColor
			moPCD.LineStyle = eLineStyle
			moPCD.LineWidth = CShort(moSettings.lLineWidth)

			Dim fX1 As Single = mfX1
			Dim fY1 As Single = mfY1
			Dim fX2 As Single = mfX2
			Dim fY2 As Single = mfY2

			Dim fDevX1 As Single = moPCD.XUserToDev(fX1, mlScale)
			Dim fDevX2 As Single = moPCD.XUserToDev(fX2, mlScale)
			Dim fDevY1 As Single = moPCD.YUserToDev(fY1, mlScale)
			Dim fDevY2 As Single = moPCD.YUserToDev(fY2, mlScale)
			' Base radius is the device-space distance between the points. Example: points 30 px
			' apart across and 40 px apart down give 50, so the ratios 0.382, 0.5 and 0.618 give
			' radii of 19.1, 25 and 30.9 px.
			Dim fXaxis As Single = CSng(Math.Sqrt(Math.Pow(fDevX1 - fDevX2, 2.0) + Math.Pow(fDevY1 - fDevY2, 2.0)))

			Dim fFibX1 As Single
			Dim fFibY1 As Single
			Dim fFibX2 As Single
			Dim fFibY2 As Single

			' For each ratio, the bounding square of a circle of radius fXaxis times the ratio
			' around point 2 is built. It is converted to user units for drawing and kept in
			' device units for hit testing.
			For i As Integer = 0 To mafRatios.Length - 1
				fFibX1 = moPCD.XDevToUser(fDevX2 - fXaxis * mafRatios(i), mlScale)
				fFibY1 = moPCD.YDevToUser(fDevY2 + fXaxis * mafRatios(i), mlScale)
				fFibX2 = moPCD.XDevToUser(fDevX2 + fXaxis * mafRatios(i), mlScale)
				fFibY2 = moPCD.YDevToUser(fDevY2 - fXaxis * mafRatios(i), mlScale)

				mafDevArcs(i, 0) = fDevX2 - fXaxis * mafRatios(i)
				mafDevArcs(i, 1) = fDevY2 + fXaxis * mafRatios(i)
				mafDevArcs(i, 2) = fDevX2 + fXaxis * mafRatios(i)
				mafDevArcs(i, 3) = fDevY2 - fXaxis * mafRatios(i)

				' The start and end angles are swapped depending on whether point 2 lies below
				' point 1 in user Y, so which half of each circle is drawn follows the line's
				' direction.
				If fY2 < fY1 Then
					moPCD.Arc(fFibX1, fFibY1, fFibX2, fFibY2, 0, CSng(Math.PI), moSettings.lColor, 0, 0, 0)
				Else
					moPCD.Arc(fFibX1, fFibY1, fFibX2, fFibY2, CSng(Math.PI), 0, moSettings.lColor, 0, 0, 0)
				End If

			Next i

			' The connecting line is always dashed, whatever line style the settings hold.
			moPCD.LineStyle = enuLineStyle.enuLineStyleDash
			moPCD.Line(CShort(0), mfX1, mfY1, mfX2, mfY2, moSettings.lColor)
			' Device-unit drawing scale and the caller's draw mode are restored after drawing.
			moPCD.DrawScale = 0
			moPCD.DrawMode = eDrawMode

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Sub

	Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
		Dim sNativeErr As String = String.Empty

		Try
			' Ids 100 to 107 cover style, width, colour, both points and the tag. 103 and 104
			' return X as dates, while 105 and 106 return the raw Y values. Negative ids expose
			' chart-level settings, and any other id returns 0.
			Select Case nPropId
				Case 100
					GetProperties = moSettings.lLineStyle
				Case 101
					GetProperties = moSettings.lLineWidth
				Case 102
					GetProperties = moSettings.lColor
				Case 103
					If Not moDP Is Nothing Then
						GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					Else
						' With no data object, a date cannot be derived, so the current time is
						' returned.
						GetProperties = Now
					End If
				Case 104
					If Not moDP Is Nothing Then
						GetProperties = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					Else
						GetProperties = Now
					End If

				Case 105
					GetProperties = mfY1
				Case 106
					GetProperties = mfY2
				Case 107
					GetProperties = moSettings.lTag
				Case -9996
					GetProperties = moSettings.GraphType
				Case -9999
					GetProperties = moSettings.nChartZone
				Case -9998
					GetProperties = moSettings.nPeriod
				Case -9997
					GetProperties = moSettings.nCompression
				Case -9993
					GetProperties = moSettings.sTPExchange
				Case -9992
					GetProperties = moSettings.bShowAcrossTimeframes
				Case Else
					GetProperties = 0
			End Select

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Public Overrides Function GetSettings() As Byte()
		Dim sNativeErr As String = String.Empty

		Try
			' An empty study returns Nothing, so nothing is stored for it.
			If Me.IsEmpty Then
				GetSettings = Nothing
				Exit Function
			End If

			If Not moDP Is Nothing Then
				' Stored dates are refreshed only when the data's periodicity and compression
				' match the study's own. Otherwise the earlier dates are kept, while Y is
				' refreshed whenever data exists.
				If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
					moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
				End If
				moSettings.fY1 = mfY1
				moSettings.fY2 = mfY2
			End If
			' CByte(True) is 255. SetSettings reads any nonzero byte back as True.
			moSettings.nRealLine = CByte(mbRealLine)

			Return moSettings.WriteToBinary()

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Public Overrides Function GetTag() As Object
		Dim sNativeErr As String = String.Empty

		Try
			GetTag = moSettings.lTag

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
		Dim sNativeErr As String = String.Empty

		Try
			moDP = oDP
			moPCD = oPicture

			If Not moDP Is Nothing Then

				' A new study takes its look from the picture's default settings for this graph
				' type, falling back to the palette's graph-line colour. It is then stamped with
				' the data's periodicity, compression and exchange.
				If Not mbRealLine Then
					Dim varDefSetting As Object
					If moPCD.GetDefaultSettings(moSettings.GraphType, varDefSetting) Then
						SetDefaultSettings(CType(varDefSetting, Byte()))
					Else
						moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
					End If
					moSettings.nPeriod = moDP.Periodicity
					moSettings.nCompression = moDP.Compression
					moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
				Else
					' A loaded study gets its points back only when both dates are set. Otherwise
					' it is marked not real, so the next click starts a fresh drawing.
					If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
						mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
						mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
						mfY1 = moSettings.fY1
						mfY2 = moSettings.fY2
					Else
						mbRealLine = False
					End If
				End If

			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Sub

	Public Overrides ReadOnly Property IsEmpty() As Boolean
		Get
			Dim sNativeErr As String = String.Empty

			Try
				' True only when data exists, the study is not selected, and either X is at or
				' below zero or the points coincide. Example: mfX1 = 0 counts as empty, but
				' without data the result is always False.
				Return (Not moDP Is Nothing) And (Not mbSelected And (mfX1 <= 0.0F Or mfX2 <= 0.0F Or (mfX1 = mfX2 And mfY1 = mfY2)))

			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
			End Try
		End Get
	End Property

	Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
		Dim sNativeErr As String = String.Empty

		Try
			Dim dTempDate As Date

			' The two dates are swapped so that dMinX is never later than dMaxX.
			If dMinX > dMaxX Then
				dTempDate = dMinX
				dMinX = dMaxX
				dMaxX = dTempDate
			End If

			Dim bStartPointInPort As Boolean
			Dim bEndPointInPort As Boolean
			Dim g11 As TypePoint
			Dim g12 As TypePoint
			Dim g21 As TypePoint
			Dim g22 As TypePoint

			' g21 and g22 are the lower and upper corners of the rectangle given by the caller's
			' coordinates.
			g21.dX = Math.Min(fX1, fX2)
			g21.dY = Math.Min(fY1, fY2)

			g22.dX = Math.Max(fX1, fX2)
			g22.dY = Math.Max(fY1, fY2)

			With moSettings
				' Stored dates outside the range, or a compression of zero or less, mark the study
				' as outdated.
				If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Then
					Return True
				ElseIf .nCompression <= 0 Then
					Return True
				End If

				' Across timeframes, stored dates are projected with the data's current
				' periodicity. Otherwise the study's own periodicity and compression are used.
				If .bShowAcrossTimeframes Then
					g11.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
					g11.dY = .fY1
					g12.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
					g12.dY = .fY2
				Else
					g11.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
					g11.dY = .fY1
					g12.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
					g12.dY = .fY2
				End If

				bStartPointInPort = PointInRect(g11, g21, g22, True)
				bEndPointInPort = PointInRect(g12, g21, g22, True)

				' The study is kept if either end point falls inside the rectangle.
				If bStartPointInPort Or bEndPointInPort Then
					Return False
				End If
			End With

			Dim g1 As TypePoint
			Dim g2 As TypePoint

			' If the line crosses the rectangle, the stored end points are replaced by the
			' crossing points, with X truncated to an integer by CInt before conversion to dates.
			' Only moSettings changes here; the live points stay as they are.
			If IntersectLineRect(g11, g12, g21, g22, g1, g2) Then
				With moSettings
					If .bShowAcrossTimeframes Then
						.dX1 = oDP.ConvertTBOToDate(CInt(g1.dX), oDP.Periodicity, oDP.Compression)
						.dX2 = oDP.ConvertTBOToDate(CInt(g2.dX), oDP.Periodicity, oDP.Compression)
					Else
						.dX1 = oDP.ConvertTBOToDate(CInt(g1.dX), .nPeriod, .nCompression)
						.dX2 = oDP.ConvertTBOToDate(CInt(g2.dX), .nPeriod, .nCompression)
					End If
					.fY1 = CSng(g1.dY)
					.fY2 = CSng(g2.dY)
				End With
				Return False
			Else
				' A line that misses the rectangle counts as outdated only when its periodicity
				' and compression match the data's.
				If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
					Return False
				Else
					Return True
				End If
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeErr As String = String.Empty

		Try
			' The viewport is cached before the null check, so a later MouseUp can redraw with it.
			mfOri_X = fOri_X
			mfOri_Y = fOri_Y
			mfWidth = fWidth
			mfHeight = fHeight

			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

			' A drag still in progress is finished before the new press is handled.
			If mbMouseIn Then
				MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
				mbMouseIn = False
			End If

			Dim nSelect As enuSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
			' Only the left button starts editing. Other buttons still report the hit and update
			' Selected.
			If (nButton And enuMouseButtons.enuLeftButton) <> 0 Then
				mfX1Orig = mfX1
				mfX2Orig = mfX2
				mfY1Orig = mfY1
				mfY2Orig = mfY2

				mnSelect = nSelect
				mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

				mfX = moPCD.XDevToUser(fX, mlScale)
				mfY = moPCD.YDevToUser(fY, mlScale)

				' The first click on a new study puts both points at the click. Because
				' DoSelection returned point 2, the drag that follows stretches point 2 away from
				' point 1.
				If Not mbRealLine Then
					mbRealLine = True
					mfX1 = mfX
					mfX2 = mfX
					mfY1 = mfY
					mfY2 = mfY
				End If
			End If

			MouseDown = (nSelect <> enuSelect.enuSelectNone)
			Selected = (nSelect <> enuSelect.enuSelectNone)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeErr As String = String.Empty

		Try
			If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

			MouseMove = True
			' The price magnet applies only when one end point is being dragged, not when the
			' whole study moves.
			Dim bPriceMagnet As Boolean = (moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2))
			Dim fNewX As Single
			Dim fNewY As Single

			moPCD.PointDevToUser(fX, fY, fNewX, fNewY, bPriceMagnet, mlScale)

			Select Case mnSelect
				Case enuSelect.enuSelectPoint1
					mfX1 = fNewX
					mfY1 = fNewY
				Case enuSelect.enuSelectPoint2
					mfX2 = fNewX
					mfY2 = fNewY
				' The whole study shifts by the movement since the last event. Example: mfX = 10
				' and fNewX = 12 add 2 to both X values.
				Case enuSelect.enuSelectAll
					mfX1 = mfX1 + (fNewX - mfX)
					mfY1 = mfY1 + (fNewY - mfY)
					mfX2 = mfX2 + (fNewX - mfX)
					mfY2 = mfY2 + (fNewY - mfY)
			End Select

			mfX = fNewX
			mfY = fNewY

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeErr As String = String.Empty

		Try
			If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

			' The first Draw, with mbMouseIn still set, XOR-erases the drag image. X is then
			' rounded to a whole unit and redrawn with the copy pen. Math.Round rounds halves to
			' even, so 12.5 becomes 12 and 13.5 becomes 14.
			Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
			mbMouseIn = False

			mfX1 = CSng(Math.Round(CDbl(mfX1)))
			mfX2 = CSng(Math.Round(CDbl(mfX2)))
			Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

			mnSelect = enuSelect.enuSelectNone

			' GraphChange is raised only when a coordinate differs from the MouseDown snapshot, so
			' a plain click reports nothing.
			If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Then
				moPCD.GraphChange(Me)
			End If

			MouseUp = True

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Public Overrides ReadOnly Property Name() As String
		Get
			Dim sNativeErr As String = String.Empty

			Try
				' The label is the class name, followed by the data's symbol when data exists.
				Dim sName As String = "CDrawFibonacciArc: "
				If Not moDP Is Nothing Then
					sName &= moDP.Symbol
				End If
				Return sName

			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' The setter controls the end-point handles (mbSelected), which the getter reports.
	''' </summary>
	Public Overrides Property Selected() As Boolean
		Get
			Dim sNativeErr As String = String.Empty

			Try
				Return mbSelected

			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			' Handles are redrawn only when the value actually changes, which avoids a second XOR
			' pass erasing them.
			Dim bChange As Boolean = (mbSelected <> Value)
			mbSelected = Value
			If bChange Then DrawSelection()
		End Set
	End Property

	Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
		Dim sNativeErr As String = String.Empty

		Dim bChange As Boolean

		Try
			' Uses the same ids as GetProperties. Dates for 103 and 104 are ignored without data,
			' and unknown ids are ignored.
			Select Case nPropId
				Case 100
					moSettings.lLineStyle = CInt(Value)
				Case 101
					moSettings.lLineWidth = CInt(Value)
				Case 102
					moSettings.lColor = CInt(Value)
				Case 103
					If Not moDP Is Nothing Then
						mfX1 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
					End If
				Case 104
					If Not moDP Is Nothing Then
						mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
					End If

				Case 105
					mfY1 = CSng(Value)
				Case 106
					mfY2 = CSng(Value)
				Case 107
					moSettings.lTag = CInt(Value)
				Case -9996
					moSettings.GraphType = CType(Value, enuGraphType)
				Case -9999
					moSettings.nChartZone = CType(Value, enuPCDChartZone)
				Case -9998
					moSettings.nPeriod = CType(Value, enuPeriodicity)
				Case -9997
					moSettings.nCompression = CShort(Value)
				Case -9993
					moSettings.sTPExchange = CStr(Value)
				Case -9992
					moSettings.bShowAcrossTimeframes = CBool(Value)
					' Only the across-timeframes toggle notifies the picture of a change.
					bChange = True
			End Select

			If bChange And Not moPCD Is Nothing Then moPCD.GraphChange(Me)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Sub

	Public Overrides Sub SetSettings(ByVal oValue() As Byte)
		Dim sNativeErr As String = String.Empty

		Try
			moSettings.LoadFromBinary(oValue)
			mbRealLine = CBool(moSettings.nRealLine)
			' Points are restored only for a real study that has data and two set dates. Otherwise
			' the current points stay as they are.
			If mbRealLine And Not moDP Is Nothing And moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
				mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
				mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
				mfY1 = moSettings.fY1
				mfY2 = moSettings.fY2
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Sub

	Public Overrides Sub SetTag(ByVal oValue As Object)
		Dim sNativeErr As String = String.Empty

		Try
			moSettings.lTag = CInt(oValue)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Sub

	Public Overrides ReadOnly Property Type() As enuGraphType
		Get
			Dim sNativeErr As String = String.Empty

			Try
				Return enuGraphType.enuGraphTypeFibonacciArc

			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
			End Try
		End Get
	End Property

	Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeErr As String = String.Empty

		Try
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

			' Hit test with the handle boxes turned off, so only the line or an arc can match.
			Return (DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
		Dim sNativeErr As String = String.Empty

		Try
			' Uses the shared trend-line settings dialog with this study's title. The result says
			' whether the user changed anything.
			Using frmSettings As frmTrendLineSet = New frmTrendLineSet

				frmSettings.Initialize(Me, moPCD)
				frmSettings.Text = TL("Fibonacci Arc Study Settings")
				frmSettings.ShowDialog()
				Return (frmSettings.SettingsChanged)
			End Using

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)
		End Try
	End Function

	Private Sub DrawSelection()
		' The handles are drawn in device units with scale 0, as small crosses reaching 3 px each
		' way from each point. The picture's line style, width and draw mode are restored
		' afterwards.
		Dim fX1 As Single = moPCD.XUserToDev(mfX1, mlScale)
		Dim fY1 As Single = moPCD.YUserToDev(mfY1, mlScale)
		Dim fX2 As Single = moPCD.XUserToDev(mfX2, mlScale)
		Dim fY2 As Single = moPCD.YUserToDev(mfY2, mlScale)

		Dim eDrawMode As enuPCDDrawMode = moPCD.DrawMode
		Dim eLineStyle As enuLineStyle = moPCD.LineStyle
		Dim lLineWidth As Short = moPCD.LineWidth

		moPCD.DrawMode = DirectCast(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
		moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
		moPCD.LineWidth = CShort(1)
		moPCD.ForeColor = moSettings.lColor
		moPCD.DrawScale = 0

		moPCD.Line(22, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, HighLightColor(moPCD.BackColor))
		moPCD.Line(22, fX2 - 3, fY2 - 3, fX2 + 3, fY2 + 3, HighLightColor(moPCD.BackColor))

		moPCD.LineStyle = eLineStyle
		moPCD.LineWidth = lLineWidth
		moPCD.DrawMode = eDrawMode
	End Sub

	''' <summary>
	''' Only colour, line style, line width and the across-timeframes flag are copied. Points,
	''' period, compression and tag are left untouched.
	''' </summary>
	Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
		Dim settings As New CDrawsettingsFibonacciArc()

		settings.LoadFromBinary(abySettings)

		With moSettings
			.lColor = settings.lColor
			.lLineStyle = settings.lLineStyle
			.lLineWidth = settings.lLineWidth
			.bShowAcrossTimeframes = settings.bShowAcrossTimeframes
		End With

	End Sub

	''' <summary>
	''' Result of hit testing: nothing, one end point, or the whole study.
	''' </summary>
	Private Enum enuSelect
		enuSelectNone = 0
		enuSelectPoint1
		enuSelectPoint2
		enuSelectAll
	End Enum

	Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
		Dim fX1 As Single
		Dim fY1 As Single
		Dim fX2 As Single
		Dim fY2 As Single
		Dim fXMin As Single
		Dim fYMin As Single
		Dim fXMax As Single
		Dim fYMax As Single

		DoSelection = enuSelect.enuSelectNone
		' Before the points are placed, any position counts as point 2.
		If Not mbRealLine Then
			DoSelection = enuSelect.enuSelectPoint2
		Else
			fX1 = moPCD.XUserToDev(mfX1, mlScale)
			fY1 = moPCD.YUserToDev(mfY1, mlScale)
			fX2 = moPCD.XUserToDev(mfX2, mlScale)
			fY2 = moPCD.YUserToDev(mfY2, mlScale)

			fXMin = fOri_X
			fYMin = fOri_Y
			fXMax = fOri_X + fWidth
			fYMax = fOri_Y + fHeight

			' Hits outside the viewport rectangle are never reported.
			If x >= Math.Min(fXMin, fXMax) And x <= Math.Max(fXMin, fXMax) _
			And (y >= Math.Min(fYMin, fYMax) And y <= Math.Max(fYMin, fYMax)) Then
				' Handle boxes come first, point 1 before point 2, each within 3 px in X and Y.
				' The line follows with a 4 px tolerance, then the cached arcs. Example: a click
				' at (103, 52) with point 1 at (100, 50) selects point 1.
				If bBoxes And Math.Abs(x - fX1) <= 3.0F And Math.Abs(y - fY1) <= 3.0F Then
					DoSelection = enuSelect.enuSelectPoint1
				ElseIf bBoxes And Math.Abs(x - fX2) <= 3.0F And Math.Abs(y - fY2) <= 3.0F Then
					DoSelection = enuSelect.enuSelectPoint2
				ElseIf PointOnLine(x, y, fX1, fY1, fX2, fY2, 4.0F) Then
					DoSelection = enuSelect.enuSelectAll
				Else
					For n As Integer = 0 To mafRatios.Length - 1
						If PointOnArc(x, y, mafDevArcs(n, 0), mafDevArcs(n, 1), mafDevArcs(n, 2), mafDevArcs(n, 3), 4) Then
							DoSelection = enuSelect.enuSelectAll
							Exit For
						End If
					Next
				End If
			End If
		End If
	End Function


	Public Sub New()
		MyBase.New()
		moSettings = New CDrawsettingsFibonacciArc()
		' The Fibonacci arcs, as parts of the distance from point 1 to point 2.
		mafRatios = New Single() {0.382!, 0.5!, 0.618!}
		' One row per ratio, sized from the ratio count, so the cached bounds stay in step if the
		' ratios change.
		ReDim mafDevArcs(mafRatios.Length - 1, 3)
	End Sub

End Class
