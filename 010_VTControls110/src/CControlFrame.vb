' Implements a frame container control that draws a bordered, optionally titled panel into its own
' picture buffer, holds a collection of child controls, and routes drawing, mouse, keyboard and
' state calls to them with coordinates offset by the frame's position. Children join through
' AddControl, which keys them by name and initializes them against the shared picture; Initialize
' and Terminate later create and destroy the frame's buffer and pass the same call to every stored
' child. Draw first shifts the frame for any slide animation, rebuilds the border and header only
' while the dirty flag is set, then draws each child relative to the frame. Mouse input goes first
' to the child that last accepted a press, otherwise it is hit-tested against the frame's
' rectangle and offered to children in collection order. A docked frame hides by sliding out of
' view through Slide, while an undocked one raises Unload from its close area and hides unless the
' handler cancels.
Option Explicit On

Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports VelnoMex

<ComClass("7A6E0150-6724-4F6A-834E-66008E504FA4", "2EF8A464-D2B1-4DA0-A6A8-B0C1A7AE3234", "67E98C7B-462A-44C0-B7D2-593AC481F591")>
Partial Public Class CControlFrame
    Inherits CControlBase
    Implements IVTControls

    '----------------------------------------------------------------------------------------------------------------------------------
    '   CONTROL EVENTS
    '----------------------------------------------------------------------------------------------------------------------------------

    Public Event Click(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single)
    ''' <summary>
    ''' Raised from MouseUp when an undocked frame's close area is released; a handler that sets
    ''' bCancel to True keeps the frame visible, otherwise the frame hides itself.
    ''' </summary>
    Public Event Unload(ByRef bCancel As Boolean)
    ''' <summary>
    ''' Raised by Slide once when a slide starts and again when it finishes normally; it is not
    ''' raised the second time if the slide loop gives up after five seconds.
    ''' </summary>
    Public Event WindowState()

    '----------------------------------------------------------------------------------------------------------------------------------
    '   CONTROLS
    '----------------------------------------------------------------------------------------------------------------------------------

    Private WithEvents mocmdClose As CControlButton
    
    ''' <summary>
    ''' Returns the frame through its IVTControls interface; members such as Width, Move, Align and
    ''' Slide are implemented privately, so outside code reaches them only through this reference.
    ''' </summary>
    ReadOnly Property VTControls As IVTControls
        Get
            Dim sNativeInfo As String = String.Empty

            ' The When filter runs before the stack unwinds, so FilterNativeException can read the
            ' exception pointers and gather native details into sNativeInfo; only exceptions for
            ' which it returns True are caught and logged, the rest propagate.
            Try
                ' -----------------------------------------------------------------------------------------------------------------------------
                ' result
                ' -----------------------------------------------------------------------------------------------------------------------------
                VTControls = Me
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
'=======================================================================================
' Methods:        Add Control
'---------------------------------------------------------------------------------------
' Used:           Adds to buffers
'
' Inputs:         the control to add
' Outputs:        none
'---------------------------------------------------------------------------------------
    Sub AddControl(oControl As IVTControls)
        Dim sNativeInfo As String = String.Empty

        Try
            ' The child's Name is its collection key, so names must be unique within the frame; if
            ' Add throws, the error is logged and the child is neither stored nor initialized.
            mcolControls.Add(oControl, oControl.Name)

            ' The child must also implement IOTGraph. If this runs before Initialize has stored a
            ' picture, the child is initialized with whatever moPicture holds at that moment;
            ' Initialize later passes the real picture to every stored child again.
            DirectCast(oControl, IOTGraph).Initialize(moPicture, Nothing, Nothing)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    
    ''' <summary>
    ''' When False, DrawControls returns at once, so neither the header band, the caption nor the
    ''' window glyphs are drawn.
    ''' </summary>
    Property IsForm As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' -----------------------------------------------------------------------------------------------------------------------------
                ' result
                ' -----------------------------------------------------------------------------------------------------------------------------
                IsForm = mbIsForm
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(Value As Boolean)
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' argument validations
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' validate parameter/property "Value": valid range is anything
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' code
            ' -----------------------------------------------------------------------------------------------------------------------------
            mbIsForm = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Gates only the hit test in WithinCloseArea; the separate mocmdClose control's visibility
    ''' follows Align instead.
    ''' </summary>
    Property CloseButton As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' -----------------------------------------------------------------------------------------------------------------------------
                ' result
                ' -----------------------------------------------------------------------------------------------------------------------------
                CloseButton = mbCloseButton
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(Value As Boolean)
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' argument validations
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' validate parameter/property "Value": valid range is anything
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' code
            ' -----------------------------------------------------------------------------------------------------------------------------
            mbCloseButton = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Controls both the restore and the maximize glyphs in the header.
    ''' </summary>
    Property MaximizeButton As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' -----------------------------------------------------------------------------------------------------------------------------
                ' result
                ' -----------------------------------------------------------------------------------------------------------------------------
                MaximizeButton = mbMaximizeButton
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(Value As Boolean)
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' argument validations
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' validate parameter/property "Value": valid range is anything
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' code
            ' -----------------------------------------------------------------------------------------------------------------------------
            mbMaximizeButton = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Controls the minimize glyph. None of these flag setters marks the frame dirty, so a change
    ''' appears only at a redraw triggered by something else.
    ''' </summary>
    Property MinimizeButton As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' -----------------------------------------------------------------------------------------------------------------------------
                ' result
                ' -----------------------------------------------------------------------------------------------------------------------------
                MinimizeButton = mbMinimizeButton
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(Value As Boolean)
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' argument validations
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' validate parameter/property "Value": valid range is anything
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' code
            ' -----------------------------------------------------------------------------------------------------------------------------
            mbMinimizeButton = Value
        End Set
    End Property
    
    
'=======================================================================================
' Methods:        Click (button)
'
' Description:    CONTROL METHODS
'=======================================================================================
    Private Sub mocmdClose_Click() Handles mocmdClose.Click
        Dim sNativeInfo As String = String.Empty

        Try
            ' Clicking the close button slides the frame out of view (bIn True); the call blocks
            ' until the slide finishes or times out.
            IVTControls_Slide(True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

'=======================================================================================
' Subs/Functions: Add Close Button
'                 Close Area
'
' Description:    FRAME CLOSE BUTTON
'=======================================================================================
    Private Sub AddCloseButton()

        Dim oControl As IVTControls
        
        ' A new button each call; because the field is declared WithEvents, assigning it hooks its
        ' Click to mocmdClose_Click.
        mocmdClose = New CControlButton
        oControl = mocmdClose.VTControls
        oControl.Name = "mocmdClose"
        oControl.Parent = Me
        oControl.Style = IVTControls.enuTextureID.enuTextureCloseButton
        oControl.Visible = True
        oControl.Enabled = True
        
        ' top, right (1 above y for frame above frame)
        oControl.Move(0, 2, 12, 12)
        
        oControl.Caption = ""
        
        oControl.ToolTip = "Hide the Toolbar"
        
        ' The font is handed over only if the frame already has one at this point.
        If Not moFont Is Nothing Then
            oControl.Font = moFont
        End If
        
        oControl.BackColor = &HFFFFFFFF
        oControl.ForeColor = &HFF000000
                
        ' The local reference is dropped before AddControl; afterwards the button is reached only
        ' through mocmdClose and the collection.
        oControl = Nothing
        
        ' Stores the button under the key "mocmdClose", so no other child of this frame may use
        ' that name.
        AddControl(mocmdClose)
        
        ' do NOT set Align to allow VTControls.Visible = false
        mocmdClose.VTControls.Visible = False
         
    End Sub


    Private Property IVTControls_Width As Single Implements IVTControls.Width
        Get
            IVTControls_Width = mfWidth
        End Get
        
        Set(Value As Single)
            ' Widths are truncated toward zero with Fix, so 99.8 becomes 99 and -2.5 becomes -2,
            ' keeping edges on whole numbers.
            Value = Fix(Value)
            ' Only a real change moves the close button and marks the frame dirty; setting the
            ' same width again does nothing.
            If mfWidth <> Value Then
                mfWidth = Value
                ' The 12-wide close button sits one unit in from the right edge: a width of 200
                ' puts its Left at 187, so it spans 187 to 199.
                mocmdClose.VTControls.Left = mfWidth - 13
                SetDirty("IVTControls_Width")
            End If
        End Set
    End Property

    Private Sub IVTControls_Move(fX As Single, fY As Single, fWidth As Single, fHeight As Single) Implements IVTControls.Move
        
        Dim oControl As IOTGraph

        ' Same truncation as the Width setter, applied to all four values before comparing.
        fX = Fix(fX)
        fY = Fix(fY)
        fWidth = Fix(fWidth)
        fHeight = Fix(fHeight)

        ' Any one changed value triggers the update; identical values leave dirty state, the close
        ' button and children untouched.
        If mfX <> fX OrElse mfY <> fY OrElse mfWidth <> fWidth OrElse mfHeight <> fHeight Then

            mfX = fX
            mfY = fY
            mfWidth = fWidth
            mfHeight = fHeight
            
            SetDirty("IVTControls_Move")
            mocmdClose.VTControls.Left = mfWidth - 13
            
            ' Every child is refreshed, but only when the frame's bounds actually changed.
            For Each oControl In mcolControls
                oControl.Refresh()
            Next
        End If
            
    End Sub

    Private Property IVTControls_Align As Short Implements IVTControls.Align
        Get
            ' The stored value is compared with DockStyle members here and in AdjustForSliding, so
            ' Align values follow DockStyle's numbering.
            IVTControls_Align = CShort(mnAlign)
        End Get
        
        Set(Value As Short)
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' code
            ' -----------------------------------------------------------------------------------------------------------------------------
            ' record value
            mnAlign = Value

            ' The close button shows only on docked frames, which hide by sliding; an undocked
            ' frame (DockStyle.None) closes through its header close area instead, as MouseUp
            ' shows.
            mocmdClose.VTControls.Visible = (mnAlign <> DockStyle.None)
        End Set
    End Property

'=======================================================================================
' Subs/Functions: Draw Controls
'
' Description:    Draw the various controls
'                 Make function: frames and controls
'=======================================================================================
    Private Sub DrawControls(fX As Single, fY As Single)

        Const mnBORDERWIDTH As Single = 14
        
        Dim nWidth As Single, nHeight As Single
        
        ' Only frames marked as forms get a header.
        If Not mbIsForm Then Exit Sub

        ' Header metrics: the band is 15 high (14 + 1) and each glyph is 10 square (14 - 4). The
        ' caption gets the frame width less three glyph slots of 12, so a width of 200 leaves 164
        ' for the text, starting 4 in from the left.
        nWidth = mnBORDERWIDTH
        nHeight = nWidth - 4

        ' -----------------------------------------------------------------------------------------------------------------------------
        ' draw the header section
        ' -----------------------------------------------------------------------------------------------------------------------------
    
        moPicture.Line(enuLineFlags.BF, fX, fY, fX + mfWidth, fY + nWidth + 1, &HFF6A3010)

        ' draw the text
        moPicture.Text(msCaption, fX + 4, fY + 1, mfWidth - 3 * (nHeight + 2), nWidth, &HFFFFFFFF, moFont, enuTextFormat.enuTextFormatLeft)

        ' Glyphs are placed from the right edge in slots of glyph size plus 2; with width 200 the
        ' minimize slot starts at 200 - 3 * 12 = 164 and the restore and maximize slot at 200 - 2
        ' * 12 = 176.
        DrawControlMinimize(fX, fY, nHeight, nHeight)

        ' Restore and maximize use the same slot; DrawControlRestore skips the Normal state and
        ' DrawControlMaximize skips the Maximized state.
        DrawControlRestore(fX, fY, nHeight, nHeight)
    
        DrawControlMaximize(fX, fY, nHeight, nHeight)
    
    End Sub

    Private Sub DrawControlMinimize(fX As Single, fY As Single, fControlWidth As Single, fControlHeight As Single)

        Dim nX1 As Single, nY1 As Single, nX2 As Single, nY2 As Single
        
        ' Nothing is drawn when the minimize flag is off or the window is already minimized.
        If mbMinimizeButton = False Then Exit Sub
        
        ' draw the minimize button
        If mnWindowState <> FormWindowState.Minimized Then
            ' With fX 0, width 200 and a 10-unit glyph, the box runs from x 164 to 174 and y 2 to
            ' 12; the bar is then drawn 2 units above the box's bottom edge, 2 in from each side.
            nX1 = fX + mfWidth - 3 * (fControlWidth + 2)
            nX2 = nX1 + fControlWidth
            nY1 = fY + 2
            nY2 = nY1 + fControlHeight
            moPicture.Line(enuLineFlags.BF, nX1, nY1, nX2, nY2, &HFF808080)
            ' border
            moPicture.Line(enuLineFlags.B, nX1, nY1, nX2, nY2, &HFF000000)
        
            ' period, centered on the bottom of the button
            moPicture.Line(enuLineFlags.Line, nX1 + 2, nY2 - 2, nX2 - 2, nY2 - 2, &HFF000000)
        End If
    End Sub
    
    Private Sub DrawControlRestore(fX As Single, fY As Single, fControlWidth As Single, fControlHeight As Single)

        Dim nX1 As Single, nY1 As Single, nX2 As Single, nY2 As Single
          
        ' draw the restore button
        If mbMaximizeButton = False Then Exit Sub
        
        ' Drawn in every state except Normal, as two overlapping window outlines.
        If mnWindowState <> FormWindowState.Normal Then
            ' With fX 0, width 200 and a 10-unit glyph, the box runs from x 176 to 186 and y 2 to
            ' 12.
            nX1 = fX + mfWidth - 2 * (fControlWidth + 2)
            nX2 = nX1 + fControlWidth
            nY1 = fY + 2
            nY2 = nY1 + fControlHeight
            moPicture.Line(enuLineFlags.BF, nX1, nY1, nX2, nY2, &HFF808080)
            ' border
            moPicture.Line(enuLineFlags.B, nX1, nY1, nX2, nY2, &HFF000000)
        
            ' double window, upper right
            moPicture.Line(enuLineFlags.BF, nX1 + 4, nY1 + 2, nX2 - 1, nY2 - 4, &HFFE0E0E0)
            ' *drawn by parent
            ' FRONT double window, border
            ' Right side
            moPicture.Line(enuLineFlags.Line, nX2 - 1, nY1 + 2, nX2 - 1, nY2 - 4, &HFF000000)
            ' bottom
            moPicture.Line(enuLineFlags.Line, nX1 + 4, nY1 + 2, nX1 + 4, nY1 + 4, &HFF000000)
            moPicture.Line(enuLineFlags.Line, nX2 - 3, nY2 - 4, nX2 - 1, nY2 - 4, &HFF000000)
            moPicture.Line(enuLineFlags.Line, nX1 + 4, nY1 + 1, nX2 - 1, nY1 + 1, &HFF000000)
            
            ' double window, lower left
            moPicture.Line(enuLineFlags.BF, nX1 + 2, nY1 + 4, nX2 - 3, nY2 - 2, &HFFE0E0E0)
            ' *drawn by parent
            ' FRONT double window, border
            ' left side
            moPicture.Line(enuLineFlags.B, nX1 + 2, nY1 + 4, nX2 - 3, nY2 - 2, &HFF000000)
            ' top
            moPicture.Line(enuLineFlags.Line, nX1 + 2, nY1 + 3, nX2 - 3, nY1 + 3, &HFF000000)
            
        End If
        
    End Sub
    
    Private Sub DrawControlMaximize(fX As Single, fY As Single, fControlWidth As Single, fControlHeight As Single)

        Dim nX1 As Single, nY1 As Single, nX2 As Single, nY2 As Single
          
        ' draw the maximize button
        If mbMaximizeButton = False Then Exit Sub
        
        ' Drawn in every state except Maximized, as a single window outline with a title line.
        If mnWindowState <> FormWindowState.Maximized Then
            nX1 = fX + mfWidth - 2 * (fControlWidth + 2)
            nX2 = nX1 + fControlWidth
            nY1 = fY + 2
            nY2 = nY1 + fControlHeight
            moPicture.Line(enuLineFlags.BF, nX1, nY1, nX2, nY2, &HFF808080)
            ' border
            moPicture.Line(enuLineFlags.B, nX1, nY1, nX2, nY2, &HFF000000)
        
            ' window, back
            moPicture.Line(enuLineFlags.BF, nX1 + 2, nY1 + 2.5, nX2 - 2, nY2 - 2, &HFFE0E0E0)
            ' The half-unit offsets put the window's title line at 1.5 and its body at 2.5 below
            ' the glyph top; fractional coordinates pass straight to moPicture.Line.
            moPicture.Line(enuLineFlags.B, nX1 + 2, nY1 + 2.5, nX2 - 2, nY2 - 2, &HFF000000)
            moPicture.Line(enuLineFlags.Line, nX1 + 2, nY1 + 1.5, nX2 - 2, nY1 + 1.5, &HFF000000)
        End If
        
    End Sub

    Private Function WithinCloseArea(fX As Single, fY As Single, fMouseX As Single, fMouseY As Single) As Boolean

        Dim nWidth As Single, nHeight As Single
        Dim nX1 As Single, nY1 As Single, nX2 As Single, nY2 As Single

        ' Returns False, the function's default, when the close flag is off, so no release is
        ' treated as a close.
        If Not mbCloseButton Then Exit Function
        
        ' The hit box is 10 square, placed one slot of 10 plus 2 in from the right edge.
        nWidth = 10
        
        nHeight = nWidth
        
        ' fX and fY are the frame's absolute corner as MouseUp passes it; with that corner at 0
        ' and width 200 the box is x 188 to 198 and y 2 to 12, and the tests below are inclusive,
        ' so both edges count.
        nX1 = fX + mfWidth - (nWidth + 2)
        nX2 = nX1 + nWidth
        nY1 = fY + 2
        nY2 = nY1 + nHeight
        
        WithinCloseArea = (fMouseX >= nX1) And (fMouseX <= nX2) And (fMouseY >= nY1) And (fMouseY <= nY2)
        
    End Function
    
    Private Sub DrawFrame(ByRef oTexture As CTexturedSquare, fX As Single, fY As Single)
    
        Dim fOffsetBorderX As Single, fOffsetBorderY As Single
    
        ' Border, fill and header are rebuilt only while mbDirty is set; otherwise only the
        ' already stored buffer is drawn below.
        If mbDirty Then
            ' The buffer is enabled and cleared before drawing so the new frame replaces the old
            ' contents instead of stacking on them.
            Call moPicture.EnableBuffer(mlBuffer, True, 0)
            Call moPicture.ClearBuffer(mlBuffer)
    
            ' adjust to local coordinates
            fX = fX + mfX
            ' fX and fY arrive as the parent origin, already shifted by AdjustForSliding; adding
            ' mfX and mfY gives the frame's own top-left corner.
            fY = fY + mfY
            
            ' The thin style is a plain filled rectangle with an outline; every other style is
            ' drawn as nine texture pieces taken from the entry Draw passes in.
            If mnStyle <> IVTControls.enuTextureID.enuTextureFrameThin Then
                ' draw as a series of textures
                If mbClicked Then
                    ' Pressed and hover looks come from other areas of the same texture: pixel
                    ' offsets divided by the bitmap size become texture-coordinate shifts, so an
                    ' offset of 64 in a 256 bitmap shifts by 0.25.
                    fOffsetBorderX = oTexture.nOffsetX_Clicked / oTexture.nBitmapSize
                    fOffsetBorderY = oTexture.nOffsetY_Clicked / oTexture.nBitmapSize
                ElseIf mbMouseOver Then
                    fOffsetBorderX = oTexture.nOffsetX_MouseOver / oTexture.nBitmapSize
                    fOffsetBorderY = oTexture.nOffsetY_MouseOver / oTexture.nBitmapSize
                Else
                    ' The normal look uses the base area with no shift; a press outranks hover.
                    fOffsetBorderX = 0#
                    fOffsetBorderY = 0#
                End If
                
                ' Nine-slice layout: four fixed corners, edges stretched between them and a
                ' stretched center. With width 100 and border width 8 the top edge starts at fX +
                ' 8 and is 84 wide, and the right corners start at fX + 92. The center's texture
                ' rectangle is pulled in by one texel on each side.
                With oTexture
                    ' top, left
                    moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV1, .fTU2, .fTV2, fOffsetBorderX, fOffsetBorderY, fX, fY, .nBorderWidth, .nBorderHeight)
                    ' top, right
                    moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV1, .fTU4, .fTV2, fOffsetBorderX, fOffsetBorderY, fX + mfWidth - .nBorderWidth, fY, .nBorderWidth, .nBorderHeight)
                    ' bottom, left
                    moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV3, .fTU2, .fTV4, fOffsetBorderX, fOffsetBorderY, fX, fY + mfHeight - .nBorderHeight, .nBorderWidth, .nBorderHeight)
                    ' bottom, right
                    moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV3, .fTU4, .fTV4, fOffsetBorderX, fOffsetBorderY, fX + mfWidth - .nBorderWidth, fY + mfHeight - .nBorderHeight, .nBorderWidth, .nBorderHeight)
                    
                    ' top
                    moPicture.Texture(mlTexture, mlBackColor, .fTU2, .fTV1, .fTU3, .fTV2, fOffsetBorderX, fOffsetBorderY, fX + .nBorderWidth, fY, mfWidth - 2 * .nBorderWidth, .nBorderHeight)
                    ' bottom
                    moPicture.Texture(mlTexture, mlBackColor, .fTU2, .fTV3, .fTU3, .fTV4, fOffsetBorderX, fOffsetBorderY, fX + .nBorderWidth, fY + mfHeight - .nBorderHeight, mfWidth - 2 * .nBorderWidth, .nBorderHeight)
                    ' left
                    moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV2, .fTU2, .fTV3, fOffsetBorderX, fOffsetBorderY, fX, fY + .nBorderHeight, .nBorderWidth, mfHeight - 2 * .nBorderHeight)
                    ' right
                    moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV2, .fTU4, .fTV3, fOffsetBorderX, fOffsetBorderY, fX + mfWidth - .nBorderWidth, fY + .nBorderHeight, .nBorderWidth, mfHeight - 2 * .nBorderHeight)
                    
                    ' center
                    moPicture.Texture(mlTexture, mlBackColor, .fTU2 + 1.0F / oTexture.nBitmapSize, .fTV2 + 1.0F / oTexture.nBitmapSize, .fTU3 - 1.0F / oTexture.nBitmapSize, .fTV3 - 1.0F / oTexture.nBitmapSize, fOffsetBorderX, fOffsetBorderY, fX + .nBorderWidth, fY + .nBorderHeight, mfWidth - 2 * .nBorderWidth, mfHeight - 2 * .nBorderHeight)
    
                End With
            Else
                ' The thin style ignores the texture and the pressed and hover states.
                moPicture.Line(enuLineFlags.BF, fX, fY, fX + mfWidth, fY + mfHeight, mlBackColor)
                moPicture.Line(enuLineFlags.B, fX, fY, fX + mfWidth, fY + mfHeight, mlForeColor)
            End If
            
            ' draw the header and buttons
            DrawControls(fX, fY)
        End If
    
        ' The stored buffer is drawn on every call, whether or not it was rebuilt above.
        Call moPicture.DrawBuffer(mlBuffer)
        ' EnableBuffer(0) runs after every call, pairing with the EnableBuffer(mlBuffer) made
        ' before a rebuild.
        Call moPicture.EnableBuffer(0, True, 0)
        
        ' Clearing the flag here means later Draw calls reuse the buffer until something sets
        ' mbDirty again, such as a position change in Draw, a release outside the frame in
        ' MouseUp, or Reset.
        mbDirty = False
        
    End Sub

    ' Adjusts fX,fY for animation
    Private Sub AdjustForSliding(ByRef fX As Single, ByRef fY As Single)

        Dim fPercent As Single

        ' Undocked frames never shift, and their sliding state is not advanced here either.
        If mnAlign = DockStyle.None Then Exit Sub
        
        ' fPercent is the share of the frame pushed past its docked edge, from 0 (fully shown) to
        ' at most 0.95.
        Select Case mnSlidingState
        Case IVTControls.enuSlidingState.enuSlidingStateRestoring
            ' Restoring falls from 1 to 0 over 0.1 seconds: 0.05 s in gives 0.5. Math.Abs keeps
            ' the elapsed time positive if the clock moves backwards.
            fPercent = 1 - Math.Abs(Now.Subtract(mdSlideStartTime).TotalSeconds) / 0.1F
            If fPercent <= 0 Then
                fPercent = 0
                ' This method advances the state itself, so a redraw can complete a slide even
                ' outside Slide's loop.
                mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateRestored
            End If
        Case IVTControls.enuSlidingState.enuSlidingStateMinimizing
            ' Minimizing grows over 0.25 seconds and counts as done at 0.95, reached about 0.24 s
            ' in; at 0.1 s it is 0.4.
            fPercent = Math.Abs(Now.Subtract(mdSlideStartTime).TotalSeconds) / 0.25
            If fPercent >= 0.95 Then
                mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateMinimized
                If Not moDockedControl Is Nothing Then
                    ' Once fully slid out, the docked control, if there is one, is made visible.
                    moDockedControl.Visible = True
                End If
            End If
        Case IVTControls.enuSlidingState.enuSlidingStateRestored
            fPercent = 0
        Case IVTControls.enuSlidingState.enuSlidingStateMinimized
            fPercent = 0
        End Select

        ' The cap keeps 5% of the frame on screen: a left-docked frame 200 wide moves 190 to the
        ' left, leaving a 10-unit strip.
        If fPercent >= 0.95 Then fPercent = 0.95

        ' adjust
        Select Case mnAlign
        ' Each dock side pushes the frame toward its own edge; any other Align value leaves fX and
        ' fY unchanged.
        Case DockStyle.Left
            fX = fX - (mfWidth * fPercent)
        Case DockStyle.Right
            fX = fX + (mfWidth * fPercent)
        Case DockStyle.Top
            fY = fY - (mfHeight * fPercent)
        Case DockStyle.Bottom
            fY = fY + (mfHeight * fPercent)
        End Select

    End Sub

    
'=======================================================================================
' Subs/Functions: Draw
'                 Initialize
'                 Terminate
'
' Description:    create the interface.
'=======================================================================================
    Friend Overrides Sub Draw(fX As Single, fY As Single, fWidth As Single, fHeight As Single)
        
        Dim oControl As IVTControls
        
        ' The slide offset is applied first, so the frame and all its children move together.
        AdjustForSliding(fX, fY)
        
        ' (re)draw the contents
        If Not mbVisible Then
            ' erase
            moPicture.ClearBuffer(mlBuffer)
        
            ' An invisible frame clears its buffer and draws no children.
            Exit Sub
        End If
        
        If fX <> m Or fY <> n Then
            mbDirty = True
        End If
            
        m = fX
        n = fY

        ' Once the state reaches Minimized, neither the frame nor its children are drawn.
        If mnSlidingState <> IVTControls.enuSlidingState.enuSlidingStateMinimized Then

            ' The texture entry is found by indexing modMain.gaoTexture with the style, so mnStyle
            ' must be a valid index there.
            Call DrawFrame(modMain.gaoTexture(mnStyle), fX, fY)

            ' draw the controls
            For Each oControl In mcolControls
                ' Children receive the frame's top-left corner as their origin, so their own
                ' positions are relative to the frame.
                CType(oControl, IOTGraph).Draw(fX + mfX, fY + mfY, 0, 0, 0, 0)
            Next
        End If

    End Sub

    Friend Overrides Sub Initialize(oPicture As IOTPicture)
        Dim oControl As IOTGraph
            
        Me.moPicture = oPicture
        ' The frame registers itself under its name at the middle z-order; the returned handle in
        ' mlBuffer is used by DrawFrame and Terminate.
        mlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, msName)
        mlTexture = moPicture.LoadTexture(gsTexturePath, 256, &HFFFF00FF)

        ' Every stored child is initialized with the same picture as the frame.
        For Each oControl In mcolControls
            Call oControl.Initialize(oPicture, Nothing, Nothing)
        Next
    End Sub
    
    Friend Overrides Sub Terminate()
        Dim oControl As IOTGraph
         
        ' The buffer is destroyed before moPicture is released, since the call goes through it;
        ' both handles are then reset to 0.
        Call moPicture.DestroyBuffer(mlBuffer)
        mlBuffer = 0
            
        mlTexture = 0
            
        moPicture = Nothing
            
        ' Children are terminated after the frame has released its own buffer and picture.
        For Each oControl In mcolControls
            oControl.Terminate()
        Next
    End Sub
    
'=======================================================================================
' Subs/Functions: Mouse handling
'                 Double Click handler
'
' Description:    Handles the interface interactivity
'                 Handles a mouse click
'=======================================================================================
    Friend Overrides Function MouseDown(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOriX As Single, fOriY As Single) As Boolean
              
        Dim bHandled As Boolean
        Dim oControl As IVTControls
        
        ' Disabled or hidden frames, and frames fully slid out, return False without touching any
        ' child.
        If Not (mbEnabled And mbVisible) Then Exit Function
    
        If mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateMinimized Then Exit Function
            
        ' A child that accepted an earlier press is asked first, even if the point lies outside
        ' the frame.
        If Not moActiveControl Is Nothing Then
            bHandled = moActiveControl.MouseDown(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0)
            If bHandled Then
                MouseDown = True
            
                Exit Function
            End If
        End If
    
        ' If it declines, capture is released before a fresh hit test.
        moActiveControl = Nothing
                
        ' if point is in bounds
        If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
        
            ' iterate the buttons
            For Each oControl In mcolControls
                ' offset to display on screen at the current location
                bHandled = CType(oControl, IOTGraph).MouseDown(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0)

                ' The first child in collection order that handles the press takes capture, and
                ' the frame stops there.
                If bHandled Then
                    MouseDown = True
                    moActiveControl = oControl
                    
                    Exit Function
                End If
            
            Next    'oControl
            
            ' set clicked state
            mbClicked = True
            ' A press inside the frame that no child takes is consumed by the frame and marks it
            ' pressed, which MouseUp needs before it raises Click.
            MouseDown = True
        End If

    End Function
    
    Friend Overrides Function MouseMove(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOriX As Single, fOriY As Single) As Boolean
        
        Dim bHandled As Boolean
        Dim oControl As IVTControls
            
        If Not (mbEnabled And mbVisible) Then Exit Function
        
        If mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateMinimized Then Exit Function
        
        ' Capture works as in MouseDown, but a declined move does not release moActiveControl.
        If Not moActiveControl Is Nothing Then
            bHandled = moActiveControl.MouseMove(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0)
            If bHandled Then
                MouseMove = True

                Exit Function
            End If
        End If
            
        ' if point is in bounds
        If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
        
            ' iterate the buttons
            For Each oControl In mcolControls
                ' offset to display on screen at the current location
                bHandled = CType(oControl, IOTGraph).MouseMove(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0)

                ' Unlike MouseDown, every child sees the move; there is no early exit on the first
                ' that handles it.
                If bHandled Then
                    MouseMove = True
                End If
            
            Next
        
            ' Any move inside the frame counts as handled, whether or not a child took it.
            MouseMove = True
        End If

    End Function
        
    Friend Overrides Function MouseUp(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOriX As Single, fOriY As Single) As Boolean

        Dim bHandled As Boolean, bCancel As Boolean
        Dim oControl As IVTControls
        
        If Not (mbEnabled And mbVisible) Then Exit Function
        
        If mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateMinimized Then Exit Function
        
        ' The captured child gets the release first; if it handles it, the frame raises Click and
        ' clears its pressed state, while moActiveControl stays set.
        If Not moActiveControl Is Nothing Then
            bHandled = moActiveControl.MouseUp(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0)
            If bHandled Then
                MouseUp = True
                mbClicked = False
                RaiseEvent Click(nButton, nShift, fX, fY)

                Exit Function
            End If
        End If
        
        ' Click fires here only when the press began on the frame itself (mbClicked) and the
        ' release lands inside its bounds.
        If mbClicked = True And (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight) Then
        
            MouseUp = True
            mbClicked = False
            RaiseEvent Click(nButton, nShift, fX, fY)
            
            ' if not moving and in bounds check the close section
            If WithinCloseArea(mfX + fOriX, mfY + fOriY, fX, fY) Then
                ' A release in the close area slides a docked frame out; an undocked frame asks
                ' Unload handlers first.
                If mnAlign <> DockStyle.None Then
                    IVTControls_Slide(True)
                Else
                    ' bCancel starts False, so the frame hides unless a handler sets it to True.
                    RaiseEvent Unload(bCancel)
                    If Not bCancel Then
                        ' hide the object
                        Me.VTControls.Visible = False
                    End If
                End If

                ' A release in the close area is not passed on to children.
                Exit Function
            End If
            
            ' iterate the buttons
            For Each oControl In mcolControls
                ' offset to display on screen at the current location
                bHandled = CType(oControl, IOTGraph).MouseUp(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0)
                
                ' Otherwise the first child that handles the release ends the loop; MouseUp is
                ' already True either way.
                If bHandled Then
                    MouseUp = True
                    Exit Function
                End If
            Next
        ElseIf mbClicked Then
            ' Releasing outside after a press only clears the pressed look and forces a redraw; no
            ' Click is raised and the function returns False.
            mbClicked = False
            mbDirty = True
        End If
        
    End Function

    'this forwards double clicks to whatever button(s) is within the range of the specified position
    Friend Overrides Function DoubleClick(fX As Single, fY As Single, fOriX As Single, fOriY As Single) As Boolean

        Dim bHandled As Boolean
        Dim oControl As IVTControls
        
        ' Like the other mouse handlers, this ignores double clicks while the frame is fully slid
        ' out.
        If Not (mbEnabled And mbVisible) Then Exit Function

        If mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateMinimized Then Exit Function
        
        ' if point is in bounds
        If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
        
            ' iterate the buttons
            For Each oControl In mcolControls
                ' offset to display on screen at the current location
                bHandled = CType(oControl, IOTGraph).DblClick(fX, fY, fOriX + mfX, fOriY + mfY, 0, 0)
                
                ' The first child that handles the double click stops the loop.
                If bHandled Then
                    DoubleClick = True
                    Exit Function
                End If
            Next
        
            ' An in-bounds double click is reported as handled even when no child took it.
            DoubleClick = True
        End If
        
    End Function
    
'=======================================================================================
' Subs/Functions: Passes keystrokes to active control
'
' Description:    Handles the interface interactivity
'=======================================================================================
    Friend Overrides Function KeyDown(nKeyAscii As Short, nShift As enuKeyMasks) As Boolean
        
        Dim oControl As IVTControls
        Dim bHandled As Boolean
        
        ' iterate the buttons
        For Each oControl In mcolControls
            ' Keys go to children in collection order until one handles them; unlike the mouse
            ' handlers there is no enabled, visible or slide check.
            bHandled = CType(oControl, IOTGraph).KeyDown(nKeyAscii, nShift)
        
            If bHandled Then
                KeyDown = True
                Exit Function
            End If
        Next
        
    End Function

    Friend Overrides Function Reset() As Boolean
        
        Dim oControl As IVTControls
        
        ' Returns True when anything changed in the frame or any child, but marks the frame dirty
        ' only for its own change.
        If (mbClicked = True) Or (mbMouseOver = True) Then
            Reset = True
            mbDirty = True
        End If
            
        mbClicked = False
        mbMouseOver = False
        
        ' Every child is reset; a True result does not stop the loop.
        For Each oControl In mcolControls
            If oControl.Reset() = True Then
                Reset = True
            End If
        Next
        
    End Function

    Private Sub IVTControls_Advise(oClient As IVTControlsClient) Implements IVTControls.Advise
        ' The client is kept on the frame and passed to the close button, so AddCloseButton must
        ' already have created mocmdClose when this is called.
        Me.moClient = oClient

        CType(mocmdClose, IVTControls).Advise(oClient)
    End Sub

    Private Sub IVTControls_ResetSelection(oSource As IVTControls) Implements IVTControls.ResetSelection
        Dim oControl As IVTControls
            
        ' Broadcast to every child in collection order.
        For Each oControl In mcolControls
            Call oControl.ResetSelection(oSource)
        Next
    End Sub
        
    Private Sub IVTControls_ClearOptionGroup(oControlClicked As IVTControls) Implements IVTControls.ClearOptionGroup
        Dim oControl As IVTControls
                    
        ' Broadcast to every child so each can react to the clicked option.
        For Each oControl In mcolControls
            Call oControl.ClearOptionGroup(oControlClicked)
        Next
    End Sub
        
    Private Sub IVTControls_Blink(bActive As Boolean) Implements IVTControls.Blink
        Dim oControl As IVTControls
                    
        ' Broadcast to every child with the same flag.
        For Each oControl In mcolControls
            Call oControl.Blink(bActive)
        Next
    End Sub
    
    Private Function IVTControls_Dirty(ByRef sName As String) As Boolean Implements IVTControls.Dirty
        
        Dim oControl As IVTControls

        ' A dirty frame reports its own name and does not look at its children.
        If mbDirty Then
            sName = msName
            IVTControls_Dirty = True
            Exit Function
        End If

        For Each oControl In mcolControls
            ' only look at visible controls
            If oControl.Visible Then
                If oControl.Dirty(sName) Then
                    ' The name becomes a path: a frame named Toolbar with a dirty child Save
                    ' reports "Toolbar: Save", and nested frames add further prefixes.
                    sName = msName & ": " & sName
                    IVTControls_Dirty = True
                    Exit Function
                End If
            End If
        Next
        
    End Function
    
    Private Sub IVTControls_Slide(bIn As Boolean) Implements IVTControls.Slide

        ' And binds tighter than Or, so this reads (bIn and already Minimized) or (not bIn and
        ' already Restored): a request for the state the frame is already in returns at once. A
        ' request made while a slide is running restarts timing from now.
        If bIn And (mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateMinimized) Or (Not bIn And (mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateRestored)) Then
            Exit Sub
        End If
        
        ' bIn True slides the frame out of view (Minimizing); False brings it back (Restoring).
        mnSlidingState = If(bIn, IVTControls.enuSlidingState.enuSlidingStateMinimizing, IVTControls.enuSlidingState.enuSlidingStateRestoring)
        
        mdSlideStartTime = Now
        ' Listeners hear WindowState once as the slide starts.
        RaiseEvent WindowState()

        ' The call blocks, looping until the state settles, with the same timings and thresholds
        ' as AdjustForSliding, and asks moPicture to refresh on each pass.
        Do While (mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateMinimizing) Or (mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateRestoring)
            Select Case mnSlidingState
            Case IVTControls.enuSlidingState.enuSlidingStateRestoring
                mfSlidePercent = 1 - Math.Abs(Now.Subtract(mdSlideStartTime).TotalSeconds) / 0.1F

                If mfSlidePercent <= 0 Then
                    mfSlidePercent = 0
                    mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateRestored
                End If
            Case IVTControls.enuSlidingState.enuSlidingStateMinimizing
                mfSlidePercent = Math.Abs(Now.Subtract(mdSlideStartTime).TotalSeconds) / 0.25
                
                If mfSlidePercent >= 0.95 Then
                    mnSlidingState = IVTControls.enuSlidingState.enuSlidingStateMinimized

                    If Not moDockedControl Is Nothing Then
                        moDockedControl.Visible = True
                    End If
                End If
            Case IVTControls.enuSlidingState.enuSlidingStateRestored
                mfSlidePercent = 0
            Case IVTControls.enuSlidingState.enuSlidingStateMinimized
                mfSlidePercent = 0
            End Select

            ' mfSlidePercent is clamped like fPercent, but AdjustForSliding computes its own value
            ' instead of reading this field.
            If mfSlidePercent >= 0.95 Then mfSlidePercent = 0.95
            moPicture.Refresh()

            ' The loop is abandoned after 5 seconds, leaving the state and start time as they are
            ' and skipping the final WindowState event.
            If Math.Abs(Now.Subtract(mdSlideStartTime).TotalSeconds) > 5 Then
                Exit Sub
            End If
        Loop

        ' After a normal finish the start time and percent are reset and WindowState fires again.
        mdSlideStartTime = Now
        mfSlidePercent = 0

        RaiseEvent WindowState()

    End Sub
    
End Class
