' Draws a three-point pitchfork on a chart and lets the user place, drag and delete it with the
' mouse. Points are held in user coordinates (x from the data source, y as price) and are
' converted to device pixels only for hit-testing and selection handles. MouseDown captures the
' first point and a base midpoint, MouseMove changes the chosen handle or the whole figure, and
' MouseUp redraws, marks the figure as edited and tells the picture it changed. Draw calls
' CalculateLines, which extends the median and both outer lines to the plot edge and leaves shared
' end values for DoSelection to hit-test. GetSettings and SetSettings carry the points through the
' settings blob as dates and prices, and Initialize turns them back into x values once a data
' source is attached.
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' The two GUIDs are the COM class and interface identifiers, so COM clients that registered this
''' class depend on them staying the same.
''' </summary>
<ComClass("52CC9DF5-D713-47C3-9519-6B7982F6346F", "9E3EB2AD-F618-4D7E-88E7-FCAEDB9A3866")>
Public Class CDrawPitchfork
	Inherits ZenveLor.CGraphBase
	
	''' <summary>
	''' Says what a mouse press grabbed, and so which coordinates MouseMove changes: one of the
	''' three points, the base midpoint, or the whole figure.
	''' </summary>
	Private Enum enuSelect
		enuSelectNone = 0
		enuSelectPoint1 = 1
		enuSelectPoint2 = 2
		enuSelectPoint3 = 3
		enuSelectPointMid = 4
		enuSelectAll = 5
	End Enum
	
	''' <summary>
	''' Picture the drawing is painted on; it also converts between user and device coordinates in
	''' both directions.
	''' </summary>
	Private moPCD As ZenveLor.IOTPicture
	
	''' <summary>
	''' Set in MouseDown from DoSelection and reset to None in MouseUp; MouseMove reads it to choose
	''' which coordinates to move.
	''' </summary>
	Private mnSelect As enuSelect
	Private mbSelected As Boolean
	''' <summary>
	''' False until the first left click anchors point 1; while False, DoSelection reports a
	''' midpoint hit anywhere, so the first drag places the midpoint.
	''' </summary>
	Private mbRealLine As Boolean
	Private mbMouseIn As Boolean
	''' <summary>
	''' False while points 2 and 3 are derived from the midpoint; True once MouseUp has run or a
	''' stored figure is restored, after which the midpoint is derived from points 2 and 3 instead.
	''' </summary>
	Private mbEditing As Boolean
	
	Private moSettings As CDrawSettingsPitchfork
	
	''' <summary>
	''' Point 1 is the handle, and points 2 and 3 are the ends of the base, all in user coordinates.
	''' </summary>
	Private mfX1 As Single
	Private mfX2 As Single
	Private mfX3 As Single
	Private mfY1 As Single
	Private mfY2 As Single
	Private mfY3 As Single
	''' <summary>
	''' Midpoint of the base from point 2 to point 3, in user coordinates.
	''' </summary>
	Private mfMidX As Single
	Private mfMidY As Single
	''' <summary>
	''' Y values where the lines through points 2 and 3 meet the plot edge, saved by Draw so
	''' DoSelection can hit-test those lines.
	''' </summary>
	Private mfYH As Single
	Private mfYL As Single
	''' <summary>
	''' Plot-edge x that all lines run to, and the median line's y at that x; both are written by
	''' CalculateLines.
	''' </summary>
	Private mfLastX As Single
	Private mfLastY As Single
	
	''' <summary>
	''' Snapshot taken at MouseDown so MouseUp can tell whether a drag moved anything.
	''' </summary>
	Private mfX1Orig As Single
	Private mfX2Orig As Single
	Private mfY1Orig As Single
	Private mfY2Orig As Single
	Private mfX3Orig As Single
	Private mfY3Orig As Single
	
	''' <summary>
	''' Last mouse position in user units; an enuSelectAll drag moves every point by the change from
	''' this value.
	''' </summary>
	Private mfX As Single
	Private mfY As Single
	
	''' <summary>
	''' Plot rectangle in device pixels from the last Draw or MouseDown, reused by MouseUp's redraws
	''' and by CalculateLines to find the plot edges.
	''' </summary>
	Private mfOri_X As Single
	Private mfOri_Y As Single
	Private mfWidth As Single
	Private mfHeight As Single
	
	''' <summary>
	''' Draws the selection handles as 6x6 device-pixel boxes (plus or minus 3 around each point),
	''' which matches the 3-pixel hit box in DoSelection. Before editing only point 1 and the
	''' midpoint get handles; after editing, points 1, 2 and 3 get them. The picture's draw mode,
	''' line style and width are saved first and restored at the end.
	''' </summary>
	Private Sub DrawSelection()
		Dim fMidDevX As Single
		Dim fMidDevY As Single
		Dim fX1 As Single
		Dim fY1 As Single
		Dim fX2 As Single
		Dim fY2 As Single
		Dim fX3 As Single
		Dim fY3 As Single
		
		Dim nMode As ZenveLor.enuPCDDrawMode
		Dim nStyle As ZenveLor.enuLineStyle
		Dim nWidth As Short
		
		fX1 = moPCD.XUserToDev(mfX1, mlScale)
		fY1 = moPCD.YUserToDev(mfY1, mlScale)
		fX2 = moPCD.XUserToDev(mfX2, mlScale)
		fY2 = moPCD.YUserToDev(mfY2, mlScale)
		fX3 = moPCD.XUserToDev(mfX3, mlScale)
		fY3 = moPCD.YUserToDev(mfY3, mlScale)
		fMidDevX = moPCD.XUserToDev(mfMidX, mlScale)
		fMidDevY = moPCD.YUserToDev(mfMidY, mlScale)
		
		nMode = moPCD.DrawMode
		nStyle = moPCD.LineStyle
		nWidth = moPCD.LineWidth
		
		' The XOR pen is used while a drag is in progress, so drawing the same handles a second
		' time restores the pixels underneath.
		moPCD.DrawMode = CType(IIf(mbMouseIn, ZenveLor.enuPCDDrawMode.enuDrawXorPen, ZenveLor.enuPCDDrawMode.enuDrawCopyPen), ZenveLor.enuPCDDrawMode)
		moPCD.LineStyle = ZenveLor.enuLineStyle.enuLineStyleSolid
		moPCD.LineWidth = 1
		moPCD.ForeColor = moSettings.nColor
		
		' Scale 0 makes the box coordinates plain device pixels, which is why the points were
		' converted first.
		moPCD.DrawScale = 0
		moPCD.Line(22, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, VelnoMex.modGraphUtils.HighLightColor(moPCD.BackColor))
		' Before editing, points 2 and 3 are only a fixed offset from the midpoint, so the
		' midpoint is the handle offered.
		If Not mbEditing Then
			moPCD.Line(22, fMidDevX - 3, fMidDevY - 3, fMidDevX + 3, fMidDevY + 3, VelnoMex.modGraphUtils.HighLightColor(moPCD.BackColor))
		Else
			moPCD.Line(22, fX2 - 3, fY2 - 3, fX2 + 3, fY2 + 3, VelnoMex.modGraphUtils.HighLightColor(moPCD.BackColor))
			moPCD.Line(22, fX3 - 3, fY3 - 3, fX3 + 3, fY3 + 3, VelnoMex.modGraphUtils.HighLightColor(moPCD.BackColor))
		End If
		
		moPCD.LineStyle = nStyle
		moPCD.LineWidth = nWidth
		moPCD.DrawMode = nMode
	End Sub
	
	''' <summary>
	''' Loads a defaults blob into a temporary settings object and copies only color, style, width
	''' and the across-timeframes flag. Points, period and tag already in moSettings are left alone.
	''' </summary>
	Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
		
		Dim oSettings As CDrawSettingsPitchfork
		
		oSettings = New CDrawSettingsPitchfork
		oSettings.LoadFromBinary(abySettings)
		
		With moSettings
			.nColor = oSettings.nColor
			.nStyle = oSettings.nStyle
			.nWidth = oSettings.nWidth
			
			.bShowAcrossTimeframes = oSettings.bShowAcrossTimeframes
		End With
	End Sub
	
	''' <summary>
	''' Hit-tests a device-pixel position against the pitchfork in a fixed order: the point boxes,
	''' then the four lines with a 4-pixel tolerance. Point boxes are skipped when bBoxes is False.
	''' The line tests use mfYH, mfYL, mfLastX and mfLastY from the last Draw, so the result follows
	''' what was last drawn.
	''' </summary>
	Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
		Dim fLeft As Single
		Dim fTop As Single
		Dim fRight As Single
		Dim fBottom As Single
		
		Dim fX1 As Single
		Dim fX2 As Single
		Dim fX3 As Single
		Dim fY1 As Single
		Dim fY2 As Single
		Dim fY3 As Single
		Dim fMidDevX As Single
		Dim fMidDevY As Single
		Dim fYH As Single
		Dim fYL As Single
		Dim fLastDevX As Single
		Dim fLastDevY As Single
		
		DoSelection = enuSelect.enuSelectNone
		
		' With no anchored point yet, any position counts as a midpoint grab, so the first press
		' always starts a placement; Delete also returns True in this state.
		If Not mbRealLine Then
			DoSelection = enuSelect.enuSelectPointMid
			Exit Function
		End If
		
		fX1 = moPCD.XUserToDev(mfX1, mlScale)
		fY1 = moPCD.YUserToDev(mfY1, mlScale)
		fX2 = moPCD.XUserToDev(mfX2, mlScale)
		fY2 = moPCD.YUserToDev(mfY2, mlScale)
		fX3 = moPCD.XUserToDev(mfX3, mlScale)
		fY3 = moPCD.YUserToDev(mfY3, mlScale)
		fMidDevX = moPCD.XUserToDev(mfMidX, mlScale)
		fMidDevY = moPCD.YUserToDev(mfMidY, mlScale)
		fYH = moPCD.YUserToDev(mfYH, mlScale)
		fYL = moPCD.YUserToDev(mfYL, mlScale)
		fLastDevX = moPCD.XUserToDev(mfLastX, mlScale)
		fLastDevY = moPCD.YUserToDev(mfLastY, mlScale)
		
		' The rectangle is normalised with Min and Max, so a negative width or height still works;
		' a position outside it returns None.
		fLeft = fOri_X
		fTop = fOri_Y
		fRight = fOri_X + fWidth
		fBottom = fOri_Y + fHeight
		If x < Math.Min(fLeft, fRight) Or x > Math.Max(fLeft, fRight) Or y < Math.Min(fTop, fBottom) Or y > Math.Max(fTop, fBottom) Then Exit Function
		' Example: point 1 at device (100, 50) and a click at (102, 47) gives differences of 2 and
		' 3, both within 3, so Point1 is returned. Point 1 wins when boxes overlap because it is
		' tested first.
		If bBoxes And Math.Abs(x - fX1) <= 3 And Math.Abs(y - fY1) <= 3 Then
			DoSelection = enuSelect.enuSelectPoint1
		ElseIf bBoxes And Math.Abs(x - fX2) <= 3 And Math.Abs(y - fY2) <= 3 Then 
			DoSelection = enuSelect.enuSelectPoint2
		ElseIf bBoxes And Math.Abs(x - fX3) <= 3 And Math.Abs(y - fY3) <= 3 Then 
			DoSelection = enuSelect.enuSelectPoint3
		ElseIf VelnoMex.modGraphUtils.PointOnSegment(x, y, fX3, fY3, fX2, fY2, 4) OrElse VelnoMex.modGraphUtils.PointOnSegment(x, y, fX1, fY1, fLastDevX, fLastDevY, 4) OrElse VelnoMex.modGraphUtils.PointOnSegment(x, y, fX2, fY2, fLastDevX, fYH, 4) OrElse VelnoMex.modGraphUtils.PointOnSegment(x, y, fX3, fY3, fLastDevX, fYL, 4) Then 
			DoSelection = enuSelect.enuSelectAll
		End If
	End Function
	
	''' <summary>
	''' Works out the edge ends of the three parallel lines, all sloped like the median from point 1
	''' to the base midpoint. It also syncs the midpoint with points 2 and 3 in whichever direction
	''' mbEditing selects. The ByRef outputs are the upper and lower line ends and their midpoint.
	''' </summary>
	Private Sub CalculateLines(ByRef fYH As Single, ByRef fYL As Single, ByRef fY As Single, ByRef fXH As Single, ByRef fXL As Single, ByRef fX As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
		Dim fX2Dev As Single
		Dim fX1Dev As Single
		Dim fLeftUser As Single
		Dim fRightUser As Single
		Dim fMidX As Single
		Dim fMidY As Single
		Dim fM As Single
		Dim fYDev20 As Single
		Dim fD As Single
		
		' The plot rectangle's left and right edges are changed into user x so the lines can be
		' extended exactly to the visible edge.
		fX2Dev = mfOri_X + mfWidth
		fX1Dev = mfOri_X
		
		fRightUser = moPCD.XDevToUser(fX2Dev, mlScale)
		fLeftUser = moPCD.XDevToUser(fX1Dev, mlScale)
		
		' When editing, the midpoint follows points 2 and 3; when not, points 2 and 3 are rebuilt
		' directly above and below the midpoint.
		If mbEditing Then
			fMidX = (mfX2 + mfX3) / 2
			fMidY = (mfY2 + mfY3) / 2
			mfMidX = fMidX
			mfMidY = fMidY
		Else
			fMidX = mfMidX
			fMidY = mfMidY
			mfX2 = mfMidX
			mfX3 = mfMidX
			' Size of 20 device pixels in user y units, so the base spans 40 pixels vertically
			' whatever the price scale.
			fYDev20 = Math.Abs(moPCD.YDevToUser(20, mlScale) - moPCD.YDevToUser(0, mlScale))
			mfY2 = mfMidY + fYDev20
			mfY3 = mfMidY - fYDev20
		End If
		
		' Slope of the median line; when point 1 and the midpoint share an x, 0 is the value
		' chosen, which gives horizontal lines.
		fM = VelnoMex.modUtility.TIIf((fMidX - mfX1) = 0, 0, ((fMidY - mfY1) / (fMidX - mfX1)))
		
		' The lines run away from point 1: to the right edge when point 1 is at or left of the
		' midpoint, otherwise to the left edge.
		If mfX1 <= fMidX Then
			mfLastX = fRightUser
		Else
			mfLastX = fLeftUser
		End If
		
		' Each line keeps slope fM and takes its intercept from its own point. Example: point 1 at
		' (10, 100), points 2 and 3 at (20, 115) and (20, 105), midpoint (20, 110) and right edge
		' 50 give a slope of 1, fD = 95 and fYH = 145, then fD = 85 and fYL = 135.
		fD = mfY2 - fM * mfX2
		fXH = mfLastX
		fYH = fM * fXH + fD
		
		fD = mfY3 - fM * mfX3
		fXL = mfLastX
		fYL = fM * fXL + fD
		
		' Continuing the example, fD = 90 gives mfLastY = 140, the median's y at the edge.
		fD = mfY1 - fM * mfX1
		mfLastY = fM * mfLastX + fD
		
		' In the example this is (50, 140), which is where the median line from point 1 ends.
		fX = (fXH + fXL) / 2
		fY = (fYH + fYL) / 2
	End Sub
	
	''' <summary>
	''' Stores the plot rectangle, draws handles if selected, then draws the median, the two outer
	''' lines and the base in user coordinates. It returns early without a picture, without data,
	''' with no records, or when two defining points coincide.
	''' </summary>
	Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
		Dim sNativeInfo As String = String.Empty
		Dim nMode As ZenveLor.enuPCDDrawMode
		
		Dim fYH As Single
		Dim fYL As Single
		Dim fY As Single
		Dim fXH As Single
		Dim fXL As Single
		Dim fX As Single
		Dim nStyle As ZenveLor.enuLineStyle
		
		Try
			' Without data there are no records or scale to map coordinates onto.
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
			If moDP.NumRec = 0 Then Exit Sub
			
			' Saved before anything else so MouseUp and CalculateLines see the rectangle even when
			' drawing stops early below.
			mfOri_X = fOri_X
			mfOri_Y = fOri_Y
			mfWidth = fWidth
			mfHeight = fHeight
			
			' Handles are drawn before the coincident-point check, so a selected but collapsed
			' figure still shows its handles.
			If mbSelected Then DrawSelection()
			
			' Coincident points give a zero-length base or median, so nothing is drawn; before
			' editing only point 1 against the midpoint can collapse.
			If mbEditing Then
				If (mfX1 = mfX2 And mfY1 = mfY2) Or (mfX2 = mfX3 And mfY2 = mfY3) Or (mfX1 = mfX3 And mfY1 = mfY3) Then Exit Sub
			Else
				If (mfX1 = mfMidX And mfY1 = mfMidY) Then Exit Sub
			End If
			
			' Only the draw mode is saved and restored here; style, width and color come from the
			' settings each time.
			nMode = moPCD.DrawMode
			nStyle = moSettings.nStyle
			moPCD.DrawMode = CType(IIf(mbMouseIn, ZenveLor.enuPCDDrawMode.enuDrawXorPen, ZenveLor.enuPCDDrawMode.enuDrawCopyPen), ZenveLor.enuPCDDrawMode)
			moPCD.DrawScale = mlScale
			moPCD.ForeColor = moSettings.nColor
			moPCD.LineStyle = nStyle
			moPCD.LineWidth = moSettings.nWidth
			
			' Must run before the lines are drawn, and its edge values are copied into fields for
			' DoSelection.
			CalculateLines(fYH, fYL, fY, fXH, fXL, fX, nStartRec, nEndRec)
			mfYH = fYH
			mfYL = fYL
			
			' The median line runs from point 1 to the middle of the two outer-line ends, then the
			' line through point 2, the line through point 3, and the base from 3 to 2.
			moPCD.Line(0, mfX1, mfY1, fX, fY, moSettings.nColor)
			moPCD.Line(0, mfX2, mfY2, fXH, fYH, moSettings.nColor)
			moPCD.Line(0, mfX3, mfY3, fXL, fYL, moSettings.nColor)
			moPCD.Line(0, mfX3, mfY3, mfX2, mfY2, moSettings.nColor)
			
			' Scale is set back to 0, the device-pixel mode DrawSelection also uses.
			moPCD.DrawScale = 0
			moPCD.DrawMode = nMode
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	''' <summary>
	''' Maps a property id to a value: style, width and color come from settings, dates are worked
	''' out from the stored x values, and prices are the live y fields.
	''' </summary>
	Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
		Dim sNativeInfo As String = String.Empty
		
		Try
			Select Case nPropId
				
				Case ZenveLor.enuPitchforkProp.enuLinePropLinetyle
					GetProperties = moSettings.nStyle
					
				Case ZenveLor.enuPitchforkProp.enuLinePropLineWidth
					GetProperties = moSettings.nWidth
					
				Case ZenveLor.enuPitchforkProp.enuLinePropLineColor
					GetProperties = moSettings.nColor
					
				Case ZenveLor.enuPitchforkProp.enuLinePropDate1
					
					' If moDP is not assigned, we're loading the study for the property browser
					If Not moDP Is Nothing Then
						GetProperties = modGraphMain.ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					Else
						GetProperties = Now()
					End If
					
				Case ZenveLor.enuPitchforkProp.enuLinePropDate2
					
					' If moDP is not assigned, we're loading the study for the property browser
					If Not moDP Is Nothing Then
						GetProperties = modGraphMain.ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					Else
						GetProperties = Now()
					End If
					
				Case ZenveLor.enuPitchforkProp.enuLinePropDate3
					
					' If moDP is not assigned, we're loading the study for the property browser
					If Not moDP Is Nothing Then
						GetProperties = modGraphMain.ConvertTBOToDate(mfX3, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					Else
						GetProperties = Now()
					End If
					
				Case ZenveLor.enuPitchforkProp.enuLinePropPrice1
					GetProperties = mfY1
					
				Case ZenveLor.enuPitchforkProp.enuLinePropPrice2
					GetProperties = mfY2
					
				Case ZenveLor.enuPitchforkProp.enuLinePropPrice3
					GetProperties = mfY3
					
				Case ZenveLor.enuPitchforkProp.enuLinePropTag
					GetProperties = moSettings.lTag
					
					'Common GraphBase2 Settings
				Case ZenveLor.enuGraphProp.enuGraphType
					GetProperties = moSettings.GraphType
					
				Case ZenveLor.enuGraphProp.enuGraphPropChartZone
					GetProperties = moSettings.nChartZone
					
				Case ZenveLor.enuGraphProp.enuGraphPropDataPeriod
					GetProperties = moSettings.nPeriod
					
				Case ZenveLor.enuGraphProp.enuGraphPropDataCompression
					GetProperties = moSettings.nCompression
					
				Case ZenveLor.enuGraphProp.enuGraphTPExchange
					GetProperties = moSettings.sTPExchange
					
				Case ZenveLor.enuGraphProp.enuGraphPropShowAcrossAllTimeframes
					GetProperties = moSettings.bShowAcrossTimeframes
					
				' Ids this figure does not know return 0 instead of raising.
				Case Else
					GetProperties = 0
					
			End Select
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Returns Nothing for an empty figure; otherwise writes the current points into the settings
	''' and serialises them.
	''' </summary>
	Public Overrides Function GetSettings() As Byte()
		Dim sNativeInfo As String = String.Empty
		
		Try
			If IsEmpty Then
				GetSettings = Nothing
				Exit Function
			End If
			
			'Only set settings if the data is the same period/compression
			If Not moDP Is Nothing Then
				' Dates are refreshed only when the attached data has the stored period and
				' compression, so the dates stay in the timeframe they were recorded in.
				If Not (moDP.Periodicity <> moSettings.nPeriod Or moDP.Compression <> moSettings.nCompression) Then
					moSettings.dCenterX = modGraphMain.ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					moSettings.dHighX = modGraphMain.ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
					moSettings.dLowX = modGraphMain.ConvertTBOToDate(mfX3, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
				End If
				
				' Prices do not depend on the timeframe, so they are stored whenever data is
				' attached.
				moSettings.fCenterY = mfY1
				moSettings.fHighY = mfY2
				moSettings.fLowY = mfY3
			End If
			
			' Lets SetSettings and Initialize tell a placed figure from one still waiting for its
			' first click.
			moSettings.nRealLine = mbRealLine
			
			GetSettings = moSettings.WriteToBinary()
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	Public Overrides Function GetTag() As Object
		Dim sNativeInfo As String = String.Empty
		Try
			GetTag = moSettings.lTag
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Attaches the picture and data source, then either prepares a new figure from defaults or
	''' restores the stored points as x values in the attached data.
	''' </summary>
	Public Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture, ByVal oGraphManager As ZenveLor.IOTGraphManager, ByVal oDP As ZenveLor.COTDPBase)
		Dim sNativeInfo As String = String.Empty
		Dim vDefaults As Object
		Try
			moDP = oDP
			moPCD = oPicture
			
			' Without data, settings stay untouched and Draw and the mouse handlers stay inactive.
			If moDP Is Nothing Then Exit Sub
			' A figure not yet placed takes default style settings, or the alert palette color
			' when the picture has no defaults for this graph type.
			If Not mbRealLine Then
				If moPCD.GetDefaultSettings(moSettings.GraphType, vDefaults) Then
					SetDefaultSettings(vDefaults)
				Else
					moSettings.nColor = moPCD.Palette(ZenveLor.enuPCDPalette.enuPalGraphAlert)
				End If
				
				' A new figure records the current timeframe and exchange; GetSettings and
				' IsOutdated compare against these later.
				moSettings.nPeriod = moDP.Periodicity
				moSettings.nCompression = moDP.Compression
				moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
			Else
				' All three stored dates must be set before the points are restored; otherwise the
				' figure goes back to waiting for its first click.
				If (moSettings.dCenterX <> Date.FromOADate(0)) And (moSettings.dHighX <> Date.FromOADate(0)) And (moSettings.dLowX <> Date.FromOADate(0)) Then
					mfX1 = CSng(modGraphMain.ConvertDateToTBO(moSettings.dCenterX, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					mfX2 = CSng(modGraphMain.ConvertDateToTBO(moSettings.dHighX, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					mfX3 = CSng(modGraphMain.ConvertDateToTBO(moSettings.dLowX, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					
					mfY1 = moSettings.fCenterY
					mfY2 = moSettings.fHighY
					mfY3 = moSettings.fLowY
					
					' Restored points are three independent points, so the midpoint is derived
					' from them from now on.
					mbEditing = True
				Else
					mbRealLine = False
				End If
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	''' <summary>
	''' Starts a press: it hit-tests, and for the left button it snapshots the points, records what
	''' was grabbed, and on the very first press anchors point 1. Returns True, and sets Selected,
	''' when the press hit the figure.
	''' </summary>
	Public Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		
		Try
			mfOri_X = fOri_X
			mfOri_Y = fOri_Y
			mfWidth = fWidth
			mfHeight = fHeight
			
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			
			' A press while a drag is still open first finishes that drag through MouseUp.
			If mbMouseIn Then
				MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
				mbMouseIn = False
			End If
			
			Dim selResult As enuSelect
			selResult = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
			' Only the left button starts a drag; other buttons still hit-test and change
			' selection.
			If (nButton And ZenveLor.enuMouseButtons.enuLeftButton) <> 0 Then
				mfX1Orig = mfX1
				mfX2Orig = mfX2
				mfY1Orig = mfY1
				mfY2Orig = mfY2
				mfX3Orig = mfX3
				mfY3Orig = mfY3
				
				mnSelect = selResult
				
				' A drag is active only when something was hit, and MouseMove ignores moves
				' otherwise.
				mbMouseIn = (Not mnSelect = enuSelect.enuSelectNone)
				
				mfX = moPCD.XDevToUser(fX, mlScale)
				mfY = moPCD.YDevToUser(fY, mlScale)
				
				' The first press puts point 1 and the midpoint at the click, and DoSelection has
				' already returned PointMid, so dragging pulls the midpoint out from point 1.
				If Not mbRealLine Then
					mbRealLine = True
					mfX1 = mfX
					mfMidX = mfX
					mfMidY = mfY
					mfY1 = mfY
				End If
				
				' Before editing, the midpoint jumps to every press, so each new drag starts from
				' the click.
				If Not mbEditing Then
					mfMidX = mfX
					mfMidY = mfY
				End If
			End If
			
			' Selected runs DrawSelection only when the selection state actually changes.
			MouseDown = (Not selResult = enuSelect.enuSelectNone)
			Selected = Not selResult = enuSelect.enuSelectNone
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Moves the grabbed part to the pointer while a drag is active and returns True in that case.
	''' Single points can snap to price when the picture's price magnet is on; the midpoint and
	''' whole-figure moves never snap.
	''' </summary>
	Public Overrides Function MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		
		Dim fNewX As Single
		Dim fNewY As Single
		
		Try
			If Not mbMouseIn Then Exit Function
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			
			MouseMove = True
			
			Dim bSnap As Boolean = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2 Or mnSelect = enuSelect.enuSelectPoint3)
			
			moPCD.PointDevToUser(fX, fY, fNewX, fNewY, bSnap, mlScale)
			
			Select Case mnSelect
				
				Case enuSelect.enuSelectPoint1
					mfX1 = fNewX
					mfY1 = fNewY
					
				Case enuSelect.enuSelectPoint2
					mfX2 = fNewX
					mfY2 = fNewY
					
				Case enuSelect.enuSelectPoint3
					mfX3 = fNewX
					mfY3 = fNewY
					
				Case enuSelect.enuSelectPointMid
					mfMidX = fNewX
					mfMidY = fNewY
					
				' Example: the last x is 10 and the pointer is now at 13, so all three x values
				' move by 3; the midpoint is not moved here but is derived again in
				' CalculateLines.
				Case enuSelect.enuSelectAll
					mfX1 = mfX1 + (fNewX - mfX)
					mfY1 = mfY1 + (fNewY - mfY)
					mfX2 = mfX2 + (fNewX - mfX)
					mfY2 = mfY2 + (fNewY - mfY)
					mfX3 = mfX3 + (fNewX - mfX)
					mfY3 = mfY3 + (fNewY - mfY)
					
			End Select
			
			' Saved after the move so the next whole-figure step uses only the new change.
			mfX = fNewX
			mfY = fNewY
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Ends a drag: it redraws, rounds the x of points 1 and 2, redraws again, switches to editing,
	''' and reports a change to the picture when any point moved.
	''' </summary>
	Public Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		
		Try
			If Not mbMouseIn Then Exit Function
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			
			' This first Draw runs while mbMouseIn is still True and so uses the XOR pen; the
			' second runs after it is cleared and uses the copy pen. The 0, 0 record range is
			' passed because these redraws take the stored rectangle.
			Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
			
			mbMouseIn = False
			
			' Math.Round rounds halves to even, so 12.6 becomes 13 and 12.5 becomes 12; point 3's
			' x is not rounded here.
			mfX1 = CSng(Math.Round(CDbl(mfX1)))
			mfX2 = CSng(Math.Round(CDbl(mfX2)))
			
			Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
			
			mnSelect = enuSelect.enuSelectNone
			' From here on the midpoint is derived from points 2 and 3 instead of driving them.
			mbEditing = True
			
			' Compared with the MouseDown snapshot, so a press with no movement raises no change.
			If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Or mfX3Orig <> mfX3 Or mfY3Orig <> mfY3 Then moPCD.GraphChange(Me)
			
			MouseUp = True
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	Public Overrides ReadOnly Property Name() As String
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				Name = "CDrawPitchfork: " & CStr(If(moDP Is Nothing, "", moDP.Symbol))
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Setting a new value runs DrawSelection; setting the same value draws nothing.
	''' </summary>
	Public Overrides Property Selected() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				' mbSelected drives handle drawing and IsEmpty.
				Selected = mbSelected
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			Dim bRedraw As Boolean
			
			bRedraw = Not (mbSelected = Value)
			
			mbSelected = Value
			If bRedraw Then DrawSelection()
		End Set
	End Property
	
	''' <summary>
	''' Writes a property by id, converting Value to the field's type; a value that cannot be
	''' converted raises. Only the across-timeframes flag tells the picture that the graph changed.
	''' </summary>
	Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
		Dim sNativeInfo As String = String.Empty
		
		Dim bChanged As Boolean
		
		Try
			Select Case nPropId
				
				Case ZenveLor.enuPitchforkProp.enuLinePropLinetyle
					moSettings.nStyle = CType(CInt(Value), ZenveLor.enuLineStyle)
					
				Case ZenveLor.enuPitchforkProp.enuLinePropLineWidth
					moSettings.nWidth = CShort(Value)
					
				Case ZenveLor.enuPitchforkProp.enuLinePropLineColor
					moSettings.nColor = CInt(Value)
					
				Case ZenveLor.enuPitchforkProp.enuLinePropDate1
					' Date ids need data to convert a date into an x value and are ignored without
					' it.
					If Not moDP Is Nothing Then
						mfX1 = CSng(modGraphMain.ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					End If
					
				Case ZenveLor.enuPitchforkProp.enuLinePropDate2
					If Not moDP Is Nothing Then
						mfX2 = CSng(modGraphMain.ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					End If
					
				Case ZenveLor.enuPitchforkProp.enuLinePropDate3
					If Not moDP Is Nothing Then
						mfX3 = CSng(modGraphMain.ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					End If
					
				Case ZenveLor.enuPitchforkProp.enuLinePropPrice1
					mfY1 = CSng(Value)
					
				Case ZenveLor.enuPitchforkProp.enuLinePropPrice2
					mfY2 = CSng(Value)
					
				Case ZenveLor.enuPitchforkProp.enuLinePropPrice3
					mfY3 = CSng(Value)
					
				Case ZenveLor.enuPitchforkProp.enuLinePropTag
					moSettings.lTag = CInt(Value)
					
					'Common GraphBase2 Settings
				Case ZenveLor.enuGraphProp.enuGraphType
					moSettings.GraphType = CType(CInt(Value), ZenveLor.enuGraphType)
					
				Case ZenveLor.enuGraphProp.enuGraphPropChartZone
					moSettings.nChartZone = CType(CInt(Value), ZenveLor.enuPCDChartZone)
					
				Case ZenveLor.enuGraphProp.enuGraphPropDataPeriod
					moSettings.nPeriod = CType(CInt(Value), ZenveLor.enuPeriodicity)
					
				Case ZenveLor.enuGraphProp.enuGraphPropDataCompression
					moSettings.nCompression = CShort(Value)
					
				Case ZenveLor.enuGraphProp.enuGraphTPExchange
					moSettings.sTPExchange = CStr(Value)
					
				Case ZenveLor.enuGraphProp.enuGraphPropShowAcrossAllTimeframes
					moSettings.bShowAcrossTimeframes = CBool(Value)
					bChanged = True
					
			End Select
			
			' Changing the across-timeframes flag changes how every date maps to an x value, so
			' the picture is told.
			If bChanged And Not moPCD Is Nothing Then moPCD.GraphChange(Me)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	''' <summary>
	''' Loads the blob and restores the placed state; points are restored only when data is already
	''' attached, and otherwise Initialize restores them later.
	''' </summary>
	Public Overrides Sub SetSettings(ByVal oValue() As Byte)
		Dim sNativeInfo As String = String.Empty
		Try
			moSettings.LoadFromBinary(oValue)
			
			' No mbEditing change here; Initialize sets it when it restores points.
			mbRealLine = moSettings.nRealLine
			
			If mbRealLine And Not moDP Is Nothing Then
				If (moSettings.dCenterX <> Date.FromOADate(0)) And (moSettings.dHighX <> Date.FromOADate(0)) And (moSettings.dLowX <> Date.FromOADate(0)) Then
					mfX1 = CSng(modGraphMain.ConvertDateToTBO(moSettings.dCenterX, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					mfX2 = CSng(modGraphMain.ConvertDateToTBO(moSettings.dHighX, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					mfX3 = CSng(modGraphMain.ConvertDateToTBO(moSettings.dLowX, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression))
					
					mfY1 = moSettings.fCenterY
					mfY2 = moSettings.fHighY
					mfY3 = moSettings.fLowY
				End If
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	Public Overrides Sub SetTag(ByVal oValue As Object)
		Dim sNativeInfo As String = String.Empty
		Try
			moSettings.lTag = CInt(oValue)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	Public Overrides ReadOnly Property Type() As ZenveLor.enuGraphType
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				Type = ZenveLor.enuGraphType.enuGraphTypePitchFork
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Returns True when the position hits a line. Point boxes are skipped, and an unplaced figure
	''' always counts as hit.
	''' </summary>
	Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		
		Try
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			
			Delete = Not (DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) = enuSelect.enuSelectNone)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Shows the trend-line settings dialog modally for this figure and returns whether it reported
	''' a change, disposing the form afterwards.
	''' </summary>
	Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oForm As frmTrendLineSet
			
			oForm = New frmTrendLineSet
			oForm.Initialize(Me, moPCD)
			oForm.Text = ZenveLor.modLocalize.TL("Andrew's Pitchfork Study Settings")
			oForm.ShowDialog()
			DoSettings = oForm.SettingsChanged
			oForm.Dispose()
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' True only when data is attached, the figure is not selected, and an x value is out of range
	''' or two points coincide; GetSettings saves nothing for such a figure.
	''' </summary>
	Public Overrides ReadOnly Property IsEmpty() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				IsEmpty = Not moDP Is Nothing And Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or mfX3 < 0 Or (mfX1 = mfX2 And mfY1 = mfY2) Or (mfX2 = mfX3 And mfY2 = mfY3) Or (mfX1 = mfX3 And mfY1 = mfY3))
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Decides whether the stored figure still belongs within the date window and the rectangle
	''' given by the two points. When only the base crosses the rectangle, the stored base ends are
	''' clipped to the crossing points. Returns True when any date is outside the window, the
	''' compression is not positive, or the base misses the rectangle in the stored timeframe.
	''' </summary>
	Public Overrides Function IsOutdated(ByVal oDP As ZenveLor.COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		
		Dim bP1InWindow As Boolean
		Dim bP2InWindow As Boolean
		Dim bP3InWindow As Boolean
		Dim dTemp As Date
		Dim tpRectMin As ZenveLor.TypePoint
		Dim tpRectMax As ZenveLor.TypePoint
		Dim tpPointCenter As ZenveLor.TypePoint
		Dim tpPointHigh As ZenveLor.TypePoint
		Dim tpPointLow As ZenveLor.TypePoint
		Dim tp1Out As ZenveLor.TypePoint
		Dim tp2Out As ZenveLor.TypePoint
		
		Try
			' The window is swapped when given backwards, so a later dMinX and earlier dMaxX check
			' the same range.
			If dMinX > dMaxX Then
				dTemp = dMinX
				dMinX = dMaxX
				dMaxX = dTemp
			End If
			
			tpRectMin.dX = CDbl(Math.Min(fX1, fX2))
			tpRectMin.dY = CDbl(Math.Min(fY1, fY2))
			tpRectMax.dX = CDbl(Math.Max(fX1, fX2))
			tpRectMax.dY = CDbl(Math.Max(fY1, fY2))
			
			With moSettings
				
				If .dCenterX < dMinX Or .dCenterX > dMaxX Or .dHighX < dMinX Or .dHighX > dMaxX Or .dLowX < dMinX Or .dLowX > dMaxX Then
					IsOutdated = True
					Exit Function
				End If
				
				If .nCompression <= 0 Then
					IsOutdated = True
					Exit Function
				End If
				
				' Across timeframes, dates map through the data's own period and compression;
				' otherwise through the ones stored with the figure.
				If .bShowAcrossTimeframes Then
					tpPointCenter.dX = oDP.ConvertDateToTBO(.dCenterX, oDP.Periodicity, oDP.Compression)
					tpPointCenter.dY = .fCenterY
					tpPointHigh.dX = oDP.ConvertDateToTBO(.dHighX, oDP.Periodicity, oDP.Compression)
					tpPointHigh.dY = .fHighY
					tpPointLow.dX = oDP.ConvertDateToTBO(.dLowX, oDP.Periodicity, oDP.Compression)
					tpPointLow.dY = .fLowY
				Else
					tpPointCenter.dX = oDP.ConvertDateToTBO(.dCenterX, .nPeriod, .nCompression)
					tpPointCenter.dY = .fCenterY
					tpPointHigh.dX = oDP.ConvertDateToTBO(.dHighX, .nPeriod, .nCompression)
					tpPointHigh.dY = .fHighY
					tpPointLow.dX = oDP.ConvertDateToTBO(.dLowX, .nPeriod, .nCompression)
					tpPointLow.dY = .fLowY
				End If
				
				' Any stored point inside the rectangle keeps the figure as it is, with no
				' clipping.
				bP1InWindow = VelnoMex.modGraphUtils.PointInRect(tpPointCenter, tpRectMin, tpRectMax, True)
				bP2InWindow = VelnoMex.modGraphUtils.PointInRect(tpPointHigh, tpRectMin, tpRectMax, True)
				bP3InWindow = VelnoMex.modGraphUtils.PointInRect(tpPointLow, tpRectMin, tpRectMax, True)
				If bP1InWindow Or bP2InWindow Or bP3InWindow Then
					IsOutdated = False
					Exit Function
				End If
			End With
			
			' A base that misses the rectangle is kept when the data is in another timeframe than
			' the stored one, and is outdated otherwise.
			If Not VelnoMex.modGraphUtils.IntersectLineRect(tpPointHigh, tpPointLow, tpRectMin, tpRectMax, tp1Out, tp2Out) Then
				If moSettings.nPeriod <> oDP.Periodicity Or moSettings.nCompression <> oDP.Compression Then
					IsOutdated = False
					Exit Function
				End If
				
				IsOutdated = True
				Exit Function
			End If
			
			' Stores the two crossing points from IntersectLineRect as the new high and low ends,
			' so saved settings hold the clipped base.
			With moSettings
				If .bShowAcrossTimeframes Then
					.dHighX = oDP.ConvertTBOToDate(CInt(tp1Out.dX), oDP.Periodicity, oDP.Compression)
					.dLowX = oDP.ConvertTBOToDate(CInt(tp2Out.dX), oDP.Periodicity, oDP.Compression)
				Else
					.dHighX = oDP.ConvertTBOToDate(CInt(tp1Out.dX), .nPeriod, .nCompression)
					.dLowX = oDP.ConvertTBOToDate(CInt(tp2Out.dX), .nPeriod, .nCompression)
				End If
				.fHighY = CSng(tp1Out.dY)
				.fLowY = CSng(tp2Out.dY)
			End With
			
			Return False
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' The settings object is created here, so every member can use moSettings before Initialize or
	''' SetSettings runs.
	''' </summary>
	Public Sub New()
		MyBase.New()
		moSettings = New CDrawSettingsPitchfork()
	End Sub

End Class
