' Draws up to four data series as curves on a white gridded chart inside a control, or a single
' text message in place of the chart. Initialize stores the captions, flags and series arrays.
' Each paint either shows the message or runs CurvePlot. CurvePlot calls DetermineScale to derive
' rounded axis maxima, then draws the grid, axis labels, captions and each curve through
' DrawCurve. Long series are green and short series red, with a 2-pixel pen for Y1 and a 1-pixel
' pen for Y2.
Imports System.Drawing.Drawing2D


<System.Runtime.InteropServices.Guid("8C84B8C6-8291-4311-B166-F0485DD898FB")> _
Partial Public Class ctlCurvePlot

#Region "Friend Member Variables"
    ''' <summary>
    ''' Pixel margins between the control edges and the plot area; the plot spans Width-100 by
    ''' Height-40, so a 400x300 control gives a 300x260 area.
    ''' </summary>
    Private Const mnXLeft As Integer = 50
    Private Const mnXRight As Integer = 50
    Private Const mnYTop As Integer = 10
    Private Const mnYBottom As Integer = 30
    ''' <summary>
    ''' Tension 0 makes Graphics.DrawCurve join the points with straight segments.
    ''' </summary>
    Private Const mfTension As Single = 0.0!
    ''' <summary>
    ''' Counts of vertical (X) and horizontal (Y) grid lines, edges included, which also set the
    ''' number of axis label positions.
    ''' </summary>
    Private Const mnGridX As Integer = 6
    Private Const mnGridY As Integer = 5
    ''' <summary>
    ''' Rounding steps for the Y1 and Y2 axis maxima in DetermineScale; mnY2Step also sets the Y2
    ''' caption's distance from the right edge.
    ''' </summary>
    Private Const mnY1Step As Integer = 4
    Private Const mnY2Step As Integer = 20
    ''' <summary>
    ''' Rounds the sample count up in DetermineScale and, divided by 1000, rounds X values to 0.01
    ''' in DetermineScale and DrawCurve.
    ''' </summary>
    Private Const mnXStep As Integer = 10        '10 samples per minute
    Private msY1Caption As String
    Private msXCaption As String
    Private msY2Caption As String
    ''' <summary>
    ''' Sample-count X scale set by DetermineScale; zero means there is no data and stops CurvePlot.
    ''' </summary>
    Private mnMaxX As Integer
    Private mfMaxY2 As Single
    Private mfMaxY1 As Single
    ''' <summary>
    ''' X range for scatter mode, set by DetermineScale only when mafX has values; otherwise it
    ''' keeps its earlier values.
    ''' </summary>
    Private mfXMax As Single
    Private mfXMin As Single
    Private mnNumXLong As Integer
    ''' <summary>
    ''' Optional X values; when Nothing, DrawCurve spaces points by sample index. Its first and last
    ''' items are read as the X range.
    ''' </summary>
    Private mafX() As Single
    Private mafY2Long() As Single
    Private mafY1Long() As Single
    Private mnNumXShort As Integer
    Private mafY2Short() As Single
    Private mafY1Short() As Single
    ''' <summary>
    ''' Lower bound for the Y1 maximum: DetermineScale starts its search from this value.
    ''' </summary>
    Private mfForceMaxScaleY As Single
    Private mbScatter As Boolean
    ''' <summary>
    ''' True while Initialize assigns fields, so a paint arriving then draws nothing.
    ''' </summary>
    Private mbInitializing As Boolean
    Private mbCenterLabel As Boolean
    Private msLabelMessage As String
    Private mbMatchYAxes As Boolean
