' Draws and drives a horizontal scrollbar built from four textured pieces: two arrow caps, a
' stretched band, and a slider placed by mapping Value from the Min..Max range onto the track
' between the arrows. MouseDown handles clicks: arrows step by SmallChange, the band steps by
' LargeChange, and a hit on the slider starts a drag. MouseMove turns the drag back into a Value
' and also keeps the hover and tooltip state. MouseUp clears the pressed flags and raises
' EndScroll. Each visible state change sets mbDirty, and the buffer is rebuilt only then or when
' the drawing origin moves. Initialize must run first, since it supplies the picture, buffer and
' texture that every other member uses.
Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.enuOTError
Imports ZenveLor.enuMouseButtons
Imports ZenveLor.enuKeyMasks
Imports ZenveLor.enuZOrder
Imports VelnoMex.CUtility
Imports VelnoMex.modUtility
Imports VTControls110.modMain
Imports VTControls110.IVTControls.enuControlTypes

<ComClass("9A98A313-9E6D-436C-8BFF-27BDF053A106", "727D46C5-BCAE-4E06-B720-94D7B0CD7E8A", "BD9EBA9C-EA05-4785-9293-635026B1D160")> _
Public Class CControlHScrollbar
    Inherits CControlBase

    Public Sub New()
        ' Passes the control type and texture id to the base, which needs both to tell this
        ' scrollbar apart from the vertical one.
        MyBase.New(IVTControls.enuControlTypes.enuControlsHScrollbar, IVTControls.enuTextureID.enuTextureHScrollbar)
    End Sub

#Region "Events"
    ''' <summary>
    ''' bMouseClick is True when MouseDown raises the event and False when the Value setter raises
    ''' it.
    ''' </summary>
    Public Event Change(ByVal bMouseClick As Boolean)
    ''' <summary>
    ''' Raised only while the slider is being dragged, and only when the dragged value actually
    ''' differs from the previous one.
    ''' </summary>
    Public Event Scroll()
    ''' <summary>
    ''' Raised on any release inside the control's bounds, even if no press started here and nothing
    ''' scrolled.
    ''' </summary>
    Public Event EndScroll()
#End Region

    ''' <summary>
    ''' Pressed flags for the arrows and the slider pick the "clicked" texture offset in
    ''' DrawScrollbar and are all cleared by MouseUp and Reset.
    ''' </summary>
    Private mbLeftClick As Boolean
    Private mbRightClick As Boolean
    Private mbTopClick As Boolean
    Private mbBottomClick As Boolean

    ''' <summary>
    ''' Distance from the pointer to the slider's left/top edge at press time; MouseMove subtracts
    ''' it so the slider keeps the same grab point instead of jumping its edge under the pointer.
    ''' </summary>
    Private mfSliderOffsetX As Single '(PX)
    Private mfSliderOffsetY As Single

    ''' <summary>
    ''' The setters keep mlMin &lt;= mlValue &lt;= mlMax by pushing the other fields along rather
    ''' than rejecting input.
    ''' </summary>
    Private mlMin As Integer
    Private mlMax As Integer
    Private mlValue As Integer
    Private mlSmallChange As Integer
    Private mlLargeChange As Integer

#Region "Public Properties"
    Public ReadOnly Property VTControls() As VTControls110.IVTControls
        Get
            On Error GoTo ErrHandler

            ' Returns this same object seen through its IVTControls interface; errors are
            ' re-raised with the member name prefixed to the source, as in every getter here.
            VTControls = Me

            On Error GoTo 0
            Exit Property

ErrHandler:
            Err.Raise(Err.Number, TypeName(Me) & ".VTControls." & "Property Get" & vbCrLf & Err.Source, Err.Description)
        End Get
    End Property

    Public Property Min() As Integer
        Get
            On Error GoTo ErrHandler
    
            Min = mlMin

            On Error GoTo 0
            Exit Property

ErrHandler:
            Err.Raise(Err.Number, TypeName(Me) & ".Min." & "Property Get" & vbCrLf & Err.Source, Err.Description)
        End Get
        Set(ByVal Value As Integer)
            mbDirty = True

            ' Raising Min pulls Max and Value up: with Min 0, Max 10, Value 5, setting Min to 8
            ' gives Value 8, and setting it to 20 gives Max 20 and Value 20; no Change event is
            ' raised.
            mlMin = Value
            If mlMax < Value Then mlMax = Value
            If mlValue < Value Then mlValue = Value
        End Set
    End Property

    Public Property Max() As Integer
        Get
            On Error GoTo ErrHandler
    
            Max = mlMax

            On Error GoTo 0
            Exit Property

