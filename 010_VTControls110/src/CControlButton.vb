' A clickable button control that draws into its own buffer on a shared picture surface and raises
' Click. Initialize must run before Draw: it stores the picture, creates the buffer and loads the
' texture, and Terminate destroys that buffer again. The mouse handlers track the pressed, hover
' and tooltip state in base-class fields and call SetDirty when the look changes. Draw repaints
' the buffer only while mbDirty is set, or after the draw position moves. A Click is raised only
' when a press that began inside the button ends inside it, and tooltip-style buttons never react
' to the mouse.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Imports VTControls110.modMain

''' <summary>
''' The three GUIDs are the class, interface and event IDs that ComClass uses to expose this class
''' to COM.
''' </summary>
<ComClass("3F1B9BD4-4F58-4B78-BCDD-72AD2C4ABF4B", "8F91B708-0D26-4933-8CA1-5A1225D9ED07", "CDB38CEB-4F5D-47CC-8C25-4F2EE387EFFD")> _
Public Class CControlButton
    Inherits CControlBase

    Public Sub New()
        ' Passes the button control type and the plain-button texture ID to the base constructor.
        MyBase.New(IVTControls.enuControlTypes.enuControlsButton, IVTControls.enuTextureID.enuTextureButtonPlain)
    End Sub

    ''' <summary>
    ''' Raised only from MouseUp, after a press that MouseDown accepted has been released inside the
    ''' bounds.
    ''' </summary>
    Public Event Click()