#End Region

    Protected Overrides Sub TranslateForm()
    End Sub

    ''' <summary>
    ''' Keeps the caller's array references rather than copies, so later changes to those arrays
    ''' appear at the next paint. Nothing arrays other than afX become zero-length so the Length
    ''' tests in CurvePlot work; afX may stay Nothing to select index-based X. Nothing here triggers
    ''' a repaint.
    ''' </summary>
    Public Sub Initialize(ByVal sY1Caption As String, ByVal sY2Caption As String, ByVal sXCaption As String, ByVal fForceMaxScaleY As Single, ByVal bMatchYAxes As Boolean, ByVal nNumXLong As Integer, ByVal afX() As Single, ByVal afY2Long() As Single, ByVal afY1Long() As Single, ByVal nNumXShort As Integer, ByVal afY2Short() As Single, ByVal afY1Short() As Single, ByVal bScatter As Boolean)
        Dim sTemp As String = String.Empty

        Try
            mbInitializing = True

            msY1Caption = sY1Caption
            msY2Caption = sY2Caption
            msXCaption = sXCaption
            mfForceMaxScaleY = fForceMaxScaleY
            mbScatter = bScatter
            mbMatchYAxes = bMatchYAxes

            mnNumXLong = nNumXLong
            mafX = afX
            If afY2Long Is Nothing Then
                ReDim mafY2Long(-1)
            Else
                mafY2Long = afY2Long
            End If
            If afY1Long Is Nothing Then
                ReDim mafY1Long(-1)
            Else
                mafY1Long = afY1Long
            End If

            mnNumXShort = nNumXShort
            If afY2Short Is Nothing Then
                ReDim mafY2Short(-1)
            Else
                mafY2Short = afY2Short
            End If
            If afY1Short Is Nothing Then
                ReDim mafY1Short(-1)
            Else
                mafY1Short = afY1Short
            End If

            mbInitializing = False

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp)
            ' Only exceptions accepted by the filter are caught; sTemp, passed to the filter, is
            ' appended to the logged stack text.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub

    Private Sub ctlCurvePlot_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim sTemp As String = String.Empty

        Try
            If mbInitializing Then Exit Sub

            ' With CenterLabel set, only the message is drawn, in 16-point Arial starting a
            ' quarter across and two fifths down; the chart and the Clear call are skipped.
            If mbCenterLabel Then
                Dim oBrush As New System.Drawing.SolidBrush(Color.Black)
                Dim oFont As New System.Drawing.Font("Arial", 16)

                e.Graphics.DrawString(msLabelMessage, oFont, oBrush, CSng(Me.Width / 4.0#), CSng((Me.Height * 2) / 5.0#))
                oBrush.Dispose()
                oFont.Dispose()
            Else
                CurvePlot(e.Graphics)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try
    End Sub

    Private Sub CurvePlot(ByVal oGraphics As System.Drawing.Graphics)
        ' With no samples the method returns before clearing (and before making its pens), so
        ' nothing is drawn.
        DetermineScale()
        If mnMaxX = 0 Then Exit Sub

        Dim oPenY2Long As New Pen(System.Drawing.Color.Green)
        Dim oPenY2Short As New Pen(System.Drawing.Color.Red)
        Dim oPenBlack As New Pen(System.Drawing.Color.Black)
        Dim oBrush As New System.Drawing.SolidBrush(Color.Black)
        Dim oFont As New System.Drawing.Font("Arial", 8)
        Dim oSF As New StringFormat(StringFormatFlags.DirectionVertical)
        Dim oSize As New SizeF
        Dim nI As Integer
        Dim nXTop As Integer
        Dim fY1Min As Single

        fY1Min = 0.0#

        ' nXTop is the pixel row of the X axis, the bottom of the plot area, not a top edge.
        nXTop = Me.Height - mnYBottom
        Dim nXRight As Integer = Me.Width - mnXRight

        ' A zero Y1 maximum (no positive Y1 data and no forced maximum) would divide by zero in
        ' DrawCurve, so 100 is used; DetermineScale resets the field on the next paint.
        If mfMaxY1 = 0.0# Then mfMaxY1 = 100.0!

        oGraphics.Clear(Color.White)

        'Draw x/y axes and grid with labels
        DrawGrid(oGraphics, oPenBlack, New Point(mnXLeft, mnYTop), New Point(nXRight, mnYTop), New Point(mnXLeft, nXTop), mnGridX, mnGridY)

        ' X labels start at 85% of the left margin (pixel 42); in scatter mode they span the
        ' rounded X range, otherwise 0 to the sample-count scale, and bLast True draws all six.
        If mbScatter Then
            AxisLabels(oGraphics, New Point(CInt(mnXLeft * 0.85), nXTop), New Point(nXRight - 8, nXTop), mfXMin, mfXMax, mnGridX, False, True)
        Else
            AxisLabels(oGraphics, New Point(CInt(mnXLeft * 0.85), nXTop), New Point(nXRight - 8, nXTop), 0.0#, mnMaxX, mnGridX, False, True)
        End If

        ' Y1 labels run from mfMaxY1 at the top down to 0, with a percent sign outside scatter
        ' mode; bLast False skips the bottom label, so max 40 with 5 lines shows 40, 30, 20, 10.
        AxisLabels(oGraphics, New Point(18, mnYTop - 6), New Point(18, nXTop - 6), mfMaxY1, fY1Min, mnGridY, Not mbScatter, False)

        ' A right-hand Y2 scale appears only when Y2 data exist, outside scatter mode and without
        ' matched axes, since in those two modes Y2 uses the Y1 maximum.
        If (mafY2Long.Length > 0 Or mafY2Short.Length > 0) And Not mbScatter And Not mbMatchYAxes Then
            AxisLabels(oGraphics, New Point(Me.Width - 50, mnYTop - 6), New Point(Me.Width - 45, nXTop - 6), mfMaxY2, 0.0#, mnGridY, False, False)
        End If

        oSize = oGraphics.MeasureString(msXCaption, oFont)
        oGraphics.DrawString(msXCaption, oFont, oBrush, CSng(((mnXLeft + nXRight) / 2.0#) - (oSize.Width / 2.0#)), CSng(Me.Height - (oSize.Height * 1.2)))

        ' Y captions are drawn vertically with their centre at fixed pixel row 100, not at the
        ' plot's centre.
        oSize = oGraphics.MeasureString(msY1Caption, oFont)
        oGraphics.DrawString(msY1Caption, oFont, oBrush, 4, 100 - (oSize.Width / 2.0!), oSF)

        oSize = oGraphics.MeasureString(msY2Caption, oFont)
        oGraphics.DrawString(msY2Caption, oFont, oBrush, Me.Width - mnY2Step, 100 - (oSize.Width / 2.0!), oSF)

        ' Each series is drawn against its own range: Y1 from fY1Min to mfMaxY1, Y2 from 0 to
        ' mfMaxY2.
        DrawCurve(oGraphics, Color.Green, 2, mafY1Long, mnNumXLong, mnMaxX, mfMaxY1, fY1Min)
        ' Matching takes effect after the Y1 curve, so all Y2 curves below use the Y1 maximum.
        If mbMatchYAxes Then mfMaxY2 = mfMaxY1
        DrawCurve(oGraphics, Color.Green, 1, mafY2Long, mnNumXLong, mnMaxX, mfMaxY2, 0.0#)
        ' Scatter mode adds Y2 mirrored about Y1 (2*Y1 - Y2, so Y1 10 and Y2 7 give 13) on the Y2
        ' scale, which equals the Y1 scale here. Both long arrays must hold at least mnNumXLong
        ' values.
        If mbScatter Then
            Dim afY2Long(mnNumXLong - 1) As Single

            For nI = 0 To mnNumXLong - 1
                afY2Long(nI) = (2.0# * mafY1Long(nI)) - mafY2Long(nI)
            Next
            DrawCurve(oGraphics, Color.Green, 1, afY2Long, mnNumXLong, mnMaxX, mfMaxY2, 0.0#)
        End If

        ' Short series repeat the same steps in red with mnNumXShort samples.
        DrawCurve(oGraphics, Color.Red, 2, mafY1Short, mnNumXShort, mnMaxX, mfMaxY1, fY1Min)
        DrawCurve(oGraphics, Color.Red, 1, mafY2Short, mnNumXShort, mnMaxX, mfMaxY2, 0.0#)
        If mbScatter Then
            Dim afY2Short(mnNumXShort - 1) As Single

            For nI = 0 To mnNumXShort - 1
                afY2Short(nI) = (2.0# * mafY1Short(nI)) - mafY2Short(nI)
            Next

            DrawCurve(oGraphics, Color.Red, 1, afY2Short, mnNumXShort, mnMaxX, mfMaxY2, 0.0#)
        End If

        oPenY2Long.Dispose()
        oPenY2Short.Dispose()
        oPenBlack.Dispose()
        oBrush.Dispose()
        oFont.Dispose()
        oSF.Dispose()
    End Sub

    ''' <summary>
    ''' Maps up to nNumSamples values to pixel points and draws one curve; fewer than two usable
    ''' values draw nothing.
    ''' </summary>
    Private Sub DrawCurve(ByVal oGraphics As System.Drawing.Graphics, ByVal oColor As Color, ByVal nPenWidth As Integer, ByVal afData() As Single, ByVal nNumSamples As Integer, ByVal nScaleX As Integer, ByVal fMax As Single, ByVal fMin As Single)
        Dim fVal11 As Single
        Dim dXFactor As Double
        Dim dYFactor As Double
        Dim nI As Integer
        Dim fMinXTime As Single
        Dim fMaxXTime As Single

        If afData Is Nothing Then Exit Sub
        ' Clipping the count to the array length keeps a larger nNumSamples from indexing past the
        ' end.
        If afData.Length < nNumSamples Then nNumSamples = afData.Length
        If nNumSamples <= 1 Then Exit Sub

        If mafX Is Nothing Then
            ' Index-based X: nScaleX samples span the plot width, e.g. width 300 and scale 40 give
            ' 7.5 px per sample. CurvePlot exits first when the scale is 0.
            dXFactor = CDbl((Me.Width - mnXLeft - mnXRight)) / CDbl((nScaleX - 0))
        Else
            ' Time-based X: the first and last mafX values are rounded outward to 0.01 (1.234
            ' becomes 1.24, 0.057 becomes 0.05), matching DetermineScale's scatter range; equal
            ' ends keep a 0.01 factor instead of dividing by zero.
            fMaxXTime = CSng(Math.Ceiling(mafX(UBound(mafX)) * 1000 / mnXStep) * mnXStep / 1000)
            fMinXTime = CSng(Math.Floor(mafX(0) * 1000 / mnXStep) * mnXStep / 1000)
            dXFactor = 0.01
            If Not fMaxXTime = fMinXTime Then
                dXFactor = (Me.Width - mnXLeft - mnXRight) / (fMaxXTime - fMinXTime)
            End If
        End If
        ' Pixels per Y unit over the plot height; a 300-pixel control gives 260 px, and a 0..40
        ' range gives 6.5.
        dYFactor = (Me.Height - mnYBottom - mnYTop) / (fMax - fMin)

        Dim oPen As Pen

        Dim aoPoints(nNumSamples - 1) As Point
        For nI = 0 To nNumSamples - 1
            fVal11 = afData(nI)

            ' Negative values are clamped to zero before scaling.
            If fVal11 < 0.0# Then fVal11 = 0.0#

            If mafX Is Nothing Then
                aoPoints(nI).X = CInt((nI * dXFactor) + mnXLeft)
            Else
                ' mafX is indexed by sample, so it needs at least nNumSamples items.
                aoPoints(nI).X = CInt(((mafX(nI) - fMinXTime) * dXFactor) + mnXLeft)
            End If
            ' Y grows downward, so fMin lands on the X axis and fMax on the top margin: value 20
            ' in the example gives 300-30-130 = 140.
            aoPoints(nI).Y = CInt(Me.Height - mnYBottom - ((fVal11 - fMin) * dYFactor))
        Next nI

        oPen = New Pen(oColor, nPenWidth)
        oGraphics.DrawCurve(oPen, aoPoints, mfTension)
        oPen.Dispose()
    End Sub

    Private Sub DetermineScale()
        Dim nI As Integer

        mnMaxX = 0

        If Not mafY2Long Is Nothing Then
            mnMaxX = mafY2Long.Length
        End If

        If Not mafY2Short Is Nothing Then
            mnMaxX = System.Math.Max(mnMaxX, mafY2Short.Length)
        End If

        If Not mafY1Long Is Nothing Then
            mnMaxX = System.Math.Max(mnMaxX, mafY1Long.Length)
        End If

        If Not mafY1Short Is Nothing Then
            mnMaxX = System.Math.Max(mnMaxX, mafY1Short.Length)
        End If

        ' The longest of the four arrays is raised to the next multiple of mnXStep above it: 37
        ' gives 40 and 40 gives 50.
        If mnMaxX > 0 Then
            mnMaxX = mnXStep + (CInt(Fix(mnMaxX / mnXStep)) * mnXStep)
        End If

        ' Scatter X range: the last mafX value is rounded up and the first down to 0.01, which
        ' assumes mafX is in ascending order.
        If mbScatter AndAlso Not mafX Is Nothing AndAlso mafX.Length > 0 Then
            mfXMax = CSng(Math.Ceiling(mafX(UBound(mafX)) * 1000 / mnXStep) * mnXStep / 1000)
            mfXMin = CSng(Math.Floor(mafX(0) * 1000 / mnXStep) * mnXStep / 1000)
        End If

        ' Each larger Y2 value passes through CInt, so 45.3 becomes 45; the result is then raised
        ' to the next multiple of 20 above it, giving 60. With no positive Y2 values it is 20.
        mfMaxY2 = 0.0#
        If Not mafY2Long Is Nothing Then
            For nI = 0 To UBound(mafY2Long)
                If mafY2Long(nI) > mfMaxY2 Then
                    mfMaxY2 = CInt(mafY2Long(nI))
                End If
            Next nI
        End If
        If Not mafY2Short Is Nothing Then
            For nI = 0 To UBound(mafY2Short)
                If mafY2Short(nI) > mfMaxY2 Then
                    mfMaxY2 = CInt(mafY2Short(nI))
                End If
            Next nI
        End If
        mfMaxY2 = mnY2Step + (CInt(Fix(mfMaxY2 / 20)) * mnY2Step)

        ' Starting from the forced value means data below it can't shrink the Y1 axis.
        mfMaxY1 = mfForceMaxScaleY

        If Not mafY1Long Is Nothing Then
            For nI = 0 To UBound(mafY1Long)
                If mafY1Long(nI) > mfMaxY1 Then
                    mfMaxY1 = mafY1Long(nI)
                End If
            Next nI
        End If
        If Not mafY1Short Is Nothing Then
            For nI = 0 To UBound(mafY1Short)
                If mafY1Short(nI) > mfMaxY1 Then
                    mfMaxY1 = mafY1Short(nI)
                End If
            Next nI
        End If
        ' Above 1 the maximum goes to the next multiple of 4 above it (13.2 to 16, 16 to 20); up
        ' to 1 it is rounded up to a multiple of 0.04 (0.37 to 0.40), and 0 stays 0.
        If mfMaxY1 > 1 Then
            'Round mfMaxY1 to next 4 PSIA
            mfMaxY1 = mnY1Step + (CInt(Fix(mfMaxY1 / mnY1Step)) * mnY1Step)
        Else
            'Round mfMaxY1 up one number
            mfMaxY1 = CSng(Math.Ceiling(mfMaxY1 * 100 / mnY1Step) * mnY1Step / 100)
        End If

        ' Scatter mode shares one Y scale, so the mirrored Y2 curve is drawn on the Y1 scale.
        If mbScatter Then
            mfMaxY2 = mfMaxY1
        End If
    End Sub

    ''' <summary>
    ''' Writes values evenly spaced between oP1 and oP2, interpolated from fValue0 to fValue1 and
    ''' rounded to 4 decimals. The first label is always at oP1, and bLast False leaves out the one
    ''' at oP2. For example, 0 to 40 with 6 labels gives 0, 8, 16, 24, 32, 40.
    ''' </summary>
    Private Sub AxisLabels(ByVal oGraphics As System.Drawing.Graphics, ByVal oP1 As Point, ByVal oP2 As Point, ByVal fValue0 As Single, ByVal fValue1 As Single, ByVal nLabels As Integer, ByVal bPercent As Boolean, ByVal bLast As Boolean)
        Dim nI As Integer
        Dim nDX As Integer
        Dim nDY As Integer
        Dim fInterval As Single
        Dim fRange As Single
        Dim fLabelValue As Single
        Dim nX As Integer
        Dim nY As Integer
        Dim oPF As Point
        Dim oBrush As New System.Drawing.SolidBrush(Color.Black)
        Dim FONT1 As New System.Drawing.Font("Arial", 8)

        nY = 0
        nX = 0
        fLabelValue = 0.0#
        oPF = oP1
        fRange = fValue1 - fValue0
        nDX = oP2.X - oP1.X
        nDY = oP2.Y - oP1.Y
        oGraphics.DrawString(fValue0.ToString & CStr(IIf(bPercent, " %", "")), FONT1, oBrush, oP1.X, oP1.Y)
        For nI = 1 To nLabels - CInt(IIf(bLast, 1, 2))
            nX = CInt(CDbl(nI * nDX) / CDbl((nLabels - 1)))
            nY = CInt(CDbl(nI * nDY) / CDbl((nLabels - 1)))
            oPF.X = oP1.X + nX
            oPF.Y = oP1.Y + nY
            fLabelValue = CSng(Math.Round(CDbl(fValue0 + (fRange * nI / CSng((nLabels - 1)))), 4))
            oGraphics.DrawString(fLabelValue.ToString & CStr(IIf(bPercent, " %", "")), FONT1, oBrush, CSng(oPF.X), CSng(oPF.Y))
        Next nI

        oBrush.Dispose()
        FONT1.Dispose()
    End Sub

    ''' <summary>
    ''' oP1, oP2 and oP3 are the top-left, top-right and bottom-left plot corners. nY horizontal
    ''' lines run from the top edge to the bottom, then nX vertical lines from the left edge to the
    ''' right, edges included.
    ''' </summary>
    Private Sub DrawGrid(ByVal oGraphics As System.Drawing.Graphics, ByVal oPen As Pen, ByVal oP1 As Point, ByVal oP2 As Point, ByVal oP3 As Point, ByVal nX As Integer, ByVal nY As Integer)
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim dX As Integer
        Dim dY As Integer

        y = 0
        x = 0
        Dim oPL1 As Point = oP1
        Dim oPL2 As Point = oP2
        dX = oP3.X - oP1.X
        dY = oP3.Y - oP1.Y
        oGraphics.DrawLine(oPen, oPL1, oPL2)
        ' Each pass shifts the top line down by i/(nY-1) of the height; with nY 5 and height 260
        ' the lines fall 65 px apart, the last on the X axis.
        For i = 1 To nY - 1
            x = CInt(CDbl(i * dX) / CDbl(nY - 1))
            y = CInt(CDbl(i * dY) / CDbl(nY - 1))
            oPL1.X = oP1.X + x
            oPL1.Y = oP1.Y + y
            oPL2.X = oP2.X + x
            oPL2.Y = oP2.Y + y
            oGraphics.DrawLine(oPen, oPL1, oPL2)
        Next i

        oPL1 = oP1
        oPL2 = oP3
        dX = oP2.X - oP1.X
        dY = oP2.Y - oP1.Y
        oGraphics.DrawLine(oPen, oPL1, oPL2)
        For i = 1 To nX - 1
            If mbScatter And Not i = nX - 1 And Not mfXMax = mfXMin AndAlso Not mafX Is Nothing Then
                x = CInt(((mafX(Math.Max(0, CInt(i / (nX - 1) * mafX.Length) - 1)) - mfXMin) / (mfXMax - mfXMin)) * dX)
            Else
                x = CInt(CDbl(i * dX) / CDbl(nX - 1))
            End If
            y = CInt(CDbl(i * dY) / CDbl(nX - 1))
            oPL1.X = oP1.X + x
            oPL1.Y = oP1.Y + y
            oPL2.X = oP3.X + x
            oPL2.Y = oP3.Y + y
            oGraphics.DrawLine(oPen, oPL1, oPL2)
        Next i


    End Sub

#Region "OTL Chart"
    ''' <summary>
    ''' Chooses between the message view and the chart at the next paint; setting it doesn't
    ''' repaint.
    ''' </summary>
    Public Property CenterLabel() As Boolean
        Get
            Dim sTemp As String = String.Empty

            Try
                CenterLabel = mbCenterLabel

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
        Set(ByVal bCenterLabel As Boolean)
            mbCenterLabel = bCenterLabel
        End Set
    End Property

    ''' <summary>
    ''' Text shown by the paint handler when CenterLabel is True.
    ''' </summary>
    Public Property LabelMessage() As String
        Get
            Dim sTemp As String = String.Empty

            Try
                LabelMessage = msLabelMessage

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
        Set(ByVal sLabelMessage As String)
            msLabelMessage = sLabelMessage
        End Set
    End Property
#End Region

End Class