ErrHandler:
            Err.Raise(Err.Number, TypeName(Me) & ".Max." & "Property Get" & vbCrLf & Err.Source, Err.Description)
        End Get
        Set(ByVal Value As Integer)
            mbDirty = True

            ' Mirror of the Min setter: lowering Max below Min or Value drags them down with it,
            ' again without raising Change.
            mlMax = Value
            If mlMin > Value Then mlMin = Value
            If mlValue > Value Then mlValue = Value
        End Set
    End Property

    Public Property Value() As Integer
        Get
            On Error GoTo ErrHandler
    
            Value = mlValue

            On Error GoTo 0
            Exit Property

ErrHandler:
            Err.Raise(Err.Number, TypeName(Me) & ".Value." & "Property Get" & vbCrLf & Err.Source, Err.Description)
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range input is clamped, not rejected: with Min 0 and Max 100, setting 150
            ' stores 100.
            If Value < mlMin Then
                Value = mlMin
            ElseIf Value > mlMax Then
                Value = mlMax
            End If

            mbDirty = True

            mlValue = Value

            ' Raised on every assignment, even when the clamped value equals the old one.
            RaiseEvent Change(False)
        End Set
    End Property

    Public Property SmallChange() As Integer
        Get
            On Error GoTo ErrHandler
    
            SmallChange = mlSmallChange

            On Error GoTo 0
            Exit Property

ErrHandler:
            Err.Raise(Err.Number, TypeName(Me) & ".SmallChange." & "Property Get" & vbCrLf & Err.Source, Err.Description)
        End Get
        Set(ByVal Value As Integer)
            ' Not validated; MouseDown uses it as the arrow step, and the result is clamped to
            ' Min..Max there.
            mlSmallChange = Value
        End Set
    End Property

    Public Property LargeChange() As Integer
        Get
            On Error GoTo ErrHandler
    
            LargeChange = mlLargeChange

            On Error GoTo 0
            Exit Property