#Region " Properties "

    Public ReadOnly Property VTControls() As IVTControls
        Get
            Dim sNativeExceptionStackTrace As String = String.Empty

            ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
            ' refers to the faulting exception. The Catch block runs only if FilterNativeException
            ' returns True; otherwise the exception propagates.
            Try
                VTControls = Me
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStackTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStackTrace, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OTGraph() As IOTGraph
        Get
            Dim sNativeExceptionStackTrace As String = String.Empty

            Try
                OTGraph = Me
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStackTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter does nothing when the value is unchanged, so setting the same value again does
    ''' not force a repaint.
    ''' </summary>
    Public Property Blinking() As Boolean
        Get
            Dim sNativeExceptionStackTrace As String = String.Empty

            Try
                Blinking = mbBlinking
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStackTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStackTrace, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            If mbBlinking <> Value Then
                mbBlinking = Value
                ' With mbBlinking False the blink highlight in DrawButton is already off, so
                ' clearing mbBlink makes a later re-enable start from the unlit phase.
                If Not mbBlinking Then mbBlink = False
                SetDirty("Blinking")
            End If
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Fits the button to its caption plus both borders and a small pad. For example, with text 50
    ''' wide and 12 high and borders of 3 and 2, the button becomes 50+6+4=60 by 12+4+2=18. An empty
    ''' caption gives 10 by 10. This method does not mark the control dirty.
    ''' </summary>
    Public Sub SizeToolTip()
        Dim sNativeExceptionStackTrace As String = String.Empty

        Try
            If Len(msCaption) > 0 Then
                mfWidth = moPicture.TextWidth(msCaption) + 2 * gaoTexture(mnStyle).nBorderWidth + 4
                mfHeight = moPicture.TextHeight(msCaption) + 2 * gaoTexture(mnStyle).nBorderHeight + 2
            Else
                mfWidth = 10
                mfHeight = 10
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStackTrace, False)
        End Try
    End Sub

#End Region

#Region " Painting "

    ''' <summary>
    ''' Draws the whole texture as one quad at its own fixed size and centres it vertically in the
    ''' control. For example, with mfHeight 25 and a texture height of 16, the offset is
    ''' Fix(4.5-1)=3.
    ''' </summary>
    Private Sub DrawButtonImage(ByVal fX As Single, ByVal fY As Single)
        Dim fTextureOffsetX As Single
        Dim fTextureOffsetY As Single
        Dim oTex As CTexturedSquare

        If mbDirty Then

            ' Points the following draw calls at this control's buffer; the EnableBuffer(0, ...)
            ' call after DrawBuffer switches them back.
            moPicture.EnableBuffer(mlBuffer, True, 0)

            moPicture.ClearBuffer(mlBuffer)

            fX = fX + mfX
            fY = fY + mfY + Fix((mfHeight - gaoTexture(mnStyle).nHeight) / 2 - 1)

            oTex = gaoTexture(mnStyle)
            ' Offsets are in texture units, so each pixel offset is divided by the bitmap size,
            ' e.g. 32/256 = 0.125. The clicked and mouse-over offsets add up, so a button that is
            ' pressed and hovered shifts by both.
            If mbClicked Then
                fTextureOffsetX = 1 * oTex.nOffsetX_Clicked / oTex.nBitmapSize
                fTextureOffsetY = 1 * oTex.nOffsetY_Clicked / oTex.nBitmapSize
            End If
            If mbMouseOver Then
                fTextureOffsetX = fTextureOffsetX + 1 * oTex.nOffsetX_MouseOver / oTex.nBitmapSize
                fTextureOffsetY = fTextureOffsetY + 1 * oTex.nOffsetY_MouseOver / oTex.nBitmapSize
            End If

            moPicture.Texture(mlTexture, mlBackColor, _
                    oTex.fTU1, oTex.fTV1, oTex.fTU2, oTex.fTV2, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX, fY, _
                    oTex.nWidth, oTex.nHeight)

            oTex = Nothing

            mbDirty = False

        End If

        ' Runs on every call, even when not dirty, so the buffered image is shown again each frame
        ' without being rebuilt.
        moPicture.DrawBuffer(mlBuffer)

        moPicture.EnableBuffer(0, True, 0)

        mbDirty = False
    End Sub

    Private Sub DrawButton(ByVal fX As Single, ByVal fY As Single)
        Dim fTextureOffsetX As Single
        Dim fTextureOffsetY As Single
        Dim oTex As CTexturedSquare
        Dim nForeColor As Integer
        Dim nBackColor As Integer

        If mbDirty Then
            fX = fX + mfX
            fY = fY + mfY
            ' A disabled button keeps its RGB values but has its top byte masked, so an opaque
            ' &HFF becomes &H60 for the background and &H80 for the text. Tooltips keep their full
            ' colours even when disabled.
            nBackColor = TIIf(mbEnabled Or (mnStyle = IVTControls.enuTextureID.enuTextureToolTip), mlBackColor, mlBackColor And &H60FFFFFF)
            nForeColor = TIIf(mbEnabled Or (mnStyle = IVTControls.enuTextureID.enuTextureToolTip), mlForeColor, mlForeColor And &H80FFFFFF)

            moPicture.EnableBuffer(mlBuffer, True, 0)

            moPicture.ClearBuffer(mlBuffer)

            oTex = gaoTexture(mnStyle)
            If mbClicked Then
                fTextureOffsetX = 1 * oTex.nOffsetX_Clicked / oTex.nBitmapSize
                fTextureOffsetY = 1 * oTex.nOffsetY_Clicked / oTex.nBitmapSize
            End If
            ' Unlike DrawButtonImage, blinking also uses the hover offset, in the phases where
            ' mbBlink is set.
            If mbMouseOver Or (mbBlinking And mbBlink) Then
                fTextureOffsetX = fTextureOffsetX + 1 * oTex.nOffsetX_MouseOver / oTex.nBitmapSize
                fTextureOffsetY = fTextureOffsetY + 1 * oTex.nOffsetY_MouseOver / oTex.nBitmapSize
            End If

            ' Nine-slice drawing: the four corners are drawn at the fixed border size. Columns
            ' TU1..TU4 and rows TV1..TV4 split the texture into a 3x3 grid.
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU1, oTex.fTV1, oTex.fTU2, oTex.fTV2, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX, fY, _
                    oTex.nBorderWidth, oTex.nBorderHeight)
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU3, oTex.fTV1, oTex.fTU4, oTex.fTV2, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX + mfWidth - oTex.nBorderWidth, fY, _
                    oTex.nBorderWidth, oTex.nBorderHeight)
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU1, oTex.fTV3, oTex.fTU2, oTex.fTV4, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX, fY + mfHeight - oTex.nBorderHeight, _
                    oTex.nBorderWidth, oTex.nBorderHeight)
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU3, oTex.fTV3, oTex.fTU4, oTex.fTV4, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX + mfWidth - oTex.nBorderWidth, fY + mfHeight - oTex.nBorderHeight, _
                    oTex.nBorderWidth, oTex.nBorderHeight)

            ' The top and bottom edges stretch across the width left between the two corner
            ' borders.
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU2, oTex.fTV1, oTex.fTU3, oTex.fTV2, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX + oTex.nBorderWidth, fY, _
                    mfWidth - 2 * oTex.nBorderWidth, oTex.nBorderHeight)
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU2, oTex.fTV3, oTex.fTU3, oTex.fTV4, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX + oTex.nBorderWidth, fY + mfHeight - oTex.nBorderHeight, _
                    mfWidth - 2 * oTex.nBorderWidth, oTex.nBorderHeight)

            ' The left and right edges stretch down the height left between the top and bottom
            ' borders.
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU1, oTex.fTV2, oTex.fTU2, oTex.fTV3, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX, fY + oTex.nBorderHeight, _
                    oTex.nBorderWidth, mfHeight - 2 * oTex.nBorderHeight)
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU3, oTex.fTV2, oTex.fTU4, oTex.fTV3, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX + mfWidth - oTex.nBorderWidth, fY + oTex.nBorderHeight, _
                    oTex.nBorderWidth, mfHeight - 2 * oTex.nBorderHeight)

            ' The centre stretches in both directions, and its UVs are inset by one texel on each
            ' side so the stretched fill does not sample the neighbouring border texels.
            moPicture.Texture(mlTexture, nBackColor, _
                    oTex.fTU2 + 1 / oTex.nBitmapSize, oTex.fTV2 + 1 / oTex.nBitmapSize, oTex.fTU3 - 1 / oTex.nBitmapSize, oTex.fTV3 - 1 / oTex.nBitmapSize, _
                    fTextureOffsetX, fTextureOffsetY, _
                    fX + oTex.nBorderWidth, fY + oTex.nBorderHeight, _
                    mfWidth - 2 * oTex.nBorderWidth, mfHeight - 2 * oTex.nBorderHeight)

            ' With bCaptionUsesBorder, the text box starts after the left border but loses only
            ' one border width. Otherwise it is inset by 2 pixels on each side.
            If oTex.bCaptionUsesBorder Then
                moPicture.Text(msCaption, fX + oTex.nBorderWidth, fY, mfWidth - oTex.nBorderWidth, mfHeight, nForeColor, moFont, enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatWordBreak)
            Else
                moPicture.Text(msCaption, fX + 2, fY, mfWidth - 4, mfHeight, nForeColor, moFont, enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatWordBreak)
            End If

            oTex = Nothing

        End If

        moPicture.DrawBuffer(mlBuffer)

        moPicture.EnableBuffer(0, True, 0)

        mbDirty = False
    End Sub

    ''' <summary>
    ''' Static locals in an instance method are kept per instance. A new draw position forces a
    ''' rebuild because the buffer holds absolute coordinates.
    ''' </summary>
    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Static mfLastDrawX As Single
        Static mfLastDrawY As Single

        If Not mbVisible Then
            ' A hidden button empties its buffer but leaves mbDirty as it is, so a later Draw
            ' rebuilds it only if something has marked it dirty.
            moPicture.ClearBuffer(mlBuffer)
            Exit Sub
        End If

        If fX <> mfLastDrawX Or fY <> mfLastDrawY Then
            mbDirty = True
        End If

        mfLastDrawX = fX
        mfLastDrawY = fY

        ' Toolbar-button and pencil textures are drawn as one fixed-size image; every other style
        ' uses the nine-slice DrawButton.
        If mnStyle = IVTControls.enuTextureID.enuTextureToolbarButtonLeft Or mnStyle = IVTControls.enuTextureID.enuTextureToolbarButtonRight Or mnStyle = IVTControls.enuTextureID.enuTextureToolbarButtonTop Or mnStyle = IVTControls.enuTextureID.enuTextureToolbarButtonBottom Or mnStyle = IVTControls.enuTextureID.enuTexturePencil Then
            DrawButtonImage(fX, fY)
        Else
            DrawButton(fX, fY)
        End If

    End Sub

