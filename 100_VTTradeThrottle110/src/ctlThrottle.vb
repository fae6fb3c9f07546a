' Draws a narrow vertical meter made of up to three coloured bars, an outline box and an optional
' thick horizontal marker. Everything is 10 pixels wide at x 0 and placed by absolute y positions
' in the control's own pixels. Each property setter stores its value in a field and calls
' Invalidate, and the Paint handler reads all the fields on the next repaint, so settings may be
' changed in any order. No value is checked or clamped, and bar positions do not depend on
' MeterHeight. The getters and the paint handler wrap their work in a filtered Catch that passes
' errors to LogError.
Imports System.Drawing
Imports ZenveLor.modOTError

Public Class ctlThrottle
	''' <summary>
	''' Only seeds mnMeterHeight; nothing else reads it.
	''' </summary>
	Const MAINHEIGHT As Integer = 175

	''' <summary>
	''' Sets only the height of the outline box; the bars keep their own tops and heights.
	''' </summary>
	Dim mnMeterHeight As Integer = MAINHEIGHT

	''' <summary>
	''' Y of the marker's centre row. It starts at 0 with mbLineVisible False, so no marker shows
	''' until LineVisible is set.
	''' </summary>
	Dim mnLine As Integer
	Dim mbLineVisible As Boolean

	''' <summary>
	''' Each brush is created once per control and reused on every paint; the FillColor setters
	''' change its Color in place.
	''' </summary>
	Dim moValue1Brush As New SolidBrush(Color.Green)
	''' <summary>
	''' Default layout is bar 1 at 105–115, bar 2 at 125–135 and bar 3 at 145–155, each 10 tall with
	''' 10-pixel gaps, all inside the 175 outline.
	''' </summary>
	Dim mnValue1Top As Integer = 105
	Dim mnValue1Height As Integer = 10

	Dim moValue2Brush As New SolidBrush(Color.Red)
	Dim mnValue2Top As Integer = 125
	Dim mnValue2Height As Integer = 10

	''' <summary>
	''' Starts False, so only bars 1 and 2 are painted until Value3Visible is set.
	''' </summary>
	Dim mbValue3Visible As Boolean
	Dim moValue3Brush As New SolidBrush(Color.Yellow)
	Dim mnValue3Top As Integer = 145
	Dim mnValue3Height As Integer = 10


	Private Sub ctlThrottle_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
		' Passed to FilterNativeException and appended to the logged text after the native-info
		' heading.
		Dim vntMark As String = String.Empty

		Try

			With e.Graphics

				' Bar 3 is painted first, so bars 1 and 2 cover it wherever the rectangles
				' overlap; the call order sets the stacking.
				If mbValue3Visible = True Then
					' FillRectangle 10 wide covers x 0–9, while DrawRectangle with width 10
					' reaches x 10, so the border traces the fill's edge.
					.FillRectangle(moValue3Brush, 0, mnValue3Top, 10, mnValue3Height)
					.DrawRectangle(Pens.Black, 0, mnValue3Top, 10, mnValue3Height)
				End If

				.FillRectangle(moValue1Brush, 0, mnValue1Top, 10, mnValue1Height)
				.DrawRectangle(Pens.Black, 0, mnValue1Top, 10, mnValue1Height)

				.FillRectangle(moValue2Brush, 0, mnValue2Top, 10, mnValue2Height)
				.DrawRectangle(Pens.Black, 0, mnValue2Top, 10, mnValue2Height)

				' The outline starts at y 0 and is MeterHeight tall, as the bars are placed. At the
				' default MeterHeight of 175 it runs from y 0 to 175; a MeterHeight of 150 gives a
				' box from y 0 to 150.
				.DrawRectangle(Pens.Black, 0, 0, 10, mnMeterHeight)

				If mbLineVisible = True Then

					' Three adjacent rows give a 3-pixel marker, drawn last over bars and outline:
					' ExpectedValue 80 draws rows 79, 80 and 81.
					.DrawLine(Pens.Black, 0, mnLine - 1, 10, mnLine - 1)
					.DrawLine(Pens.Black, 0, mnLine, 10, mnLine)
					.DrawLine(Pens.Black, 0, mnLine + 1, 10, mnLine + 1)
				End If

			End With

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
			' The When filter runs before the stack unwinds; if it returns False the exception is
			' not caught here and propagates. Paint passes True as LogError's last argument, while
			' the getters pass False.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, True)

		End Try

	End Sub

	''' <summary>
	''' The setter stores any value. A height smaller than a bar's bottom leaves that bar below the
	''' box; for example, 120 leaves bar 2 (125–135) outside.
	''' </summary>
	Public Property MeterHeight() As Integer
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mnMeterHeight

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				' If this Catch runs, Get ends without Return, so the caller receives the type's
				' default: 0 here, False for the booleans, Color.Empty for the colours.
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Integer)
			mnMeterHeight = value
			Me.Invalidate()
		End Set
	End Property

	''' <summary>
	''' The marker's y in pixels, not scaled by MeterHeight; a value of 0 puts its top row at -1,
	''' outside the control.
	''' </summary>
	Public Property ExpectedValue() As Integer
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mnLine

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Integer)
			' Setting this alone does not show the marker; LineVisible must also be True.
			mnLine = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value1FillColor() As Color
		Get

			Dim vntMark As String = String.Empty

			Try

				Return moValue1Brush.Color

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Color)
			' Invalidate is needed because the brush is only read during Paint.
			moValue1Brush.Color = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value1Height() As Integer
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mnValue1Height

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Integer)
			mnValue1Height = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value1Top() As Integer
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mnValue1Top

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Integer)
			mnValue1Top = value
			Me.Invalidate()
		End Set
	End Property

	''' <summary>
	''' Computed on each call rather than stored: 105 + 10 gives 115 by default. Bars 2 and 3 have
	''' no matching function.
	''' </summary>
	Public Function Value1Bottom() As Integer
		Dim vntMark As String = String.Empty

		Try

			Return mnValue1Top + mnValue1Height

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

		End Try
	End Function

	Public Property Value2FillColor() As Color
		Get

			Dim vntMark As String = String.Empty

			Try

				Return moValue2Brush.Color

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Color)
			moValue2Brush.Color = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value2Height() As Integer
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mnValue2Height

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Integer)
			' Bar 2 grows downward from Value2Top; raising its height past 40 at the default top
			' of 125 reaches beyond the 175 outline.
			mnValue2Height = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value2Top() As Integer
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mnValue2Top

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Integer)
			mnValue2Top = value
			Me.Invalidate()
		End Set
	End Property

	Public Property LineVisible() As Boolean
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mbLineVisible

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Boolean)
			' Hiding the marker keeps mnLine, so turning it back on redraws at the same row.
			mbLineVisible = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value3Visible() As Boolean
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mbValue3Visible

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Boolean)
			' Hiding bar 3 keeps its colour, top and height for when it is shown again.
			mbValue3Visible = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value3FillColor() As Color
		Get

			Dim vntMark As String = String.Empty

			Try

				Return moValue3Brush.Color

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Color)
			moValue3Brush.Color = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value3Height() As Integer
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mnValue3Height

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Integer)
			mnValue3Height = value
			Me.Invalidate()
		End Set
	End Property

	Public Property Value3Top() As Integer
		Get

			Dim vntMark As String = String.Empty

			Try

				Return mnValue3Top

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vntMark)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vntMark, False)

			End Try
		End Get
		Set(ByVal value As Integer)
			' Bar 3 may overlap bars 1 and 2 when moved, but it is always painted beneath them.
			mnValue3Top = value
			Me.Invalidate()
		End Set
	End Property

End Class
