' Draws a horizontal strip of filled boxes, one per stored colour, splitting the control's width
' equally between them. Callers supply the colours through SetTranslateColors, which copies them
' into malColors. Initialize must set the picture before Draw is called, and Terminate releases
' it. Draw records the position, marks the control dirty when it has moved, and then paints
' through DrawColors. The mouse handlers return False, so this control consumes no mouse input.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modOTError

<ComClass("FD89F3F0-D344-478F-85E9-3F2A2A48353D", "025557D1-1E49-47D0-82C6-1777EF4140A7", "616BAC13-B265-4AE3-9221-ED8A31F1B480")> Public Class CControlDisplayColors
	Inherits CControlBase

	Public Sub New()
		MyBase.New(IVTControls.enuControlTypes.enuControlsDisplayColors, IVTControls.enuTextureID.enuTextureWhiteSquare)
	End Sub
	
	Public Event Click()
	
	''' <summary>
	''' Colours drawn from left to right; the array stays Nothing until SetTranslateColors receives
	''' one.
	''' </summary>
	Private malColors() As Integer

    ''' <summary>
    ''' Position from the last Draw call, used for painting and for detecting a move.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

    Public ReadOnly Property VTControls() As IVTControls
        Get
            Dim sHold As String = String.Empty
            Try
                VTControls = Me
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHold)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHold, False)
            End Try
        End Get
    End Property

	Public Sub SetTranslateColors(ByRef alColors() As Integer)
        Dim sHold As String = String.Empty
        Try
            Dim i As Integer

            ' Passing Nothing leaves the previously stored colours unchanged.
            If (alColors Is Nothing) Then
                Exit Sub
            End If

            ' Copying element by element keeps later changes to the caller's array from affecting
            ' what is drawn.
            ReDim malColors(UBound(alColors))

            For i = 0 To UBound(alColors)
                malColors(i) = alColors(i)
            Next
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHold)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHold, False)
        End Try
    End Sub

    Private Sub DrawColors()
        ' The buffer call runs on every draw, even when the checks below skip painting.
        moPicture.EnableBuffer(0, True, 0)

        If mbVisible = False Or mfWidth <= 30 Then
            Exit Sub
        End If

        Dim fStep As Single
        Dim i As Integer

        ' With no colours set, or a single colour (upper bound 0), nothing is drawn and the
        ' routine returns here.
        If malColors Is Nothing OrElse UBound(malColors) = 0 Then
            Exit Sub
        End If

        ' Each colour gets an equal slice: with a width of 120 and four colours, fStep is 30 and
        ' box 2 spans x+60 to x+90.
        fStep = mfWidth / (UBound(malColors) + 1)

        For i = 0 To UBound(malColors)
            moPicture.Line(enuLineFlags.BF, mfX + (fStep * i), mfY, mfX + (fStep * (i + 1)), mfY + mfHeight, malColors(i))
        Next

        'Draw boundaries
        i = 150
        moPicture.Line(enuLineFlags.Line, mfX + (fStep * (i + 0.5F)), mfY, mfX + (fStep * (i + 0.5F)), mfY + mfHeight, &HFF000000)
    End Sub

	Friend Overrides Sub Draw(fX As Single, fY As Single, fWidth As Single, fHeight As Single)
        If mbVisible = False Then Exit Sub

		If fX <> mfX Or fY <> mfY Then
			mbDirty = True
		End If

		mfX = fX
		mfY = fY

		DrawColors()
	End Sub

	Friend Overrides Sub Initialize(oPicture As IOTPicture)

		moPicture = oPicture
	End Sub

	Friend Overrides Sub Terminate()
		moPicture = Nothing
	End Sub

	Friend Overrides Function MouseDown(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOriX As Single, fOriY As Single) As Boolean
		Return False
	End Function

	Friend Overrides Function MouseMove(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOriX As Single, fOriY As Single) As Boolean
		Return False
	End Function

	Friend Overrides Function MouseUp(Button As enuMouseButtons, Shift As enuKeyMasks, fX As Single, fY As Single, fOriX As Single, fOriY As Single) As Boolean
		Return False
	End Function
End Class
