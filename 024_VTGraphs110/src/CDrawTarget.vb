' Draws and edits a single-point target marker on a chart: a cross with a highlighted centre box
' at one time-and-price point, held as a bar-offset X (mfX1) and a price Y (mfY1). The picture
' calls Initialize (or SetSettings) to place the point, Draw to paint it, and MouseDown, MouseMove
' and MouseUp in that order to place or drag it. During a drag, mbMouseIn switches drawing to an
' XOR pen so a second identical draw erases the first. GetSettings and SetSettings carry the point
' as a date and price through CDrawSettingsTarget, so it can be rebuilt against another data
' provider.
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex.modGraphUtils
Imports VTGraphs110.modGraphMain

Imports ZenveLor.enuMouseButtons
Imports ZenveLor.enuKeyMasks
Imports ZenveLor.enuPCDDrawMode
Imports ZenveLor.enuPCDChartZone
Imports ZenveLor.enuPeriodicity
Imports ZenveLor.enuLineStyle
Imports ZenveLor.enuGraphType

''' <summary>
''' Target-marker graph; the only point state is mfX1/mfY1, and moSettings holds everything that is
''' persisted.
''' </summary>
<ComClass("4FC3C078-9DFB-41CC-B755-3B46640EB8FB", "7F0A9539-EC5D-4705-92B6-D0B735004B74")> Public Class CDrawTarget
    Inherits CGraphBase

