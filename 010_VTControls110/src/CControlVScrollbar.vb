''' <summary>
''' Draws a vertical scrollbar into its own buffer: two arrows, a band and a slider that can be
''' dragged. It turns mouse input into changes of an integer value kept between Min and Max. Mouse
''' handlers set press and hover flags and mark the control dirty. Draw then rebuilds the buffer
''' only when it is dirty or has moved, and uses CalculateSliderPosition to map the value onto the
''' pixel track. MouseDown records where the slider was grabbed, and MouseMove uses that offset with
''' CalculateScrollBarValue to turn the pointer position back into a value. Arrow, track and wheel
''' steps raise Change, while dragging raises Scroll.
''' </summary>
<ComClass("47CDB519-01E0-4FCF-B0D1-AEEAF8E78869", "CE1AEB68-5D63-46A3-8126-8999C35546FE", "5CEF81DE-9B8B-4A32-9692-C2D2D2E68B5F")>
Public Class CControlVScrollbar
    Inherits CControlBase

    Public Sub New()
        MyBase.New(IVTControls.enuControlTypes.enuControlsVScrollbar, IVTControls.enuTextureID.enuTextureVScrollbar)
    End Sub

    ''' <summary>
    ''' Raised with True when a click or wheel step changes the value. Raised with False on every
    ''' set of Value, even when the clamped value equals the old one.
    ''' </summary>
    Public Event Change(ByVal bMouseClick As Boolean)
    ''' <summary>
    ''' Raised only while the slider is dragged, and only when the pointer moves the value to a
    ''' different integer.
    ''' </summary>
    Public Event Scroll()

    '******************************************************************************************************************************
    '* (CLASS) CControlVScrollbar
    '* ------------------------------------------------------------------------------------------------------------------------------
    '* Description:
    '*   Creates a Scrollbar object.
    '******************************************************************************************************************************

    Private mbLeftClick As Boolean
    Private mbRightClick As Boolean
    ''' <summary>
    ''' Set in MouseDown when the press lands on the top or bottom arrow. DrawScrollbar shows that
    ''' arrow in its pressed look until MouseUp or Reset clears the flag.
    ''' </summary>
    Private mbTopClick As Boolean
    Private mbBottomClick As Boolean
    ''' <summary>
    ''' Pointer position minus slider position at the moment of the press. A drag subtracts it so
    ''' the grabbed point stays under the pointer and the slider's corner does not jump to it.
    ''' </summary>
    Private mfSliderOffsetX As Single
    Private mfSliderOffsetY As Single

    Protected moFontBold As stdole.Font

    ''' <summary>
    ''' The setters and every clamp in the handlers keep mlMin &lt;= mlValue &lt;= mlMax.
    ''' SmallChange and LargeChange are not checked, so they may be zero or negative.
    ''' </summary>
    Private mlMin As Integer
    Private mlMax As Integer
    Private mlValue As Integer
    Private mlSmallChange As Integer
    Private mlLargeChange As Integer

    Public Overloads ReadOnly Property VTControls() As IVTControls
        Get
            Dim sNative As String = String.Empty
            Try
                VTControls = Me
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
    End Property

    Public Property Min() As Integer
        Get
            Dim sNative As String = String.Empty
            Try
                Min = mlMin
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Raising Min pulls Max and Value up with it: with Min 0, Max 10 and Value 5, setting
            ' Min to 20 gives Max 20 and Value 20. No Change event is raised here.
            mbDirty = True
            mlMin = Value
            If mlMax < Value Then mlMax = Value
            If mlValue < Value Then mlValue = Value
        End Set
    End Property

    Public Property Max() As Integer
        Get
            Dim sNative As String = String.Empty
            Try
                Max = mlMax
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Works like the Min setter in reverse: a Max below Min or Value drags them down. For
            ' example, Min 5 and Value 8, then Max set to 3, gives Min 3 and Value 3.
            mbDirty = True
            mlMax = Value
            If mlMin > Value Then mlMin = Value
            If mlValue > Value Then mlValue = Value
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Dim sNative As String = String.Empty
            Try
                Value = mlValue
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range values are clamped rather than rejected: with a range of 0..10, setting
            ' 15 stores 10.
            If Value < mlMin Then
                Value = mlMin
            ElseIf Value > mlMax Then
                Value = mlMax
            End If
            mbDirty = True
            mlValue = Value
            ' False tells handlers this change came from code rather than from the mouse.
            RaiseEvent Change(False)
        End Set
    End Property

    Public Property SmallChange() As Integer
        Get
            Dim sNative As String = String.Empty
            Try
                SmallChange = mlSmallChange
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Step size for arrow clicks, and for wheel steps when bit 4 of the key flags is set.
            mlSmallChange = Value
        End Set
    End Property

    Public Property LargeChange() As Integer
        Get
            Dim sNative As String = String.Empty
            Try
                LargeChange = mlLargeChange
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Step size for clicks on the track beside the slider and for plain wheel steps.
            mlLargeChange = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps the current value to the slider's pixel offset inside the control. The source range
    ''' starts at Min and spans Max - Min, with 1 used instead when that difference is not positive.
    ''' The target range starts after the top arrow and spans the control size less both arrows and
    ''' the slider. For example, with height 200, arrow 16 and slider 16, the track starts at 16 and
    ''' is 152 pixels long. The result is relative to the control, so callers add its position.
    ''' </summary>
    Private Sub CalculateSliderPosition(ByRef oTexture As CTexturedSquare, ByRef fSliderX As Single, ByRef fSliderY As Single)
        Dim udtActualScale As ZenveLor.tScale
        Dim udtCurrentScale As ZenveLor.tScale
        udtCurrentScale.fOriginX = mlMin
        udtCurrentScale.fOriginY = mlMin
        udtCurrentScale.fWidth = VelnoMex.modUtility.TIIf(mlMax - mlMin > 0, mlMax - mlMin, 1)
        udtCurrentScale.fHeight = VelnoMex.modUtility.TIIf(mlMax - mlMin > 0, mlMax - mlMin, 1)
        udtActualScale.fOriginX = oTexture.nPXWidthArrow
        udtActualScale.fOriginY = oTexture.nPXHeightArrow
        udtActualScale.fWidth = mfWidth - 2 * oTexture.nPXWidthArrow - oTexture.nPXWidthSlider
        udtActualScale.fHeight = mfHeight - 2 * oTexture.nPXHeightArrow - oTexture.nPXHeightSlider
        ' When Max equals Min, 0.5 is added to the value, which is half of the substitute one-unit
        ' range. This keeps the slider from resting at the start of the track.
        VelnoMex.CUtility.ScaleCoordinates(udtCurrentScale, False, udtActualScale, False, mlValue + VelnoMex.modUtility.TIIf(mlMax = mlMin, 0.5F, 0F), mlValue + VelnoMex.modUtility.TIIf(mlMax = mlMin, 0.5F, 0F), fSliderX, fSliderY)
    End Sub

    ''' <summary>
    ''' Does the reverse of CalculateSliderPosition: maps a pixel position relative to the control
    ''' back into the Min..Max range and stores it in mlValue. The grab offset has already been
    ''' removed from the pixel inputs by the caller.
    ''' </summary>
    Private Sub CalculateScrollBarValue(ByRef oTexture As CTexturedSquare, ByVal fSliderX As Single, ByVal fSliderY As Single)
        Dim fValueX As Single
        Dim fValueY As Single
        Dim udtActualScale As ZenveLor.tScale
        Dim udtCurrentScale As ZenveLor.tScale
        udtCurrentScale.fOriginX = mlMin
        udtCurrentScale.fOriginY = mlMin
        udtCurrentScale.fWidth = mlMax - mlMin
        udtCurrentScale.fHeight = mlMax - mlMin
        udtActualScale.fOriginX = oTexture.nPXWidthArrow
        udtActualScale.fOriginY = oTexture.nPXHeightArrow
        udtActualScale.fWidth = mfWidth - 2 * oTexture.nPXWidthArrow - oTexture.nPXWidthSlider
        udtActualScale.fHeight = mfHeight - 2 * oTexture.nPXHeightArrow - oTexture.nPXHeightSlider
        VelnoMex.CUtility.ScaleCoordinates(udtActualScale, False, udtCurrentScale, False, fSliderX, fSliderY, fValueX, fValueY)
        ' The Y result is used for this vertical type. The X result would apply only if the
        ' control type were the horizontal one.
        mlValue = VelnoMex.modUtility.TIIf(mnControlType = IVTControls.enuControlTypes.enuControlsHScrollbar, fValueX, fValueY)
        ' Clamped because dragging past either end of the track produces values outside the range.
        mlValue = VelnoMex.modUtility.TIIf(mlValue < mlMin, mlMin, mlValue)
        mlValue = VelnoMex.modUtility.TIIf(mlValue > mlMax, mlMax, mlValue)
    End Sub

    ''' <summary>
    ''' Rebuilds the buffer only when dirty, drawing top arrow, bottom arrow, band and slider in
    ''' that order so the slider lies on top of the band. When not dirty, the cached buffer is
    ''' simply drawn again.
    ''' </summary>
    Private Sub DrawScrollbar(ByVal fX As Single, ByVal fY As Single)
        Dim fTextureX As Single
        Dim fTextureY As Single
        Dim fSliderX As Single
        Dim fSliderY As Single
        Dim oTexture As CTexturedSquare

        If mbDirty Then
            ' Sends drawing into this control's buffer and empties it before the four parts are
            ' added.
            moPicture.EnableBuffer(mlBuffer, True, 0)
            moPicture.ClearBuffer(mlBuffer)

            ' fX and fY arrive as the parent's origin; adding the control's own position gives the
            ' screen placement.
            fX = fX + mfX
            fY = fY + mfY

            oTexture = modMain.gaoTexture(mnStyle)

            If mbMouseOver Then
                ' Hover shifts every part's texture coordinates by an offset expressed as a
                ' fraction of the bitmap size. For example, 32 pixels on a 256-pixel bitmap
                ' becomes 0.125.
                fTextureX = (1 * oTexture.nOffsetX_MouseOver) / (oTexture.nBitmapSize)
                fTextureY = (1 * oTexture.nOffsetY_MouseOver) / (oTexture.nBitmapSize)
            End If

            '//      Top-Arrow
            If mbTopClick Then
                ' A pressed arrow adds the clicked offset on top of any hover offset.
                moPicture.Texture(mlTexture, -1, oTexture.fTU1, oTexture.fTV1, oTexture.fTU1 + (1 * oTexture.nPXWidth) / (oTexture.nBitmapSize), oTexture.fTV1 + (oTexture.nPXHeightArrow) / (oTexture.nBitmapSize), (1 * oTexture.nOffsetX_TopBottomClicked) / (oTexture.nBitmapSize) + fTextureX, (1 * oTexture.nOffsetY_TopBottomClicked) / (oTexture.nBitmapSize) + fTextureY, fX, fY, oTexture.nPXWidth, oTexture.nPXHeightArrow)
            Else
                moPicture.Texture(mlTexture, -1, oTexture.fTU1, oTexture.fTV1, oTexture.fTU1 + (1 * oTexture.nPXWidth) / (oTexture.nBitmapSize), oTexture.fTV1 + (oTexture.nPXHeightArrow) / (oTexture.nBitmapSize), fTextureX, fTextureY, fX, fY, oTexture.nPXWidth, oTexture.nPXHeightArrow)
            End If

            '//      Bottom-Arrow
            If mbBottomClick Then
                ' The bottom arrow is placed at the control's bottom edge minus one arrow height.
                moPicture.Texture(mlTexture, -1, oTexture.fTU2, oTexture.fTV2, oTexture.fTU2 + (1 * oTexture.nPXWidth) / (oTexture.nBitmapSize), oTexture.fTV2 + (oTexture.nPXHeightArrow) / (oTexture.nBitmapSize), (1 * oTexture.nOffsetX_TopBottomClicked) / (oTexture.nBitmapSize) + fTextureX, (1 * oTexture.nOffsetY_TopBottomClicked) / (oTexture.nBitmapSize) + fTextureY, fX, fY + mfHeight - oTexture.nPXHeightArrow, oTexture.nPXWidth, oTexture.nPXHeightArrow)
            Else
                moPicture.Texture(mlTexture, -1, oTexture.fTU2, oTexture.fTV2, oTexture.fTU2 + (1 * oTexture.nPXWidth) / (oTexture.nBitmapSize), oTexture.fTV2 + (oTexture.nPXHeightArrow) / (oTexture.nBitmapSize), fTextureX, fTextureY, fX, fY + mfHeight - oTexture.nPXHeightArrow, oTexture.nPXWidth, oTexture.nPXHeightArrow)
            End If

            '//      Band
            moPicture.Texture(mlTexture, -1, oTexture.fTU3, oTexture.fTV3, oTexture.fTU3 + (1 * oTexture.nPXWidth) / (oTexture.nBitmapSize), oTexture.fTV3 + (oTexture.nPXHeightBand) / (oTexture.nBitmapSize), fTextureX, fTextureY, fX, fY + oTexture.nPXHeightArrow, oTexture.nPXWidth, mfHeight - 2 * oTexture.nPXHeightArrow)

            ' Only the Y offset is used, because a vertical bar draws the slider at fX.
            CalculateSliderPosition(gaoTexture(mnStyle), fSliderX, fSliderY)
            fSliderY = fY + fSliderY

            '//      Slider
            If mbClicked Then
                ' The slider uses its pressed look while it is grabbed (mbClicked).
                moPicture.Texture(mlTexture, -1, oTexture.fTU4, oTexture.fTV4, oTexture.fTU4 + (1 * oTexture.nPXWidth) / (oTexture.nBitmapSize), oTexture.fTV4 + (oTexture.nPXHeightSlider) / (oTexture.nBitmapSize), (1 * oTexture.nOffsetX_TopBottomClicked) / (oTexture.nBitmapSize) + fTextureX, (1 * oTexture.nOffsetY_TopBottomClicked) / (oTexture.nBitmapSize) + fTextureY, fX, fSliderY, oTexture.nPXWidth, oTexture.nPXHeightSlider)
            Else
                moPicture.Texture(mlTexture, -1, oTexture.fTU4, oTexture.fTV4, oTexture.fTU4 + (1 * oTexture.nPXWidth) / (oTexture.nBitmapSize), oTexture.fTV4 + (oTexture.nPXHeightSlider) / (oTexture.nBitmapSize), fTextureX, fTextureY, fX, fSliderY, oTexture.nPXWidth, oTexture.nPXHeightSlider)
            End If

            oTexture = Nothing
        End If

        ' The buffer is drawn on every call, whether or not it was rebuilt. Target 0 is then
        ' restored so later drawing does not land in this buffer.
        moPicture.DrawBuffer(mlBuffer)

        moPicture.EnableBuffer(0, True, 0)
        mbDirty = False
    End Sub

    ''' <summary>
    ''' Rebuilds only when a flag or the parent origin has changed. The Static locals keep the last
    ''' origin per instance, so a moving parent forces a rebuild. A hidden control has its buffer
    ''' cleared and draws nothing.
    ''' </summary>
    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Static fOldX As Single
        Static fOldY As Single
        If Not mbVisible Then
            moPicture.ClearBuffer(mlBuffer)
        Else
            If fX <> fOldX Or fY <> fOldY Then mbDirty = True
            fOldX = fX
            fOldY = fY
            DrawScrollbar(fX, fY)

        End If
    End Sub

    Friend Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture)
        moPicture = oPicture

        ' The buffer is named after the control and placed in front. The texture is loaded with a
        ' size argument of 256 and a colour argument.
        mlBuffer = moPicture.CreateBuffer(Me, ZenveLor.enuZOrder.enuZOrderFront, msName)
        mlTexture = moPicture.LoadTexture(gsTexturePath, 256, &HFFFF00FF)
    End Sub

    Friend Overrides Sub Terminate()
        ' Releases the buffer and zeroes the handles, so Initialize must run again before the next
        ' Draw.
        moPicture.DestroyBuffer(mlBuffer)
        mlBuffer = 0
        mlTexture = 0
        moPicture = Nothing
    End Sub

    ''' <summary>
    ''' Acts only on a plain left press inside the bounds (edges included) while enabled and
    ''' visible, and returns True only then. It hides the tooltip and records the grab offset
    ''' against the slider's screen position. It then sorts the press into top arrow, bottom arrow,
    ''' slider, or the track on either side of the slider.
    ''' </summary>
    Friend Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim bBelow As Boolean
        Dim bAbove As Boolean
        Dim fSliderX As Single
        Dim fSliderY As Single
        Dim lValue As Integer
        If fX >= (mfX + fOriX) And fX <= (mfX + fOriX + mfWidth) And fY >= (mfY + fOriY) And fY <= (mfY + fOriY + mfHeight) And mbEnabled And mbVisible And nButton = ZenveLor.enuMouseButtons.enuLeftButton And nShift = ZenveLor.enuKeyMasks.enuNoMask Then
            mbTooltip = False
            mdTooltipTime = Now

            moClient.HideToolTip(Me)
            lValue = mlValue

            CalculateSliderPosition(gaoTexture(mnStyle), fSliderX, fSliderY)
            fSliderX = fSliderX + fOriX + mfX
            fSliderY = fSliderY + fOriY + mfY

            mfSliderOffsetX = fX - fSliderX
            mfSliderOffsetY = fY - fSliderY

            mbTopClick = (fY >= mfY + fOriY) And (fY <= mfY + fOriY + gaoTexture(mnStyle).nPXHeightArrow)
            mbBottomClick = (fY >= mfY + fOriY + mfHeight - gaoTexture(mnStyle).nPXHeightArrow) And (fY <= mfY + fOriY + mfHeight)
            ' mbClicked marks a grab of the slider; MouseMove drags only while it is set.
            mbClicked = fY >= fSliderY And fY <= (fSliderY + gaoTexture(mnStyle).nPXHeightSlider)
            ' bBelow is the track between the top arrow and the slider, and bAbove the track
            ' between the slider and the bottom arrow. With Value 5, SmallChange 1 and LargeChange
            ' 3, a top-arrow press gives 4, and a press between slider and bottom arrow gives 8.
            bBelow = (fY > (mfY + fOriY + gaoTexture(mnStyle).nPXHeightArrow)) And (fY < fSliderY)
            bAbove = (fY > (fSliderY + gaoTexture(mnStyle).nPXHeightSlider)) And (fY <= (mfY + fOriY + mfHeight - gaoTexture(mnStyle).nPXHeightArrow))

            ' Grabbing the slider changes nothing yet; the other areas step at once and clamp.
            ' Change(True) is raised only if the value actually moved, so a top-arrow press at Min
            ' raises nothing.
            If Not mbClicked Then
                If mbTopClick Then mlValue = mlValue - mlSmallChange
                If mbBottomClick Then mlValue = mlValue + mlSmallChange
                If bAbove Then mlValue = mlValue + mlLargeChange
                If bBelow Then mlValue = mlValue - mlLargeChange

                If mlValue < mlMin Then mlValue = mlMin
                If mlValue > mlMax Then mlValue = mlMax
                If lValue <> mlValue Then
                    mbDirty = True
                    RaiseEvent Change(True)
                End If
            End If

            MouseDown = True
        End If
    End Function

    ''' <summary>
    ''' Has two independent parts. Slider dragging runs while the left-button bit is set and works
    ''' even outside the bounds. Hover tracking with a delayed tooltip runs only when no button is
    ''' down.
    ''' </summary>
    Friend Overrides Function MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim lTop As Integer
        If mbEnabled And mbVisible Then
            If (nButton And 1) = 1 And mbClicked Then
                lTop = mlValue
                ' The pointer is converted to coordinates relative to the control and the grab
                ' offset is subtracted, so the slider keeps its place under the pointer.
                CalculateScrollBarValue(gaoTexture(mnStyle), fX - fOriX - mfX - mfSliderOffsetX, fY - fOriY - mfY - mfSliderOffsetY)
                If lTop <> mlValue Then
                    mbDirty = True
                    ' While dragging, Scroll is raised rather than Change.
                    RaiseEvent Scroll()
                End If

                MouseMove = True
            End If
        End If

        If mbEnabled And mbVisible And nButton = ZenveLor.enuMouseButtons.enuNoButton And fX >= (mfX + fOriX) And fX <= (mfX + fOriX + mfWidth) And fY >= (mfY + fOriY) And fY <= (mfY + fOriY + mfHeight) Then
            If Not mbMouseOver Then
                mbMouseOver = True
                mbDirty = True
            End If

            ' The tooltip first shows once 3 seconds have passed since mdTooltipTime, which press,
            ' release and leaving all reset. Once shown, the tooltip follows the pointer on every
            ' move.
            If nButton = ZenveLor.enuMouseButtons.enuNoButton And Not mbTooltip And Now.Subtract(mdTooltipTime).TotalSeconds >= 3 Then
                mbTooltip = True

                moClient.ShowToolTip(msToolTip, fX, fY)
            Else
                If mbTooltip Then
                    moClient.ShowToolTip(msToolTip, fX, fY)
                End If
            End If

            MouseMove = True
        Else
            ' Leaving the control hides a shown tooltip and restarts the delay. It also clears
            ' hover so the next draw removes the hover look.
            If mbMouseOver Then
                If mbTooltip Then
                    mbTooltip = False
                    mdTooltipTime = Now

                    moClient.HideToolTip(Me)
                End If

                mbMouseOver = False
                mbDirty = True
            End If
        End If

        If mbMouseOver Then
            Dim Index As Integer

            ' While hovering, bit &H8 of the class value at index -26 of the picture window is
            ' cleared and written back.
            Index = modMain.GetClassLong(moPicture.hWnd, -26) And (Not &H8)

            Call modMain.SetClassLong(moPicture.hWnd, -26, Index)
        End If
    End Function

    ''' <summary>
    ''' Always returns True, whatever the pointer position and even when disabled or hidden.
    ''' Scrolling up lowers the value. With bit 4 of nKey set it steps by SmallChange, otherwise by
    ''' LargeChange. For example, with Value 5, LargeChange 3 and Min 0, one step up gives 2 and the
    ''' next gives 0 after clamping.
    ''' </summary>
    Friend Overrides Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim lTop As Single
        Dim lStep As Integer

        lTop = mlValue

        If (nKey And 4) = 4 Then
            lStep = mlSmallChange
        Else
            lStep = mlLargeChange
        End If

        If bScrollUp Then
            mlValue = mlValue - lStep
        Else
            mlValue = mlValue + lStep
        End If

        If mlValue < mlMin Then mlValue = mlMin
        If mlValue > mlMax Then mlValue = mlMax
        If lTop <> mlValue Then
            mbDirty = True
            RaiseEvent Change(True)
        End If
        MouseScroll = True
    End Function

    ''' <summary>
    ''' Press flags are cleared wherever the button is released, so a drag that ends outside the
    ''' control still stops. The release is claimed if it ended a press or lies inside the control.
    ''' </summary>
    Friend Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        If mbTopClick Or mbBottomClick Or mbClicked Then
            mbDirty = True
            mbTopClick = False
            mbBottomClick = False
            mbClicked = False
            MouseUp = True
        End If
        If fX >= (mfX + fOriX) And fX <= (mfX + fOriX + mfWidth) And fY >= (mfY + fOriY) And fY <= (mfY + fOriY + mfHeight) And mbEnabled And mbVisible Then
            mbTooltip = False
            mdTooltipTime = Now

            moClient.HideToolTip(Me)
            MouseUp = True
        End If
    End Function

    ''' <summary>
    ''' Clears every press and hover flag and returns True when any was set, so the caller knows a
    ''' redraw is needed. The tooltip is hidden here only when none of those flags was set.
    ''' </summary>
    Friend Overrides Function Reset() As Boolean
        If mbClicked Or mbMouseOver Or mbLeftClick Or mbRightClick Or mbTopClick Or mbBottomClick Then
            Reset = True
            mbDirty = True
        End If

        If mbTooltip And Not (mbClicked Or mbMouseOver Or mbLeftClick Or mbRightClick Or mbTopClick Or mbBottomClick) Then
            mbTooltip = False
            mdTooltipTime = Now

            moClient.HideToolTip(Me)
        End If

        mbClicked = False
        mbMouseOver = False
        mbLeftClick = False
        mbRightClick = False
        mbTopClick = False
        mbBottomClick = False
    End Function


End Class
