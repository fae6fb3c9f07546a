' A checkbox control that draws itself through an IOTPicture into a cached buffer and toggles its
' state on mouse clicks. Initialize must run before Draw, because it creates the buffer and loads
' the texture that both renderers use; Terminate drops them again. Draw picks the classic or the
' bordered renderer from mnStyle. Each renderer repaints the buffer only while mbDirty is set and
' otherwise just redraws the cached image. The mouse handlers test hits against the control
' rectangle shifted by the caller's origin, set mbDirty, and manage hover and tooltip state; a
' click counts only when MouseDown and then MouseUp both land inside.
Option Explicit On

Imports System.Windows.Forms
Imports ZenveLor
Imports enuTextureID = VTControls110.IVTControls.enuTextureID

<ComClass("47FEEB9E-7C84-4502-8A0A-25CDED13DC2E", "F7EDCEAB-472E-44C3-A054-66C7ACA14398", "C1406825-AC99-4BD0-951E-5284F554B257")> _
Partial Public Class CControlCheckbox
	Inherits CControlBase

    Public Sub New()
        ' Draw compares mnStyle with the same classic checkbox texture ID passed here to choose
        ' DrawClassicCheckbox.
        MyBase.New(IVTControls.enuControlTypes.enuControlsCheckbox, IVTControls.enuTextureID.enuTextureCheckBox)
    End Sub

#Region " Events / Properties / Interfaces "

	''' <summary>
	''' Raised by the Value setter only when the value changes, and by MouseUp on every completed
	''' click, including one that leaves an Indeterminate box unchanged.
	''' </summary>
	Public Event Click()

	Public ReadOnly Property VTControls() As IVTControls
		Get
			Dim sNativeInfo As String = String.Empty
			' The Catch runs only when FilterNativeException returns True; it also gets
			' sNativeInfo to fill with native details for the log.
			Try
				VTControls = Me
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
				'handle errors
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property OTGraph() As IOTGraph
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				OTGraph = Me
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
				'handle errors
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	Public Property Value() As Short
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				' Exposes the CheckState as a Short: Unchecked is 0, Checked 1 and Indeterminate
				' 2.
				Value = CShort(mnValue)
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
				'handle errors
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal nValue As Short)
			' Assigning the current value again does nothing, so it neither repaints nor raises
			' Click.
			If CInt(mnValue) <> nValue Then
				mnValue = CType(nValue, System.Windows.Forms.CheckState)
				mbDirty = True
				RaiseEvent Click()
			End If
		End Set
	End Property

#End Region
	''' <summary>
	''' The trailing comment's Off, On and Grayed correspond to Unchecked, Checked and
	''' Indeterminate.
	''' </summary>
	Private mnValue As CheckState 'Off, On, Grayed