#Region "Constant declarations"
    ''' <summary>
    ''' Tells which part of the marker a click hit; MouseDown stores the result in mnSelect so
    ''' MouseMove knows whether to snap the point or shift it.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone
        enuSelectPoint1
        enuselectpoint2
        enuSelectAll
    End Enum
#End Region

#Region "Property and variable declarations"
    ''' <summary>
    ''' Drawing surface that supplies device/user coordinate conversion, draw modes and GraphChange
    ''' notification; most members exit early while it is Nothing.
    ''' </summary>
    Private moPCD As IOTPicture
    Private mnSelect As enuSelect
    ''' <summary>
    ''' Whether the selection box is shown; the Selected setter redraws only when this actually
    ''' flips.
    ''' </summary>
    Private mbSelected As Boolean
    ''' <summary>
    ''' False until the point has been placed by a click, by loaded settings or by the active
    ''' property; while False, DoSelection accepts any click.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True while a left-button drag is in progress; it makes Draw and DrawSelection use the XOR
    ''' pen.
    ''' </summary>
    Private mbMouseIn As Boolean

    Private moSettings As CDrawSettingsTarget
    Private mfX1 As Single
    Private mfY1 As Single
    ''' <summary>
    ''' Position at the start of a drag, compared in MouseUp to decide whether GraphChange must
    ''' fire.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfY1Orig As Single
    ''' <summary>
    ''' Pointer position from the previous mouse event, in user units; MouseMove uses it to compute
    ''' the shift for whole-marker drags.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

    ''' <summary>
    ''' Chart-zone rectangle cached by Draw and MouseDown so that MouseUp can redraw without being
    ''' passed it again.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single
    ''' <summary>
    ''' Device-pixel sizes used by DoSelection for the hit-test circle radius and the cross-arm
    ''' half-length; Draw converts mfLen to user units for the arms.
    ''' </summary>
    Private mfRadius As Single
    Private mfLen As Single
#End Region

#Region "IOTGraph methods implementation"
    ''' <summary>
    ''' Paints the cross at mfX1/mfY1 in user units, scaled by mlScale; it draws nothing until both
    ''' the picture and the provider exist and the provider holds at least one record.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            ' Cached for MouseUp, which redraws using these values.
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' The selection box is drawn before the marker so the cross lies over it.
            If mbSelected Then Call DrawSelection()

            Dim nOldDrawMode As enuPCDDrawMode
            Dim nOldLineStyle As enuLineStyle
            Dim fHeightX As Single
            Dim fHeightY As Single
            Dim fWidthX As Single
            Dim fWidthY As Single

            nOldDrawMode = moPCD.DrawMode
            nOldLineStyle = moSettings.lLineStyle

            ' XOR while dragging lets MouseUp erase the old image simply by drawing it again in
            ' the same place; otherwise a normal copy pen is used.
            moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = nOldLineStyle
            moPCD.LineWidth = moSettings.lLineWidth

            ' Converts a fixed 3-pixel device distance into user units on each axis, so the centre
            ' box keeps the same on-screen size at any zoom; for example, if 3 pixels span 0.5
            ' bars, the box runs from mfX1-0.5 to mfX1+0.5.
            fWidthX = moPCD.XDevToUser(3, mlScale) - moPCD.XDevToUser(0, mlScale)
            fWidthY = moPCD.YDevToUser(3, mlScale) - moPCD.YDevToUser(0, mlScale)
            ' Converts the arm length mfLen from pixels to user units, giving the horizontal and
            ' vertical half-lengths of the cross.
            fHeightX = moPCD.XDevToUser(mfLen, mlScale) - moPCD.XDevToUser(0, mlScale)
            fHeightY = moPCD.YDevToUser(mfLen, mlScale) - moPCD.YDevToUser(0, mlScale)

            ' Centre box in the highlight colour derived from the background, followed by the
            ' horizontal arm and the vertical arm in the line colour.
            moPCD.LineIntoMargin(22, mfX1 - fWidthX, mfY1 - fWidthY, mfX1 + fWidthX, mfY1 + fWidthY, HighLightColor(moPCD.BackColor))
            moPCD.LineIntoMargin(0, mfX1 - fHeightX, mfY1, mfX1 + fHeightX, mfY1, moSettings.lColor)
            moPCD.LineIntoMargin(0, mfX1, mfY1 - fHeightY, mfX1, mfY1 + fHeightY, moSettings.lColor)
            ' Resets the scale so that later drawing by other code, such as DrawSelection, works
            ' in device units.
            moPCD.DrawScale = 0

            moPCD.DrawMode = nOldDrawMode

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The points that place the graph, as X (TBO) and Y (price) pairs.
    ''' </summary>
    Private Function GraphPoints() As Single()
        ' Two elements, the bar offset first and the price second, since a target has only one
        ' point.
        Return New Single() {mfX1, mfY1}
    End Function

    ''' <summary>
    ''' Returns a property selected by id; ids for the second point report 0 and alerts report
    ''' False, because the marker has a single point and no alert.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    GetProperties = moSettings.lLineStyle
                Case enuTrendlineProp.enuLinePropWidth
                    GetProperties = moSettings.lLineWidth
                Case enuTrendlineProp.enuLinePropColor
                    GetProperties = moSettings.lColor
                Case enuTrendlineProp.enuLinePropDate1
                    If Not moDP Is Nothing Then
                        ' Converts the bar offset back to a date using the stored period and
                        ' compression, so the result matches the timeframe the point was placed
                        ' on.
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        ' With no provider there is no bar offset to convert, so the current time
                        ' is returned in its place.
                        GetProperties = Now
                    End If
                Case enuTrendlineProp.enuLinePropDate2
                    GetProperties = 0
                Case enuTrendlineProp.enuLinePropPrice1
                    GetProperties = mfY1
                Case enuTrendlineProp.enuLinePropPrice2
                    GetProperties = 0
                Case enuTrendlineProp.enuLinePropTag
                    GetProperties = moSettings.lTag
                Case enuGraphProp.enuGraphType
                    GetProperties = moSettings.GraphType
                Case enuGraphProp.enuGraphPropChartZone
                    GetProperties = moSettings.nChartZone
                Case enuGraphProp.enuGraphPropDataPeriod
                    GetProperties = moSettings.nPeriod
                Case enuGraphProp.enuGraphPropDataCompression
                    GetProperties = moSettings.nCompression
                Case enuGraphProp.enuGraphTPExchange
                    GetProperties = moSettings.sTPExchange
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    GetProperties = moSettings.bShowAcrossTimeframes
                Case enuGraphProp.enuGraphPoints
                    GetProperties = GraphPoints()
                Case enuTrendlineProp.enuLinePropAlert
                    GetProperties = False
                Case Else
                    GetProperties = 0
            End Select
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Serialises the settings after copying the live position into them; an empty graph returns
    ''' Nothing so no blob is saved.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim sNativeInfo As String = String.Empty
        Try
            If IsEmpty Then Return Nothing
            If Not moDP Is Nothing Then
                ' The date is refreshed only when the provider is still on the timeframe the point
                ' was placed on; otherwise a bar offset from another timeframe would be converted
                ' to the wrong date, so the earlier date is kept.
                If moDP.Periodicity = moSettings.nPeriod And moDP.Compression = moSettings.nCompression Then moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                moSettings.fY1 = mfY1
            End If
            ' CByte(True) is 255 and CByte(False) is 0; SetSettings treats any non-zero value as
            ' placed.
            moSettings.nRealLine = CByte(mbRealLine)
            GetSettings = moSettings.WriteToBinary
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function GetTag() As Object
        Dim sNativeInfo As String = String.Empty
        Try
            GetTag = moSettings.lTag
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Binds the picture and provider, then either restores a point that has already been placed
    ''' or, for a new marker, applies defaults and stamps the provider's current timeframe and
    ''' exchange.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim sNativeInfo As String = String.Empty
        Dim vDefaultSettings As Object
        Try
            moDP = oDP
            moPCD = oPicture
            If moDP Is Nothing Then Exit Sub

            If mbRealLine Then
                ' A zero (OLE epoch) date means no point was ever saved, so the marker goes back
                ' to the unplaced state and the next click places it.
                If moSettings.dX1 <> Date.FromOADate(0) Then
                    ' Converts the saved date to a bar offset in this provider; this is what lets
                    ' a marker survive a change of provider after SetSettings.
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                Else
                    mbRealLine = False
                End If
            Else
                ' Picture-level defaults for this graph type, when present, are used for style;
                ' otherwise only the colour is taken from the palette.
                If moPCD.GetDefaultSettings(moSettings.GraphType, vDefaultSettings) Then
                    Call SetDefaultSettings(vDefaultSettings)
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
                End If
                ' Records the timeframe the point is created on, which GetSettings and the date
                ' conversions rely on later.
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Empty only with a provider present, not selected and a bar offset of zero or
                ' less; with no provider this is always False.
                IsEmpty = (Not moDP Is Nothing) And Not mbSelected And (mfX1 <= 0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Always reports False, whatever the range or points passed in.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            IsOutdated = False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Hit-tests the click, starts a drag on the left button, and places the point on the very
    ''' first click; the return value tells the caller whether this graph took the click.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function

            ' A drag that never received its MouseUp is finished first, so the XOR image is erased
            ' and the position is committed before a new one starts.
            If mbMouseIn Then
                Call MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            Dim nSelect As enuSelect
            nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            If nButton And enuMouseButtons.enuLeftButton Then
                ' Start position saved so MouseUp can tell whether anything moved.
                mfX1Orig = mfX1
                mfY1Orig = mfY1
                mnSelect = nSelect
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)
                ' Drag anchor in user units; MouseMove measures later movement from here.
                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)
                ' First click on an unplaced marker: DoSelection returned a hit for it, and the
                ' point is set where the user clicked.
                If Not mbRealLine Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfY1 = mfY
                End If
            End If

            MouseDown = (nSelect <> enuSelect.enuSelectNone)
            ' Setting Selected redraws the selection box only if the state changes.
            Selected = (nSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Moves the point while a drag is active and reports True so the caller treats the move as
    ''' handled.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If Not mbMouseIn Then Exit Function
            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function
            MouseMove = True

            Dim dX As Single, fY2 As Single, bMagnet As Boolean
            ' Price magnet snapping applies only when a single point is being dragged, not when
            ' the whole marker is shifted.
            bMagnet = (moPCD.PriceMagnet) And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuselectpoint2)
            moPCD.PointDevToUser(fX, fY, dX, fY2, bMagnet, mlScale)

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = dX
                    mfY1 = fY2
                Case enuSelect.enuSelectAll
                    ' The whole marker shifts by the pointer movement since the last event; for
                    ' example, with mfX at 10 and a new dX of 12, mfX1 moves 2 bars to the right.
                    mfX1 = mfX1 + (dX - mfX)
                    mfY1 = mfY1 + (fY2 - mfY)
            End Select
            ' Anchor update, so the next move adds only the new movement.
            mfX = dX
            mfY = fY2
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Ends a drag: it erases the XOR image, snaps X to a whole bar, draws the final image and
    ''' notifies the picture when the point moved.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If Not mbMouseIn Then Exit Function
            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function

            ' The first draw runs while mbMouseIn is still True, so the XOR pen removes the image
            ' drawn during the drag.
            Call Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mbMouseIn = False
            ' Math.Round rounds halves to even by default, so 12.6 becomes 13 and 12.5 becomes 12.
            mfX1 = Math.Round(mfX1)
            ' Drawn again with the copy pen at the snapped position, because mbMouseIn is now
            ' False.
            Call Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mnSelect = enuSelect.enuSelectNone

            ' GraphChange fires only when the position differs from the start of the drag, so a
            ' simple click changes nothing.
            If (mfX1Orig <> mfX1) Or (mfY1Orig <> mfY1) Then moPCD.GraphChange(Me)

            MouseUp = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Name = "CDrawTarget: "
                If Not moDP Is Nothing Then Name = Name & moDP.Symbol
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter redraws through DrawSelection only on a real change, which keeps repeated
    ''' assignments from painting the box again.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim bDoDraw As Boolean
            bDoDraw = (mbSelected <> Value)
            mbSelected = Value
            If bDoDraw Then DrawSelection()
        End Set
    End Property

    ''' <summary>
    ''' Stores a property by id; ids for the second point are accepted but ignored, and only the
    ''' across-timeframes flag makes the picture refresh.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        Dim sNativeInfo As String = String.Empty
        Dim bForceChange As Boolean
        Try

            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    moSettings.lLineStyle = Value
                Case enuTrendlineProp.enuLinePropWidth
                    moSettings.lLineWidth = Value
                Case enuTrendlineProp.enuLinePropColor
                    moSettings.lColor = Value
                Case enuTrendlineProp.enuLinePropDate1
                    ' Ignored while no provider exists, because the date cannot be converted to a
                    ' bar offset without one.
                    If Not moDP Is Nothing Then mfX1 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                Case enuTrendlineProp.enuLinePropDate2
                Case enuTrendlineProp.enuLinePropPrice1
                    mfY1 = Value
                Case enuTrendlineProp.enuLinePropPrice2
                Case enuTrendlineProp.enuLinePropTag
                    moSettings.lTag = Value
                Case enuGraphProp.enuGraphType
                    moSettings.GraphType = Value
                Case enuGraphProp.enuGraphPropChartZone
                    moSettings.nChartZone = Value
                Case enuGraphProp.enuGraphPropDataPeriod
                    moSettings.nPeriod = Value
                Case enuGraphProp.enuGraphPropDataCompression
                    moSettings.nCompression = Value
                Case enuGraphProp.enuGraphTPExchange
                    moSettings.sTPExchange = Value
                Case enuGraphProp.enuGraphActive
                    ' Marks the point as placed or unplaced, which changes how DoSelection and
                    ' MouseDown treat the next click.
                    mbRealLine = Value
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    moSettings.bShowAcrossTimeframes = Value
                    bForceChange = True
            End Select

            If (bForceChange) And (Not moPCD Is Nothing) Then moPCD.GraphChange(Me)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the settings blob; the position is restored here only when a provider is already
    ''' bound, otherwise Initialize does it once the provider arrives.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)
        Dim sNativeInfo As String = String.Empty
        Try
            Call moSettings.LoadFromBinary(oValue)
            mbRealLine = (moSettings.nRealLine <> 0)
            ' Requires both stored dates to be non-zero before converting; if this fails,
            ' mfX1/mfY1 keep their current values.
            If (mbRealLine) And (Not moDP Is Nothing) And (moSettings.dX1 <> Date.FromOADate(0)) And (moSettings.dX2 <> Date.FromOADate(0)) Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                mfY1 = moSettings.fY1
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub SetTag(ByVal oValue As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            moSettings.lTag = oValue
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return enuGraphType.enuGraphTypeTarget
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports whether the point at fX/fY hits the marker; passing False skips the centre-box test,
    ''' so only the arms and circle count.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function
            Delete = (DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the shared line-settings dialog modally under a localised title, returns whether the
    ''' user changed anything, and disposes the dialog.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oDlg As frmTrendLineSet = New frmTrendLineSet
            Call oDlg.Initialize(Me, moPCD)
            oDlg.Text = TL("Target Line Settings")
            oDlg.ShowDialog()
            DoSettings = oDlg.SettingsChanged
            oDlg.Dispose()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
#End Region

#Region "Private members"
    ''' <summary>
    ''' Draws the highlighted selection box 3 pixels around the point in device units, then restores
    ''' the picture's pen state so Draw is not affected.
    ''' </summary>
    Private Sub DrawSelection()
        Dim fX1 As Single, fY1 As Single
        Dim nOldDrawMode As enuPCDDrawMode
        Dim nOldLineStyle As enuLineStyle
        Dim lOldLineWidth As Short

        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)

        nOldDrawMode = moPCD.DrawMode
        nOldLineStyle = moPCD.LineStyle
        lOldLineWidth = moPCD.LineWidth

        ' Uses the same pen choice as Draw, so while dragging the box is also XOR-drawn and can be
        ' erased by drawing it again.
        moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        moPCD.DrawScale = 0

        moPCD.LineIntoMargin(22, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, HighLightColor(moPCD.BackColor))

        moPCD.LineStyle = nOldLineStyle
        moPCD.LineWidth = lOldLineWidth
        moPCD.DrawMode = nOldDrawMode
    End Sub

    ''' <summary>
    ''' Takes only the style fields and the across-timeframes flag from a defaults blob, keeping
    ''' position, timeframe and tag as they are.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oSet As CDrawSettingsTarget
        oSet = New CDrawSettingsTarget
        Call oSet.LoadFromBinary(abySettings)
        With moSettings
            .lColor = oSet.lColor
            .lLineStyle = oSet.lLineStyle
            .lLineWidth = oSet.lLineWidth
            .bShowAcrossTimeframes = oSet.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' Hit-tests a device-space point against the marker: an unplaced marker hits anywhere, points
    ''' outside the chart zone miss, and otherwise the centre box, cross arms or circle are tested
    ''' in that order.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
        DoSelection = enuSelect.enuSelectNone

        If Not mbRealLine Then
            ' Any click counts as a hit while the marker is unplaced, so MouseDown can place it.
            DoSelection = enuSelect.enuselectpoint2
            Exit Function
        End If

        Dim fX1 As Single, fY1 As Single
        Dim fXa As Single, fYa As Single
        Dim fXb As Single, fYb As Single

        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)

        ' Min and Max keep the bounds test correct even when the width or height passed in is
        ' negative.
        fXa = fOri_X
        fYa = fOri_Y
        fXb = fOri_X + fWidth
        fYb = fOri_Y + fHeight

        If (x < Math.Min(fXa, fXb)) Or (x > Math.Max(fXa, fXb)) Or (y < Math.Min(fYa, fYb)) Or (y > Math.Max(fYa, fYb)) Then Exit Function

        If bBoxes Then
            ' Within 3 pixels of the centre on both axes, matching the size of the drawn box.
            If Math.Abs(x - fX1) <= 3 And Math.Abs(y - fY1) <= 3 Then
                DoSelection = enuSelect.enuSelectAll
                Exit Function
            End If
        End If

        ' Arms and circle are tested with a 4-pixel tolerance; any hit selects the whole marker
        ' for moving.
        If PointOnSegment(x, y, fX1 - mfLen, fY1, fX1 + mfLen, fY1, 4) OrElse PointOnSegment(x, y, fX1, fY1 - mfLen, fX1, fY1 + mfLen, 4) OrElse PointOnArc(x, y, fX1 - mfRadius, fY1 - mfRadius, fX1 + mfRadius, fY1 + mfRadius, 4) Then DoSelection = enuSelect.enuSelectAll
    End Function
#End Region

    ''' <summary>
    ''' Creates the settings object up front, because nearly every member reads moSettings without a
    ''' Nothing check.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsTarget()
    End Sub

End Class
