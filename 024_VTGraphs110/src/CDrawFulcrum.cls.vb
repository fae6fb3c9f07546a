' Draws a sloped price line on a chart with two optional pairs of offset bands, the fulcrum
' cushion and the trading cushion, and lets the user place and reshape the line and the bands with
' the mouse. Each pair has one band above the line and one below. The geometry is kept in fields
' as user coordinates, a TBO value for X and a price for Y, for two end points and a mid handle.
' GetSettings and SetSettings move that geometry to and from a CDrawSettingsFulcrum as dates and
' prices. A drag runs MouseDown, which hit-tests with DoSelection and snapshots the current
' values, then MouseMove, which edits only the part that was hit, then MouseUp, which redraws,
' rounds the end X values and calls GraphChange when something moved. Band prices come from
' GetPriceFromOffset at the activation-date bar, CalculateOffset turns a dragged band position
' back into a cushion size, and Initialize must first supply the data provider and drawing surface
' that the drawing, hit-testing and conversion code dereference.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.CGDIPlus

''' <summary>
''' Registers the class for COM with fixed class and interface GUIDs, so COM clients that already
''' use this class depend on these two values staying the same.
''' </summary>
<ComClass("BC63A963-CFB2-406B-9422-600A157D3CEB", "42D3EE66-64F4-4D64-9F99-09DE8EAC9A4C")> _
Public Class CDrawFulcrum
	Inherits CGraphBase
	
	''' <summary>
	''' Smallest gap in bars kept between the mid handle and either end when the end TBO is set
	''' through SetProperties. For example, with X1 at 10 and the end moved to 20, a mid handle at
	''' 19 is pulled back to 18.
	''' </summary>
	Private Const MID_BUFFER As Integer = 2
	''' <summary>
	''' ATR period count used by GetPriceFromOffset whenever the stored period count is zero or
	''' negative.
	''' </summary>
	Private Const DEFAULT_ATR As Short = 14
	
	''' <summary>
	''' Result of a hit test: which band, handle or whole line the mouse is on. MouseMove branches
	''' on it, and enuSelectNone means nothing was hit.
	''' </summary>
	Private Enum enuSelect
		enuSelectNone = 0
		enuSelectTradingAbove
		enuSelectTradingBelow
		enuSelectFulcrumAbove
		enuSelectFulcrumBelow
		enuSelectPoint1
		enuSelectPoint2
		enuSelectPointMid
		enuSelectAll
	End Enum
	
	''' <summary>
	''' Drawing surface set in Initialize. It converts between device and user coordinates, holds
	''' the pen state and receives GraphChange notifications.
	''' </summary>
	Private moPCD As IOTPicture
	
	''' <summary>
	''' False until the line has been placed, either by the first left click or by loaded settings
	''' that carry both end dates. While it is false, DoSelection reports a hit anywhere, so the
	''' first click places the line.
	''' </summary>
	Private mbRealLine As Boolean
	''' <summary>
	''' True from a MouseDown that hits the line until MouseUp. While it is set, drawing uses the
	''' XOR pen so that a second draw erases the first.
	''' </summary>
	Private mbMouseIn As Boolean
	''' <summary>
	''' Part chosen at MouseDown. MouseMove reads it to decide what to change, and MouseUp resets it
	''' to none.
	''' </summary>
	Private mnSelect As enuSelect
	Private mbSelected As Boolean
	
	''' <summary>
	''' Cushion sizes captured at MouseDown. MouseUp compares them with the current values to decide
	''' whether to report a change.
	''' </summary>
	Private mfTradingCushionOrig As Single
	Private mfFulcrumCushionOrig As Single
	''' <summary>
	''' Current end points and mid handle in user coordinates. X values are in TBO bar units and can
	''' be fractional during a drag, until MouseUp rounds the ends.
	''' </summary>
	Private mfX1 As Single
	Private mfX2 As Single
	Private mfY1 As Single
	Private mfY2 As Single
	Private mfXMid As Single
	Private mfYMid As Single
	''' <summary>
	''' Geometry snapshot taken at MouseDown for the change check in MouseUp. The mid values are
	''' captured but are not part of that comparison.
	''' </summary>
	Private mfX1Orig As Single
	Private mfX2Orig As Single
	Private mfY1Orig As Single
	Private mfY2Orig As Single
	Private mfXMidOrig As Single
	Private mfYMidOrig As Single
	''' <summary>
	''' Last mouse position in user coordinates. A whole-line drag moves the line by the difference
	''' between the new position and this one.
	''' </summary>
	Private mfX As Single
	Private mfY As Single
	''' <summary>
	''' Chart area from the last Draw or MouseDown, kept so MouseUp can redraw into the same area.
	''' </summary>
	Private mfOri_X As Single
	Private mfOri_Y As Single
	Private mfWidth As Single
	Private mfHeight As Single
	''' <summary>
	''' While set, selection marks are drawn on every Draw, the expired grey colour is not applied
	''' and DoSettings opens no dialog.
	''' </summary>
	Private mbEditingTradeParams As Boolean
	''' <summary>
	''' Stored as the inverse of the alert-enabled property. When set, Draw, MouseDown, MouseMove
	''' and MouseUp return at once.
	''' </summary>
	Private mbGraphDisabled As Boolean
	
	Private moSettings As CDrawSettingsFulcrum
	''' <summary>
	''' Cushion sizes, read in the units held in the two unit fields below: points, percent of the
	''' line price, or multiples of ATR.
	''' </summary>
	Private mfTradingCushion As Single
	Private mfFulcrumCushion As Single
	Private mnTradingCushionUnit As IOrder.enuOffsetUnit
	Private mnFulcrumCushionUnit As IOrder.enuOffsetUnit
	''' <summary>
	''' Decide whether each band pair is drawn and whether DoSelection hit-tests it.
	''' </summary>
	Private mbTradingCushionActive As Boolean
	Private mbFulcrumCushionActive As Boolean
	''' <summary>
	''' ATR period count passed to GetPriceFromOffset and CalculateOffset. Zero or less falls back
	''' to DEFAULT_ATR only inside GetPriceFromOffset.
	''' </summary>
	Private mnATRPeriods As Integer
	''' <summary>
	''' Bar whose record index is used for every band-offset calculation. When FindRecordByDate
	''' returns a negative index, the last bar from GetLastBarInfo is used instead.
	''' </summary>
	Private mdDateActivated As Date
	Private mdDateExpired As Date
	''' <summary>
	''' When set, lines are drawn grey unless trade parameters are being edited, and a whole-line
	''' drag also moves the end X.
	''' </summary>
	Private mbExpired As Boolean
	Private mnTradeCondition As IFulcrum.enuFulcrumTradeCondition
	
	
	''' <summary>
	''' Label built from the data provider's symbol, or from an empty symbol when no provider is
	''' set.
	''' </summary>
	Public Overrides ReadOnly Property Name() As String
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				Name = "CDrawFulcrum: " & If(moDP IsNot Nothing, moDP.Symbol, "")
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Maps a property id to a setting or field. Dates are converted from the stored TBO values,
	''' prices are returned as they are, and unknown ids give 0.
	''' </summary>
	Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
		Dim sNativeInfo As String = String.Empty
		Try
			Select Case nPropId
				Case enuFulcrumProp.enuLinePropTradingCushionWidth : GetProperties = moSettings.nTradingCushionWidth
				Case enuFulcrumProp.enuLinePropTradingCushionColor : GetProperties = moSettings.nTradingCushionColor
				Case enuFulcrumProp.enuLinePropTradingCushionStyle : GetProperties = moSettings.nTradingCushionStyle
				Case enuFulcrumProp.enuLinePropFulcrumCushionWidth : GetProperties = moSettings.nFulcrumCushionWidth
				Case enuFulcrumProp.enuLinePropFulcrumCushionColor : GetProperties = moSettings.nFulcrumCushionColor
				Case enuFulcrumProp.enuLinePropFulcrumCushionStyle : GetProperties = moSettings.nFulcrumCushionStyle
				Case enuFulcrumProp.enuLinePropFulcrumWidth : GetProperties = moSettings.nFulcrumWidth
				Case enuFulcrumProp.enuLinePropFulcrumColor : GetProperties = moSettings.nFulcrumColor
				Case enuFulcrumProp.enuLinePropFulcrumStyle : GetProperties = moSettings.nFulcrumStyle
				' With no data provider there is nothing to convert a TBO with, so the three date
				' properties return the current time instead.
				Case enuFulcrumProp.enuLinePropDate1 : If Not moDP Is Nothing Then GetProperties = ConvertTBOToDate(mfX1) Else GetProperties = Now
				Case enuFulcrumProp.enuLinePropDate2 : If Not moDP Is Nothing Then GetProperties = ConvertTBOToDate(mfX2) Else GetProperties = Now
				Case enuFulcrumProp.enuLinePropDateMid : If Not moDP Is Nothing Then GetProperties = ConvertTBOToDate(mfXMid) Else GetProperties = Now
				Case enuFulcrumProp.enuLinePropPrice1 : GetProperties = mfY1
				Case enuFulcrumProp.enuLinePropPrice2 : GetProperties = mfY2
				Case enuFulcrumProp.enuLinePropPriceMid : GetProperties = mfYMid
				Case enuFulcrumProp.enuLinePropTag : GetProperties = moSettings.lTag
				Case enuFulcrumProp.enuLinePropTradingCushionActive : GetProperties = mbTradingCushionActive
				Case enuFulcrumProp.enuLinePropFulcrumCushionActive : GetProperties = mbFulcrumCushionActive
				Case enuFulcrumProp.enuLinePropTradingCushion : GetProperties = mfTradingCushion
				Case enuFulcrumProp.enuLinePropFulcrumCushion : GetProperties = mfFulcrumCushion
				Case enuFulcrumProp.enuLinePropTradingCushionUnit : GetProperties = mnTradingCushionUnit
				Case enuFulcrumProp.enuLinePropFulcrumCushionUnit : GetProperties = mnFulcrumCushionUnit
				Case enuFulcrumProp.enuLinePropATRPeriods : GetProperties = mnATRPeriods
				Case enuFulcrumProp.enuLinePropDateActivated : GetProperties = mdDateActivated
				Case enuFulcrumProp.enuLinePropDateExpired : GetProperties = mdDateExpired
				Case enuFulcrumProp.enuLinePropExpired : GetProperties = mbExpired
				Case enuFulcrumProp.enuLinePropEditingTradingParams : GetProperties = mbEditingTradeParams
				Case enuFulcrumProp.enuLinePropTradeCondition : GetProperties = mnTradeCondition
				' Returns the raw end X in TBO units, unlike the Date2 property, which converts
				' that same value to a date.
				Case enuFulcrumProp.enuLinePropEndTBO : GetProperties = mfX2
				Case enuGraphProp.enuGraphType : GetProperties = moSettings.GraphType
				Case enuGraphProp.enuGraphPropChartZone : GetProperties = moSettings.nChartZone
				Case enuGraphProp.enuGraphPropDataPeriod : GetProperties = moSettings.nPeriod
				Case enuGraphProp.enuGraphPropDataCompression : GetProperties = moSettings.nCompression
				Case enuGraphProp.enuGraphTPExchange : GetProperties = moSettings.sTPExchange
				' Always reports the graph as not active, whatever its state.
				Case enuGraphProp.enuGraphActive : GetProperties = False
				' Reported as the inverse of the disabled flag, which SetProperties writes as the
				' inverse of the value it is given.
				Case enuTrendlineProp.enuLinePropAlertEnabled : GetProperties = Not mbGraphDisabled
				Case Else : GetProperties = 0
			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Writes one property. With Option Strict Off, each Object value is converted to the target
	''' type on assignment, so a value of the wrong type throws inside the Try. Dates are stored
	''' only when a data provider exists to convert them to TBO.
	''' </summary>
	Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
		Dim sNativeInfo As String = String.Empty
		Dim bDraw As Boolean
		Try
			Dim fNewY2 As Single
			
			Select Case nPropID
				Case enuFulcrumProp.enuLinePropTradingCushionWidth : moSettings.nTradingCushionWidth = Value
				Case enuFulcrumProp.enuLinePropTradingCushionColor : moSettings.nTradingCushionColor = Value
				Case enuFulcrumProp.enuLinePropTradingCushionStyle : moSettings.nTradingCushionStyle = Value
				Case enuFulcrumProp.enuLinePropFulcrumCushionWidth : moSettings.nFulcrumCushionWidth = Value
				Case enuFulcrumProp.enuLinePropFulcrumCushionColor : moSettings.nFulcrumCushionColor = Value
				Case enuFulcrumProp.enuLinePropFulcrumCushionStyle : moSettings.nFulcrumCushionStyle = Value
				Case enuFulcrumProp.enuLinePropFulcrumWidth : moSettings.nFulcrumWidth = Value
				Case enuFulcrumProp.enuLinePropFulcrumColor : moSettings.nFulcrumColor = Value
				Case enuFulcrumProp.enuLinePropFulcrumStyle : moSettings.nFulcrumStyle = Value
				Case enuFulcrumProp.enuLinePropDate1 : If Not moDP Is Nothing Then mfX1 = ConvertDateToTBO(Value)
				Case enuFulcrumProp.enuLinePropDate2 : If Not moDP Is Nothing Then mfX2 = ConvertDateToTBO(Value)
				Case enuFulcrumProp.enuLinePropDateMid : If Not moDP Is Nothing Then mfXMid = ConvertDateToTBO(Value)
				Case enuFulcrumProp.enuLinePropPrice1 : mfY1 = Value
				Case enuFulcrumProp.enuLinePropPrice2 : mfY2 = Value
				Case enuFulcrumProp.enuLinePropPriceMid : mfYMid = Value
				Case enuFulcrumProp.enuLinePropTag : moSettings.lTag = Value
				Case enuFulcrumProp.enuLinePropTradingCushionActive : mbTradingCushionActive = Value
				Case enuFulcrumProp.enuLinePropFulcrumCushionActive : mbFulcrumCushionActive = Value
				Case enuFulcrumProp.enuLinePropTradingCushion : mfTradingCushion = Value
				Case enuFulcrumProp.enuLinePropFulcrumCushion : mfFulcrumCushion = Value
				Case enuFulcrumProp.enuLinePropTradingCushionUnit : mnTradingCushionUnit = Value
				Case enuFulcrumProp.enuLinePropFulcrumCushionUnit : mnFulcrumCushionUnit = Value
				Case enuFulcrumProp.enuLinePropATRPeriods : mnATRPeriods = Value
				Case enuFulcrumProp.enuLinePropDateActivated : mdDateActivated = Value
				Case enuFulcrumProp.enuLinePropDateExpired : mdDateExpired = Value
				Case enuFulcrumProp.enuLinePropExpired : mbExpired = Value
				Case enuFulcrumProp.enuLinePropEditingTradingParams : mbEditingTradeParams = Value
				Case enuFulcrumProp.enuLinePropTradeCondition : mnTradeCondition = Value
					
				' The value is the new end X as a TBO, held in a variable named fNewY2. Y2 is
				' first extrapolated along the current line so that the slope is kept. For
				' example, with (0, 100) and (10, 110), a new end at 20 gives a Y2 of 120. X2 must
				' be assigned after that call, because the call still needs the old X2.
				Case enuFulcrumProp.enuLinePropEndTBO
					fNewY2 = Value
					mfY2 = CalculateY(mfX1, mfX2, fNewY2, mfY1, mfY2)
					mfX2 = fNewY2
					
					' Keeps the mid handle at least MID_BUFFER bars inside both ends and moves its
					' price onto the line. Continuing the example, a mid at 19 with the end at 20
					' becomes 18 at price 118, and a mid at 6 with X1 at 5 becomes 7. Only one
					' side is corrected, and the end side is checked first.
					If mfX2 - MID_BUFFER < mfXMid Then
						mfXMid = mfX2 - MID_BUFFER
						mfYMid = CalculateY(mfX1, mfX2, mfXMid, mfY1, mfY2)
					ElseIf mfX1 + MID_BUFFER > mfXMid Then 
						mfXMid = mfX1 + MID_BUFFER
						mfYMid = CalculateY(mfX1, mfX2, mfXMid, mfY1, mfY2)
					End If
					
				Case enuGraphProp.enuGraphPropChartZone : moSettings.nChartZone = Value
				Case enuGraphProp.enuGraphPropDataPeriod : moSettings.nPeriod = Value
				Case enuGraphProp.enuGraphPropDataCompression : moSettings.nCompression = Value
				Case enuGraphProp.enuGraphTPExchange : moSettings.sTPExchange = Value
				Case enuTrendlineProp.enuLinePropAlertEnabled : mbGraphDisabled = Not CBool(Value)
			End Select
			
			If bDraw And Not moPCD Is Nothing Then
				moPCD.GraphChange(Me)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	
	Public Overrides Function GetTag() As Object
		Dim sNativeInfo As String = String.Empty
		Try
			GetTag = moSettings.lTag
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	Public Overrides Sub SetTag(ByVal Value As Object)
		Dim sNativeInfo As String = String.Empty
		Try
			moSettings.lTag = Value
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	Public Overrides ReadOnly Property [Type]() As enuGraphType
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				[Type] = moSettings.GraphType
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	''' <summary>
	''' The setter calls DrawSelection only when the value actually changes, so setting the same
	''' value again draws nothing.
	''' </summary>
	Public Overrides Property Selected() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				Selected = mbSelected
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			Dim bDraw As Boolean
			
			bDraw = mbSelected <> Value
			mbSelected = Value
			If bDraw Then
				DrawSelection()
			End If
		End Set
	End Property
	
	
	''' <summary>
	''' Returns Nothing for an empty line. Otherwise it copies the live geometry into the settings
	''' as dates and prices and serialises them. With no data provider, the dates and prices last
	''' loaded are written unchanged.
	''' </summary>
	Public Overrides Function GetSettings() As Byte()
		Dim sNativeInfo As String = String.Empty
		Try
			If IsEmpty Then
				GetSettings = Nothing
			Else
				If Not moDP Is Nothing Then
					moSettings.dX1 = ConvertTBOToDate(mfX1)
					moSettings.dX2 = ConvertTBOToDate(mfX2)
					moSettings.fY1 = mfY1
					moSettings.fY2 = mfY2
					moSettings.dDateMid = ConvertTBOToDate(mfXMid)
					moSettings.fPriceMid = mfYMid
				End If
				
				' CByte(True) gives 255 and CByte(False) gives 0. SetSettings treats any nonzero
				' value as placed.
				moSettings.nRealLine = CByte(mbRealLine)
				GetSettings = moSettings.WriteToBinary
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Loads the serialised settings and sets the placed flag. The TBO geometry is rebuilt only
	''' when the line is placed, a data provider exists and both end dates are set; otherwise the
	''' fields keep their values, and Initialize repeats the conversion later.
	''' </summary>
	Public Overrides Sub SetSettings(ByVal Value() As Byte)
		Dim sNativeInfo As String = String.Empty
		Try
			moSettings.LoadFromBinary(Value)
			
			mbRealLine = (moSettings.nRealLine <> 0)
			
			' Date.FromOADate(0) is the value of an end date that was never set. Both end dates
			' must differ from it before the stored points are used.
			If mbRealLine And Not moDP Is Nothing And moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
				mfX1 = ConvertDateToTBO(moSettings.dX1)
				mfX2 = ConvertDateToTBO(moSettings.dX2)
				mfY1 = moSettings.fY1
				mfY2 = moSettings.fY2
				mfXMid = ConvertDateToTBO(moSettings.dDateMid)
				mfYMid = moSettings.fPriceMid
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	''' <summary>
	''' True only when a data provider exists, the line is not selected, and either end X is zero or
	''' negative or both end points coincide. With no provider it is False, so GetSettings still
	''' serialises.
	''' </summary>
	Public Overrides ReadOnly Property IsEmpty() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				IsEmpty = Not moDP Is Nothing And (Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2)))
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Stores the picture and data provider, then does nothing more without a provider. An unplaced
	''' line takes style defaults and the provider's period, compression and exchange. A placed line
	''' has its stored dates converted to TBO.
	''' </summary>
	Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
		Dim sNativeInfo As String = String.Empty
		Dim vTemp As Object
		Try
			moDP = oDP
			moPCD = oPicture
			
			If moDP Is Nothing Then Exit Sub
			
			If Not mbRealLine Then
				' GetDefaultSettings fills vTemp with a settings blob when defaults exist. Only
				' the style fields of that blob are applied; otherwise just the line colour comes
				' from the palette.
				If moPCD.GetDefaultSettings(moSettings.GraphType, vTemp) Then
					SetDefaultSettings(vTemp)
				Else
					moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
				End If
				moSettings.nPeriod = moDP.Periodicity
				moSettings.nCompression = moDP.Compression
				moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
				moSettings.bEnabled = True
			Else
				' A placed line whose saved end dates are unset goes back to unplaced, so the next
				' left click places it again.
				If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
					mfX1 = ConvertDateToTBO(moSettings.dX1)
					mfX2 = ConvertDateToTBO(moSettings.dX2)
					mfY1 = moSettings.fY1
					mfY2 = moSettings.fY2
					mfXMid = ConvertDateToTBO(moSettings.dDateMid)
					mfYMid = moSettings.fPriceMid
				Else
					mbRealLine = False
				End If
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	''' <summary>
	''' Hit-tests without the small handle boxes, so only the centre line and the active band lines
	''' count. While the line is unplaced, DoSelection reports a hit, so this returns True.
	''' </summary>
	Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			
			Delete = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Records the chart area, draws the selection marks when needed, then draws the centre line
	''' and the active band pairs with the pen state taken from the settings. The previous draw mode
	''' is restored at the end.
	''' </summary>
	Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
		Dim sNativeInfo As String = String.Empty
		Dim dLastDate As Date
		Dim dLastClose As Double
		Dim nY1Low As Single
		Dim nY1High As Single
		Dim nY2Low As Single
		Dim nY2High As Single
		Dim nTrdLowPrice As Single
		Dim nTrdHighPrice As Single
		Dim nTrdLowPriceEnd As Single
		Dim nTrdHighPriceEnd As Single
		Dim nIndex As Integer
		Dim nLastRec As Integer
		Try
			Dim lDrawMode As enuPCDDrawMode
			
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
			If mbGraphDisabled Then Exit Sub
			
			mfOri_X = fOri_X
			mfOri_Y = fOri_Y
			mfWidth = fWidth
			mfHeight = fHeight
			
			' The marks are drawn before the zero-length check below, so a selected degenerate
			' line still shows its handles.
			If mbSelected Or mbEditingTradeParams Then
				DrawSelection()
			End If
			
			' A line with both end points equal is not drawn. Draw returns before the draw mode is
			' changed, so nothing needs restoring.
			If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub
			
			' nLastRec is the fallback bar for the band offsets when the activation date has no
			' record.
			GetLastBarInfo(moDP, nLastRec, dLastDate, dLastClose)
			
			lDrawMode = moPCD.DrawMode
			' While dragging, the XOR pen makes a second identical Draw erase the first. MouseUp
			' relies on this to clear the drag image.
			moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
			moPCD.DrawScale = mlScale
			moPCD.LineStyle = moSettings.lLineStyle
			moPCD.LineWidth = moSettings.lLineWidth
			
			' Band offsets are measured at the bar of the activation date, or at the end bar when
			' that date is not found. An ATR or points offset is the same at both ends, so those
			' bands run parallel to the line; a percent offset is taken of each end's price.
			' Example: Y1 100 and Y2 110 with 2 points give bands from 102 to 112 and from 98 to 108.
			nIndex = moDP.FindRecordByDate(mdDateActivated)
			If nIndex < 0 Then
				nIndex = nLastRec
			End If
			
			' The Low values here are the line price plus the fulcrum cushion and the High values
			' the line price minus it, because the above and below directions add and subtract the
			' offset.
			nY1Low = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnFulcrumCushionUnit, mfY1, False)
			nY2Low = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnFulcrumCushionUnit, mfY2, False)
			nY1High = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnFulcrumCushionUnit, mfY1, False)
			nY2High = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnFulcrumCushionUnit, mfY2, False)
			
			' The trading band prices follow the same pattern with the trading cushion and its
			' unit.
			nTrdLowPrice = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnTradingCushionUnit, mfY1, False)
			nTrdLowPriceEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnTradingCushionUnit, mfY2, False)
			nTrdHighPrice = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnTradingCushionUnit, mfY1, False)
			nTrdHighPriceEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnTradingCushionUnit, mfY2, False)
			
			' Every line is drawn from X1 to X2, because X2 is passed both as the end and as the
			' TBO where the line stops.
			DrawFulcrumLine(mfX1, mfY1, mfX2, mfY2, mfX2, moSettings.nFulcrumStyle, moSettings.nFulcrumColor, moSettings.nFulcrumWidth)
			
			'fulcrum cushion lines
			If mbFulcrumCushionActive Then
				DrawFulcrumLine(mfX1, nY1Low, mfX2, nY2Low, mfX2, moSettings.nFulcrumCushionStyle, moSettings.nFulcrumCushionColor, moSettings.nFulcrumCushionWidth)
				DrawFulcrumLine(mfX1, nY1High, mfX2, nY2High, mfX2, moSettings.nFulcrumCushionStyle, moSettings.nFulcrumCushionColor, moSettings.nFulcrumCushionWidth)
			End If
			
			'trading cushion lines
			If mbTradingCushionActive Then
				DrawFulcrumLine(mfX1, nTrdLowPrice, mfX2, nTrdLowPriceEnd, mfX2, moSettings.nTradingCushionStyle, moSettings.nTradingCushionColor, moSettings.nTradingCushionWidth)
				DrawFulcrumLine(mfX1, nTrdHighPrice, mfX2, nTrdHighPriceEnd, mfX2, moSettings.nTradingCushionStyle, moSettings.nTradingCushionColor, moSettings.nTradingCushionWidth)
			End If
			' Restores the draw mode saved before the XOR or copy pen was chosen. An exception
			' before this line leaves the changed mode on the picture.
			moPCD.DrawMode = lDrawMode
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
	
	''' <summary>
	''' Ends any drag still in progress, hit-tests the click and, for a left button, snapshots the
	''' geometry and arms a drag. The return value and the Selected property both report whether
	''' anything was hit.
	''' </summary>
	Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim dMaxEndDate As Date
		Dim fMaxEndClose As Double
		Dim nEndRec As Integer
		Dim sNativeInfo As String = String.Empty
		Try
			Dim nSelect As enuSelect
			
			If mbGraphDisabled Then Exit Function
			
			mfOri_X = fOri_X
			mfOri_Y = fOri_Y
			mfWidth = fWidth
			mfHeight = fHeight
			
			If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			
			' A drag still marked active is finished through MouseUp first, so its XOR image is
			' erased and its change is reported before a new one starts.
			If mbMouseIn Then
				MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
				mbMouseIn = False
			End If
			
			nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
			
			' The button argument is a bit mask. A nonzero result of And counts as True under
			' Option Strict Off, so a left press combined with other buttons also counts.
			If nButton And enuMouseButtons.enuLeftButton Then
				mfX1Orig = mfX1
				mfX2Orig = mfX2
				mfY1Orig = mfY1
				mfY2Orig = mfY2
				mfXMidOrig = mfXMid
				mfYMidOrig = mfYMid
				mfTradingCushionOrig = mfTradingCushion
				mfFulcrumCushionOrig = mfFulcrumCushion
				
				mnSelect = nSelect
				mbMouseIn = mnSelect <> enuSelect.enuSelectNone
				mfX = moPCD.XDevToUser(fX, mlScale)
				mfY = moPCD.YDevToUser(fY, mlScale)
				' The first left click places a flat line. For example, a click at TBO 40 and
				' price 25 with the last bar at TBO 100 gives ends at (40, 25) and (100, 25), with
				' the mid handle on the first end. Because the line was unplaced, DoSelection
				' returned the mid handle, so the following moves drag the mid.
				If Not mbRealLine Then
					GetLastBarInfo(moDP, nEndRec, dMaxEndDate, fMaxEndClose)
					mbRealLine = True
					
					mfX1 = mfX
					mfX2 = moDP.TBO(nEndRec)
					mfY1 = mfY
					mfY2 = mfY
					mfXMid = mfX
					mfYMid = mfY
				End If
			End If
			' Setting Selected redraws the handle marks only when the selection state changes.
			MouseDown = nSelect <> enuSelect.enuSelectNone
			Selected = nSelect <> enuSelect.enuSelectNone
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Applies one drag step to the part chosen at MouseDown. Cushion sizes are recomputed from the
	''' mouse price, while handles and the whole line are moved with bounds that keep the mid handle
	''' between the ends. It returns True whenever a drag is active, whether or not anything
	''' changed.
	''' </summary>
	Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim bRoundToTick As Boolean
		Dim dEndDate As Date
		Dim fEndClose As Double
		Dim nX1 As Single
		Dim nX2 As Single
		Dim nY1 As Single
		Dim nY2 As Single
		Dim nDevY3 As Single
		Dim nX As Single
		Dim nY As Single
		Dim nEndRec As Integer
		Dim sNativeInfo As String = String.Empty
		Try
			Dim nY3 As Single
			Dim nY1TL As Single
			Dim nY1BL As Single
			Dim nY2TL As Single
			Dim nY2BL As Single
			Dim nIndex As Integer
			
			If mbGraphDisabled Then Exit Function
			If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			MouseMove = True
			GetLastBarInfo(moDP, nEndRec, dEndDate, fEndClose)
			
			moPCD.PointDevToUser(fX, fY, nX, nY, False, mlScale)
			moPCD.PointUserToDev(mfX1, mfY1, nX1, nY1, bRoundToTick, mlScale)
			moPCD.PointUserToDev(mfX2, mfY2, nX2, nY2, bRoundToTick, mlScale)
			
			' Device Y of the centre line at the mouse X. For example, with ends at device (100,
			' 200) and (300, 100) and the mouse at X 200, the result is 150.
			nY3 = CalculateY(nX1, nX2, fX, nY1, nY2)
			
			nIndex = moDP.FindRecordByDate(mdDateActivated)
			If nIndex < 0 Then
				nIndex = nEndRec
			End If
			
			' Converts that device Y back to a price, so nDevY3 holds the line price under the
			' mouse despite its name. All band drags are measured from this price.
			moPCD.PointDevToUser(0, nY3, 0, nDevY3, bRoundToTick, mlScale)
			
			Select Case mnSelect
				' The trading cushion grows only while the mouse price is above the upper fulcrum
				' band, or above the line itself when that band is off, so the trading band cannot
				' cross the fulcrum band. For example, in points with the line at 100 and a
				' fulcrum cushion of 2, the band is at 102, and a mouse at 105 sets the trading
				' cushion to 5.
				Case enuSelect.enuSelectTradingAbove
					nY1TL = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnFulcrumCushionUnit, nDevY3, False)
					
					If nY - nY1TL > 0 Or (Not mbFulcrumCushionActive And nY - nDevY3 > 0) Then
						mfTradingCushion = Math.Abs(CalculateOffset(moDP, nIndex, IOrder.enuOffsetDirection.enuAbovePriorFill, mnTradingCushionUnit, mnATRPeriods, nDevY3, nY, moDP.TickSize, False))
					End If
					
				' Mirror of the case above: the mouse price must be below the lower fulcrum band,
				' or below the line when that band is off.
				Case enuSelect.enuSelectTradingBelow
					nY1BL = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnFulcrumCushionUnit, nDevY3, False)
					
					If (nY1BL - nY > 0) Or (Not mbFulcrumCushionActive And (nDevY3 - nY > 0)) Then
						mfTradingCushion = Math.Abs(CalculateOffset(moDP, nIndex, IOrder.enuOffsetDirection.enuBelowPriorFill, mnTradingCushionUnit, mnATRPeriods, nDevY3, nY, moDP.TickSize, False))
					End If
					
				' The fulcrum cushion changes only when the mouse is above the line and below the
				' upper trading band, or only above the line when trading bands are off. For
				' example, with the line at 100 and a trading cushion of 5 in points, a mouse at
				' 103 sets 3, and a mouse at 106 is ignored.
				Case enuSelect.enuSelectFulcrumAbove
					nY2TL = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnTradingCushionUnit, nDevY3, False)
					
					If nY - nDevY3 > 0 And (nY2TL - nY > 0 Or (Not mbTradingCushionActive And nY - nDevY3 > 0)) Then
						mfFulcrumCushion = Math.Abs(CalculateOffset(moDP, nIndex, IOrder.enuOffsetDirection.enuAbovePriorFill, mnFulcrumCushionUnit, mnATRPeriods, nDevY3, nY, moDP.TickSize, False))
					End If
					
				' Mirror of the case above: the mouse must be below the line and above the lower
				' trading band.
				Case enuSelect.enuSelectFulcrumBelow
					nY2BL = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnTradingCushionUnit, nDevY3, False)
					
					If (nDevY3 - nY > 0) And (nY - nY2BL > 0 Or (Not mbTradingCushionActive And nDevY3 - nY > 0)) Then
						mfFulcrumCushion = Math.Abs(CalculateOffset(moDP, nIndex, IOrder.enuOffsetDirection.enuBelowPriorFill, mnFulcrumCushionUnit, mnATRPeriods, nDevY3, nY, moDP.TickSize, False))
					End If
					
				' The first end may move only to the left of the mid handle. The mid keeps its X
				' and gets the new line's price there.
				Case enuSelect.enuSelectPoint1
					If nX < mfXMid Then
						mfX1 = nX
						mfY1 = nY
						mfYMid = CalculateY(mfX1, mfX2, mfXMid, mfY1, mfY2)
					End If
					
				' The second end must stay right of the mid handle and at least one bar past the
				' TBO of the activation bar, or of the last bar when that date has no record.
				Case enuSelect.enuSelectPoint2
					If nX > mfXMid And nX >= (moDP.TBO(nIndex) + 1) Then
						mfX2 = nX
						mfY2 = nY
						mfYMid = CalculateY(mfX1, mfX2, mfXMid, mfY1, mfY2)
					End If
					
				' Moving the mid handle pivots the line around the first end, and Y2 is extended
				' through the new mid. For example, with the first end at (0, 100) and the mid
				' moved to (5, 105), an end at X 10 gets 110.
				Case enuSelect.enuSelectPointMid
					If (nX > mfX1 And nX < mfX2) Then
						mfXMid = nX
						mfYMid = nY
						mfY2 = CalculateY(mfX1, mfXMid, mfX2, mfY1, mfYMid)
					End If
					
				' Shifts the line by the mouse movement only while the new X1 stays more than one
				' bar before the last bar. Both prices move by the same amount, and X2 moves only
				' for an expired line, so an active line's end stays at its bar and its slope
				' changes.
				Case enuSelect.enuSelectAll
					If mfX1 + (nX - mfX) < moDP.TBO(nEndRec) - 1 Then
						mfX1 = mfX1 + (nX - mfX)
						mfY1 = mfY1 + (nY - mfY)
						mfY2 = mfY2 + (nY - mfY)
						
						If mbExpired Then
							mfX2 = mfX2 + (nX - mfX)
						End If
						
						' The mid handle follows the shift only while it stays left of X2, and its
						' price is then taken from the moved line.
						If mfXMid + (nX - mfX) < mfX2 Then
							mfXMid = mfXMid + (nX - mfX)
							mfYMid = CalculateY(mfX1, mfX2, mfXMid, mfY1, mfY2)
						End If
					End If
			End Select
			
			' Remembered after every step, whether or not the move was accepted, so the next delta
			' is measured from the current mouse position.
			mfX = nX
			mfY = nY
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Finishes a drag: it erases the XOR image, rounds the ends to whole bars, draws with the copy
	''' pen, and reports a change when the ends or the cushions differ from the snapshot.
	''' </summary>
	Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			If mbGraphDisabled Then Exit Function
			If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function
			' mbMouseIn is still True at this point, so this Draw uses the XOR pen and removes the
			' last drag image. Clearing the flag first would draw over it instead.
			Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0) '<< clear escape
			mbMouseIn = False
			
			' Math.Round rounds halves to even, so a TBO of 12.5 becomes 12 and 13.5 becomes 14.
			' The mid X is not rounded.
			mfX1 = Math.Round(mfX1)
			mfX2 = Math.Round(mfX2)
			
			Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
			mnSelect = enuSelect.enuSelectNone
			
			If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Or mfFulcrumCushionOrig <> mfFulcrumCushion Or mfTradingCushionOrig <> mfTradingCushion Then moPCD.GraphChange(Me) ' Send Changes !
			MouseUp = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Shows the settings dialog modally and returns whether it changed anything. It returns False
	''' without a dialog while trade parameters are being edited.
	''' </summary>
	Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			If mbEditingTradeParams Then Exit Function
			
			Dim oSettings As New frmFulcrumLineSet
			oSettings.Initialize(Me, moPCD)
			oSettings.ShowDialog()
			DoSettings = oSettings.SettingsChanged
			oSettings.Dispose()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Decides whether the stored line falls outside a date range and a rectangle in the given
	''' provider's TBO and price space. The line is outdated when an end date is out of range, when
	''' compression is not positive, or when it misses the rectangle. For other graph types, a
	''' crossing line is clipped and its settings are rewritten to the clipped ends.
	''' </summary>
	Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
		Dim tNewP1 As TypePoint
		Dim tNewP2 As TypePoint
		Dim sNativeInfo As String = String.Empty
		Try
			Dim bP1Inside As Boolean
			Dim bP2Inside As Boolean
			Dim tP1 As TypePoint
			Dim tP2 As TypePoint
			
			' Accepts the range in either order. For example, a minimum after the maximum is
			' swapped before the date checks.
			If dMinX > dMaxX Then
				Dim dTemp As Date
				
				dTemp = dMinX
				dMinX = dMaxX
				dMaxX = dTemp
			End If
			
			Dim tR1, tR3 As TypePoint
			
			' tR3 is the low corner and tR1 the high corner of the rectangle, built from the four
			' coordinates in any order.
			tR3.dX = System.Math.Min(fX1, fX2)
			tR3.dY = System.Math.Min(fY1, fY2)
			
			tR1.dX = System.Math.Max(fX1, fX2)
			tR1.dY = System.Math.Max(fY1, fY2)
			
			With moSettings
				If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Then
					'Make it outdated -if out of rectangle
					IsOutdated = True
					Exit Function
				End If
				
				If .nCompression <= 0 Then
					IsOutdated = True
					Exit Function
				End If
				
				' The ends are converted with the line's own saved period and compression, so they
				' are compared in oDP's TBO space rather than this chart's.
				tP1.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
				tP1.dY = .fY1
				tP2.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
				tP2.dY = .fY2
				
				bP1Inside = PointInRect(tP1, tR3, tR1, True)
				bP2Inside = PointInRect(tP2, tR3, tR1, True)
				
				If bP1Inside Or bP2Inside Then
					IsOutdated = False
					Exit Function
				Else
					'If the line has been completely outdated
					If moSettings.GraphType = enuGraphType.enuGraphTypeFulcrum And (Not bP1Inside) And (Not bP2Inside) Then
						IsOutdated = True
						Exit Function
					End If
				End If
			End With
			
			' Reached only for graph types other than the fulcrum type when neither end lies
			' inside. The line segment is clipped to the rectangle, and a segment that misses it
			' is outdated.
			If Not IntersectLineRect(tP1, tP2, tR3, tR1, tNewP1, tNewP2) Then
				IsOutdated = True
				Exit Function
			End If
			
			' The clipped ends overwrite the saved dates and prices, so the settings the next
			' GetSettings writes describe the shortened line.
			With moSettings
				.dX1 = oDP.ConvertTBOToDate(tNewP1.dX, .nPeriod, .nCompression)
				.fY1 = CSng(tNewP1.dY)
				.dX2 = oDP.ConvertTBOToDate(tNewP2.dX, .nPeriod, .nCompression)
				.fY2 = CSng(tNewP2.dY)
			End With
			
			IsOutdated = False
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function
	
	''' <summary>
	''' Applies the width, style and colour of the centre line and both cushion pairs from a default
	''' settings blob. Geometry, tag and cushion sizes are left untouched.
	''' </summary>
	Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
		Dim oSettings As New CDrawSettingsFulcrum
		
		Call oSettings.LoadFromBinary(abySettings)
		With moSettings
			.nTradingCushionWidth = oSettings.nTradingCushionWidth
			.nTradingCushionStyle = oSettings.nTradingCushionStyle
			.nTradingCushionColor = oSettings.nTradingCushionColor
			.nFulcrumCushionWidth = oSettings.nFulcrumCushionWidth
			.nFulcrumCushionStyle = oSettings.nFulcrumCushionStyle
			.nFulcrumCushionColor = oSettings.nFulcrumCushionColor
			.nFulcrumWidth = oSettings.nFulcrumWidth
			.nFulcrumStyle = oSettings.nFulcrumStyle
			.nFulcrumColor = oSettings.nFulcrumColor
		End With
	End Sub
	
	
	''' <summary>
	''' Draws small square marks, 3 device pixels each side of centre, at both ends of each active
	''' band and at the two end points and the mid handle. It uses a solid one-pixel pen and
	''' restores the style, width and draw mode afterwards.
	''' </summary>
	Private Sub DrawSelection()
		Dim dMaxEndDate As Date
		Dim dLastClose As Double
		Dim nLowLine As Single
		Dim nTrdLowLine As Single
		Dim nHighLine As Single
		Dim nTrdHighLine As Single
		Dim nLowLineEnd As Single
		Dim nTrdLowLineEnd As Single
		Dim nHighLineEnd As Single
		Dim nTrdHighLineEnd As Single
		Dim nLowMark As Single
		Dim nHighMark As Single
		Dim nTrdLowMark As Single
		Dim nTrdHighMark As Single
		Dim nX1 As Single
		Dim nY1 As Single
		Dim nYMid As Single
		Dim nXMid As Single
		Dim nX2 As Single
		Dim nY2 As Single
		Dim nIndex As Integer
		Dim nEndRec As Integer
		
		' The band prices are found the same way as in Draw and DoSelection, at the
		' activation-date bar with the last bar as fallback, so the marks sit on the drawn bands.
		GetLastBarInfo(moDP, nEndRec, dMaxEndDate, dLastClose)
		
		nIndex = moDP.FindRecordByDate(mdDateActivated)
		If nIndex < 0 Then
			nIndex = nEndRec
		End If
		
		nLowLine = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnFulcrumCushionUnit, mfY1, False)
		nHighLine = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnFulcrumCushionUnit, mfY1, False)
		nTrdLowLine = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnTradingCushionUnit, mfY1, False)
		nTrdHighLine = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnTradingCushionUnit, mfY1, False)
		
		nLowLineEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnFulcrumCushionUnit, mfY2, False)
		nHighLineEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnFulcrumCushionUnit, mfY2, False)
		nTrdLowLineEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnTradingCushionUnit, mfY2, False)
		nTrdHighLineEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnTradingCushionUnit, mfY2, False)
		
		nX1 = moPCD.XUserToDev(mfX1, mlScale)
		nY1 = moPCD.YUserToDev(mfY1, mlScale)
		nLowLine = moPCD.YUserToDev(nLowLine, mlScale)
		nHighLine = moPCD.YUserToDev(nHighLine, mlScale)
		nTrdLowLine = moPCD.YUserToDev(nTrdLowLine, mlScale)
		nTrdHighLine = moPCD.YUserToDev(nTrdHighLine, mlScale)
		
		nLowLineEnd = moPCD.YUserToDev(nLowLineEnd, mlScale)
		nHighLineEnd = moPCD.YUserToDev(nHighLineEnd, mlScale)
		nTrdLowLineEnd = moPCD.YUserToDev(nTrdLowLineEnd, mlScale)
		nTrdHighLineEnd = moPCD.YUserToDev(nTrdHighLineEnd, mlScale)
		
		nXMid = moPCD.XUserToDev(mfXMid, mlScale)
		nYMid = moPCD.YUserToDev(mfYMid, mlScale)
		nX2 = moPCD.XUserToDev(mfX2, mlScale)
		nY2 = moPCD.YUserToDev(mfY2, mlScale)
		
		' Save PCD properties
		Dim scaleHold As enuPCDDrawMode = moPCD.DrawMode
		Dim patternHold As enuLineStyle = moPCD.LineStyle
		Dim widthHold As Short = moPCD.LineWidth
		
		moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
		moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
		moPCD.LineWidth = 1
		moPCD.DrawScale = 0
		
		If mbFulcrumCushionActive Then
			moPCD.Line(22, nX1 - 3, nLowLine - 3, nX1 + 3, nLowLine + 3, HighLightColor(moPCD.BackColor))
			moPCD.Line(22, nX1 - 3, nHighLine - 3, nX1 + 3, nHighLine + 3, HighLightColor(moPCD.BackColor))
			
			' Evaluating the band at nX2 gives its end value. When both ends share a device X, the
			' slope stays 0 and the start value is returned instead. For example, with nX1 = nX2 =
			' 50, the result is nLowLine.
			nLowMark = CalculateY(nX1, nX2, nX2, nLowLine, nLowLineEnd)
			nHighMark = CalculateY(nX1, nX2, nX2, nHighLine, nHighLineEnd)
			
			moPCD.Line(22, nX2 - 3, nLowMark - 3, nX2 + 3, nLowMark + 3, HighLightColor(moPCD.BackColor))
			moPCD.Line(22, nX2 - 3, nHighMark - 3, nX2 + 3, nHighMark + 3, HighLightColor(moPCD.BackColor))
		End If
		
		If mbTradingCushionActive Then
			moPCD.Line(22, nX1 - 3, nTrdLowLine - 3, nX1 + 3, nTrdLowLine + 3, HighLightColor(moPCD.BackColor))
			moPCD.Line(22, nX1 - 3, nTrdHighLine - 3, nX1 + 3, nTrdHighLine + 3, HighLightColor(moPCD.BackColor))
			
			nTrdLowMark = CalculateY(nX1, nX2, nX2, nTrdLowLine, nTrdLowLineEnd)
			nTrdHighMark = CalculateY(nX1, nX2, nX2, nTrdHighLine, nTrdHighLineEnd)
			
			moPCD.Line(22, nX2 - 3, nTrdLowMark - 3, nX2 + 3, nTrdLowMark + 3, HighLightColor(moPCD.BackColor))
			moPCD.Line(22, nX2 - 3, nTrdHighMark - 3, nX2 + 3, nTrdHighMark + 3, HighLightColor(moPCD.BackColor))
		End If
		
		moPCD.Line(22, nX1 - 3, nY1 - 3, nX1 + 3, nY1 + 3, HighLightColor(moPCD.BackColor))
		moPCD.Line(22, nXMid - 3, nYMid - 3, nXMid + 3, nYMid + 3, HighLightColor(moPCD.BackColor))
		moPCD.Line(22, nX2 - 3, nY2 - 3, nX2 + 3, nY2 + 3, HighLightColor(moPCD.BackColor))
		
		moPCD.LineStyle = patternHold
		moPCD.LineWidth = widthHold
		moPCD.DrawMode = scaleHold
	End Sub
	
	''' <summary>
	''' Returns which part of the line lies under a device point. It first rejects points outside a
	''' bounding region, then checks the handle boxes when bBoxes is True, then checks proximity to
	''' the centre line and the active band lines.
	''' </summary>
	Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
		Dim dMaxEndDate As Date
		Dim dLastClose As Double
		Dim nSelect As enuSelect
		nSelect = enuSelect.enuSelectNone
		
		' An unplaced line reports the mid handle for any point, which is how MouseDown starts a
		' drag on the first click.
		If Not mbRealLine Then
			DoSelection = enuSelect.enuSelectPointMid
			Exit Function
		End If
		
		Dim nX1 As Single
		Dim nY1 As Single
		Dim nXMid As Single
		Dim nYMid As Single
		Dim nX2 As Single
		Dim nY2 As Single
		Dim nXMin As Single
		Dim nXMax As Single
		Dim nYMin As Single
		Dim nYMax As Single
		Dim nLowLine As Single
		Dim nTrdLowLine As Single
		Dim nHighLine As Single
		Dim nTrdHighLine As Single
		Dim nLowLineEnd As Single
		Dim nTrdLowLineEnd As Single
		Dim nHighLineEnd As Single
		Dim nTrdHighLineEnd As Single
		Dim nIndex As Integer
		Dim nEndRec As Integer
		
		GetLastBarInfo(moDP, nEndRec, dMaxEndDate, dLastClose)
		
		nIndex = moDP.FindRecordByDate(mdDateActivated)
		If nIndex < 0 Then
			nIndex = nEndRec
		End If
		
		nLowLine = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnFulcrumCushionUnit, mfY1, False)
		nHighLine = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnFulcrumCushionUnit, mfY1, False)
		nTrdLowLine = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnTradingCushionUnit, mfY1, False)
		nTrdHighLine = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnTradingCushionUnit, mfY1, False)
		
		nLowLineEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnFulcrumCushionUnit, mfY2, False)
		nHighLineEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfFulcrumCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnFulcrumCushionUnit, mfY2, False)
		nTrdLowLineEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuAbovePriorFill, mnTradingCushionUnit, mfY2, False)
		nTrdHighLineEnd = GetPriceFromOffset(moDP, nIndex, mnATRPeriods, mfTradingCushion, IOrder.enuOffsetDirection.enuBelowPriorFill, mnTradingCushionUnit, mfY2, False)
		
		nX1 = moPCD.XUserToDev(mfX1, mlScale)
		nY1 = moPCD.YUserToDev(mfY1, mlScale)
		nLowLine = moPCD.YUserToDev(nLowLine, mlScale)
		nHighLine = moPCD.YUserToDev(nHighLine, mlScale)
		nTrdLowLine = moPCD.YUserToDev(nTrdLowLine, mlScale)
		nTrdHighLine = moPCD.YUserToDev(nTrdHighLine, mlScale)
		
		nXMid = moPCD.XUserToDev(mfXMid, mlScale)
		nYMid = moPCD.YUserToDev(mfYMid, mlScale)
		
		nX2 = moPCD.XUserToDev(mfX2, mlScale)
		nY2 = moPCD.YUserToDev(mfY2, mlScale)
		nLowLineEnd = moPCD.YUserToDev(nLowLineEnd, mlScale)
		nHighLineEnd = moPCD.YUserToDev(nHighLineEnd, mlScale)
		nTrdLowLineEnd = moPCD.YUserToDev(nTrdLowLineEnd, mlScale)
		nTrdHighLineEnd = moPCD.YUserToDev(nTrdHighLineEnd, mlScale)
		
		' The region runs from just left of the first end to the right edge of the chart when the
		' line points right, and from the left edge to just past the first end otherwise. For
		' example, with ends at X 100 and 300 and an area from 0 wide 500, the region is X 97 to
		' 500.
		nXMin = IIf((nX2 > nX1), nX1 - 3, fOri_X)
		nXMax = IIf((nX2 > nX1), fOri_X + fWidth, nX1 + 3)
		' The vertical extent uses the trading band positions at the first end, taken 3 pixels
		' beyond, and runs to the top or bottom edge of the area depending on the line's direction
		' in device Y.
		nYMin = IIf((nY2 > nY1), nTrdLowLine - 3, fOri_Y)
		nYMax = IIf((nY2 > nY1), fOri_Y + fHeight, nTrdHighLine + 3)
		
		If Not (x >= System.Math.Min(nXMin, nXMax) And x <= System.Math.Max(nXMin, nXMax) And y >= System.Math.Min(nYMin, nYMax) And y <= System.Math.Max(nYMin, nYMax)) Then
			DoSelection = nSelect
			Exit Function
		End If
		
		' The order sets priority when boxes overlap: mid, then first end, then second end, then
		' fulcrum band ends, then trading band ends. Right after placement, the mid sits on the
		' first end and wins.
		If bBoxes Then
			If System.Math.Abs(x - nXMid) <= 3 And System.Math.Abs(y - nYMid) <= 3 Then
				DoSelection = enuSelect.enuSelectPointMid
				Exit Function
			End If
			
			If System.Math.Abs(x - nX1) <= 3 And System.Math.Abs(y - nY1) <= 3 Then
				DoSelection = enuSelect.enuSelectPoint1
				Exit Function
			End If
			
			If System.Math.Abs(x - nX2) <= 3 And System.Math.Abs(y - nY2) <= 3 Then
				DoSelection = enuSelect.enuSelectPoint2
				Exit Function
			End If
			
			If mbFulcrumCushionActive Then
				' The X test accepts either end and the Y test accepts either end's band price,
				' checked separately. So a point near X1 and near the band's end price also
				' counts.
				If (System.Math.Abs(x - nX1) <= 3 Or System.Math.Abs(x - nX2) <= 3) And (System.Math.Abs(y - nLowLine) <= 3 Or System.Math.Abs(y - nLowLineEnd) <= 3) Then DoSelection = enuSelect.enuSelectFulcrumAbove : Exit Function
				If (System.Math.Abs(x - nX1) <= 3 Or System.Math.Abs(x - nX2) <= 3) And (System.Math.Abs(y - nHighLine) <= 3 Or System.Math.Abs(y - nHighLineEnd) <= 3) Then DoSelection = enuSelect.enuSelectFulcrumBelow : Exit Function
			End If
			
			If mbTradingCushionActive Then
				If (System.Math.Abs(x - nX1) <= 3 Or System.Math.Abs(x - nX2) <= 3) And (System.Math.Abs(y - nTrdLowLine) <= 3 Or System.Math.Abs(y - nTrdLowLineEnd) <= 3) Then DoSelection = enuSelect.enuSelectTradingAbove : Exit Function
				If (System.Math.Abs(x - nX1) <= 3 Or System.Math.Abs(x - nX2) <= 3) And (System.Math.Abs(y - nTrdHighLine) <= 3 Or System.Math.Abs(y - nTrdHighLineEnd) <= 3) Then DoSelection = enuSelect.enuSelectTradingBelow : Exit Function
			End If
		End If
		
		' The centre line is tested before the bands. Where lines overlap, the whole line is
		' picked and dragging it moves everything.
		If PointOnLine(x, y, nX1, nY1, nX2, nY2, 2) Then
			DoSelection = enuSelect.enuSelectAll
			Exit Function
		End If
		
		If mbFulcrumCushionActive Then
			If PointOnLine(x, y, nX1, nLowLine, nX2, nLowLineEnd, 2) Then DoSelection = enuSelect.enuSelectFulcrumAbove : Exit Function
			If PointOnLine(x, y, nX1, nHighLine, nX2, nHighLineEnd, 2) Then DoSelection = enuSelect.enuSelectFulcrumBelow : Exit Function
		End If
		
		If mbTradingCushionActive Then
			If PointOnLine(x, y, nX1, nTrdLowLine, nX2, nTrdLowLineEnd, 2) Then DoSelection = enuSelect.enuSelectTradingAbove : Exit Function
			If PointOnLine(x, y, nX1, nTrdHighLine, nX2, nTrdHighLineEnd, 2) Then DoSelection = enuSelect.enuSelectTradingBelow : Exit Function
		End If
		
		DoSelection = nSelect
	End Function
	
	''' <summary>
	''' Draws one line in user coordinates from the first point to the TBO given as fExpiredTBO,
	''' with its price found on the line through the two points there. The style and width are set
	''' only for this call, and expired lines are grey unless trade parameters are being edited.
	''' </summary>
	Private Sub DrawFulcrumLine(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fExpiredTBO As Single, ByVal nStyle As enuLineStyle, ByVal nColor As Integer, ByVal nWidth As Short)
		If mbExpired And Not mbEditingTradeParams Then
			nColor = ReverseColor(Color.Gray.ToArgb)
		End If
		
		Dim nTempX, nTempY As Single
		Dim nX1, nY1, nX2, nY2 As Single
		Dim nUserY As Single
		Dim nLineStyleHold As enuLineStyle
		Dim nLineWidthHold As Short
		
		moPCD.PointUserToDev(fX1, fY1, nX1, nY1, False, mlScale)
		moPCD.PointUserToDev(fX2, fY2, nX2, nY2, False, mlScale)
		
		' Finds the device X of the stop TBO, reads the line's device Y there, then converts back
		' to a price. With the stop at fX2, the result is fY2 up to conversion rounding.
		moPCD.PointUserToDev(fExpiredTBO, 0, nTempX, 0, False, mlScale)
		nTempY = CalculateY(nX1, nX2, nTempX, nY1, nY2)
		
		moPCD.PointDevToUser(0, nTempY, 0, nUserY, False, mlScale)
		
		nLineStyleHold = moPCD.LineStyle
		nLineWidthHold = moPCD.LineWidth
		
		moPCD.LineStyle = nStyle
		moPCD.LineWidth = nWidth
		moPCD.Line(0, fX1, fY1, fExpiredTBO, nUserY, nColor)
		moPCD.LineStyle = nLineStyleHold
		moPCD.LineWidth = nLineWidthHold
	End Sub
	
	''' <summary>
	''' Uses the saved period and the saved compression, falling back to the provider's compression
	''' when the saved one is 0. For example, a saved 0 with a provider compression of 5 uses 5.
	''' </summary>
	Private Function ConvertDateToTBO(ByVal dDate As Date) As Single
		Dim nResult As Single
		Dim nComp As Short
		
		nComp = IIf(Not (moSettings.nCompression = 0), moSettings.nCompression, moDP.Compression)
		nResult = moDP.ConvertDateToTBO(dDate, moSettings.nPeriod, nComp)
		ConvertDateToTBO = nResult
	End Function
	
	''' <summary>
	''' CInt rounds a fractional TBO to the nearest whole bar, with halves going to even. For
	''' example, 12.5 gives bar 12 and 12.6 gives 13.
	''' </summary>
	Private Function ConvertTBOToDate(ByVal fTBO As Single) As Date
		Dim dResult As Date
		Dim nComp As Short
		
		nComp = IIf(Not (moSettings.nCompression = 0), moSettings.nCompression, moDP.Compression)
		dResult = moDP.ConvertTBOToDate(CInt(fTBO), moSettings.nPeriod, nComp)
		ConvertTBOToDate = dResult
	End Function
	
	''' <summary>
	''' Reports the record index, date and close of the bar treated as current. In real, auto and
	''' strategy-finder modes it is the last record. In lab and game modes it is the record found at
	''' the globals' current time. The outputs keep their prior values when there is no provider or
	''' no records, or in any other mode.
	''' </summary>
	Private Sub GetLastBarInfo(ByVal oDP As CNSDPBase, ByRef nEndRec As Integer, ByRef dEndDate As Date, ByRef dLastClose As Double)
		With oDP
			If oDP Is Nothing Then Exit Sub
			If .NumRec <= 0 Then Exit Sub
			If goGlobals.Mode = enuMode.REAL_MODE Or goGlobals.Mode = enuMode.AUTO_MODE Or goGlobals.Mode = enuMode.HOT_STRATEGY_FINDER_MODE Then
				nEndRec = .NumRec - 1
				dEndDate = .Date(nEndRec)
				dLastClose = .Close(nEndRec)
			Else
				Dim dTempDate As Date
				
				If goGlobals.Mode = enuMode.LAB_MODE Then
					dTempDate = goGlobals.OT_Now()
					nEndRec = .FindRecordByDate(dTempDate)
					
					' When no record matches, nEndRec holds the negative search result while the
					' date and close are left unchanged.
					If nEndRec >= 0 Then
						dEndDate = .Date(nEndRec)
						dLastClose = .Close(nEndRec)
					End If
					
				ElseIf goGlobals.Mode = enuMode.GAME_MODE Then 
					dTempDate = goGlobals.OT_Now()
					nEndRec = .FindRecordByDate(dTempDate)
					
					If nEndRec >= 0 Then
						dEndDate = .Date(nEndRec)
						dLastClose = .Close(nEndRec)
					End If
					
				End If
			End If
		End With
	End Sub
	
	''' <summary>
	''' Evaluates, at fX3, the straight line through (fX1, fY1) and (fX2, fY2). For example, the
	''' line through (0, 100) and (10, 110) gives 120 at X 20. When both X values are equal, the
	''' slope stays 0 and the result is fY1.
	''' </summary>
	Private Function CalculateY(ByVal fX1 As Single, ByVal fX2 As Single, ByVal fX3 As Single, ByVal fY1 As Single, ByVal fY2 As Single) As Single
		Dim fSlope, fB As Single
		
		If fX2 - fX1 <> 0 Then
			fSlope = (fY2 - fY1) / (fX2 - fX1)
		End If
		
		fB = fY1 - (fSlope * fX1)
		
		CalculateY = (fSlope * fX3) + fB
	End Function
	
	''' <summary>
	''' Turns an offset in some unit into a price, using the bar at nCalcRec or the entry price as
	''' the base. The unit and direction choose the formula, and the result can be rounded to the
	''' tick size.
	''' </summary>
	Private Function GetPriceFromOffset(ByVal oDP As CNSDPBase, ByVal nCalcRec As Integer, ByVal nATRPeriods As Integer, ByVal dOffset As Double, ByVal nDirection As IOrder.enuOffsetDirection, ByVal nUnit As IOrder.enuOffsetUnit, ByVal dEntry As Double, ByVal bRound As Boolean) As Double
		Dim dLevel As Double
		Dim fTempOffset As Single
		
		' nATRPeriods is passed ByVal, so this default does not change the caller's stored period
		' count.
		If nATRPeriods <= 0 Then
			nATRPeriods = DEFAULT_ATR
		End If
		
		Select Case nUnit
			' ATR reads the bar before nCalcRec, and points are used as given. Percent is taken of
			' dEntry, the line price that every caller here passes with a prior-fill direction, as
			' CalculateOffset measures a dragged band. Example: 1.5 ATR with an ATR of 2 is 3, so a
			' TrdLmtBuy level on entry 100 is 103 and TrdLmtSell is 97. 2 percent of a line price of
			' 50 is 1. The offset is held as Single.
			Case IOrder.enuOffsetUnit.enuOffsetUnitATR : fTempOffset = dOffset * oDP.ATREx((nCalcRec - 1), nATRPeriods)
			Case IOrder.enuOffsetUnit.enuOffsetUnitPercent : fTempOffset = (dOffset / 100) * dEntry
			Case IOrder.enuOffsetUnit.enuOffsetUnitPoints : fTempOffset = dOffset
			' A virtual level or no unit takes the offset itself as the price, and the direction
			' is ignored.
			Case IOrder.enuOffsetUnit.enuOffsetVirtualLevel, IOrder.enuOffsetUnit.enuOffsetUnitNone : dLevel = dOffset
		End Select
		
		' The direction decides the base and the sign. The Prior variants read the bar before
		' nCalcRec. For example, a 1 point BelowLowPrior offset with a prior low of 50 gives 49.
		If nUnit <> IOrder.enuOffsetUnit.enuOffsetVirtualLevel And nUnit <> IOrder.enuOffsetUnit.enuOffsetUnitNone Then
			Select Case nDirection
				Case IOrder.enuOffsetDirection.enuAboveClose : dLevel = oDP.Close(nCalcRec) + (fTempOffset)
				Case IOrder.enuOffsetDirection.enuAboveHigh : dLevel = oDP.High(nCalcRec) + (fTempOffset)
				Case IOrder.enuOffsetDirection.enuBelowClose : dLevel = oDP.Close(nCalcRec) - (fTempOffset)
				Case IOrder.enuOffsetDirection.enuBelowLow : dLevel = oDP.Low(nCalcRec) - (fTempOffset)
				Case IOrder.enuOffsetDirection.enuAbovePriorFill : dLevel = dEntry + (fTempOffset)
				Case IOrder.enuOffsetDirection.enuBelowPriorFill : dLevel = dEntry - (fTempOffset)
				Case IOrder.enuOffsetDirection.enuAboveClosePrior : dLevel = oDP.Close(nCalcRec - 1) + (fTempOffset)
				Case IOrder.enuOffsetDirection.enuAboveHighPrior : dLevel = oDP.High(nCalcRec - 1) + (fTempOffset)
				Case IOrder.enuOffsetDirection.enuBelowClosePrior : dLevel = oDP.Close(nCalcRec - 1) - (fTempOffset)
				Case IOrder.enuOffsetDirection.enuBelowLowPrior : dLevel = oDP.Low(nCalcRec - 1) - (fTempOffset)
				Case IOrder.enuOffsetDirection.enuBelowOpen : dLevel = oDP.Open(nCalcRec) - (fTempOffset)
				Case IOrder.enuOffsetDirection.enuAboveOpen : dLevel = oDP.Open(nCalcRec) + (fTempOffset)
			End Select
		End If
		
		' Every caller in this class passes False, so band prices are drawn unrounded.
		If bRound Then GetPriceFromOffset = RoundPrice(dLevel, oDP.TickSize) Else GetPriceFromOffset = dLevel
	End Function
	
	''' <summary>
	''' Inverse of GetPriceFromOffset: it picks the same base for the direction, optionally rounds
	''' both prices to the tick size, then expresses the gap between them in the given unit. ATR is
	''' read at nRec - 1, as in GetPriceFromOffset, so a converted offset maps back to the same
	''' price.
	''' </summary>
	Private Function CalculateOffset(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal nDirection As IOrder.enuOffsetDirection, ByVal nUnit As IOrder.enuOffsetUnit, ByVal nATRPeriods As Integer, ByVal dEntry As Double, ByVal dLevel As Double, ByVal dTickSize As Double, ByVal bRoundToTick As Boolean) As Double
		Dim dBasis As Double
		
		Select Case nDirection
			Case IOrder.enuOffsetDirection.enuAboveClose : dBasis = oDP.Close(nRec)
			Case IOrder.enuOffsetDirection.enuAboveHigh : dBasis = oDP.High(nRec)
			Case IOrder.enuOffsetDirection.enuBelowClose : dBasis = oDP.Close(nRec)
			Case IOrder.enuOffsetDirection.enuBelowLow : dBasis = oDP.Low(nRec)
			Case IOrder.enuOffsetDirection.enuAbovePriorFill : dBasis = dEntry
			Case IOrder.enuOffsetDirection.enuBelowPriorFill : dBasis = dEntry
			Case IOrder.enuOffsetDirection.enuAboveClosePrior : dBasis = oDP.Close(nRec - 1)
			Case IOrder.enuOffsetDirection.enuBelowClosePrior : dBasis = oDP.Close(nRec - 1)
			Case IOrder.enuOffsetDirection.enuAboveHighPrior : dBasis = oDP.High(nRec - 1)
			Case IOrder.enuOffsetDirection.enuBelowLowPrior : dBasis = oDP.Low(nRec - 1)
			Case IOrder.enuOffsetDirection.enuBelowOpen : dBasis = oDP.Open(nRec)
			Case IOrder.enuOffsetDirection.enuAboveOpen : dBasis = oDP.Open(nRec)
		End Select
		
		' On a single-line If, both statements after the colon are part of the condition, so the
		' base and the level are rounded together or not at all.
		If bRoundToTick Then dBasis = RoundPrice(dBasis, dTickSize) : dLevel = RoundPrice(dLevel, dTickSize)
		
		Select Case nUnit
			' For example, a level of 106 above a base of 100 with an ATR of 4 gives 1.5, and in
			' percent gives 6.
			Case IOrder.enuOffsetUnit.enuOffsetUnitATR : CalculateOffset = CalculateATROffset(nDirection, oDP.ATREx(nRec - 1, nATRPeriods), dLevel, dBasis)
			Case IOrder.enuOffsetUnit.enuOffsetUnitPercent : CalculateOffset = CalculatePercentOffset(nDirection, dLevel, dBasis)
			Case IOrder.enuOffsetUnit.enuOffsetUnitPoints : CalculateOffset = CalculatePointsOffset(nDirection, dLevel, dBasis)
			Case IOrder.enuOffsetUnit.enuOffsetVirtualLevel, IOrder.enuOffsetUnit.enuOffsetUnitNone : CalculateOffset = dLevel
		End Select
	End Function
	
	''' <summary>
	''' Divides the signed gap by the ATR, with the sign chosen so that a level on the named side
	''' gives a positive result. Floating division by a zero ATR yields infinity or NaN rather than
	''' an exception. A direction not listed returns 0.
	''' </summary>
	Private Function CalculateATROffset(ByVal nDirection As IOrder.enuOffsetDirection, ByVal dATR As Single, ByVal dLevel As Double, ByVal dBasis As Double) As Double
		Select Case nDirection
			Case IOrder.enuOffsetDirection.enuAboveClose : Return (dLevel - dBasis) / dATR
			Case IOrder.enuOffsetDirection.enuAboveClosePrior : Return (dLevel - dBasis) / dATR
			Case IOrder.enuOffsetDirection.enuAboveHigh : Return (dLevel - dBasis) / dATR
			Case IOrder.enuOffsetDirection.enuAboveHighPrior : Return (dLevel - dBasis) / dATR
			Case IOrder.enuOffsetDirection.enuBelowClose : Return (dBasis - dLevel) / dATR
			Case IOrder.enuOffsetDirection.enuBelowClosePrior : Return (dBasis - dLevel) / dATR
			Case IOrder.enuOffsetDirection.enuBelowLow : Return (dBasis - dLevel) / dATR
			Case IOrder.enuOffsetDirection.enuBelowLowPrior : Return (dBasis - dLevel) / dATR
			Case IOrder.enuOffsetDirection.enuAbovePriorFill : Return (dLevel - dBasis) / dATR
			Case IOrder.enuOffsetDirection.enuBelowPriorFill : Return (dBasis - dLevel) / dATR
			Case IOrder.enuOffsetDirection.enuBelowOpen : Return (dBasis - dLevel) / dATR
			Case IOrder.enuOffsetDirection.enuAboveOpen : Return (dLevel - dBasis) / dATR
		End Select
	End Function
	
	''' <summary>
	''' Gap as a percentage of the base. For example, a level of 98 below a base of 100 gives 2. A
	''' zero base yields infinity or NaN, and a direction not listed returns 0.
	''' </summary>
	Private Function CalculatePercentOffset(ByVal nDirection As IOrder.enuOffsetDirection, ByVal dLevel As Double, ByVal dBasis As Double) As Double
		Select Case nDirection
			Case IOrder.enuOffsetDirection.enuAboveClose : Return (dLevel - dBasis) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuAboveClosePrior : Return (dLevel - dBasis) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuAboveHigh : Return (dLevel - dBasis) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuAboveHighPrior : Return (dLevel - dBasis) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuBelowClose : Return (dBasis - dLevel) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuBelowClosePrior : Return (dBasis - dLevel) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuBelowLow : Return (dBasis - dLevel) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuBelowLowPrior : Return (dBasis - dLevel) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuAbovePriorFill : Return (dLevel - dBasis) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuBelowPriorFill : Return (dBasis - dLevel) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuBelowOpen : Return (dBasis - dLevel) / dBasis * 100
			Case IOrder.enuOffsetDirection.enuAboveOpen : Return (dLevel - dBasis) / dBasis * 100
		End Select
	End Function
	
	''' <summary>
	''' Plain price gap, signed so that a level on the named side is positive. MouseMove takes the
	''' absolute value in any case.
	''' </summary>
	Private Function CalculatePointsOffset(ByVal nDirection As IOrder.enuOffsetDirection, ByVal dLevel As Double, ByVal dBasis As Double) As Double
		Select Case nDirection
			Case IOrder.enuOffsetDirection.enuAboveClose : Return (dLevel - dBasis)
			Case IOrder.enuOffsetDirection.enuAboveClosePrior : Return (dLevel - dBasis)
			Case IOrder.enuOffsetDirection.enuAboveHigh : Return (dLevel - dBasis)
			Case IOrder.enuOffsetDirection.enuAboveHighPrior : Return (dLevel - dBasis)
			Case IOrder.enuOffsetDirection.enuBelowClose : Return (dBasis - dLevel)
			Case IOrder.enuOffsetDirection.enuBelowClosePrior : Return (dBasis - dLevel)
			Case IOrder.enuOffsetDirection.enuBelowLow : Return (dBasis - dLevel)
			Case IOrder.enuOffsetDirection.enuBelowLowPrior : Return (dBasis - dLevel)
			Case IOrder.enuOffsetDirection.enuAbovePriorFill : Return (dLevel - dBasis)
			Case IOrder.enuOffsetDirection.enuBelowPriorFill : Return (dBasis - dLevel)
			Case IOrder.enuOffsetDirection.enuBelowOpen : Return (dBasis - dLevel)
			Case IOrder.enuOffsetDirection.enuAboveOpen : Return (dLevel - dBasis)
		End Select
	End Function
	
	''' <summary>
	''' Snaps a price to the nearest multiple of the tick size, then rounds to as many decimals as
	''' the tick's text shows after its point. A zero price, or a tick of zero or less, is returned
	''' unchanged.
	''' </summary>
	Private Function RoundPrice(ByVal dLevel As Double, ByVal dTickSize As Double) As Double
		Dim nDecPlaces As Integer
		
		If dLevel = 0 Then
			RoundPrice = dLevel
			Exit Function
		End If
		
		If dTickSize <= 0 Then
			Return dLevel 'Avoid division by 0.
		End If
		
		' For a tick of 0.25, the text after the point is "25", giving 2 places. A tick with no
		' point, such as 5, makes IndexOf return -1, so the whole text "5" is taken, giving 1
		' place.
		nDecPlaces = dTickSize.ToString.Substring((dTickSize.ToString.IndexOf(".") + 1)).Length()
		
		' For example, 100.3 with a tick of 0.25 gives 401.2 ticks, CLng makes that 401, and the
		' result is 100.25. CLng rounds halves to even, so 401.5 ticks would become 402.
		Return System.Math.Round(CLng(dLevel / dTickSize) * dTickSize, nDecPlaces)
	End Function
	
	Public Sub New()
		MyBase.New()
		' The settings object exists from construction on, so property and settings calls work
		' before Initialize or SetSettings.
		moSettings = New CDrawSettingsFulcrum()
	End Sub

End Class