#End Region

#Region " Message Handlers "

    Friend Overrides Sub Initialize(ByVal oPicture As IOTPicture)

        moPicture = oPicture

        ' With no picture, no buffer or texture is created and the handles keep their previous
        ' values.
        If moPicture Is Nothing Then
        Else
            ' Tooltip buttons get the front-most z-order so they sit above ordinary buttons.
            If mnStyle = IVTControls.enuTextureID.enuTextureToolTip Then
                mlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFrontFront, "Button")
            Else
                mlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Button")
            End If
            mlTexture = moPicture.LoadTexture(modMain.gsTexturePath, 256, &HFFFF00FF)
        End If

    End Sub

    Friend Overrides Sub Terminate()

        ' Needs moPicture, so this must only run after Initialize was given a picture.
        moPicture.DestroyBuffer(mlBuffer)
        mlBuffer = 0

        mlTexture = 0

        moPicture = Nothing

    End Sub

    ''' <summary>
    ''' The hit test is inclusive and offset by the parent origin. For example, with mfX 10, fOriX
    ''' 100 and mfWidth 50, any X from 110 to 160 is inside. The result is True only when the press
    ''' is accepted.
    ''' </summary>
    Friend Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim nMouseOver As Integer

        If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth Then
            If fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
                nMouseOver = 1
            End If
        End If

        If mbEnabled = True Then
            ' Multiplying 0/1 flags acts as an AND: any zero factor, such as a modifier key, the
            ' right button or a tooltip style, rejects the press.
            If nMouseOver * TIIf(mbVisible, 1, 0) * TIIf(Not (mnStyle = IVTControls.enuTextureID.enuTextureToolTip), 1, 0) * TIIf(nButton = enuMouseButtons.enuLeftButton, 1, 0) * TIIf(nShift = enuKeyMasks.enuNoMask, 1, 0) Then
                mbClicked = True
                SetDirty("IOTGraph_MouseDown")
                mbMouseOver = True
                mbTooltip = False
                ' Resetting the time restarts the three-second delay before the tooltip can appear
                ' again.
                mdTooltipTime = Now
                moClient.HideToolTip(Me)
                MouseDown = True
            End If
        End If

    End Function

    Friend Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

        ' Hover counts only while no mouse button is held, so dragging a pressed button out and
        ' back in does not highlight it.
        If mbEnabled And mbVisible And nButton = enuMouseButtons.enuNoButton And Not (mnStyle = IVTControls.enuTextureID.enuTextureToolTip) And fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
            If Not mbMouseOver Then
                mbMouseOver = True
                SetDirty("IOTGraph_MouseMove")
            End If

            MouseMove = True

            ' The delay is measured from the last reset of mdTooltipTime, not from entering the
            ' button. If more than three seconds have passed since that reset, the tooltip appears
            ' as soon as the pointer enters.
            If nButton = enuMouseButtons.enuNoButton And Not mbTooltip And Now.Subtract(mdTooltipTime).TotalSeconds >= 3 Then
                mbTooltip = True
                moClient.ShowToolTip(msToolTip, fX, fY)
            ElseIf mbTooltip Then
                ' While the tooltip is up, it is shown again on every move at the pointer
                ' position, so it follows the mouse.
                moClient.ShowToolTip(msToolTip, fX, fY)
            End If
        Else
            ' On leaving the button, the tooltip is hidden and its timer restarts, then the hover
            ' look is dropped.
            If mbMouseOver Then
                If mbTooltip Then
                    mbTooltip = False
                    mdTooltipTime = Now
                    moClient.HideToolTip(Me)
                End If

                mbMouseOver = False
                SetDirty("IOTGraph_MouseMove2")
            End If
        End If

    End Function

    Friend Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim nMouseOver As Integer

        ' The hit test matters only for a press this button accepted; without one, nMouseOver
        ' stays 0.
        If mbClicked Then
            If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth Then
                If fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
                    nMouseOver = 1
                End If
            End If
        End If

        If mbClicked = True Then
            If mbEnabled = True Then
                If mbVisible = True Then
                    If Not (mnStyle = IVTControls.enuTextureID.enuTextureToolTip) Then
                        If nButton = enuMouseButtons.enuLeftButton Then
                            If nShift = enuKeyMasks.enuNoMask Then
                                ' If any check fails, nothing is changed and MouseUp returns
                                ' False.
                                If nMouseOver Then
                                    mbTooltip = False
                                    mdTooltipTime = Now
                                    moClient.HideToolTip(Me)
                                    mbMouseOver = True
                                    mbClicked = False
                                    ' The pressed state is cleared and the control marked dirty
                                    ' before Click is raised, so Click handlers see the button as
                                    ' released.
                                    SetDirty("IOTGraph_MouseUp")
                                    RaiseEvent Click()
                                    MouseUp = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Function

#End Region

End Class
