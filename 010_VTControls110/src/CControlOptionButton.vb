' Implements a radio-style option button that draws itself in one of two styles. Turning a button
' on, through the Value property or a completed left click, sets mbValue and asks the parent to
' clear its option group. A button that receives ClearOptionGroup switches itself off when the
' clicked button shares its group name and is a different control. Draw picks a fixed-size glyph
' with the caption beside it for the default style, or a bordered button stretched to the
' control's size for any other style, and rebuilds the buffer only when dirty. The mouse handlers
' track hover, a press that must end inside the button, and a tooltip that appears after three
' seconds of hovering, while Initialize must precede drawing and Terminate releases the buffer.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

<ComClass(CControlOptionButton.ClassId, CControlOptionButton.InterfaceId, CControlOptionButton.EventsId)> _
Public Class CControlOptionButton
    Inherits CControlBase

    Public Sub New()
        MyBase.New(IVTControls.enuControlTypes.enuControlsOptionButton, IVTControls.enuTextureID.enuTextureOptionButton)
    End Sub

#Region " Class Identifiers "

    Public Const ClassId = "E1B9B7D2-DB1D-4E22-94E7-C42AEAD02D44"
    Public Const InterfaceId = "AD16C2E0-5877-407B-8459-42BD5349EE21"
    Public Const EventsId = "A195C23F-D80C-47F7-99AD-EDA6ED50147E"

#End Region

#Region "Events"
    ''' <summary>
    ''' Click is raised when the button turns on, from the Value setter or from MouseUp. ReClick is
    ''' raised when a button that is already on is clicked again.
    ''' </summary>
    Public Event Click()
    Public Event ReClick()
#End Region

#Region "Private variables"
    ''' <summary>
    ''' msGroup names the set of buttons that are cleared together, mbValue is the on state, and
    ''' mbHighlight forces the hover look in the bordered style only.
    ''' </summary>
    Private msGroup As String
    Private mbValue As Boolean
    Private mbHighlight As Boolean
#End Region