#Region " Methods "

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Private Sub DrawClassicCheckbox(ByVal fX As Single, ByVal fY As Single)
		Dim fU1 As Single, fV1 As Single

		' The box and caption are rendered into mlBuffer only when something changed; otherwise
		' the cached image is drawn again as it is.
		If mbDirty Then
			moPicture.EnableBuffer(mlBuffer, True, 0)
			moPicture.ClearBuffer(mlBuffer)

			fX = fX + mfX
			' Centres the box vertically. For example, with mfHeight 20 and a texture height of
			' 13, (20 - 13) / 2 - 1 = 2.5 and Fix gives 2, so the box sits 2 px below the top.
			fY = fY + mfY + Fix((mfHeight - gaoTexture(mnStyle).nHeight) / 2! - 1)
			With gaoTexture(mnStyle)
				If mnValue = CheckState.Checked Then
					' Pixel offsets are divided by the bitmap size to give texture coordinates; an
					' offset of 16 in a 256 bitmap gives 0.0625. Unchecked uses no offset and so
					' shows the base cell.
					fU1 = (1! * .nOffsetX_Checked / .nBitmapSize)
					fV1 = (1! * .nOffsetY_Checked / .nBitmapSize)
				ElseIf mnValue = CheckState.Indeterminate Then
					fU1 = (1! * .nOffsetX_Grayed / .nBitmapSize)
					fV1 = (1! * .nOffsetY_Grayed / .nBitmapSize)
				Else
					fU1 = 0!
					fV1 = 0!
				End If

				If mbMouseOver Then
					' The hover offset is added on top of the state offset, so a checked box under
					' the mouse uses a cell shifted by both amounts.
					fU1 = fU1 + 1! * .nOffsetX_MouseOver / .nBitmapSize
					fV1 = fV1 + 1! * .nOffsetY_MouseOver / .nBitmapSize
				End If

				'draw box
				moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV1, .fTU2, .fTV2, fU1, fV1, fX, fY, .nWidth, .nHeight)

				'draw text right of icon
				If Len(Trim(msCaption)) > 0 Then
					' The caption starts 3 px to the right of the box and is drawn only when it
					' holds more than blanks.
					moPicture.Text(msCaption, fX + gaoTexture(mnStyle).nWidth + 3!, fY, mfWidth, mfHeight, mlForeColor, moFont, enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatVCenter)
				End If
			End With

			mbDirty = False
		End If

		' This runs on every Draw call, whether the buffer was just refreshed or reused.
		moPicture.DrawBuffer(mlBuffer)
		moPicture.EnableBuffer(0, True, 0)

		mbDirty = False
	End Sub

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Private Sub DrawCheckbox(ByVal fX As Single, ByVal fY As Single)
		Dim fU1 As Single, fV1 As Single


		' The bordered style has no separate Indeterminate cell; an Indeterminate value is drawn
		' like Unchecked.
		If mbDirty Then
			moPicture.EnableBuffer(mlBuffer, True, 0)
			moPicture.ClearBuffer(mlBuffer)

			fX = fX + mfX
			fY = fY + mfY
			With gaoTexture(mnStyle)
				If mnValue = CheckState.Checked Then
					fU1 = (1! * .nOffsetX_Selected / .nBitmapSize)
					fV1 = (1! * .nOffsetY_Selected / .nBitmapSize)
				Else
					fU1 = 0!
					fV1 = 0!
				End If

				If mbMouseOver Then
					fU1 = fU1 + 1! * .nOffsetX_MouseOver / .nBitmapSize
					fV1 = fV1 + 1! * .nOffsetY_MouseOver / .nBitmapSize
				End If

				'draw corners
				moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV1, .fTU2, .fTV2, fU1, fV1, fX, fY, .nBorderWidth, .nBorderHeight)
				moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV1, .fTU4, .fTV2, fU1, fV1, fX + mfWidth - .nBorderWidth, fY, .nBorderWidth, .nBorderHeight)
				moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV3, .fTU2, .fTV4, fU1, fV1, fX, fY + mfHeight - .nBorderHeight, .nBorderWidth, .nBorderHeight)
				moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV3, .fTU4, .fTV4, fU1, fV1, fX + mfWidth - .nBorderWidth, fY + mfHeight - .nBorderHeight, .nBorderWidth, .nBorderHeight)
				'draw sides
				moPicture.Texture(mlTexture, mlBackColor, .fTU2, .fTV1, .fTU3, .fTV2, fU1, fV1, fX + .nBorderWidth, fY, mfWidth - 2 * .nBorderWidth, .nBorderHeight)
				moPicture.Texture(mlTexture, mlBackColor, .fTU2, .fTV3, .fTU3, .fTV4, fU1, fV1, fX + .nBorderWidth, fY + mfHeight - .nBorderHeight, mfWidth - 2 * .nBorderWidth, .nBorderHeight)
				moPicture.Texture(mlTexture, mlBackColor, .fTU1, .fTV2, .fTU2, .fTV3, fU1, fV1, fX, fY + .nBorderHeight, .nBorderWidth, mfHeight - 2 * .nBorderHeight)
				moPicture.Texture(mlTexture, mlBackColor, .fTU3, .fTV2, .fTU4, .fTV3, fU1, fV1, fX + mfWidth - .nBorderWidth, fY + .nBorderHeight, .nBorderWidth, mfHeight - 2 * .nBorderHeight)
				'draw center
				moPicture.Texture(mlTexture, mlBackColor, .fTU2 + 1! / .nBitmapSize, .fTV2 + 1! / .nBitmapSize, .fTU3 - 1! / .nBitmapSize, .fTV3 - 1! / .nBitmapSize, fU1, fV1, fX + .nBorderWidth, fY + .nBorderHeight, mfWidth - 2 * .nBorderWidth, mfHeight - 2 * .nBorderHeight)

				'draw caption
				If .bCaptionUsesBorder Then
					' When disabled, the low seven bits of the colour's top byte are cleared;
					' &HFF202020 becomes &H80202020.
					moPicture.Text(msCaption, fX + .nBorderWidth, fY, mfWidth - .nBorderWidth, mfHeight, IIf(mbEnabled, mlForeColor, (mlForeColor And Not &H7F000000)), moFont, enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatSingleLine)
				Else
					' Without border spacing, the caption is inset 2 px from each side.
					moPicture.Text(msCaption, fX + 2!, fY, mfWidth - 4!, mfHeight, IIf(mbEnabled, mlForeColor, (mlForeColor And Not &H7F000000)), moFont, enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatSingleLine)
				End If
			End With

			mbDirty = False
		End If

		moPicture.DrawBuffer(mlBuffer)
		moPicture.EnableBuffer(0, True, 0)

		mbDirty = False
	End Sub

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
		' Static locals in an instance method are kept per instance, so each checkbox remembers
		' its own last origin.
		Static fLastX As Single, fLastY As Single

		If Not mbVisible Then
			' A hidden control clears its buffer and returns without touching mbDirty, so a
			' pending repaint still happens once it is visible again.
			moPicture.ClearBuffer(mlBuffer)
			Exit Sub
		End If
		'Ensure that the gui is redrawn if the window has moved
		If fX <> fLastX Or fY <> fLastY Then mbDirty = True
		fLastX = fX
		fLastY = fY
		' Any other style ID goes to the bordered renderer.
		If mnStyle = enuTextureID.enuTextureCheckBox Then
			DrawClassicCheckbox(fX, fY)
		Else
			DrawCheckbox(fX, fY)
		End If
	End Sub

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Friend Overrides Sub Initialize(ByVal oPicture As IOTPicture)
		moPicture = oPicture

		'create buffer for caching image
		mlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, msName)
		' The buffer is created in front z-order and named after the control.
		mlTexture = moPicture.LoadTexture(gsTexturePath, 256S, &HFFFF00FF)
	End Sub

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Friend Overrides Sub Terminate()
		'release buffer
		moPicture.DestroyBuffer(mlBuffer)
		mlBuffer = 0

		' The texture handle is cleared without a call on moPicture. With moPicture set to
		' Nothing, Initialize must run again before the next Draw.
		mlTexture = 0

		moPicture = Nothing
	End Sub


	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Friend Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
		' The hit test includes the edges. For example, with mfX 10, fOriX 100 and mfWidth 50, X
		' values from 110 to 160 hit. A miss leaves the result at its default False.
		If fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight And mbEnabled And mbVisible Then
			mbClicked = True
			mbDirty = True
			mbMouseOver = False
			mbTooltip = False
			mdTooltipTime = Now
			' Pressing hides any tooltip and restarts the delay timer.
			moClient.HideToolTip(Me)
			MouseDown = True
		Else
			'Mouse is over something else...
		End If
	End Function

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Friend Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

		' Hover applies only while no button is held, so dragging over the control does not
		' highlight it.
		If mbEnabled And mbVisible And nButton = enuMouseButtons.enuNoButton And fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
			If Not mbMouseOver Then
				mbMouseOver = True
				mbDirty = True
			End If
			MouseMove = True
			' The tooltip appears once the pointer has hovered at least 3 seconds since
			' mdTooltipTime. After that, each move shows it again at the new pointer position.
			If nButton = enuMouseButtons.enuNoButton And Not mbTooltip And Now.Subtract(mdTooltipTime).TotalSeconds >= 3 Then
				mbTooltip = True
				moClient.ShowToolTip(msToolTip, fX, fY)
			ElseIf mbTooltip Then
				moClient.ShowToolTip(msToolTip, fX, fY)
			End If
		Else
			'Mouse is over something else...
			If mbMouseOver Then
				' Leaving the control resets the timer, so the next hover waits the full delay
				' again.
				mbTooltip = False
				mdTooltipTime = Now
				moClient.HideToolTip(Me)
				mbMouseOver = False
				mbDirty = True
			End If
		End If
	End Function

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Friend Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

		' Requires mbClicked from an earlier MouseDown inside the control, so releasing over the
		' box after pressing elsewhere does not toggle it.
		If mbClicked And mbEnabled And mbVisible And fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight Then
			mbClicked = False
			mbDirty = True
			mbTooltip = False
			mdTooltipTime = Now
			moClient.HideToolTip(Me)
			' Checked and Unchecked swap; Indeterminate stays as it is, yet Click is still raised
			' below.
			Select Case mnValue
				Case CheckState.Checked
					mnValue = CheckState.Unchecked
				Case CheckState.Unchecked
					mnValue = CheckState.Checked
				Case CheckState.Indeterminate
			End Select
			RaiseEvent Click()
			MouseUp = True
		Else
			'Mouse is over something else...
		End If
	End Function

#End Region

End Class
