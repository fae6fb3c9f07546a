' Implements a combo box that paints itself with a skin texture into two drawing buffers owned by
' the picture passed to Initialize: one for the closed box and one, at a higher z-order, for the
' open drop-down list. Items are kept twice, in insertion order in an array and keyed by their
' text in a SortedList, and List reads whichever the Sorted flag picks. The mouse handlers open
' and close the list, track the hovered row and pick a row. They then mark the control dirty, and
' the next Draw rebuilds both buffers before showing them. Clear must run before the first
' AddItem, because it creates the SortedList that AddItem writes to, and Initialize must run
' before any Draw.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VTControls110.modMain
Imports ZenveLor.modUtility
Imports VelnoMex.modUtility
Imports ZenveLor


''' <summary>
''' ComClass exposes the class to COM with the given class, interface and event identifiers, so the
''' Click event and public members can be reached from COM clients.
''' </summary>
<ComClass("7B000DC5-7FB3-437A-88D0-6987A2E34BD7", "82063A5A-15C0-439C-B656-80BB3CBA76B4", "48748401-D249-487D-9B46-8BE52151487D")> Public Class CControlComboBox
	Inherits VTControls110.CControlBase

    Public Sub New()
        ' The base class receives the control type and the texture ID.
        MyBase.New(IVTControls.enuControlTypes.enuControlsComboBox, IVTControls.enuTextureID.enuTextureComboBox)
    End Sub

    '------------------------------------------------
    ' Declare all events.
    '------------------------------------------------
    Event Click()
    '------------------------------------------------
    ' Declare and Implement the properties 
    ' inherited from VTControls.CControlBase
    '------------------------------------------------
    Public ReadOnly Property VTControls() As VTControls110.IVTControls
        Get
            ' Returns this same object through the IVTControls interface.
            VTControls = Me
        End Get
    End Property
    '------------------------------------------------
    ' Declare and Implement the properties 
    ' inherited from VTBase.IOTGraph
    '------------------------------------------------
    Public ReadOnly Property OTGraph() As ZenveLor.IOTGraph
        Get
            ' Returns this same object through the IOTGraph interface.
            OTGraph = Me
        End Get
    End Property
    '------------------------------------------------
    ' This variable is used to store available text height.
    '------------------------------------------------
    Private mlBufferDropDown As Integer
    ''' <summary>
    ''' Row pitch of the drop-down list. It is measured only during a dirty repaint, so it stays 0
    ''' until the first repaint, and the mouse handlers check for that before dividing by it.
    ''' </summary>
    Private mfTextHeight As Single

    '-------------------------------------------------
    ' This variable is used to store if the list item 
    ' is sorted .
    '-------------------------------------------------
    Private mbSorted As Boolean

    ''' <summary>
    ''' Keyed by item text, with the item's insertion index as the value. It is ordered by the
    ''' default comparer, and its keys must be unique.
    ''' </summary>
    Private mcolSort As SortedList


    ''' <summary>
    ''' After Clear this has one unused slot while the count is 0. AddItem resizes it to exactly the
    ''' count, so the first item overwrites that slot.
    ''' </summary>
    Private masList() As String  '-> Actual list 


    Private mnListCount As Integer '-> Number of items in the list

    ''' <summary>
    ''' Selected item as a position in whatever List returns, so when Sorted is on it is a sorted
    ''' position, not an insertion index. -1 means nothing is shown.
    ''' </summary>
    Private mnListIndex As Integer
    ''' <summary>
    ''' Row under the mouse in the open list, which gets the highlight; -1 after Clear.
    ''' </summary>
    Private mnListSelected As Integer

    Public Property ListIndex() As Integer
        Get
            Return mnListIndex
        End Get
        Set(ByVal Value As Integer)
            ' No range check is made here; DrawComboBox shows text only for values of 0 or more,
            ' and passes them straight to List.
            mnListIndex = Value
            SetDirty("ListIndex (Let)")
        End Set
    End Property

    Public ReadOnly Property ListCount() As Integer
        Get
            Return mnListCount
        End Get
    End Property

    Public Property Sorted() As Boolean
        Get
            Sorted = mbSorted

        End Get
        Set(ByVal Value As Boolean)
            ' Only the flag changes here; List reads it on each call, and no repaint is requested.
            mbSorted = Value
        End Set
    End Property

    Public Sub Clear()
        Dim sNativeException As String = String.Empty

        ' The exception is caught only when FilterNativeException returns True; otherwise it
        ' propagates to the caller.
        Try
            mcolSort = New SortedList()
            ReDim masList(0)
            mnListCount = 0

            ' Both indexes go back to -1, so the closed box shows no text and no row is
            ' highlighted.
            mnListIndex = -1
            mnListSelected = -1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub

    Public Sub AddItem(ByVal sItem As String)
        Dim sNativeException As String = String.Empty

        Try
            ' The count and the array grow before the SortedList insert. A repeated item text
            ' makes Add throw after the array has already taken the item.
            mnListCount = mnListCount + 1
            ReDim Preserve masList(0 To mnListCount - 1)
            masList(mnListCount - 1) = sItem

            ' The key is the display text, so a sorted read returns text, not the stored original
            ' index.
            mcolSort.Add(sItem, mnListCount - 1) '->Add original Index as Value as well as value to sort on

            Call SetDirty("AddItem")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the item at a position in sorted or insertion order, depending on Sorted. An
    ''' out-of-range index throws, and if the filter handles it the function returns Nothing.
    ''' </summary>
    Public Function List(ByVal nIndex As Integer) As String
        Dim sNativeException As String = String.Empty

        Try
            If (mbSorted) Then
                Dim s As String

                ' GetKey returns Object; Option Strict Off lets it be assigned to a String.
                s = mcolSort.GetKey(nIndex)
                List = s
            Else
                '-> when not sorted , simply return the original array data at the
                '   nth part
                List = masList(nIndex)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function


    ''' <summary>
    ''' Draws a nine-slice frame: four fixed-size corners, four stretched edges and a stretched
    ''' centre. Each piece uses the UV cell bounded by fTU1..fTU4 and fTV1..fTV4, shifted by the
    ''' state offsets fOffsetX and fOffsetY.
    ''' </summary>
    Private Sub DrawTexture(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single)
        Dim oSquare As CTexturedSquare

        oSquare = gaoTexture(mnStyle)

        ' Corners use the outer UV cells at border size, placed at each corner of the rectangle.
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU1, oSquare.fTV1, oSquare.fTU2, oSquare.fTV2, fOffsetX, fOffsetY, fX, fY, oSquare.nBorderWidth, oSquare.nBorderHeight)
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU3, oSquare.fTV1, oSquare.fTU4, oSquare.fTV2, fOffsetX, fOffsetY, fX + fWidth - oSquare.nBorderWidth, fY, oSquare.nBorderWidth, oSquare.nBorderHeight)
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU1, oSquare.fTV3, oSquare.fTU2, oSquare.fTV4, fOffsetX, fOffsetY, fX, fY + fHeight - oSquare.nBorderHeight, oSquare.nBorderWidth, oSquare.nBorderHeight)
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU3, oSquare.fTV3, oSquare.fTU4, oSquare.fTV4, fOffsetX, fOffsetY, fX + fWidth - oSquare.nBorderWidth, fY + fHeight - oSquare.nBorderHeight, oSquare.nBorderWidth, oSquare.nBorderHeight)

        ' Top and bottom edges stretch the middle column across the width; left and right edges
        ' stretch the middle row down the height.
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU2, oSquare.fTV1, oSquare.fTU3, oSquare.fTV2, fOffsetX, fOffsetY, fX + oSquare.nBorderWidth, fY, fWidth - oSquare.nBorderWidth + 1, oSquare.nBorderHeight)
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU2, oSquare.fTV3, oSquare.fTU3, oSquare.fTV4, fOffsetX, fOffsetY, fX + oSquare.nBorderWidth, fY + fHeight - oSquare.nBorderHeight, fWidth - oSquare.nBorderWidth, oSquare.nBorderHeight)
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU1, oSquare.fTV2, oSquare.fTU2, oSquare.fTV3, fOffsetX, fOffsetY, fX, fY + oSquare.nBorderHeight, oSquare.nBorderWidth, fHeight - oSquare.nBorderHeight)
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU3, oSquare.fTV2, oSquare.fTU4, oSquare.fTV3, fOffsetX, fOffsetY, fX + fWidth - oSquare.nBorderWidth + 1, fY + oSquare.nBorderHeight, oSquare.nBorderWidth, fHeight - oSquare.nBorderHeight)
        ' The centre UV rectangle shrinks by one texel per side (1/nBitmapSize) so sampling stays
        ' inside the centre cell while it fills the interior.
        moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU2 + 1 / oSquare.nBitmapSize, oSquare.fTV2 + 1 / oSquare.nBitmapSize, oSquare.fTU3 - 1 / oSquare.nBitmapSize, oSquare.fTV3 - 1 / oSquare.nBitmapSize, fOffsetX, fOffsetY, fX + oSquare.nBorderWidth, fY + oSquare.nBorderHeight, fWidth - 2 * oSquare.nBorderWidth + 1, fHeight - 2 * oSquare.nBorderHeight)

        oSquare = Nothing

    End Sub

    ''' <summary>
    ''' Rebuilds both buffers only when the control is dirty, but shows the buffers on every call.
    ''' Coordinates are absolute: the parent origin plus mfX and mfY.
    ''' </summary>
    Private Sub DrawComboBox(ByVal fX As Single, ByVal fY As Single)
        Dim fWidth As Single
        Dim sText As String
        Dim i As Integer
        Dim fImageOffsetX As Single
        Dim fImageOffsetY As Single
        Dim oSquare As CTexturedSquare
        Dim nAlignment As ZenveLor.enuTextFormat

        ' If control is dirty then simply clean it and repaint. 
        If (mbDirty) Then

            '--------------------------------------------------
            ' Use doublebuffering to avoid screen flicker.
            ' Step 1 is enable the buffer.
            '--------------------------------------------------
            moPicture.EnableBuffer(mlBuffer, True, 0)
            '--------------------------------------------------
            ' Step 2 is clear the control.
            '--------------------------------------------------
            moPicture.ClearBuffer(mlBuffer)
            moPicture.ClearBuffer(mlBufferDropDown)
            ' The sample string has tall, descending and digit glyphs, so its measured height can
            ' serve as one list row's height.
            mfTextHeight = moPicture.TextHeight("QqJjWwGgPp09")

            ' record the outer drawing 
            fX = fX + mfX
            fY = fY + mfY


            ' always draw the background
            oSquare = gaoTexture(mnStyle)

            ' This leaves room for the button at the right. For example, with mfWidth 120 and a
            ' button nWidth of 16, the frame is 105 wide and the button is drawn from x+105 for 16
            ' pixels.
            fWidth = mfWidth - oSquare.nWidth + 1


            ' Clicked and mouse-over offsets add together. For example, a clicked X offset of 32
            ' on a 256 bitmap shifts the UVs by 0.125, and mouse-over adds its own share on top.
            If (mbClicked) Then
                fImageOffsetX = 1.0! * oSquare.nOffsetX_Clicked / oSquare.nBitmapSize
                fImageOffsetY = 1.0! * oSquare.nOffsetY_Clicked / oSquare.nBitmapSize
            End If
            If (mbMouseOver) Then
                fImageOffsetX = fImageOffsetX + 1.0! * oSquare.nOffsetX_MouseOver / oSquare.nBitmapSize
                fImageOffsetY = fImageOffsetY + 1.0! * oSquare.nOffsetY_MouseOver / oSquare.nBitmapSize
            End If

            ' draw the background
            DrawTexture(fX, fY, fWidth, mfHeight, fImageOffsetX, fImageOffsetY)
            ' The button is the texture strip just right of the frame cell, starting one texel
            ' past fTU3 and spanning the full cell height.
            moPicture.Texture(mlTexture, mlBackColor, oSquare.fTU3 + 1 / oSquare.nBitmapSize, oSquare.fTV1, oSquare.fTU3 + (oSquare.nWidth + 1) / oSquare.nBitmapSize, oSquare.fTV4, fImageOffsetX, fImageOffsetY, fX + fWidth, fY, oSquare.nWidth, oSquare.nHeight)

            ' An alignment not listed here leaves nAlignment at 0.
            Select Case mnAlignment
                Case IVTControls.enuAlignment.vbLeftJustify
                    nAlignment = enuTextFormat.enuTextFormatVCenter
                Case IVTControls.enuAlignment.vbRightJustify
                    nAlignment = enuTextFormat.enuTextFormatRight Or enuTextFormat.enuTextFormatVCenter
                Case IVTControls.enuAlignment.vbCenter
                    nAlignment = enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter
            End Select


            If mnListIndex >= 0 Then
                sText = List(mnListIndex)
                If Len(Trim(sText)) > 0 Then
                    moPicture.Text(sText, fX + 3, fY + 1, fWidth - 5, mfHeight, mlForeColor, moFont, nAlignment)
                End If
            End If

            If mbClicked Then
                moPicture.EnableBuffer(mlBufferDropDown, True, 0)
                ' The list frame starts one pixel above the box's bottom edge. Its height is 3
                ' plus one row per item, the same extent MouseDown accepts while the list is open.
                DrawTexture(fX, fY + mfHeight - 1, fWidth, 3 + mnListCount * mfTextHeight, 0, 0)
                For i = 0 To mnListCount - 1
                    sText = List(i)
                    If Len(Trim(sText)) > 0 Then
                        If (i = mnListSelected)  Then
                            oSquare = gaoTexture(mnStyle)
                            ' The hovered row gets a solid fill from the first corner cell in the
                            ' given colour, and its text is drawn with colour -1.
                            moPicture.Texture(mlTexture, &HFF600000, oSquare.fTU1, oSquare.fTV1, oSquare.fTU2, oSquare.fTV2, 0, 0, fX + 2, fY + 2 + mfTextHeight * (i + 1), fWidth - 2, mfTextHeight + 1)
                            oSquare = Nothing
                            moPicture.Text(sText, fX + 3, fY + 2 + mfTextHeight * (i + 1), fWidth - 5, mfHeight, -1, moFont, nAlignment)
                        Else
                            moPicture.Text(sText, fX + 3, fY + 2 + mfTextHeight * (i + 1), fWidth - 5, mfHeight, mlForeColor, moFont, nAlignment)
                        End If
                    End If
                Next i
            End If

            oSquare = Nothing

            ' since control is already repainted. So clean mbDirty flag.

        End If
        '--------------------------------------------------
        ' paint  
        '--------------------------------------------------

        moPicture.DrawBuffer(mlBuffer)

        If mbClicked Then
            moPicture.DrawBuffer(mlBufferDropDown)
        End If

        '--------------------------------------------------
        ' Disable doublebuffering then.
        '--------------------------------------------------
        moPicture.EnableBuffer(0, True, 0)

        ' Cleared even when nothing was rebuilt, so the next call only redraws the buffers until a
        ' handler or a move dirties the control again.
        mbDirty = False

    End Sub

    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        ' In an instance method these Static locals belong to each control, so each one remembers
        ' its own last origin.
        Static fOldX As Single
        Static fOldY As Single

        If Not mbVisible Then

            ' An invisible control empties both buffers and returns; its dirty flag is left set
            ' for when it becomes visible again.
            moPicture.ClearBuffer(mlBuffer)
            moPicture.ClearBuffer(mlBufferDropDown)

            Exit Sub
        End If

        ' The buffers hold absolute positions, so any move of the parent origin forces a full
        ' rebuild.
        If fX <> fOldX Or fY <> fOldY Then
            mbDirty = True
        End If

        fOldX = fX
        fOldY = fY

        DrawComboBox(fX, fY)
     End Sub

    Friend Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture)
        '------------------------------------------
        ' Share the same buffer as the container
        '------------------------------------------
        moPicture = oPicture
        '--------------------------------------------------
        ' Create the working buffer for separate layer 
        '--------------------------------------------------
        mlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, msName)
        ' The list buffer uses a z-order above the main buffer, so the open list is drawn over
        ' neighbouring content.
        mlBufferDropDown = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFrontFront, msName)

        mlTexture = moPicture.LoadTexture(gsTexturePath, 256, &HFFFF00FF)
    End Sub

    '------------------------------------------
    ' Description: The client does not know when the controls are terminated . The 
    '               ocx controls should request the client to terminate them .
    '
    '------------------------------------------
    Friend Overrides Sub Terminate()
        '--------------------------------------------------
        ' Step 1:  Destroy the working buffer
        '
        '--------------------------------------------------
        moPicture.DestroyBuffer(mlBuffer)
        moPicture.DestroyBuffer(mlBufferDropDown)

        '--------------------------------------------------
        ' Step 2: Set workspace value to zero. In addition,remember
        '          to clear all references.
        '--------------------------------------------------
        mlBuffer = vbEmpty
        ' Assigning vbEmpty stores 0 in these Integer handles; with moPicture released, Draw must
        ' not run after this.
        mlBufferDropDown = vbEmpty
        mlTexture = vbEmpty
        moPicture = Nothing
    End Sub

    '------------------------------------------
    ' Description: The function handles mouse down event.
    '
    ' Parameters:
    '               nButton     Mouse button(s) define in mdlEnum
    '               nShift      Shift key states corresponding to shift, control, alt or meta down
    '               fX          mouse x coordinate
    '               fY          mouse y coordinate
    '               fOriX       X coordinate to render at.  If smaller than 0, will render at center of surface
    '               fOriY       Y coordinate to render at.  If smaller than 0, will render at center of surface
    '
    '------------------------------------------
    Friend Overrides Function MouseDown( _
    ByVal nButton As ZenveLor.enuMouseButtons, _
    ByVal nShift As ZenveLor.enuKeyMasks, _
    ByVal fX As Single, _
    ByVal fY As Single, _
    ByVal fOriX As Single, _
    ByVal fOriY As Single _
    ) As Boolean
        ' While the list is open, the hit area extends down by the list's height. For example,
        ' with mfHeight 20, row height 14 and 5 items, it is 20+3+70 = 93 tall.
        If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight + TIIf(mbClicked, 3 + mfTextHeight * mnListCount, 0.0!) And mbEnabled And mbVisible Then
            ' Only a press on the box itself toggles the list; a press inside the open list leaves
            ' it open for MouseUp to pick a row.
            If fY <= mfY + fOriY + mfHeight Then

                mbClicked = Not mbClicked

            End If

            SetDirty("IOTGraph_MouseDown")
            mbMouseOver = True

            ' initialize the time which just enter the control.
            mbTooltip = False
            ' Restarts the hover timer that MouseMove uses for the three-second tooltip delay.
            mdTooltipTime = Now
            moClient.HideToolTip(Me)

            MouseDown = True
       ElseIf mbClicked Then
            ' A press anywhere else closes an open list and forces a repaint. The function then
            ' returns False, so the press is not claimed.
            mbClicked = False
            mbDirty = True
       End If
    End Function
    Friend Overrides Function MouseMove( _
    ByVal nButton As ZenveLor.enuMouseButtons, _
    ByVal nShift As ZenveLor.enuKeyMasks, _
    ByVal fX As Single, _
    ByVal fY As Single, _
    ByVal fOriX As Single, _
    ByVal fOriY As Single _
    ) As Boolean
        ' Hover tests need only the horizontal range while the list is open, so moving over the
        ' list rows keeps the control hovered.
        dim fRow as single


        ' Step 1:  check if mouse is inside the control
        If (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth) And (mbClicked Or (mbEnabled And mbVisible And nButton = ZenveLor.enuMouseButtons.enuNoButton And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight)) Then
            ' Step 2: if mouse enter the component, repaint it.

            If (mbMouseOver = False) Then
                mbMouseOver = True

                SetDirty("IOTGraph_MouseMove")
            End If

            If mbClicked And mfTextHeight > 0 And mnListCount > 0 Then
                ' Row index relative to the bottom of the box. For example, 30 pixels below it
                ' with a row height of 14 gives 2.14, which truncates to row 2. Negative values
                ' over the box itself are ignored.
                fRow = (fY - mfY - fOriY - mfHeight) / (mfTextHeight)
                If fRow >= 0 And Fix(fRow) < mnListCount Then
                    If mnListSelected <> CInt(Fix(fRow)) Then

                        mnListSelected = CInt(Fix(fRow))
                        SetDirty("IOTGraph_MouseMove")
                    End If
                End If
            End If

            MouseMove = True

            ' The tooltip appears once no button has been held for three seconds since the timer
            ' was last reset; after that it follows the pointer.
            If (nButton = ZenveLor.enuMouseButtons.enuNoButton) And (mbTooltip = False) And (Now.Subtract(mdTooltipTime).TotalSeconds >= 3) Then

                mbTooltip = True
                moClient.ShowToolTip(msToolTip, fX, fY)
            ElseIf mbTooltip Then
                ' when tooltip is already enabled. Keep tooltip positon follow
                ' mouse 
                moClient.ShowToolTip(msToolTip, fX, fY)
            End If

        Else
            ' Step 3: if mouse move out, repaint control also.
            If (mbMouseOver) Then
                ' On leaving, the tooltip is hidden and the timer restarts, so re-entering waits
                ' another three seconds.
                If mbTooltip Then
                    mbTooltip = False
                    mdTooltipTime = Now
                    moClient.HideToolTip(Me)
                End If

                mbMouseOver = False

                ' When mouse is moved out, repiant the control.

                SetDirty("IOTGraph_MouseMove2")
            End If
        End If

    End Function


    Friend Overrides Function MouseUp(ByVal Button As ZenveLor.enuMouseButtons, ByVal Shift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim fRow As Single
        ' This vertical limit adds 1 below the box plus the rows, where MouseDown adds 3.
        If mbClicked And mbEnabled And mbVisible And fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + 1 + mfHeight + mfTextHeight * mnListCount Then
            If mfTextHeight > 0 And mnListCount > 0 Then
                ' Same row arithmetic as MouseMove. A release over the box gives a negative row
                ' and keeps the list open, so a press on the box followed by a release there
                ' leaves it open.
                fRow = (fY - mfY - fOriY - mfHeight) / (mfTextHeight)
                If fRow >= 0 And Fix(fRow) < mnListCount Then
                    mbClicked = False
                    ' The field is set directly rather than through ListIndex; the SetDirty below
                    ' handles the repaint.
                    mnListIndex = CInt(Fix(fRow))
                    ' Click is raised only here, after a row is picked and the list is closed.
                    RaiseEvent Click()
                End If
            End If


            mbTooltip = False
            mdTooltipTime = Now
            moClient.HideToolTip(Me)

            mbMouseOver = True

            SetDirty("IOTGraph_MouseUp")
            MouseUp = True
        ElseIf mbClicked Then
            ' A release outside the control closes an open list without raising Click, and returns
            ' False.
            mbClicked = False
            mbDirty = True
        End If

    End Function
End Class