#Region " Properties "

    ReadOnly Property VTControls() As IVTControls
        Get
            Dim sDummy As String = ""
            Try
                VTControls = Me
            Catch ex As Exception When (FilterNativeException(Marshal.GetExceptionPointers(), sDummy) = True)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDummy, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Write-only. DrawOptionButton reads this flag, while DrawClassicOptionButton ignores it.
    ''' </summary>
    WriteOnly Property Highlight() As Boolean
        Set(ByVal Value As Boolean)
            Dim sDummy As String = ""
            Try
                mbHighlight = Value
                SetDirty("Highlight")
            Catch ex As Exception When (FilterNativeException(Marshal.GetExceptionPointers(), sDummy) = True)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDummy, False)
            End Try
        End Set
    End Property

#End Region

#Region " OptionTag members "

    Property Group() As String
        Get
            Dim sDummy As String = ""
            Try
                Group = msGroup
            Catch ex As Exception When (FilterNativeException(Marshal.GetExceptionPointers(), sDummy) = True)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDummy, False)
            End Try
        End Get
        Set(ByVal Value As String)
            'Sets a simple text string that will be used to
            'restrict which controls will be turned off when
            'this one is clicked. Ex: given two option button
            'controls named "Option1" and "Option2", setting
            'Option1.Group to "zorro" and Option2.Group to "zorro" as well
            'will result in both under the same "umbrella", whereas
            'setting both to different groups will cause these two
            'controls to remain autonomous from one another
            msGroup = Value

            ' If the button is already on, the group is cleared again so that the other buttons in
            ' the new group switch off.
            If mbValue Then
                If Not moParent Is Nothing Then
                    moParent.ClearOptionGroup(Me)
                End If
            End If
        End Set
    End Property

    Property Value() As Boolean
        Get
            Dim sDummy As String = ""
            Try
                Value = mbValue
            Catch ex As Exception When (FilterNativeException(Marshal.GetExceptionPointers(), sDummy) = True)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDummy, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Assigning the current value does nothing, so setting True on a button that is
            ' already on raises no Click. Turning a button off raises no event.
            If mbValue <> Value Then
                mbValue = Value
                SetDirty("Value")
                If mbValue Then
                    'first, clear the group
                    If Not moParent Is Nothing Then moParent.ClearOptionGroup(Me)
                    ' Click comes after the group is cleared, so handlers already see the other
                    ' buttons switched off.
                    RaiseEvent Click()
                End If
            End If
        End Set
    End Property
#End Region

#Region "Private method"
    Private Sub DrawClassicOptionButton(ByVal fX As Single, ByVal fY As Single)
        Dim fTU As Single
        Dim fTV As Single

        If (mbDirty = True) Then
            moPicture.EnableBuffer(mlBuffer, True, 0)
            moPicture.ClearBuffer(mlBuffer)
            fX = fX + mfX
            ' Centres the glyph vertically and truncates toward zero: mfHeight 20 with glyph
            ' height 13 gives Fix(3.5 - 1) = 2. A glyph taller than the control gives a negative
            ' shift.
            fY = fY + mfY + Fix((mfHeight - gaoTexture(mnStyle).nHeight) / 2 - 1)
            With gaoTexture(mnStyle)
                ' Texture offsets are pixel offsets divided by the bitmap size, so a selected
                ' offset of 16 in a 256 bitmap shifts U by 0.0625. Mouse-over adds its own offset
                ' on top, so a selected, hovered button combines both shifts.
                If (mbValue = True) Then
                    fTU = 1 * .nOffsetX_Selected / .nBitmapSize
                    fTV = 1 * .nOffsetY_Selected / .nBitmapSize
                Else
                    fTU = 0
                    fTV = 0
                End If
                If (mbMouseOver = True) Then
                    fTU = fTU + 1 * .nOffsetX_MouseOver / .nBitmapSize
                    fTV = fTV + 1 * .nOffsetY_MouseOver / .nBitmapSize
                End If
                moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV1, .fTU2, .fTV2, fTU, _
                    fTV, fX, fY, .nWidth, .nHeight)
                If (Len(Trim(msCaption)) > 0) Then
                    ' The caption starts 3 pixels right of the glyph and is top-aligned with it.
                    moPicture.Text(msCaption, fX + gaoTexture(mnStyle).nWidth + 3, fY, mfWidth, mfHeight, mlForeColor, moFont, _
                        enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatTop Or enuTextFormat.enuTextFormatNoClip)
                End If
            End With
            mbDirty = False
        End If
        moPicture.DrawBuffer(mlBuffer)
        moPicture.EnableBuffer(0, True, 0)
        mbDirty = False
    End Sub

    ''' <summary>
    ''' Draws the bordered style as nine pieces: corners at border size, edges stretched along one
    ''' axis and the centre stretched both ways. The centre's texture range is shrunk by one texel
    ''' on each side. With mfWidth 100 and a border width of 4, the top and bottom edges are 92
    ''' wide.
    ''' </summary>
    Private Sub DrawOptionButton(ByVal fX As Single, ByVal fY As Single)
        Dim fTU As Single
        Dim fTV As Single

        If (mbDirty = True) Then
            moPicture.EnableBuffer(mlBuffer, True, 0)
            moPicture.ClearBuffer(mlBuffer)
            fX = fX + mfX
            fY = fY + mfY
            With gaoTexture(mnStyle)
                If (mbValue = True) Then
                    fTU = 1 * .nOffsetX_Selected / .nBitmapSize
                    fTV = 1 * .nOffsetY_Selected / .nBitmapSize
                Else
                    fTU = 0
                    fTV = 0
                End If
                ' Unlike the classic style, Highlight also selects the hover look here.
                If (mbMouseOver = True Or mbHighlight = True) Then
                    fTU = fTU + 1 * .nOffsetX_MouseOver / .nBitmapSize
                    fTV = fTV + 1 * .nOffsetY_MouseOver / .nBitmapSize
                End If
                'Corners
                moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV1, .fTU2, .fTV2, fTU, _
                    fTV, fX, fY, .nBorderWidth, .nBorderHeight)
                moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV1, .fTU4, .fTV2, fTU, _
                    fTV, fX + mfWidth - .nBorderWidth, fY, .nBorderWidth, .nBorderHeight)
                moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV3, .fTU2, .fTV4, fTU, _
                    fTV, fX, fY + mfHeight - .nBorderHeight, .nBorderWidth, .nBorderHeight)
                moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV3, .fTU4, .fTV4, fTU, _
                    fTV, fX + mfWidth - .nBorderWidth, fY + mfHeight - .nBorderHeight, .nBorderWidth, .nBorderHeight)
                'Sides
                moPicture.Texture(mlTexture, mlBackColor, .fTU2, .fTV1, .fTU3, .fTV2, fTU, _
                    fTV, fX + .nBorderWidth, fY, mfWidth - 2 * .nBorderWidth, .nBorderHeight)
                moPicture.Texture(mlTexture, mlBackColor, .fTU2, .fTV3, .fTU3, .fTV4, fTU, _
                    fTV, fX + .nBorderWidth, fY + mfHeight - .nBorderHeight, mfWidth - 2 * .nBorderWidth, .nBorderHeight)
                moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV2, .fTU2, .fTV3, fTU, _
                    fTV, fX, fY + .nBorderHeight, .nBorderWidth, mfHeight - 2 * .nBorderHeight)
                moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV2, .fTU4, .fTV3, fTU, _
                    fTV, fX + mfWidth - .nBorderWidth, fY + .nBorderHeight, .nBorderWidth, mfHeight - 2 * .nBorderHeight)
                'Center
                moPicture.Texture(mlTexture, mlBackColor, .fTU2 + 1 / .nBitmapSize, .fTV2 + 1 / .nBitmapSize, .fTU3 - 1 / .nBitmapSize, .fTV3 - 1 / .nBitmapSize, fTU, _
                    fTV, fX + .nBorderWidth, fY + .nBorderHeight, mfWidth - 2 * .nBorderWidth, mfHeight - 2 * .nBorderHeight)
                ' When the style's caption uses the border, the text starts after the left border.
                ' Otherwise the text box is inset 2 pixels on each side.
                If (.bCaptionUsesBorder = True) Then
                    moPicture.Text(msCaption, fX + .nBorderWidth, fY, mfWidth - .nBorderWidth, mfHeight, mlForeColor, moFont, _
                        enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatNoClip)
                Else
                    moPicture.Text(msCaption, fX + 2, fY, mfWidth - 4, mfHeight, mlForeColor, moFont, _
                        enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatNoClip)
                End If
            End With
        End If
        moPicture.DrawBuffer(mlBuffer)
        moPicture.EnableBuffer(0, True, 0)
        mbDirty = False
    End Sub
#End Region

#Region "Friend method"
    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Static mfDrawLeft As Single
        Static mfDrawTop As Single

        If (mbVisible = False) Then
            moPicture.ClearBuffer(mlBuffer)
            Exit Sub
        End If
        ' Static locals keep the last origin for each instance, and a new origin forces a rebuild.
        If (fX <> mfDrawLeft) Or (fY <> mfDrawTop) Then mbDirty = True
        mfDrawLeft = fX
        mfDrawTop = fY

        ' The texture ID passed by the constructor selects the classic glyph style, and any other
        ' style draws the bordered button.
        If (mnStyle = IVTControls.enuTextureID.enuTextureOptionButton) Then
            DrawClassicOptionButton(fX, fY)
            Exit Sub
        Else
            DrawOptionButton(fX, fY)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Must run before Draw. It creates this control's front-layer buffer, named after the control,
    ''' and loads the texture.
    ''' </summary>
    Friend Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture)
        moPicture = oPicture
        mlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, msName)
        mlTexture = moPicture.LoadTexture(gsTexturePath, &H100, -65281)
    End Sub

    ''' <summary>
    ''' Releases the buffer and drops the handles, so drawing again would need another Initialize.
    ''' </summary>
    Friend Overrides Sub Terminate()
        moPicture.DestroyBuffer(mlBuffer)
        mlBuffer = 0
        mlTexture = 0
        moPicture = Nothing
    End Sub

    Friend Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        'figure out if we were just clicked
        If (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And _
            fY <= mfY + fOriY + mfHeight) And mbEnabled = True And mbVisible = True And nButton = ZenveLor.enuMouseButtons.enuLeftButton And nShift = ZenveLor.enuKeyMasks.enuNoMask Then
            ' Only an unmodified left press inside an enabled, visible button counts. Pressing
            ' ends the hover look and restarts the three-second tooltip delay from now.
            mbClicked = True
            SetDirty("IOTGraph_MouseDown")
            mbMouseOver = False
            mbTooltip = False
            mdTooltipTime = Now()

            moClient.HideToolTip(Me)

            MouseDown = True
        End If
    End Function

    Friend Overrides Function MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        ' Accepts no button or the left button, with no modifiers. Any other combination, or a
        ' point outside the button, takes the leave branch below.
        If (mbEnabled = True And mbVisible = True And (nButton = ZenveLor.enuMouseButtons.enuNoButton Or nButton = ZenveLor.enuMouseButtons.enuLeftButton) And nShift = ZenveLor.enuKeyMasks.enuNoMask And fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And _
            fY <= mfY + fOriY + mfHeight) Then

            'handle mouseover effects
            If mbMouseOver = False Then
                mbMouseOver = True
                SetDirty("IOTGraph_MouseMove (Set mbMouseOver)")
            End If

            'handle tooltips
            If (nButton = enuMouseButtons.enuNoButton And Not mbTooltip And Now.Subtract(mdTooltipTime).TotalSeconds >= 3) Then
                ' A tooltip first appears only on a move with no button held, at least 3 seconds
                ' after mdTooltipTime. That time is reset on leave, press, release and Reset but
                ' not on entry, so leaving at t and re-entering at t+5 shows the tooltip on the
                ' first move.
                mbTooltip = True
                moClient.ShowToolTip(msToolTip, fX, fY)
            ElseIf (mbTooltip) Then
                ' Once shown, the tooltip follows the pointer on every move, even while the left
                ' button is held.
                moClient.ShowToolTip(msToolTip, fX, fY)
            End If

            'return true to indicate we'll be interested in any future
            'messages for this mouse session
            MouseMove = True

        Else
            ' Leaving resets the hover and tooltip state once, and the function then returns
            ' False.
            If mbMouseOver = True Then
                'If the user moved the mouse pointer off of this control,
                'then we should terminate any tooltip, and change the buttons
                'back to mouse up state.
                mbTooltip = False
                mdTooltipTime = Now()
                moClient.HideToolTip(Me)
                mbMouseOver = False
                SetDirty("IOTGraph_MouseMove (reset mbMouseOver)")
            End If
        End If
    End Function

    Friend Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        ' A release counts only after a press recorded by MouseDown, with an unmodified left
        ' button, inside the button.
        If (mbClicked = True And mbEnabled = True And mbVisible = True And nButton = ZenveLor.enuMouseButtons.enuLeftButton And nShift = ZenveLor.enuKeyMasks.enuNoMask And fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And _
            fY <= mfY + fOriY + mfHeight) Then
            mbClicked = False
            SetDirty("IOTGraph_MouseUp")

            'make certain we don't leave a tooltip stuck
            mbTooltip = False
            mdTooltipTime = Now()
            moClient.HideToolTip(Me)

            ' A button that is already on raises ReClick and returns False, because MouseUp is not
            ' set before Exit Function. mbValue is unchanged.
            If (mbValue = True) Then
                'Raise the Reclick Event
                RaiseEvent ReClick()
                Exit Function
            End If

            'once user has clicked the option, we need to disable all other
            'Option Buttons in this IOTGraphic
            MouseUp = True
            ' mbValue is set directly rather than through Value, so Click is raised once below,
            ' after the group is cleared. SetDirty has already run above.
            mbValue = True
            If Not moParent Is Nothing Then moParent.ClearOptionGroup(Me)

            'also raise the event that user can use to indicate they picked the list
            RaiseEvent Click()

        End If
    End Function

    ''' <summary>
    ''' Returns True when a click or hover flag was set, meaning the button needs redrawing.
    ''' </summary>
    Friend Overrides Function Reset() As Boolean        'True if the control needs to be redrawn
        'Resets click/mouseover/tooltip flags
        If mbClicked = True Or mbMouseOver = True Then
            Reset = True
            SetDirty("IVTControls_Reset")
        End If
        ' The tooltip is hidden here only when neither flag was set, and both flags are then
        ' cleared either way.
        If (mbTooltip = True And Not (mbMouseOver Or mbClicked)) Then
            mbTooltip = False
            mdTooltipTime = Now()
            moClient.HideToolTip(Me)
        End If
        mbClicked = False
        mbMouseOver = False
    End Function

#End Region

#Region "Public method"

    Friend Overrides Sub ClearOptionGroup(ByVal oControlClicked As IVTControls)
        ' Controls of any other type are ignored.
        If TypeOf oControlClicked Is CControlOptionButton Then
            With CType(oControlClicked, CControlOptionButton)
                'if you click on the option and it's
                'in your group AND
                'it's not the control you just clicked...
                If (StrComp(msGroup, .Group, vbTextCompare) = 0 AndAlso Me IsNot oControlClicked) Then
                    ' StrComp with vbTextCompare ignores case, so the groups "Zorro" and "zorro"
                    ' match. Setting Value to False goes through the setter, which marks this
                    ' button dirty without raising any event.
                    Value = False
                End If
            End With
        End If
    End Sub
#End Region

End Class
