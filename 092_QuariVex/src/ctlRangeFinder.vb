' A vertical two-handle range selector: an upper and a lower slider picture move along a track,
' and their positions map to an index from 0 to 100. That index is either the value itself
' (percentage mode) or a lookup into the data-point table set through SetDataPoints. Mouse
' handlers drag the sliders through MoveUpperSlider and MoveLowerSlider, which keep the upper
' slider above the lower one. They raise value-changed events while dragging and RangeUpdated on
' release. OnPaint fills the band between the sliders. Value setters run the mapping in reverse,
' from a value to a pixel position.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class ctlRangeFinder
    Inherits System.Windows.Forms.UserControl

    'State Variables
    Private mdMinValue As Decimal
    Private mdMaxValue As Decimal
    Private mbShowUpperSlider As Boolean
    Private mbShowLowerSlider As Boolean
    Private mbMoveLowerSlider As Boolean
    Private mbMoveUpperSlider As Boolean
    ''' <summary>
    ''' Offset of the grab point inside the lower slider; LowerSliderMouseMove measures drag
    ''' distance from it.
    ''' </summary>
    Private mptLowerStartPoint As Point
    Private mptUpperStartPoint As Point
    ''' <summary>
    ''' Set by the first real drag move and checked on mouse-up, so RangeUpdated fires only if the
    ''' slider actually moved.
    ''' </summary>
    Private mbUpperSliderMoved As Boolean
    Private mbLowerSliderMoved As Boolean
    ''' <summary>
    ''' When True, indexes 0..100 are reported as the values themselves, and the data-point table is
    ''' bypassed in DataPoint, GetValueFromPosition and the value-to-position scans.
    ''' </summary>
    Private mbIsUsingPercentages As Boolean
    Private mbRangeBarMoved As Boolean

    'Property Variables
    Private mclrRangeColor As Color
    Private mclrUpperBarColor As Color
    Private mclrLowerBarColor As Color
    ''' <summary>
    ''' Alpha component (0..255) applied to RangeColor when the range band is painted.
    ''' </summary>
    Private mnOpacityValue As Integer
    Private mnPrecision As Integer
    ''' <summary>
    ''' Divisor applied to the data points shown in the value labels; the getter turns 0 into 1.
    ''' </summary>
    Private mnMultiplier As Integer
    Private mnRangeType As enuRangeType

    Private mrecRefreshRectangle As Rectangle
    ''' <summary>
    ''' Background color given to the percent and value labels.
    ''' </summary>
    Private mclrTransparent As Color
    ''' <summary>
    ''' Value table indexed by slider percentage; index 0 is the bottom of the track and index 100
    ''' the top. It holds 101 entries when SetDataPoints builds it itself.
    ''' </summary>
    Private madDataPoints() As Double

#Region "Properties"

    ''' <summary>
    ''' Setting the range type shows or hides the slider pictures to match; OnPaint reads it to
    ''' decide which edge bars to draw.
    ''' </summary>
    <Category("_Custom"), Description("Determines whether the Upper Range, Lower Range, or Both are visible")> _
    Public Property RangeType() As enuRangeType
        Get
            Dim sCurrStack As String = String.Empty

            Try

                RangeType = mnRangeType

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                ' Reached only when FilterNativeException returns True; the filter runs before the
                ' stack unwinds, so Marshal.GetExceptionPointers still describes the exception in
                ' flight. Otherwise the exception propagates to the caller.
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal value As enuRangeType)
            'Reset Visibility of controls, return with checkboxes set properly
            mnRangeType = value
            ' Any value outside the three listed cases leaves slider visibility and flags
            ' unchanged, although mnRangeType is still stored.
            Select Case mnRangeType
                Case enuRangeType.enuBothUpperandLower
                    picUpperSlider.Visible = True
                    Me.picLowerSlider.Visible = True
                    mbShowLowerSlider = True
                    mbShowUpperSlider = True
                Case enuRangeType.enuUpperRangeOnly
                    Me.picLowerSlider.Visible = False
                    Me.picUpperSlider.Visible = True
                    mbShowLowerSlider = False
                    mbShowUpperSlider = True
                Case enuRangeType.enuLowerRangeOnly
                    Me.picLowerSlider.Visible = True
                    Me.picUpperSlider.Visible = False
                    mbShowLowerSlider = True
                    mbShowUpperSlider = False
            End Select
        End Set
    End Property

    <Category("_Custom"), Description("Determines the color of the selected range.")> _
    Public Property RangeColor() As Color
        Get
            Dim sCurrStack As String = String.Empty

            Try

                RangeColor = mclrRangeColor

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal value As Color)
            mclrRangeColor = value
        End Set
    End Property

    <Category("_Custom"), Description("Determines the color of the Upper Range Bar.")> _
    Public Property RangeUpperBarColor() As Color
        Get
            Dim sCurrStack As String = String.Empty

            Try

                RangeUpperBarColor = mclrUpperBarColor

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal value As Color)
            mclrUpperBarColor = value
        End Set
    End Property

    <Category("_Custom"), Description("Determines the color of the Lower Range Bar.")> _
    Public Property RangeLowerBarColor() As Color
        Get
            Dim sCurrStack As String = String.Empty

            Try

                RangeLowerBarColor = mclrLowerBarColor

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal value As Color)
            mclrLowerBarColor = value
        End Set
    End Property

    <Category("_Custom"), Description("Determines the amount of decimals to round the values to.")> _
    Public Property Precision() As Integer
        Get
            Dim sCurrStack As String = String.Empty

            Try

                Precision = mnPrecision

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal value As Integer)
            mnPrecision = value
        End Set
    End Property

    <Category("_Custom"), Description("Determines the amount of decimals to round the values to.")> _
    Public Property Multiplier() As Integer
        Get
            Dim sCurrStack As String = String.Empty

            Try

                ' An unset multiplier of 0 is replaced with 1 and stored, so the value labels are
                ' never divided by zero.
                If mnMultiplier = 0 Then mnMultiplier = 1

                Multiplier = mnMultiplier

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal value As Integer)
            mnMultiplier = value
        End Set
    End Property

    <Category("_Custom"), Description("The value for which the Upper Range Bar is currently set.")> _
    Public Property ValueUpperSlider() As Decimal
        Get
            Dim sCurrStack As String = String.Empty

            Try

                ' The upper slider's position is converted back to a table index, and the value is
                ' rounded to Precision decimals.
                ValueUpperSlider = GetValueFromPosition(UpperPosition)

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal Value As Decimal)
            ' Moves the upper slider to the first index whose data point reaches Value, and
            ' repaints; no change events are raised.
            SetPositionFromValue(Value, True)
        End Set
    End Property

    <Category("_Custom"), Description("The value for which the Lower Range Bar is currently set.")> _
    Public Property ValueLowerSlider() As Decimal
        Get
            Dim sCurrStack As String = String.Empty

            Try

                ValueLowerSlider = GetValueFromPosition(LowerPosition)

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal Value As Decimal)
            SetPositionFromValue(Value, False)
        End Set
    End Property

    <Category("_Custom"), Description("Determines the opacity of the color of the range graphics. [0-255]")> _
    Public Property GraphicOpacity() As Integer
        Get
            Dim sCurrStack As String = String.Empty

            Try

                GraphicOpacity = mnOpacityValue

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal value As Integer)
            ' Clamps to the byte range used as an alpha channel, e.g. 300 becomes 255 and -5
            ' becomes 0.
            Select Case value
                Case Is > 255
                    mnOpacityValue = 255
                Case Is < 0
                    mnOpacityValue = 0
                Case Else
                    mnOpacityValue = value
            End Select

        End Set

    End Property

    <Category("_Custom"), Description("The maximum value of the selected Field.")> _
    Public ReadOnly Property MaxValue() As Double
        Get
            Dim sCurrStack As String = String.Empty

            Try

                ' In percentage mode this is 100; otherwise it is the table entry at index 100, or
                ' the last entry if the table is shorter.
                MaxValue = Me.DataPoint(100)

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
    End Property

    <Category("_Custom"), Description("The minimum value of the selected Field.")> _
    Public ReadOnly Property MinValue() As Double
        Get
            Dim sCurrStack As String = String.Empty

            Try

                MinValue = Me.DataPoint(0)

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
    End Property

    Public Property IsUsingPercentages() As Boolean
        Get
            Dim sCurrStack As String = String.Empty

            Try

                IsUsingPercentages = mbIsUsingPercentages

            Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
                Call modOTError.LogError(Exc, _
                                         Err.Number, _
                                         Err.Description, _
                                         Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                         False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbIsUsingPercentages = value
        End Set
    End Property

#End Region

#Region "Private Helpers"

    ''' <summary>
    ''' Track coordinate of the upper slider: its bottom edge minus its own height, which is simply
    ''' its Top. Position 0 therefore means the very top of the track.
    ''' </summary>
    Private ReadOnly Property UpperPosition() As Integer
        Get
            Return (picUpperSlider.Top + picUpperSlider.Height) - UpperPositionGap
        End Get
    End Property

    ''' <summary>
    ''' Track coordinate of the lower slider: its Top shifted up by the upper slider's height, so
    ''' both sliders share one 0-based scale of length Height - TotalPositionGap.
    ''' </summary>
    Private ReadOnly Property LowerPosition() As Integer
        Get
            Return (picLowerSlider.Top) - UpperPositionGap
        End Get
    End Property

    ''' <summary>
    ''' Pixels taken up by the two slider pictures; the usable track length is Me.Height minus this
    ''' value.
    ''' </summary>
    Private ReadOnly Property TotalPositionGap() As Integer
        Get
            Return UpperPositionGap + LowerPositionGap
        End Get
    End Property

    Private ReadOnly Property UpperPositionGap() As Integer
        Get
            Return picUpperSlider.Height
        End Get
    End Property

    Private ReadOnly Property LowerPositionGap() As Integer
        Get
            Return picLowerSlider.Height
        End Get
    End Property

    ''' <summary>
    ''' Only indexes past the end are clamped, to the last element, so a table shorter than 101
    ''' entries repeats its last value for the higher percentages.
    ''' </summary>
    Private ReadOnly Property DataPoint(ByVal index As Integer) As Decimal
        Get
            'Returns a data point, when values are coming out of a hashtable rather than an array
            'the Data points will be zero based
            If IsUsingPercentages Then
                Return index
            Else
                ' Example: with 50 entries, index 80 reads madDataPoints(49).
                If index >= madDataPoints.GetLength(0) Then
                    index = madDataPoints.GetLength(0) - 1
                End If

                Return madDataPoints(index)
            End If
        End Get
    End Property

#End Region

#Region "Events"

    Public Event LowerValueChanged(ByVal sender As Object, ByVal dNewValue As Decimal)
    Public Event UpperValueChanged(ByVal sender As Object, ByVal dNewValue As Decimal)
    Public Event RangeUpdated(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Draws the selected band and the slider edge bars directly on the control surface; the
    ''' sliders themselves are child pictures drawn by WinForms.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim sCurrStack As String = String.Empty

        Try

            Dim gfx As Graphics
            Dim brshLower As SolidBrush
            Dim brshRange As SolidBrush
            Dim brshUpper As SolidBrush

            gfx = e.Graphics

            ' While the control is disabled, both edge bars use ControlDark and the band uses
            ' plain Control, so the selection looks greyed.
            brshUpper = New SolidBrush(IIf(Me.Enabled, RangeUpperBarColor, Color.FromKnownColor(KnownColor.ControlDark)))
            brshLower = New SolidBrush(IIf(Me.Enabled, RangeLowerBarColor, Color.FromKnownColor(KnownColor.ControlDark)))
            ' The band color is RangeColor with its alpha replaced by GraphicOpacity.
            brshRange = New SolidBrush(IIf(Me.Enabled, Color.FromArgb(mnOpacityValue, RangeColor), Color.FromKnownColor(KnownColor.Control)))

            e.Graphics.SmoothingMode = SmoothingMode.None
            'Paint Range
            Select Case RangeType
                Case enuRangeType.enuBothUpperandLower
                    ' The band spans from one pixel above the upper slider's bottom edge to one
                    ' pixel below the lower slider's top, hence the +2 in the height. Its width
                    ' stops 2 pixels short of the slider column.
                    gfx.FillRectangle(brshRange, _
                                      0, _
                                      picUpperSlider.Top + picUpperSlider.Height - 1, _
                                      picUpperSlider.Left - 2, _
                                      picLowerSlider.Top - picUpperSlider.Top - picUpperSlider.Height + 2)

                    ' A 2-pixel bar along the upper slider's bottom edge, drawn over the band.
                    gfx.FillRectangle(brshUpper, _
                                      0, _
                                      picUpperSlider.Top + picUpperSlider.Height - 1, _
                                      picUpperSlider.Left - 2, _
                                      2)

                    ' A 2-pixel bar along the lower slider's top edge.
                    gfx.FillRectangle(brshLower, _
                                      0, _
                                      picLowerSlider.Top - 1, _
                                      picLowerSlider.Left - 2, _
                                      2)

                Case enuRangeType.enuUpperRangeOnly
                    ' With only the upper slider shown, the band is still drawn between both
                    ' slider positions, but only the upper edge bar is drawn.
                    gfx.FillRectangle(brshRange, _
                                       0, _
                                       picUpperSlider.Top + picUpperSlider.Height - 1, _
                                       picUpperSlider.Left - 2, _
                                           picLowerSlider.Top - picUpperSlider.Top - picUpperSlider.Height + 2)

                    gfx.FillRectangle(brshUpper, _
                                      0, _
                                      picUpperSlider.Top + picUpperSlider.Height - 1, _
                                      picUpperSlider.Left - 2, _
                                      2)

                Case enuRangeType.enuLowerRangeOnly
                    ' With only the lower slider shown, the band is still drawn between both
                    ' slider positions, but only the lower edge bar is drawn.
                    gfx.FillRectangle(brshRange, _
                                       0, _
                                       picUpperSlider.Top + picUpperSlider.Height - 1, _
                                       picUpperSlider.Left - 2, _
                                           picLowerSlider.Top - picUpperSlider.Top - picUpperSlider.Height + 2)

                    gfx.FillRectangle(brshLower, _
                                       0, _
                                       picLowerSlider.Top - 1, _
                                       picLowerSlider.Left - 2, _
                                       2)

            End Select

            brshUpper.Dispose()
            brshLower.Dispose()
            brshRange.Dispose()

        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     True)
        End Try

    End Sub

    ''' <summary>
    ''' Ends a lower-slider drag and announces the new range once, if the drag moved it.
    ''' </summary>
    Private Sub LowerSliderMouseUp(ByVal sender As Object, _
                              ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sCurrStack As String = String.Empty

        Try

            ' Clearing this stops LowerSliderMouseMove from acting on later pointer movement.
            mbMoveLowerSlider = False

            If mbLowerSliderMoved Then
                RaiseEvent RangeUpdated(Me, New EventArgs())
            End If

        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     True)
        End Try
    End Sub

    ''' <summary>
    ''' While a drag is active, moves the lower slider by the pointer's offset from the grab point
    ''' and reports the new value.
    ''' </summary>
    Private Sub LowerSliderMouseMove(ByVal sender As Object, _
                                   ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sCurrStack As String = String.Empty

        Try

            If mbMoveLowerSlider Then
                ' e.Y is relative to the slider picture, which moves with the pointer. The
                ' difference from the grab point is therefore the remaining distance to move: the
                ' pointer 3 px below the grab point moves the slider down 3 px.
                Dim nDelta As Integer = e.Y - Me.mptLowerStartPoint.Y
                If nDelta <> 0 Then
                    Call MoveLowerSlider(nDelta, True)
                    RaiseEvent LowerValueChanged(Me, Me.ValueLowerSlider)
                    mbLowerSliderMoved = True
                End If
            End If

        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     True)
        End Try
    End Sub

    ''' <summary>
    ''' Ends an upper-slider drag and announces the new range once, if the drag moved it.
    ''' </summary>
    Private Sub UpperSliderMouseUp(ByVal sender As Object, _
                              ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sCurrStack As String = String.Empty

        Try

            mbMoveUpperSlider = False

            If mbUpperSliderMoved Then
                RaiseEvent RangeUpdated(Me, New EventArgs())
            End If

        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     True)
        End Try
    End Sub

    ''' <summary>
    ''' While a drag is active, moves the upper slider by the pointer's offset from the grab point
    ''' and raises UpperValueChanged.
    ''' </summary>
    Private Sub UpperSliderMouseMove(ByVal sender As Object, _
                                   ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sCurrStack As String = String.Empty

        Try

            'If the mouse click is captured
            If mbMoveUpperSlider Then
                ' The delta is measured in slider-relative coordinates; MoveUpperSlider clamps it
                ' against the control top and the lower slider.
                Dim nDelta As Integer = e.Y - Me.mptUpperStartPoint.Y
                If nDelta <> 0 Then
                    Call MoveUpperSlider(nDelta, True)
                    RaiseEvent UpperValueChanged(Me, Me.ValueUpperSlider)

                    mbUpperSliderMoved = True
                End If
            End If

        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     True)
        End Try
    End Sub

    ''' <summary>
    ''' Clicks on the slider line group take the same path as clicks on the control background.
    ''' </summary>
    Private Sub grpSliderLine_MouseDown(ByVal sender As Object, _
                                            ByVal e As System.Windows.Forms.MouseEventArgs) Handles grpSliderLine.MouseDown
        Dim sCurrStack As String = String.Empty

        Try

            Call ControlMouseDown(sender, e)

        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     True)
        End Try
    End Sub

    ''' <summary>
    ''' Repaints immediately so OnPaint switches between the normal and the greyed colors.
    ''' </summary>
    Private Sub ctlRangeFinder_EnabledChanged(ByVal sender As Object, _
                                          ByVal e As System.EventArgs) _
                                          Handles Me.EnabledChanged
        Dim sCurrStack As String = String.Empty

        Try

            Me.Refresh()

        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     True)
        End Try
    End Sub