ErrHandler:
            Err.Raise(Err.Number, TypeName(Me) & ".LargeChange." & "Property Get" & vbCrLf & Err.Source, Err.Description)
        End Get
        Set(ByVal Value As Integer)
            mlLargeChange = Value
        End Set
    End Property
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Returns the slider offset relative to the control's left/top edge; callers add the origin.
    ''' The track starts after the left arrow and its length leaves room for both arrows and the
    ''' slider, so width 100 with 16 px arrows and a 16 px slider gives a track starting at 16 and
    ''' 52 px long.
    ''' </summary>
    Private Sub CalculateSliderPosition(ByRef oTexture As CTexturedSquare, ByRef fSliderX As Single, ByRef fSliderY As Single)
        Dim tSrc As tScale
        Dim tDst As tScale

        tSrc.fOriginX = mlMin
        tSrc.fOriginY = mlMin
        ' When Max equals Min the source span is forced to 1 and the value offset by 0.5, placing
        ' it at the middle of that one-unit span rather than dividing by zero.
        tSrc.fWidth = TIIf(mlMax - mlMin > 0, mlMax - mlMin, 1)
        tSrc.fHeight = TIIf(mlMax - mlMin > 0, mlMax - mlMin, 1)

        tDst.fOriginX = oTexture.nPXWidthArrow
        tDst.fOriginY = oTexture.nPXHeightArrow
        tDst.fWidth = mfWidth - 2 * oTexture.nPXWidthArrow - oTexture.nPXWidthSlider
        tDst.fHeight = mfHeight - 2 * oTexture.nPXHeightArrow - oTexture.nPXHeightSlider

        ScaleCoordinates(tSrc, False, tDst, False, mlValue + TIIf(mlMax = mlMin, 0.5!, 0!), mlValue + TIIf(mlMax = mlMin, 0.5!, 0!), fSliderX, fSliderY)
    End Sub

    ''' <summary>
    ''' Inverse of CalculateSliderPosition: converts a slider pixel position on the same track back
    ''' into the Min..Max scale.
    ''' </summary>
    Private Sub CalculateScrollBarValue(ByRef oTexture As CTexturedSquare, ByVal fSliderX As Single, ByVal fSliderY As Single)
        Dim fX As Single, fY As Single
        Dim tSrc As tScale
        Dim tDst As tScale

        tSrc.fOriginX = mlMin
        tSrc.fOriginY = mlMin
        tSrc.fWidth = mlMax - mlMin
        tSrc.fHeight = mlMax - mlMin

        tDst.fOriginX = oTexture.nPXWidthArrow
        tDst.fOriginY = oTexture.nPXHeightArrow
        tDst.fWidth = mfWidth - 2 * oTexture.nPXWidthArrow - oTexture.nPXWidthSlider
        tDst.fHeight = mfHeight - 2 * oTexture.nPXHeightArrow - oTexture.nPXHeightSlider

        ScaleCoordinates(tDst, False, tSrc, False, fSliderX, fSliderY, fX, fY)

        ' Takes the X result for a horizontal control and Y otherwise, then clamps it, so dragging
        ' past either end leaves Value at Min or Max.
        mlValue = TIIf(mnControlType = enuControlsHScrollbar, fX, fY)
        mlValue = TIIf(mlValue < mlMin, mlMin, mlValue)
        mlValue = TIIf(mlValue > mlMax, mlMax, mlValue)
    End Sub

    ''' <summary>
    ''' fX and fY are the parent's origin; the control's own position is added only inside the dirty
    ''' branch, which is the only place they are used.
    ''' </summary>
    Private Sub DrawScrollbar(ByVal fX As Single, ByVal fY As Single)
        Dim fTU As Single, fTV As Single
        Dim fSliderX As Single, fSliderY As Single

        If mbDirty Then
            ' All Texture calls are bracketed between enabling this control's buffer and
            ' re-enabling buffer 0 at the end of the method.
            moPicture.EnableBuffer(mlBuffer, True, 0)
            moPicture.ClearBuffer(mlBuffer)

            fX = fX + mfX
            fY = fY + mfY

            With gaoTexture(mnStyle)
                ' fTU and fTV stay 0 unless the pointer hovers, so the hover offset is added to
                ' every piece and the pressed offset is added on top of it.
                If mbMouseOver Then
                    fTU = 1! * (.nOffsetX_MouseOver) / .nBitmapSize
                    fTV = 1! * (.nOffsetY_MouseOver) / .nBitmapSize
                End If
                '#### Left border ####
                If mbLeftClick Then
                    moPicture.Texture(mlTexture, -1, .fTU1, .fTV1, .fTU1 + 1! * (.nPXWidthArrow) / .nBitmapSize, .fTV1 + 1! * (.nPXHeight) / .nBitmapSize, 1! * (.nOffsetX_LeftRightClicked) / .nBitmapSize + fTU, 1! * (.nOffsetY_LeftRightClicked) / .nBitmapSize + fTV, fX, fY, .nPXWidthArrow, .nPXHeight)
                Else
                    moPicture.Texture(mlTexture, -1, .fTU1, .fTV1, .fTU1 + 1! * (.nPXWidthArrow) / .nBitmapSize, .fTV1 + 1! * (.nPXHeight) / .nBitmapSize, fTU, fTV, fX, fY, .nPXWidthArrow, .nPXHeight)
                End If
                '#### Right border ####
                If mbRightClick Then
                    moPicture.Texture(mlTexture, -1, .fTU2, .fTV2, .fTU2 + 1! * (.nPXWidthArrow) / .nBitmapSize, .fTV2 + 1! * (.nPXHeight) / .nBitmapSize, 1! * (.nOffsetX_LeftRightClicked) / .nBitmapSize + fTU, 1! * (.nOffsetY_LeftRightClicked) / .nBitmapSize + fTV, fX + mfWidth - .nPXWidthArrow, fY, .nPXWidthArrow, .nPXHeight)
                Else
                    moPicture.Texture(mlTexture, -1, .fTU2, .fTV2, .fTU2 + 1! * (.nPXWidthArrow) / .nBitmapSize, .fTV2 + 1! * (.nPXHeight) / .nBitmapSize, fTU, fTV, fX + mfWidth - .nPXWidthArrow, fY, .nPXWidthArrow, .nPXHeight)
                End If
                ' The band's source width is nPXWidthBand, but it is drawn stretched across the
                ' whole gap between the two arrows.
                moPicture.Texture(mlTexture, -1, .fTU3, .fTV3, .fTU3 + 1! * (.nPXWidthBand) / .nBitmapSize, .fTV3 + 1! * (.nPXHeight) / .nBitmapSize, fTU, fTV, fX + .nPXWidthArrow, fY, mfWidth - 2 * .nPXWidthArrow, .nPXHeight)
                ' Only the X result is used; the slider is drawn at the same fY as the other
                ' pieces.
                Call CalculateSliderPosition(gaoTexture(mnStyle), fSliderX, fSliderY)
                fSliderX = fX + fSliderX
                If mbClicked Then
                   moPicture.Texture(mlTexture, -1, .fTU4, .fTV4, .fTU4 + 1! * (.nPXWidthSlider) / .nBitmapSize, .fTV4 + 1! * (.nPXHeight) / .nBitmapSize, 1! * (.nOffsetX_LeftRightClicked) / .nBitmapSize + fTU, 1! * (.nOffsetY_LeftRightClicked) / .nBitmapSize + fTV, fSliderX, fY, .nPXWidthSlider, .nPXHeight)
                Else
                   moPicture.Texture(mlTexture, -1, .fTU4, .fTV4, .fTU4 + 1! * (.nPXWidthSlider) / .nBitmapSize, .fTV4 + 1! * (.nPXHeight) / .nBitmapSize, fTU, fTV, fSliderX, fY, .nPXWidthSlider, .nPXHeight)
                End If
            End With
        End If

        ' Runs on every call, dirty or not, so the cached buffer content is shown again each
        ' frame.
        moPicture.DrawBuffer(mlBuffer)
        moPicture.EnableBuffer(0, True, 0)

        mbDirty = False
    End Sub
