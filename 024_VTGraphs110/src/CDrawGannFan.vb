' Draws and edits a Gann fan annotation on a chart: nine straight lines start at a first point and
' end at the second point's X, each at a height equal to the first Y plus a fixed multiple of the
' rise to the second point. Mouse handlers change the two endpoints in user coordinates (X as a
' bar position, Y as price), and Draw recomputes the line ends from them before painting. While a
' drag is in progress, mbMouseIn switches painting to XOR, so drawing the same picture twice
' erases it. The settings object holds the persisted state, with the X positions stored as dates
' so the fan can be placed again on other timeframes. Initialize or SetSettings must supply the
' picture and data source first, because Draw and the mouse handlers do nothing without them.
Option Strict Off
Option Explicit On

<Microsoft.VisualBasic.ComClass("232EA21A-771E-40F1-BA05-404076109B5B", "9AEEB77E-CA9C-4FFF-AFBC-93F16E52114E")> Public Class CDrawGannFan
    Inherits ZenveLor.CGraphBase

    '--- private enums ---------------------------------------------------------------------------------------------
    Private Enum enuSelect
        ''' <summary>
        ''' No part of the fan is under the mouse or being dragged.
        ''' </summary>
        enuSelectNone = 0
        ''' <summary>
        ''' Dragging moves only the first endpoint, the origin of every fan line.
        ''' </summary>
        enuSelectPoint1 = 1
        ''' <summary>
        ''' Dragging moves only the second endpoint; a fan that has not been placed yet also reports
        ''' this value, so its first drag sizes it.
        ''' </summary>
        enuSelectPoint2 = 2
        ''' <summary>
        ''' The mouse hit one of the fan lines, and dragging moves both endpoints by the same
        ''' offset.
        ''' </summary>
        enuSelectAll = 3
    End Enum

    '--- private members -------------------------------------------------------------------------------------------
    Private moPCD As ZenveLor.IOTPicture

    ''' <summary>
    ''' Part chosen at MouseDown; MouseMove reads it to decide which coordinates follow the mouse,
    ''' and MouseUp resets it to none.
    ''' </summary>
    Private mnSelect As enuSelect

    ''' <summary>
    ''' Whether the endpoint boxes are shown; changed through the Selected property, which redraws
    ''' the boxes when the value changes.
    ''' </summary>
    Private mbSelected As Boolean
    ''' <summary>
    ''' False until the fan has been placed; the first left MouseDown sets it, GetSettings stores
    ''' it, and SetSettings reads it back.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True while a left-button drag that hit the fan is in progress; Draw and DrawSelection use
    ''' XOR painting while it is set.
    ''' </summary>
    Private mbMouseIn As Boolean

    ''' <summary>
    ''' Holds style, timeframe, tag and the saved dates and prices that GetSettings and SetSettings
    ''' serialize.
    ''' </summary>
    Private moSettings As CDrawSettingsGannFan

    ''' <summary>
    ''' Endpoint coordinates in user units: X values are bar positions from ConvertDateToTBO, Y
    ''' values are prices.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single

    'Gann Fan slopes
    Private mafSlopes() As Single
    ''' <summary>
    ''' End height of each fan line, filled by CalculateGannFanLines with one entry per slope; New
    ''' sizes it to nine entries.
    ''' </summary>
    Private mafY() As Single
    ''' <summary>
    ''' X where every fan line ends, copied from mfX2 when the line ends are recomputed.
    ''' </summary>
    Private mfLastX As Single

    ' Used when moving the graphic
    Private mfX1Orig As Single
    ''' <summary>
    ''' Snapshot of the endpoints taken at left MouseDown; MouseUp compares against it to decide
    ''' whether to report a change.
    ''' </summary>
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single

    'Used when moving with the mouse
    Private mfX As Single
    ''' <summary>
    ''' Last mouse position in user units; MouseMove takes the difference from it to shift the whole
    ''' fan, then updates it.
    ''' </summary>
    Private mfY As Single
    ''' <summary>
    ''' Picture rectangle from the last Draw or MouseDown, kept so MouseUp can redraw without being
    ''' passed a rectangle.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

    '--- worker methods --------------------------------------------------------------------------------------------
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        ' Paints the selection boxes, then the fan lines from mfX1,mfY1 to mfLastX and each entry
        ' of mafY, with the 1x1 line drawn in a fixed colour and labelled with its angle while
        ' selected. The picture's draw mode is saved and restored, and DrawScale is reset to zero
        ' at the end.
        Dim sStack As String = String.Empty

        Dim sngSegmentAngle As Single
        Dim sngA As Single
        Dim sngB As Single
        Dim lCount As Integer
        Dim enLineStyle As ZenveLor.enuLineStyle
        Dim enPCDDrawMode As ZenveLor.enuPCDDrawMode

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            ' Nothing is drawn until the data source has records.
            If moDP.NumRec = 0 Then Exit Sub

            'Save picture parameters
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            'Draws the selection marks
            If mbSelected Then Call DrawSelection()

            ' A fan with both endpoints on the same spot has no slope to draw, so only the
            ' selection boxes appear.
            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

            'Set The Draw Mode to XOR while the mouse is moving the object
            enPCDDrawMode = moPCD.DrawMode

            enLineStyle = moSettings.lLineStyle
            ' XOR while dragging lets MouseUp erase the moving image by drawing it a second time;
            ' otherwise lines are painted normally.
            moPCD.DrawMode = IIf(mbMouseIn, ZenveLor.enuPCDDrawMode.enuDrawXorPen, ZenveLor.enuPCDDrawMode.enuDrawCopyPen)
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = enLineStyle
            moPCD.LineWidth = moSettings.lLineWidth

            'draw gann fan lines
            Call CalculateGannFanLines()
            For lCount = 0 To mafY.Length - 1
                ' Index 4 holds the slope 1.0 line, whose end is the second point itself.
                If lCount = 4 Then
                    'draw the center line
                    sngA = System.Math.Abs(moPCD.XUserToDev(mfLastX, mlScale) - moPCD.XUserToDev(mfX1, mlScale))
                    sngB = System.Math.Abs(moPCD.YUserToDev(mafY(lCount), mlScale) - moPCD.YUserToDev(mfY1, mlScale))
                    sngSegmentAngle = CInt(System.Math.Atan(sngB / sngA) * 180 / System.Math.PI)
                    ' The centre line uses a fixed colour argument instead of the settings colour
                    ' used by the other eight lines.
                    moPCD.Line(0, mfX1, mfY1, mfLastX, mafY(lCount), 255)

                    'write the gann angle
                    If mbSelected Then Call DrawLabel(CStr(sngSegmentAngle) & "º", mfLastX, mafY(lCount))
                Else
                    'draw a gann line
                    moPCD.Line(0, mfX1, mfY1, mfLastX, mafY(lCount), moSettings.lColor)
                End If
            Next lCount

            moPCD.DrawScale = 0
            moPCD.DrawMode = enPCDDrawMode

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one property by id; unknown ids give 0, and the alert property always reads False.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim sStack As String = String.Empty

        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    GetProperties = moSettings.lLineStyle
                Case enuTrendlineProp.enuLinePropWidth
                    GetProperties = moSettings.lLineWidth
                Case enuTrendlineProp.enuLinePropColor
                    GetProperties = moSettings.lColor
                ' Dates are derived from the current X position, so they follow any drag; without
                ' a data source the current time is returned.
                Case enuTrendlineProp.enuLinePropDate1
                    If Not moDP Is Nothing Then
                        GetProperties = modGraphMain.ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If
                Case enuTrendlineProp.enuLinePropDate2
                    If Not moDP Is Nothing Then
                        GetProperties = modGraphMain.ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If
                Case enuTrendlineProp.enuLinePropPrice1
                    GetProperties = mfY1
                Case enuTrendlineProp.enuLinePropPrice2
                    GetProperties = mfY2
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
                Case enuTrendlineProp.enuLinePropAlert
                    GetProperties = False
                Case Else
                    GetProperties = 0
            End Select

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Serializes the settings for storage, first copying the live coordinates into them. Returns
    ''' Nothing for an empty fan, so such a fan is not saved.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim sStack As String = String.Empty

        Try
            If IsEmpty Then
                GetSettings = Nothing
                Exit Function
            End If

            If Not moDP Is Nothing Then
                ' X positions are turned into dates only when the chart's timeframe matches the
                ' one the settings were made on; on any other timeframe the stored dates stay as
                ' they were.
                If moDP.Periodicity = moSettings.nPeriod And moDP.Compression = moSettings.nCompression Then
                    moSettings.dX1 = modGraphMain.ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = modGraphMain.ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If

            ' Stores whether the fan has been placed, so SetSettings can tell a saved fan from
            ' default settings.
            moSettings.nRealLine = CByte(mbRealLine)
            GetSettings = moSettings.WriteToBinary()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the caller-assigned tag kept in the settings.
    ''' </summary>
    Public Overrides Function GetTag() As Object
        Dim sStack As String = String.Empty

        Try
            GetTag = moSettings.lTag

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Binds the picture and data source. A fan not yet placed takes default style and the data
    ''' source's timeframe; a placed fan has its endpoints rebuilt from the saved dates and prices.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture, ByVal oGraphManager As ZenveLor.IOTGraphManager, ByVal oDP As ZenveLor.COTDPBase)
        Dim sStack As String = String.Empty
        Dim vDefault As Object

        Try
            moDP = oDP
            moPCD = oPicture

            ' Without a data source no dates can be converted, so the remaining setup waits for a
            ' later call.
            If moDP Is Nothing Then Exit Sub

            If mbRealLine = False Then
                'set the default settings
                If moPCD.GetDefaultSettings(moSettings.GraphType, vDefault) Then
                    SetDefaultSettings(vDefault)
                Else
                    moSettings.lColor = moPCD.Palette(ZenveLor.enuPCDPalette.enuPalGraphLine)
                End If

                ' A new fan records the timeframe it is drawn on, which GetSettings and IsOutdated
                ' compare against later.
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                ' Both saved dates must be set (not the zero OLE date) to rebuild the fan;
                ' otherwise it is treated as not placed.
                If moSettings.dX1 <> System.DateTime.FromOADate(0) And moSettings.dX2 <> System.DateTime.FromOADate(0) Then
                    'Realline gets initialized with the saved settings
                    mfX1 = modGraphMain.ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = modGraphMain.ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                Else
                    mbRealLine = False
                End If
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' True only when a data source is bound, the fan is not selected, and either X is at or below
    ''' zero or both endpoints coincide. With no data source bound it reads False.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sStack As String = String.Empty

            Try
                IsEmpty = (Not moDP Is Nothing) And (Not mbSelected) And _
                (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2))

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Decides whether a saved fan still fits the visible area given by the date range and the
    ''' rectangle fX1,fY1 to fX2,fY2. When only part of its trendline crosses the rectangle, the
    ''' stored dates and prices are moved to the clipped points and the result is False.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As ZenveLor.COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim sStack As String = String.Empty

        Dim bX1IsInside As Boolean
        Dim bX2IsInside As Boolean
        Dim ptMinMax As ZenveLor.TypePoint
        Dim ptMax As ZenveLor.TypePoint
        Dim ptP1 As ZenveLor.TypePoint
        Dim ptP2 As ZenveLor.TypePoint
        Dim tP1 As ZenveLor.TypePoint
        Dim tP2 As ZenveLor.TypePoint
        Dim dXchg As Date

        Try
            ' The date bounds may arrive in either order; they are swapped so dMinX is the earlier
            ' one.
            If dMinX > dMaxX Then
                dXchg = dMinX
                dMinX = dMaxX
                dMaxX = dXchg
            End If

            ' Normalises the rectangle corners so the point tests work whichever corner was passed
            ' first.
            With ptMinMax
                .dX = System.Math.Min(fX1, fX2)
                .dY = System.Math.Min(fY1, fY2)
            End With

            With ptMax
                .dX = System.Math.Max(fX1, fX2)
                .dY = System.Math.Max(fY1, fY2)
            End With

            With moSettings
                ' Either saved date outside the date range makes the fan outdated without further
                ' checks.
                If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Then
                    IsOutdated = True
                    Exit Function
                End If

                ' A compression of zero or below cannot be used to convert dates, so the fan is
                ' reported outdated.
                If .nCompression <= 0 Then
                    IsOutdated = True
                    Exit Function
                End If

                ' A fan shown on all timeframes is positioned with the chart's timeframe;
                ' otherwise with the timeframe it was drawn on.
                If .bShowAcrossTimeframes = True Then
                    ptP1.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
                    ptP1.dY = .fY1
                    ptP2.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
                    ptP2.dY = .fY2
                Else
                    ptP1.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
                    ptP1.dY = .fY1
                    ptP2.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
                    ptP2.dY = .fY2
                End If

                ' An endpoint inside the rectangle means the fan is visible and needs no change.
                bX1IsInside = VelnoMex.modGraphUtils.PointInRect(ptP1, ptMinMax, ptMax, True)
                bX2IsInside = VelnoMex.modGraphUtils.PointInRect(ptP2, ptMinMax, ptMax, True)

                If bX1IsInside Or bX2IsInside Then
                    'Visible
                    IsOutdated = False
                    Exit Function
                End If

                ' With neither endpoint inside, a Gann fan is kept as it is on a foreign timeframe
                ' and reported outdated on its own timeframe, without the line clipping below.
                If moSettings.GraphType = ZenveLor.enuGraphType.enuGraphTypeGannFan Then
                    'NOTE: When an annotation object is visible in the base timeframe only, it will be treated as a manual object
                    'The check on Periodicity & Compression in case of "Show across timeframes" is done in the ActiveX because
                    'for this object type there is only one settings set per object, not one per compression/periodicity set
                    'If it's outdated, the object manager will call SetSettings and move it to the right coordinates
                    If (bX1IsInside Or bX2IsInside) = False Then
                        If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                            IsOutdated = False
                        Else
                            IsOutdated = True
                        End If

                        Exit Function
                    End If
                End If
            End With

            ' For other graph types, when the segment misses the rectangle the same timeframe rule
            ' decides the result.
            If Not VelnoMex.modGraphUtils.IntersectLineRect(ptP1, ptP2, ptMinMax, ptMax, tP1, tP2) Then
                'No visible trendline found
                If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                    IsOutdated = False
                    Exit Function
                Else
                    IsOutdated = True
                    Exit Function
                End If
            End If

            ' The segment does cross the rectangle, so its clipped ends replace the saved points;
            ' X is rounded to a whole bar before converting back to a date.
            With moSettings
                If .bShowAcrossTimeframes = True Then
                    .dX1 = oDP.ConvertTBOToDate(CInt(tP1.dX), oDP.Periodicity, oDP.Compression)
                    .dX2 = oDP.ConvertTBOToDate(CInt(tP2.dX), oDP.Periodicity, oDP.Compression)
                Else
                    .dX1 = oDP.ConvertTBOToDate(CInt(tP1.dX), .nPeriod, .nCompression)
                    .dX2 = oDP.ConvertTBOToDate(CInt(tP2.dX), .nPeriod, .nCompression)
                End If

                .fY1 = tP1.dY
                .fY2 = tP2.dY
            End With

            IsOutdated = False

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Starts a click or drag: hit-tests the fan, and on the left button records the drag state and
    ''' snapshot. Returns True, and marks the fan selected, when the press hit it.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sStack As String = String.Empty
        Dim enSelect As enuSelect

        Try
            'Save picture parameters
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            'Needed to fix selection problem when the selection of the trendline overlapps another one.
            If mbMouseIn = True Then
                Call Me.MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            'Check on the selection inside or outside the drawing
            enSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            'Check if the left button is pressed
            If (nButton And ZenveLor.enuMouseButtons.enuLeftButton) <> 0 Then
                'Initialize movement parameters
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2

                'Set moving flag
                mnSelect = enSelect

                'Saves the record associated with the Mouse Down
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

                'Initialize XUser and YUser parameters for movement and area change
                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                ' The first press on an unplaced fan puts both endpoints at the mouse; DoSelection
                ' returned Point2 for it, so dragging then pulls out the second point.
                If Not mbRealLine Then
                    ' Real time drawing should begin here
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If
            End If

            MouseDown = (enSelect <> enuSelect.enuSelectNone)
            ' Setting Selected redraws the boxes only when the selection state changes.
            Selected = (enSelect <> enuSelect.enuSelectNone)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Moves the dragged part to follow the mouse; returns True while a drag is in progress and
    ''' exits without change otherwise.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sStack As String = String.Empty
        Dim bPriceMagnet As Boolean
        Dim fPriceHigh As Single
        Dim fPriceLow As Single

        Try
            If mbMouseIn = False Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            MouseMove = True

            ' The price magnet is used only when one endpoint is dragged, so moving the whole fan
            ' keeps its exact offsets.
            bPriceMagnet = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)

            ' The converted X and Y arrive in fPriceHigh and fPriceLow respectively and are used
            ' that way below.
            moPCD.PointDevToUser(fX, fY, fPriceHigh, fPriceLow, bPriceMagnet, mlScale)

            'Do we need to resize point1 or point2
            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fPriceHigh
                    mfY1 = fPriceLow
                Case enuSelect.enuSelectPoint2
                    mfX2 = fPriceHigh
                    mfY2 = fPriceLow
                ' The whole fan shifts by the mouse's movement since the last step; for example
                ' mfX = 10 and a new X of 12 add 2 to both X endpoints.
                Case enuSelect.enuSelectAll
                    mfX1 += fPriceHigh - mfX
                    mfY1 += fPriceLow - mfY
                    mfX2 += fPriceHigh - mfX
                    mfY2 += fPriceLow - mfY
            End Select

            'Saves the X & Y user coordinates for next movement step
            mfX = fPriceHigh
            mfY = fPriceLow

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Ends a drag: erases the XOR image, snaps X to whole bars, paints the final fan, and reports
    ''' a change if any endpoint moved. Returns True only when a drag was in progress.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sStack As String = String.Empty

        Try
            If mbMouseIn = False Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            ' mbMouseIn is still True here, so this draw is in XOR mode and removes the image left
            ' by the last move.
            Call Me.Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            'Updates the States array for the next object's State
            mbMouseIn = False

            ' Adjust line coordinates
            mfX1 = System.Math.Round(mfX1)
            mfX2 = System.Math.Round(mfX2)

            ' With mbMouseIn cleared, this draw paints the fan normally at its rounded position.
            Call Me.Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            mnSelect = enuSelect.enuSelectNone

            'If a manual object is being moved invalidate its base compression
            'when IsMoved is called from the picture it will set it correctly to true
            If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Then
                moPCD.GraphChange(Me)
            End If

            MouseUp = True

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    '--- properties ------------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Name() As String
        Get
            ' Builds a display name from the class name, followed by the data source's symbol when
            ' one is bound.
            Dim sStack As String = String.Empty
            Dim sName As String

            Try
                sName = "CDrawGannFan: "
                If Not moDP Is Nothing Then
                    sName = sName & moDP.Symbol
                End If

                Name = sName

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
        End Get
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Dim sStack As String = String.Empty

            Try
                ' The getter reports mbSelected, so it reads True while the handles are shown,
                ' also after MouseUp.
                Selected = mbSelected

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            ' The boxes are redrawn only when the value really changes.
            Dim bRedraw As Boolean

            bRedraw = (mbSelected <> Value)

            mbSelected = Value

            If bRedraw Then
                Call DrawSelection()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets one property by id; unknown ids are ignored. Only the show-across-timeframes flag asks
    ''' the picture to redraw through GraphChange.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        Dim sStack As String = String.Empty
        Dim bRedrawPicture As Boolean

        Try
            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    moSettings.lLineStyle = CInt(Value)
                Case enuTrendlineProp.enuLinePropWidth
                    moSettings.lLineWidth = CInt(Value)
                Case enuTrendlineProp.enuLinePropColor
                    moSettings.lColor = CInt(Value)
                ' Dates are converted to bar positions at once, and only when a data source is
                ' bound; otherwise the value is dropped.
                Case enuTrendlineProp.enuLinePropDate1
                    If Not moDP Is Nothing Then
                        mfX1 = modGraphMain.ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If
                Case enuTrendlineProp.enuLinePropDate2
                    If Not moDP Is Nothing Then
                        mfX2 = modGraphMain.ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If
                Case enuTrendlineProp.enuLinePropPrice1
                    mfY1 = CSng(Value)
                Case enuTrendlineProp.enuLinePropPrice2
                    mfY2 = CSng(Value)
                Case enuTrendlineProp.enuLinePropTag
                    moSettings.lTag = CInt(Value)
                Case enuGraphProp.enuGraphType
                    moSettings.GraphType = CType(Value, ZenveLor.enuGraphType)
                Case enuGraphProp.enuGraphPropChartZone
                    moSettings.nChartZone = CType(Value, ZenveLor.enuPCDChartZone)
                Case enuGraphProp.enuGraphPropDataPeriod
                    moSettings.nPeriod = CType(Value, ZenveLor.enuPeriodicity)
                Case enuGraphProp.enuGraphPropDataCompression
                    moSettings.nCompression = CShort(Value)
                Case enuGraphProp.enuGraphTPExchange
                    moSettings.sTPExchange = CStr(Value)
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    moSettings.bShowAcrossTimeframes = CBool(Value)
                    bRedrawPicture = True
            End Select

            If bRedrawPicture And Not moPCD Is Nothing Then
                moPCD.GraphChange(Me)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads serialized settings and, for a placed fan with a bound data source and both dates set,
    ''' rebuilds the endpoints from them.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)
        Dim sStack As String = String.Empty

        Try
            moSettings.LoadFromBinary(oValue)

            mbRealLine = moSettings.nRealLine

            'When a trend line is selected and it's a real line
            'the Settings has to be saved with the default setting set
            'This is why we have to check for fX1,fX2 here when a general object has been drawn
            'In this case the fX1,fX2 values are 0
            'Otherwise is done in Initialize because the DP is not set yet here
            If mbRealLine And Not moDP Is Nothing And moSettings.dX1 <> System.DateTime.FromOADate(0) And moSettings.dX2 <> System.DateTime.FromOADate(0) Then
                mfX1 = modGraphMain.ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                mfX2 = modGraphMain.ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the tag as an integer in the settings, from where GetTag and GetProperties read it.
    ''' </summary>
    Public Overrides Sub SetTag(ByVal oValue As Object)
        Dim sStack As String = String.Empty

        Try
            moSettings.lTag = CInt(oValue)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the Gann fan graph type.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As ZenveLor.enuGraphType
        Get
            Dim sStack As String = String.Empty

            Try
                Type = ZenveLor.enuGraphType.enuGraphTypeGannFan

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            End Try
        End Get
    End Property

    '--- new methods -----------------------------------------------------------------------------------------------
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        ' Hit-tests the point for deletion, ignoring the endpoint boxes, so only a hit on a fan
        ' line counts. Before the fan is placed DoSelection reports Point2, so this returns True
        ' then.
        Dim sStack As String = String.Empty

        Dim enSelect As enuSelect

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            'Check on the selection inside or outside the drawing
            enSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)

            Delete = (enSelect <> enuSelect.enuSelectNone)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the shared trendline settings dialog modally under a Gann fan title and returns
    ''' whether the user changed anything; the dialog is disposed afterwards.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sStack As String = String.Empty

        Try
            Dim oFrm As frmTrendLineSet = New frmTrendLineSet

            oFrm.Initialize(CType(Me, ZenveLor.IOTGraph), moPCD)
            oFrm.Text = ZenveLor.modLocalize.TL("Gann Fan Study Settings")
            oFrm.ShowDialog()
            DoSettings = oFrm.SettingsChanged
            oFrm.Dispose()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Paints a 6 by 6 pixel box around each endpoint in device coordinates. Used while a drag is
    ''' in progress, XOR mode makes a second call erase the boxes; line style, width and draw mode
    ''' are restored afterwards.
    ''' </summary>
    Private Sub DrawSelection()
        'NOTE: Don't add the busy icons here it takes too much time, the selection draw is done with primitives

        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fY2 As Single
        Dim enDrawMode As ZenveLor.enuPCDDrawMode
        Dim enLineStyle As ZenveLor.enuLineStyle
        Dim nLineWidth As Short

        'Draw all boxes in Xor mode with  the same color applied
        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)
        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fY2 = moPCD.YUserToDev(mfY2, mlScale)

        enDrawMode = moPCD.DrawMode
        enLineStyle = moPCD.LineStyle
        nLineWidth = moPCD.LineWidth

        moPCD.DrawMode = IIf(mbMouseIn = True, ZenveLor.enuPCDDrawMode.enuDrawXorPen, ZenveLor.enuPCDDrawMode.enuDrawCopyPen)

        moPCD.LineStyle = ZenveLor.enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        ' The boxes are placed in device pixels, so the user scale is switched off.
        moPCD.DrawScale = 0 ' Use device coordinates

        'Draws the two boxes with relative color
        moPCD.Line(ZenveLor.enuLineFlags.B, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, VelnoMex.modGraphUtils.HighLightColor(moPCD.BackColor))
        moPCD.Line(ZenveLor.enuLineFlags.B, fX2 - 3, fY2 - 3, fX2 + 3, fY2 + 3, VelnoMex.modGraphUtils.HighLightColor(moPCD.BackColor))

        'Restore picture style properties
        moPCD.LineStyle = enLineStyle
        moPCD.LineWidth = nLineWidth
        moPCD.DrawMode = enDrawMode
    End Sub

    ''' <summary>
    ''' Copies only colour, line style, width and the timeframe flag from a default settings blob,
    ''' leaving dates, prices and timeframe untouched.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oSetting As CDrawSettingsGannFan

        oSetting = New CDrawSettingsGannFan
        oSetting.LoadFromBinary(abySettings)

        With moSettings
            .lColor = oSetting.lColor
            .lLineStyle = oSetting.lLineStyle
            .lLineWidth = oSetting.lLineWidth
            .bShowAcrossTimeframes = oSetting.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' Hit-tests a device-space point against the fan and returns which part it touches. A fan not
    ''' yet placed returns Point2 so the first drag sizes it. When bBoxes is False the endpoint
    ''' boxes are skipped.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fY2 As Single
        Dim fRectX1 As Single
        Dim fRectY1 As Single
        Dim fRectX2 As Single
        Dim fRectY2 As Single

        Dim lCount As Integer

        DoSelection = enuSelect.enuSelectNone

        ' Only a placed fan has endpoints worth testing.
        If mbRealLine Then
            ' Picture coordinates
            fX1 = moPCD.XUserToDev(mfX1, mlScale)
            fY1 = moPCD.YUserToDev(mfY1, mlScale)
            fX2 = moPCD.XUserToDev(mfX2, mlScale)
            fY2 = moPCD.YUserToDev(mfY2, mlScale)

            ' Rectangle coordinates
            fRectX1 = fOri_X
            fRectY1 = fOri_Y
            fRectX2 = fOri_X + fWidth
            fRectY2 = fOri_Y + fHeight

            ' If the mouse point is inside the rectangle
            If (x >= System.Math.Min(fRectX1, fRectX2)) And _
            (x <= System.Math.Max(fRectX1, fRectX2)) And _
            (y >= System.Math.Min(fRectY1, fRectY2)) And _
            (y <= System.Math.Max(fRectY1, fRectY2)) Then

                ' Check if the point is on one of the boxes
                If bBoxes And (System.Math.Abs(x - fX1) <= 3 And System.Math.Abs(y - fY1) <= 3) Then
                    DoSelection = enuSelect.enuSelectPoint1
                ElseIf bBoxes And (System.Math.Abs(x - fX2) <= 3 And System.Math.Abs(y - fY2) <= 3) Then
                    DoSelection = enuSelect.enuSelectPoint2
                Else
                    ' If the point is on one of the lines
                    For lCount = 0 To mafY.Length - 1
                        fY2 = moPCD.YUserToDev(mafY(lCount), mlScale)
                        If VelnoMex.modGraphUtils.PointOnSegment(x, y, fX1, fY1, fX2, fY2, 4) Then
                            DoSelection = enuSelect.enuSelectAll
                            Exit For
                        End If
                    Next lCount
                End If
            End If
        Else
            ' Real time drawing should select point2
            DoSelection = enuSelect.enuSelectPoint2
        End If
    End Function

    ''' <summary>
    ''' Fills mafY with each line's end height: first Y plus slope times the rise from the first to
    ''' the second Y. For example Y1 = 100 and Y2 = 110 give 101.25 for slope 0.125, 110 for slope 1
    ''' and 180 for slope 8. A vertical fan (equal X values) leaves mafY and mfLastX as they were.
    ''' </summary>
    Private Sub CalculateGannFanLines()
        Dim lCount As Integer

        If mfX1 = mfX2 Then Exit Sub

        For lCount = 0 To mafY.Length - 1
            mafY(lCount) = mfY1 + mafSlopes(lCount) * (mfY2 - mfY1)
        Next lCount

        ' Index 4 has slope 1.0, so this sets the second Y to the 1x1 line's end height.
        mfY2 = mafY(4)

        mfLastX = mfX2
    End Sub

    '---------------------------------------------------------------------------
    Private Sub DrawLabel(ByVal sLabel As String, ByVal fX As Single, ByVal fY As Single)
        '---
        ' Spacing is about 2 pixels
        '---
        Const lPIXELS As Integer = 2

        ' Writes a text label next to a point, offset by about two pixels converted to user units.
        ' The vertical offset sign depends on whether the fan runs left or right.
        Dim sngSpaceX As Single
        Dim sngSpaceY As Single
        Dim fPosX As Single
        Dim fPosY As Single
        Dim lDrawScale As Integer

        sngSpaceX = System.Math.Abs(moPCD.XDevToUser(lPIXELS, mlScale) - moPCD.XDevToUser(0, mlScale))
        sngSpaceY = System.Math.Abs(moPCD.YDevToUser(lPIXELS, mlScale) - moPCD.YDevToUser(0, mlScale))
        ' For a fan drawn left to right the label shifts one way vertically, and for one drawn
        ' right to left it shifts the other way.
        sngSpaceY = System.Math.Abs(sngSpaceY) * IIf(mfX1 < mfX2, -1, 1)

        ' The label position is converted to device pixels before drawing, so the scale is
        ' switched off and restored afterwards.
        lDrawScale = moPCD.DrawScale
        moPCD.DrawScale = 0

        ' Center
        fPosX = moPCD.XUserToDev(fX - sngSpaceX, mlScale)
        fPosY = moPCD.YUserToDev(fY + sngSpaceY, mlScale)

        moPCD.Text(sLabel, fPosX, fPosY, 0, 0, moPCD.Palette(ZenveLor.enuPCDPalette.enuPalGraphText), Nothing, ZenveLor.enuTextFormat.enuTextFormatVCenter)

        moPCD.DrawScale = lDrawScale
    End Sub

    ''' <summary>
    ''' Creates the settings object and the slope table, and sizes mafY to one entry per slope.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsGannFan()
        ' The Gann angles 1x8 to 8x1; the 1x1 line is index 4.
        mafSlopes = New Single() {0.125!, 0.25!, 1 / 3.0!, 0.5!, 1.0!, 2.0!, 3.0!, 4.0!, 8.0!}
        ReDim mafY(mafSlopes.Length - 1)
    End Sub

End Class