#End Region

#Region "Shared Methods"

    ''' <summary>
    ''' Installs the value table used by labels, value getters and value setters; passing Nothing
    ''' installs 0..100, where each value equals its index.
    ''' </summary>
    Public Sub SetDataPoints(ByVal adDataPoints() As Double)
        Dim sCurrStack As String = String.Empty

        Try

            madDataPoints = adDataPoints
            ' The built-in table has 101 entries, one per percentage index.
            If madDataPoints Is Nothing Then
                ReDim madDataPoints(100)
                For I As Integer = 0 To 100
                    madDataPoints(I) = I
                Next
            End If

            ' Refreshes the value labels from the new table; they read indexes 10, 25, 50, 75 and
            ' 90, so the table needs at least 91 entries.
            Call SetValueLabelProperties()
        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     False)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the sliders to 75% and 25% and reports both values, as if the user had set them.
    ''' </summary>
    Public Sub ResetDefaultValues()
        Dim sCurrStack As String = String.Empty

        Try

            ' The upper slider goes first; MoveLowerSlider would snap the lower slider up to the
            ' upper one's bottom edge if it tried to pass it.
            Call SetPositionFromPercentage(75, True)
            Call SetPositionFromPercentage(25, False)

            RaiseEvent UpperValueChanged(Me, Me.ValueUpperSlider)
            RaiseEvent LowerValueChanged(Me, Me.ValueLowerSlider)

        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     False)
        End Try
    End Sub

#End Region

#Region "Private Helpers"

    ''' <summary>
    ''' Wires the slider drag handlers. It also sends mouse-down on the control and on every percent
    ''' and value label to ControlMouseDown, so clicks on a label behave like clicks on the
    ''' background.
    ''' </summary>
    Private Sub AddEventHandlers()
        AddHandler Me.picLowerSlider.MouseDown, AddressOf Me.LowerSliderMouseDown
        AddHandler Me.picLowerSlider.MouseUp, AddressOf Me.LowerSliderMouseUp
        AddHandler Me.picLowerSlider.MouseMove, AddressOf Me.LowerSliderMouseMove

        AddHandler Me.picUpperSlider.MouseDown, AddressOf Me.UpperSliderMouseDown
        AddHandler Me.picUpperSlider.MouseUp, AddressOf Me.UpperSliderMouseUp
        AddHandler Me.picUpperSlider.MouseMove, AddressOf Me.UpperSliderMouseMove

        AddHandler Me.MouseDown, AddressOf Me.ControlMouseDown

        AddHandler Me.lblPercent10.MouseDown, AddressOf Me.ControlMouseDown
        AddHandler Me.lblPercent25.MouseDown, AddressOf Me.ControlMouseDown
        AddHandler Me.lblPercent50.MouseDown, AddressOf Me.ControlMouseDown
        AddHandler Me.lblPercent75.MouseDown, AddressOf Me.ControlMouseDown
        AddHandler Me.lblPercent90.MouseDown, AddressOf Me.ControlMouseDown

        AddHandler Me.lblValue10.MouseDown, AddressOf Me.ControlMouseDown
        AddHandler Me.lblValue25.MouseDown, AddressOf Me.ControlMouseDown
        AddHandler Me.lblValue50.MouseDown, AddressOf Me.ControlMouseDown
        AddHandler Me.lblValue75.MouseDown, AddressOf Me.ControlMouseDown
        AddHandler Me.lblvalue90.MouseDown, AddressOf Me.ControlMouseDown
    End Sub

    ''' <summary>
    ''' Converts a track coordinate to a value by inverting the linear pixel-to-percent mapping and
    ''' reading the table at that index.
    ''' </summary>
    Private Function GetValueFromPosition(ByVal nPosition As Integer) As Decimal

        Dim nIndex As Integer

        ' Example: Height 220 with two 10-px sliders gives a 200-px track; position 50 yields 100
        ' - 50/200*100 = 75. Top is 100 and bottom is 0.
        nIndex = CInt(100 - CDbl(nPosition) / CDbl(Me.Height - TotalPositionGap) * 100)
        ' Set bounds
        nIndex = Math.Min(100, nIndex) ' so value <= 100%
        nIndex = Math.Max(0, nIndex)

        ' Also keeps the index inside a shorter table; here the result rounds the table entry
        ' itself, not DataPoint's clamped value.
        If nIndex >= madDataPoints.GetLength(0) Then
            nIndex = madDataPoints.GetLength(0) - 1
        End If

        ' In percentage mode the index is returned as the value, so Precision only matters if it
        ' is negative-safe for Math.Round.
        If IsUsingPercentages Then
            Return Math.Round(CType(nIndex, Decimal), mnPrecision)
        Else
            Return Math.Round(CType(madDataPoints(nIndex), Decimal), mnPrecision)
        End If
    End Function

    ''' <summary>
    ''' Places a slider so its track coordinate matches dPercentage. For the upper slider the target
    ''' is its bottom edge, and for the lower slider it is its top.
    ''' </summary>
    Private Sub SetPositionFromPercentage(ByVal dPercentage As Double, ByVal bForUpper As Boolean)
        Dim nPosition As Integer

        ' Example: 200-px track, 10-px upper slider, 75% gives (0.25 * 200) + 10 = 60. The upper
        ' slider's bottom goes to y = 60, so its Top becomes 50, which reads back as 75 in
        ' GetValueFromPosition.
        nPosition = CInt((1 - dPercentage / 100) * (Me.Height - TotalPositionGap) + picUpperSlider.Height)

        If bForUpper Then
            ' The delta is relative to the current bottom edge; MoveUpperSlider still clamps it
            ' against the top of the control and the lower slider.
            Call MoveUpperSlider(nPosition - picUpperSlider.Top - picUpperSlider.Height, True)

        Else
            ' The lower slider's Top becomes nPosition directly; its track coordinate is then
            ' nPosition minus the upper slider's height.
            Call MoveLowerSlider(nPosition - picLowerSlider.Top, True)
        End If
    End Sub

    ''' <summary>
    ''' Places both sliders for a lower and an upper value in one call, then repaints the band once.
    ''' The caller chooses which slider moves first so that the clamp against the other slider does
    ''' not stop it.
    ''' </summary>
    Public Sub SetPositionsFromValues(ByVal decLower As Double, ByVal decUpper As Double, ByVal bMoveUpperFirst As Boolean)
        Dim sCurrStack As String = String.Empty

        Try

            Dim upperValue As Integer = 0
            Dim lowerValue As Integer = 0
            Dim dPercent As Double
            Dim nYUpper As Integer
            Dim nYLower As Integer

            ' Percentage values are clamped to 0..100 and rounded to the nearest whole index with
            ' CInt.
            If IsUsingPercentages Then
                If decUpper < 0 Then
                    upperValue = 0
                ElseIf decUpper > 100 Then
                    upperValue = 100
                Else
                    upperValue = CInt(decUpper)
                End If
            Else
                ' Linear scan for the first index whose data point is not below decUpper, stopping
                ' at 100. With the default 0..100 table, 37.2 gives index 38.
                Do While DataPoint(upperValue) < decUpper _
                   AndAlso upperValue <> 100
                    'For upper value
                    upperValue = upperValue + 1
                Loop
            End If
            ' percentage of value above current value
            dPercent = (upperValue / 100)
            'upperValue is an INDEX value
            'percent is derived from the INDEX value

            nYUpper = CInt((1 - dPercent) * (Me.Height - TotalPositionGap) + picUpperSlider.Height)

            If IsUsingPercentages Then
                If decLower < 0 Then
                    lowerValue = 0
                ElseIf decLower > 100 Then
                    lowerValue = 100
                Else
                    lowerValue = CInt(decLower)
                End If
            Else
                ' The lower index is found the same way but stops at the upper index, so it never
                ' lands above the upper slider's index.
                Do While DataPoint(lowerValue) < decLower _
                AndAlso lowerValue <> upperValue
                    'For lower value
                    lowerValue = lowerValue + 1
                Loop
            End If

            ' percentage of value above current value
            dPercent = (lowerValue / 100)
            'lowerValue is an INDEX value
            'percent is derived from the INDEX value

            nYLower = CInt((1 - dPercent) * (Me.Height - TotalPositionGap) + picLowerSlider.Height)

            ' When moving the slider away from where it was, move the other slider first
            If bMoveUpperFirst Then
                ' Each move is clamped against the other slider's current position. When both move
                ' up past the old upper slider, for example from 40-60% to 70-90%, the upper must
                ' move first, or the lower slider would stop at the old upper edge.
                Call Me.MoveUpperSlider(nYUpper - picUpperSlider.Top - picUpperSlider.Height, False)
                Call Me.MoveLowerSlider(nYLower - picLowerSlider.Top, False)
            Else
                Call Me.MoveLowerSlider(nYLower - picLowerSlider.Top, False)
                Call Me.MoveUpperSlider(nYUpper - picUpperSlider.Top - picUpperSlider.Height, False)
            End If
            ' The moves pass False so nothing repaints in between; this single invalidate repaints
            ' once both sliders are in place.
            Me.Invalidate(Me.RefreshRectangle)
        Catch Exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCurrStack)
            Call modOTError.LogError(Exc, _
                                     Err.Number, _
                                     Err.Description, _
                                     Exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCurrStack, _
                                     False)
        End Try
    End Sub

    ''' <summary>
    ''' Positions one slider for a value with the same scan and clamping as SetPositionsFromValues,
    ''' but the scan stops at 100 for either slider.
    ''' </summary>
    Private Sub SetPositionFromValue(ByVal decValue As Double, ByVal bForUpper As Boolean)
        Dim upperValue As Integer = 0
        Dim dPercent As Double
        Dim nPosition As Integer

        If IsUsingPercentages Then
            If decValue < 0 Then
                upperValue = 0
            ElseIf decValue > 100 Then
                upperValue = 100
            Else
                upperValue = CInt(decValue)
            End If
        Else
            ' Returns the first index whose data point reaches decValue. A value above every entry
            ' ends at index 100, which is the top of the track.
            Do While Me.DataPoint(upperValue) < decValue _
               AndAlso upperValue <> 100
                'for upper value
                upperValue = upperValue + 1
            Loop
        End If

        ' percentage of value above current value or up from 100% 
        dPercent = (upperValue / 100)
        ' Example: index 40 on a 200-px track with a 10-px upper slider gives 0.6 * 200 + 10 =
        ' 130.
        nPosition = CInt((1 - dPercent) * (Me.Height - TotalPositionGap) + (picUpperSlider.Height))

        If bForUpper Then
            Call MoveUpperSlider(nPosition - picUpperSlider.Top - picUpperSlider.Height, True)
        Else
            Call MoveLowerSlider(nPosition - picLowerSlider.Top, True)
        End If
    End Sub

    ''' <summary>
    ''' Moves the lower slider by nDelta pixels while keeping it between the upper slider's bottom
    ''' edge and the bottom of the control. Out-of-range moves snap to the limit they would cross.
    ''' </summary>
    Private Sub MoveLowerSlider(ByVal nDelta As Integer, ByVal bUpdate As Boolean)

        ' Both limits hold, so the move is applied as asked.
        If (picLowerSlider.Top + picLowerSlider.Height + nDelta <= Me.Height And _
            picLowerSlider.Top + nDelta >= picUpperSlider.Top + picUpperSlider.Height) Then

            picLowerSlider.Top += nDelta

        ElseIf (picLowerSlider.Top + picLowerSlider.Height + nDelta <= Me.Height) Then
            ' Only the upper-slider limit fails, so the slider snaps up against the upper slider.
            picLowerSlider.Top = picUpperSlider.Top + picUpperSlider.Height

        ElseIf (picLowerSlider.Top + nDelta >= picUpperSlider.Top + picUpperSlider.Height) Then
            ' Only the control's bottom limit fails, so the slider rests on the bottom of the
            ' control. If both limits fail, the slider does not move.
            picLowerSlider.Top = Me.Height - picLowerSlider.Height
        End If

        ' Refresh repaints synchronously, so the band follows the slider during a drag.
        If bUpdate Then Me.Refresh()

    End Sub

    ''' <summary>
    ''' Moves the upper slider by nDelta pixels while keeping it between the control top and the
    ''' lower slider's top. Out-of-range moves snap to the limit they would cross.
    ''' </summary>
    Private Sub MoveUpperSlider(ByVal nDelta As Integer, ByVal bUpdate As Boolean)

        ' Both limits hold: Top stays at 0 or more, and the bottom edge stays at or above the
        ' lower slider.
        If (picUpperSlider.Top + nDelta >= 0 And picUpperSlider.Top + picUpperSlider.Height + nDelta <= picLowerSlider.Top) Then
            picUpperSlider.Top += nDelta

        ElseIf (picUpperSlider.Top + nDelta >= 0) Then
            ' Moving would overlap the lower slider, so the bottom edge is set flush against it.
            picUpperSlider.Top = picLowerSlider.Top - picUpperSlider.Height

        ElseIf (picUpperSlider.Top + picUpperSlider.Height + nDelta <= picLowerSlider.Top) Then
            ' Moving would pass the control top, so the slider stops at 0. If both limits fail, it
            ' stays put.
            picUpperSlider.Top = 0
        End If

        ' Unlike MoveLowerSlider, this only queues a repaint of the RefreshRectangle area instead
        ' of painting at once.
        If bUpdate Then Me.Invalidate(Me.RefreshRectangle)

    End Sub

    Private Sub SetPercentLabelProperties()
        'Set Label BackColor to transparent
        lblPercent10.BackColor = Me.mclrTransparent
        lblPercent25.BackColor = Me.mclrTransparent
        lblPercent50.BackColor = Me.mclrTransparent
        lblPercent75.BackColor = Me.mclrTransparent
        lblPercent90.BackColor = Me.mclrTransparent
    End Sub

    ''' <summary>
    ''' Fills the five value labels with the table entries at 10, 25, 50, 75 and 90 percent, divided
    ''' by Multiplier.
    ''' </summary>
    Private Sub SetValueLabelProperties()
        'Set Label BackColor to transparent
        lblValue10.BackColor = Me.mclrTransparent
        lblValue25.BackColor = Me.mclrTransparent
        lblValue50.BackColor = Me.mclrTransparent
        lblValue75.BackColor = Me.mclrTransparent
        lblvalue90.BackColor = Me.mclrTransparent

        ' Precision 2 builds the format "{0:n2}", so 12345.678 becomes 12,345.68 in an English
        ' culture, with group separators and two decimals.
        lblValue10.Text = String.Format("{0:n" & Me.Precision & "}", madDataPoints(10) / Me.Multiplier)
        lblValue25.Text = String.Format("{0:n" & Me.Precision & "}", madDataPoints(25) / Me.Multiplier)
        lblValue50.Text = String.Format("{0:n" & Me.Precision & "}", madDataPoints(50) / Me.Multiplier)
        lblValue75.Text = String.Format("{0:n" & Me.Precision & "}", madDataPoints(75) / Me.Multiplier)
        lblvalue90.Text = String.Format("{0:n" & Me.Precision & "}", madDataPoints(90) / Me.Multiplier)
    End Sub

    ''' <summary>
    ''' Aligns the percent labels with the track points for 90, 75, 50, 25 and 10 percent; higher
    ''' percentages sit nearer the top.
    ''' </summary>
    Private Sub PositionPercentLabels()
        'This method will re-position the labels used to designate percent values
        Dim nPositionFactor As Double

        ' The scale is the track length plus one slider height, less half a label height. Each
        ' label is then offset down by the upper slider's height and centered on its point.
        nPositionFactor = Me.Height - TotalPositionGap + picUpperSlider.Height - lblPercent50.Height / 2
        ' Example: Height 220, 10-px sliders and 14-px labels give a factor of 203, so this
        ' label's Top is CInt(20.3) + 10 - 7 = 23.
        lblPercent90.Top = CInt(0.1 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
        lblPercent75.Top = CInt(0.25 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
        lblPercent50.Top = CInt(0.5 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
        lblPercent25.Top = CInt(0.75 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
        lblPercent10.Top = CInt(0.9 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
    End Sub

    ''' <summary>
    ''' Places the value labels on the same rows as the matching percent labels, using the same
    ''' formula.
    ''' </summary>
    Private Sub PositionValueLabels()
        'This method will re-position the labels used to designate values
        Dim nPositionFactor As Double

        nPositionFactor = Me.Height - TotalPositionGap + picUpperSlider.Height - lblValue50.Height / 2
        lblvalue90.Top = CInt(0.1 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
        lblValue75.Top = CInt(0.25 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
        lblValue50.Top = CInt(0.5 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
        lblValue25.Top = CInt(0.75 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
        lblValue10.Top = CInt(0.9 * nPositionFactor) + UpperPositionGap - CInt(lblPercent90.Height / 2)
    End Sub

#End Region

End Class