#End Region

#Region "Implemented Subs/Functions"
    '*************************************************************************************
    ' Draws the Scrollbar
    '*************************************************************************************
    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        ' Static locals keep the last origin between calls, so a parent moving the control forces
        ' a rebuild even when no state changed.
        Static sfLastX As Single
        Static sfLastY As Single

        If Not mbVisible Then
            ' mbDirty is left as it is, so any pending change is drawn once the control becomes
            ' visible again.
            moPicture.ClearBuffer(mlBuffer)
        Else
            If fX <> sfLastX Or fY <> sfLastY Then
               mbDirty = True
            End If

            sfLastX = fX
            sfLastY = fY

            Call DrawScrollbar(fX, fY)
        End If
    End Sub

    Friend Overrides Sub Initialize(ByVal oPicture As IOTPicture)
        moPicture = oPicture
        ' The buffer is created in front z-order and named after the control; its handle is needed
        ' by Draw, DrawScrollbar and Terminate.
        mlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, msName)
        mlTexture = moPicture.LoadTexture(gsTexturePath, 256, &HFFFF00FF)
    End Sub

    Friend Overrides Sub Terminate()
        moPicture.DestroyBuffer(mlBuffer)

        ' After this the handles are zero and the picture is gone, so Initialize must run again
        ' before another Draw or mouse call.
        mlBuffer = 0
        mlTexture = 0
        moPicture = Nothing
    End Sub

    Friend Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim lValue As Integer
        Dim fSliderX As Single, fSliderY As Single
        Dim bShowUp As Boolean, bShowDown As Boolean

        ' Hit-testing adds the parent origin fOriX/fOriY to the control's position; only a plain
        ' left button with no modifier keys is accepted.
        If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And _
            fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight And _
            mbEnabled And mbVisible And nButton = enuMouseButtons.enuLeftButton And _
            nShift = enuKeyMasks.enuNoMask Then
            '*** D/Tooltip ***
            mbTooltip = False
            mdTooltipTime = Now()
            moClient.HideToolTip(Me)

            lValue = mlValue

            Call CalculateSliderPosition(gaoTexture(mnStyle), fSliderX, fSliderY)
            fSliderX = fSliderX + fOriX + mfX
            fSliderY = fSliderY + fOriY + mfY

            ' Stored even when the press is not on the slider; MouseMove only uses it while
            ' mbClicked is set.
            mfSliderOffsetX = fX - fSliderX
            mfSliderOffsetY = fY - fSliderY

            mbLeftClick = fX >= mfX + fOriX And fX <= mfX + fOriX + gaoTexture(mnStyle).nPXWidthArrow
            mbRightClick = fX >= mfX + fOriX + mfWidth - gaoTexture(mnStyle).nPXWidthArrow And fX <= mfX + fOriX + mfWidth
            mbClicked = fX >= fSliderX And fX <= fSliderX + gaoTexture(mnStyle).nPXWidthSlider

            ' bShowUp is the band left of the slider and bShowDown the band right of it; at the
            ' exact boundary pixel both bShowDown and mbRightClick hold, and the order of checks
            ' below makes the arrow win.
            bShowUp = fX > mfX + fOriX + gaoTexture(mnStyle).nPXWidthArrow And fX < fSliderX
            bShowDown = fX > fSliderX + gaoTexture(mnStyle).nPXWidthSlider And fX <= mfX + fOriX + mfWidth - gaoTexture(mnStyle).nPXWidthArrow

            ' A press on the slider changes nothing here and only starts the drag. Example with
            ' Value 5, SmallChange 1, LargeChange 10 and Max 10: a band click right of the slider
            ' gives 15, which is clamped to 10, so the control is marked dirty and Change(True) is
            ' raised.
            If Not mbClicked Then
                If mbLeftClick Then
                    mlValue = mlValue - mlSmallChange
                ElseIf mbRightClick Then
                    mlValue = mlValue + mlSmallChange
                ElseIf bShowDown Then
                    mlValue = mlValue + mlLargeChange
                ElseIf bShowUp Then
                    mlValue = mlValue - mlLargeChange
                End If
                If mlValue < mlMin Then
                    mlValue = mlMin
                End If
                If mlValue > mlMax Then
                    mlValue = mlMax
                End If

                If Not lValue = mlValue Then
                    mbDirty = True
                    RaiseEvent Change(True)
                End If
            End If

            ' Returns True for any hit on the control, even when the value did not change.
            MouseDown = True
        End If
    End Function

    Friend Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim lValue As Integer
        Dim lNewStyle As Integer

        If mbEnabled And mbVisible Then
            ' The bitwise test lets the drag continue while other buttons are also held.
            If (nButton And enuMouseButtons.enuLeftButton) = enuMouseButtons.enuLeftButton And mbClicked Then
                '*** Dragging ***
                lValue = mlValue
                ' Converts the pointer into a control-local slider position, removing the parent
                ' origin, the control position and the grab offset.
                Call CalculateScrollBarValue(gaoTexture(mnStyle), fX - fOriX - mfX - mfSliderOffsetX, fY - fOriY - mfY - mfSliderOffsetY)

                If Not lValue = mlValue Then
                    mbDirty = True
                    RaiseEvent Scroll()
                End If

                MouseMove = True
            End If
        End If

        If mbEnabled And mbVisible And _
            fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And _
            fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
            '*** D/MouseOver ***
            If Not mbMouseOver Then
                mbMouseOver = True
                mbDirty = True
            End If
            '*** D/Tooltip ***
            If nButton = enuMouseButtons.enuNoButton And Not mbTooltip And (Now - mdTooltipTime).TotalSeconds >= 3 Then
                mbTooltip = True
                moClient.ShowToolTip(msToolTip, fX, fY)
            ElseIf mbTooltip Then
                moClient.ShowToolTip(msToolTip, fX, fY)
            End If

            MouseMove = True
        ElseIf mbMouseOver Then
            If mbTooltip Then
                '*** D/Tooltip ***
                mbTooltip = False
                mdTooltipTime = Now()
                moClient.HideToolTip(Me)
            End If

            mbMouseOver = False
            mbDirty = True
        End If

        '*** D/Cursor Type ***
        If mbMouseOver Then
            ' SetClassLong changes the style of the whole window class, so this affects every
            ' window of that class, not just this control.
            lNewStyle = GetClassLong(moPicture.hWnd, GCL_STYLE) And Not CS_DBLCLKS ' Disable Double Click Messages
            SetClassLong(moPicture.hWnd, GCL_STYLE, lNewStyle)
        End If
    End Function

    Friend Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        ' The pressed flags are cleared wherever the release happens, so a drag that ends outside
        ' the bounds still stops.
        If mbLeftClick Or mbRightClick Or mbClicked Then
            mbDirty = True
            mbLeftClick = False
            mbRightClick = False
            mbClicked = False

            MouseUp = True
        End If

        If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And _
            fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight And _
            mbEnabled And mbVisible Then
            '*** D/Tooltip ***
            mbTooltip = False
            mdTooltipTime = Now()
            moClient.HideToolTip(Me)

            RaiseEvent EndScroll()

            MouseUp = True
        End If
    End Function

    ''' <summary>
    ''' Returns True when any interaction flag was set, telling the caller that a repaint is due;
    ''' afterwards all flags are cleared.
    ''' </summary>
    Friend Overrides Function Reset() As Boolean
        If mbClicked Or mbMouseOver Or _
            mbLeftClick Or mbRightClick Or mbTopClick Or mbBottomClick Then
            Reset = True
            mbDirty = True
        End If

        ' The tooltip is hidden here only when no other interaction flag was set.
        If mbTooltip And Not (mbClicked Or mbMouseOver Or mbLeftClick Or mbRightClick Or mbTopClick Or mbBottomClick) Then
            '*** D/Tooltip ***
            mbTooltip = False
            mdTooltipTime = Now()
            moClient.HideToolTip(Me)
        End If

        mbClicked = False
        mbMouseOver = False
        mbLeftClick = False
        mbRightClick = False
        mbTopClick = False
        mbBottomClick = False
    End Function
#End Region

End Class
