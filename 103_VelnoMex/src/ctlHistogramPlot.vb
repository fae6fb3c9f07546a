' Draws a bar chart of one data series, or of two series against left and right axes, inside a
' Windows Forms control derived from ZenveLor.ctlBase. One of the two Initialize overloads stores
' the series and display options in fields, and the Paint handler then renders from those fields
' through CurvePlot. CurvePlot lays out the grid and axis labels, then draws the series as filled
' bars (DrawHistogram), as min-to-max bars (DrawRange), or as a curve (DrawCurve). DetermineScale
' supplies the rounded top of the scale. The Clear and CenterLabel properties make Paint show a
' blank white area or a centred text message instead of the chart.
Imports ZenveLor
<System.Runtime.InteropServices.Guid("124AE74F-DEA3-4F17-ABEC-246939097DF6")> _
Public Class ctlHistogramPlot
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Margins in pixels between the control edges and the plot area, whose corners are (mnXLeft,
    ''' mnYTop) and (Width - mnXRight, Height - mnYBottom).
    ''' </summary>
    Private Const mnXLeft As Integer = 50
    Private Const mnXRight As Integer = 50
    Private Const mnYTop As Integer = 10
    Private Const mnYBottom As Integer = 30
    ''' <summary>
    ''' Number of horizontal grid lines drawn by DrawGrid; XAxisLabels also uses it as the label
    ''' interval once there are too many points to label each one.
    ''' </summary>
    Private Const mnGridY As Integer = 5
    ''' <summary>
    ''' DetermineScale rounds the top of the scale up to a multiple of this, or to a multiple of
    ''' this in hundredths when the value is below 1.
    ''' </summary>
    Private Const mnStep As Integer = 4

    ''' <summary>
    ''' Selects green (True) or red (False) for the primary bars, range bars and the left legend
    ''' dashes.
    ''' </summary>
    Private mbShowlong As Boolean
    Private msYAxisCaption As String
    Private msYAxisCaption2 As String
    Private mbTwoYAxes As Boolean
    Private msXAxisCaption As String
    Private mfMaxScale As Single
    Private mfMinScale As Single
    Private mfMaxScale2 As Single
    Private mfMinScale2 As Single
    ''' <summary>
    ''' Highest data index drawn; series are read from index 1 to mnNumX, so element 0 of each array
    ''' is never plotted.
    ''' </summary>
    Private mnNumX As Integer
    Private mafValues() As Single
    ''' <summary>
    ''' Second series: plotted on the right axis, or taken as the maximum of each bar in range mode,
    ''' where mafValues holds the minimum.
    ''' </summary>
    Private mafValues2() As Single
    ''' <summary>
    ''' While True, the Paint handler draws nothing.
    ''' </summary>
    Private mbInitializing As Boolean
    ''' <summary>
    ''' When True, XAxisLabels shows each slot number minus 2, so slot 1 reads "DC" and slot 2 reads
    ''' "0".
    ''' </summary>
    Private mbBin As Boolean
    ''' <summary>
    ''' Selects X label text in XAxisLabels: 1 gives False/True, 2 gives No Signal/Long/Short, and
    ''' any other value gives numbers.
    ''' </summary>
    Private mnType As Integer
    Private mbPerCent As Boolean
    Private mbPercent2 As Boolean
    Private mbRange As Boolean
    Private mbRegression As Boolean
    Private mbClear As Boolean
    Private mbCenterLabel As Boolean = False
    Private msLabelMessage As String

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

#Region " Translation Functions "

    ''' <summary>
    ''' Replace all the text properties of controls shown on the screen by their
    ''' respective translations
    ''' </summary>
    ''' <remarks>Called by template when a language change event occurs.</remarks>
    Protected Overrides Sub TranslateForm()
    End Sub

#End Region

    ''' <summary>
    ''' Sets up a single-series chart on the left axis only. The integer fMaxScale becomes the top
    ''' of that axis. mfMinScale is not set here, so the primary bars and labels use whatever an
    ''' earlier two-series call left, or zero.
    ''' </summary>
    Public Sub Initialize( _
            ByVal sYCaption As String, _
            ByVal sXCaption As String, _
            ByVal afValues() As Single, _
            ByVal bLong As Boolean, _
            ByVal bBin As Boolean, _
            ByVal nType As Integer, _
            ByVal bPerCent As Boolean, _
            ByVal fMaxScale As Integer)
        'PURPOSE: Set starting values
        'INPUT: Data to plot
        'OUTPUT: Render plot on screen
        Dim sStack As String = String.Empty

        Try

            ' Paint skips drawing until the fields below have been written as a set.
            mbInitializing = True

            mbTwoYAxes = False
            mbRange = False
            msYAxisCaption = sYCaption
            msXAxisCaption = sXCaption
            mbShowlong = bLong
            mbBin = bBin
            mnType = nType
            mbPerCent = bPerCent
            ' DetermineScale starts from this value and raises it to the largest data value, so
            ' passing 0 lets the data alone decide the top.
            mfMaxScale = fMaxScale
            ' A missing array becomes an empty one with mnNumX 0, so CurvePlot clears the area and
            ' draws no grid or bars.
            If afValues Is Nothing Then
                ReDim mafValues(-1)
                mnNumX = 0
            Else
                mafValues = afValues
                ' Example: an array of 11 elements gives mnNumX 10, and indices 1 to 10 are
                ' plotted.
                mnNumX = afValues.Length - 1
            End If


            ' Nothing here requests a repaint, so the new data appears on the control's next
            ' Paint.
            mbInitializing = False

        Catch exc As Exception When modOTError.FilterNativeException( _
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

            ' Exceptions accepted by modOTError.FilterNativeException, which also receives sStack,
            ' are logged with the managed stack followed by the native stack text rather than
            ' rethrown.
            modOTError.LogError( _
                        exc, _
                        Err.Number, _
                        Err.Description, _
                        exc.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                        "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sStack, _
                        False)

        End Try

    End Sub
    ''' <summary>
    ''' Sets up a two-series chart with separate left and right scales, each with its own minimum,
    ''' maximum and percent suffix. bRange turns the pair into min/max bars on the left scale and
    ''' hides the right axis. bRegression draws the second series as a curve instead of outline
    ''' bars.
    ''' </summary>
    Public Sub Initialize( _
       ByVal sYCaption1 As String, _
       ByVal sYCaption2 As String, _
       ByVal sXCaption As String, _
       ByVal afValues1() As Single, _
       ByVal afValues2() As Single, _
       ByVal bLong As Boolean, _
       ByVal bBin As Boolean, _
       ByVal nType As Integer, _
       ByVal bPerCent As Boolean, _
       ByVal bPercent2 As Boolean, _
       ByVal fMaxScale As Single, _
       ByVal fMaxScale2 As Single, _
       ByVal fMinScale As Single, _
       ByVal fMinScale2 As Single, _
       ByVal bRange As Boolean, _
       ByVal bRegression As Boolean)

        'PURPOSE: Set starting values
        'INPUT: Data to plot
        'OUTPUT: Render plot on screen
        Dim sStack As String = String.Empty

        Try

            mbInitializing = True

            mbTwoYAxes = True
            msYAxisCaption = sYCaption1
            msYAxisCaption2 = sYCaption2
            msXAxisCaption = sXCaption
            mbShowlong = bLong
            mbBin = bBin
            mnType = nType
            mbPerCent = bPerCent
            mbPercent2 = bPercent2
            mfMaxScale = fMaxScale
            mfMinScale = fMinScale
            mfMaxScale2 = fMaxScale2
            mfMinScale2 = fMinScale2
            mbRange = bRange
            mbRegression = bRegression
            ' When afValues1 is missing, mafValues2 is not touched and keeps its previous
            ' contents. The drawing routines clip their loop counts to the shorter array, so
            ' afValues2 may be shorter than afValues1.
            If afValues1 Is Nothing Then
                ReDim mafValues(-1)
                mnNumX = 0
            Else
                mafValues = afValues1
                mafValues2 = afValues2
                mnNumX = afValues1.Length - 1
            End If

            mbInitializing = False

        Catch exc As Exception When modOTError.FilterNativeException( _
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

            modOTError.LogError( _
                        exc, _
                        Err.Number, _
                        Err.Description, _
                        exc.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                        "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sStack, _
                        False)

        End Try

    End Sub


    ''' <summary>
    ''' While no Initialize is in progress, shows either the centre message in 16 pt Arial or the
    ''' full chart.
    ''' </summary>
    Private Sub ctlCurvePlot_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        'PURPOSE: Render the plot, or the centre label message when it is enabled
        'INPUT: Paint event arguments
        'OUTPUT: Nothing
        Dim sStack As String = String.Empty
        Try

            If (Not mbInitializing) Then
                If mbCenterLabel Then
                    Dim oTextBrush As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
                    Dim oFont As New System.Drawing.Font("Arial", 16)
                    ' The text starts a quarter of the way across and two fifths of the way down.
                    ' It is not measured, so long messages run off to the right.
                    e.Graphics.DrawString(msLabelMessage, oFont, oTextBrush, CSng(Me.Width / 4), CSng(Me.Height * 2 / 5))
                    oTextBrush.Dispose()
                    oFont.Dispose()
                Else
                    CurvePlot(e.Graphics)
                End If
            End If

        Catch exc As Exception When modOTError.FilterNativeException( _
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

            modOTError.LogError( _
                        exc, _
                        Err.Number, _
                        Err.Description, _
                        exc.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                        "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sStack, _
                        True)

        End Try

    End Sub

    ''' <summary>
    ''' Draws the whole chart in this order: background, grid, axis labels, captions and legend,
    ''' then the series. Later layers overwrite earlier ones, so the second series shows on top of
    ''' the primary bars.
    ''' </summary>
    Private Sub CurvePlot(ByVal oGraphics As System.Drawing.Graphics)
        'PURPOSE: Draw all labels, bars, legend(s) etc for the Curve plot
        'INPUT: Graphics object to draw in
        'OUTPUT: Nothing
        Dim oLinePen As New System.Drawing.Pen(System.Drawing.Color.Black)
        Dim nBottom, nRight As Integer
        Dim oTextBrush As System.Drawing.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        Dim oFont As New System.Drawing.Font("Arial", 8)
        Dim oFormat As New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.DirectionVertical)
        Dim sz As New System.Drawing.SizeF
        Dim fScale, fScale2 As Single
        Dim sDash As String = "-----       "

        Try
        ' nBottom and nRight are the bottom and right edges of the plot area; with a 600 x 300
        ' control they are 270 and 550.
        nBottom = Me.Height - mnYBottom
        nRight = Me.Width - mnXRight
        oGraphics.Clear(System.Drawing.Color.White)
        ' With Clear set, the control stays plain white.
        If mbClear Then Exit Sub
        ' A zero rounded maximum means there is nothing to scale, for example when mfMaxScale is 0
        ' and no value above index 0 is positive; only the white background remains.
        fScale = DetermineScale(mafValues, False)

        If fScale = 0 Then Return

        If mbTwoYAxes Then
            fScale2 = DetermineScale(mafValues2, True)
        End If


        ' At least one data point (mnNumX of 1 or more) is needed before any grid, labels or bars
        ' are drawn.
        If (mnNumX > 0 And fScale <> 0) Then
            DrawGrid(oGraphics, oLinePen, New Point(mnXLeft, mnYTop), _
                        New Point(nRight, mnYTop), New Point(mnXLeft, nBottom))
            ' Labels slot numbers 1 to mnNumX. Starting 8 pixels left of the plot edge roughly
            ' centres each label under its bar.
            XAxisLabels(oGraphics, New Point(mnXLeft - 8, nBottom), New Point(nRight - 8, nBottom), 0, mnNumX, mnNumX + 1)
            ' The left labels run from mfMaxScale at the top down to mfMinScale, so the scale
            ' passed in is reversed with respect to YAxisLabels' value order.
            YAxisLabels(oGraphics, New Point(mnXLeft - 32, 4), New Point(mnXLeft - 32, nBottom - 6), mfMaxScale, mfMinScale, 5, False)
            If mbTwoYAxes And mbRange = False Then
                YAxisLabels(oGraphics, New Point(nRight + 2, 4), New Point(nRight + 2, nBottom - 6), mfMaxScale2, _
                            mfMinScale2, 5, True)
            End If

            sz = oGraphics.MeasureString(msXAxisCaption, oFont)
            ' The X caption is centred under the plot area and sits 1.2 text heights above the
            ' control's bottom edge.
            oGraphics.DrawString(msXAxisCaption, oFont, oTextBrush, (mnXLeft + nRight) / 2 - sz.Width / 2, Me.Height - sz.Height * 1.2)

            sz = oGraphics.MeasureString(msYAxisCaption, oFont)
            ' The vertical StringFormat draws the Y caption rotated, 4 pixels from the left edge
            ' and centred on y = 100 rather than on the plot height.
            oGraphics.DrawString(msYAxisCaption, oFont, oTextBrush, 4, 100 - sz.Width / 2, oFormat)
            If mbTwoYAxes And mbRange = False Then
                sz = oGraphics.MeasureString(msYAxisCaption2, oFont)
                ' The right-axis caption and labels appear only in two-axis mode without range
                ' bars.
                oGraphics.DrawString(msYAxisCaption2, oFont, oTextBrush, nRight + 35, 100 - sz.Width / 2, oFormat)
                oFont.Dispose()
                oFont = New System.Drawing.Font("Arial", 12)
                ' The legend dashes are drawn in 12 pt beside each caption, black on the right and
                ' green or red on the left, matching the colours of the two series. Both are
                ' positioned from the measured width of the dashes plus the left caption.
                sz = oGraphics.MeasureString(sDash & msYAxisCaption, oFont)
                oGraphics.DrawString(sDash, oFont, oTextBrush, nRight + 34, 100 - sz.Width / 2, oFormat)
                oTextBrush.Dispose()
                oTextBrush = New System.Drawing.SolidBrush(IIf(mbShowlong, System.Drawing.Color.Green, System.Drawing.Color.Red))
                sz = oGraphics.MeasureString(sDash & msYAxisCaption, oFont)
                oGraphics.DrawString(sDash, oFont, oTextBrush, 3, 100 - sz.Width / 2, oFormat)
            End If

            ' In range mode, fScale (the rounded maximum of mafValues) sets the vertical scale
            ' from zero, instead of the axis minimum and maximum used by DrawHistogram.
            If mbRange Then
                DrawRange(oGraphics, mafValues, mafValues2, fScale)
            Else
                DrawHistogram(oGraphics, mafValues, False)

            End If
            ' In regression mode the second series is drawn as a black curve even when range bars
            ' are shown.
            If mbTwoYAxes Then
                If mbRegression Then
                    DrawCurve(oGraphics, System.Drawing.Color.Black, 2, mafValues2, mnNumX, mfMaxScale, mfMinScale)
                ElseIf mbRange = False Then
                    DrawHistogram(oGraphics, mafValues2, True)
                End If
            End If
        End If
        Finally
        ' oFont and oTextBrush may have been replaced in the two-axis branch after their first
        ' objects were disposed; disposing the variables here frees whichever objects are current,
        ' including after an early Exit Sub or Return.
        oLinePen.Dispose()
        oTextBrush.Dispose()
        oFont.Dispose()
        oFormat.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Draws bar i of afData centred in slot i of the plot width, from the plot bottom up to the
    ''' scaled value. The primary series gets filled green or red bars a third of a slot wide. The
    ''' second series gets black 1-pixel-wide outlines on the right-axis scale.
    ''' </summary>
    Private Sub DrawHistogram(ByVal oGraphics As System.Drawing.Graphics, _
                         ByVal afData() As Single, _
                         ByVal bSecondAxis As Boolean)
        'PURPOSE: Draw the histogram bars for one data series
        'INPUT: Graphics object to draw in
        'OUTPUT: Nothing
        Dim nX As Integer

        Dim fMin As Single
        Dim fWidth As Double
        Dim fScale As Double
        Dim fMaxRep As Single
        Dim fVal As Single
        Dim oColor As Color
        Dim fMax As Single
        Dim oBrush As System.Drawing.SolidBrush
        Dim oPen As System.Drawing.Pen

        If afData Is Nothing Then Return
        Dim nCount As Integer = mnNumX
        ' The count is clipped to the array so a shorter series is not read past its end. Slot
        ' width still divides by mnNumX, so bars keep their horizontal positions.
        If afData.Length - 1 < nCount Then nCount = afData.Length - 1

        If nCount < 1 Then Exit Sub
        If bSecondAxis Then
            fMin = mfMinScale2
            fMax = mfMaxScale2
        Else
            fMin = mfMinScale
            fMax = mfMaxScale
            ' A zero axis maximum is replaced by the rounded data maximum from DetermineScale.
            If mfMaxScale = 0 Then
                fMax = DetermineScale(afData, False)
            End If
        End If

        ' Example: Width 600 and mnNumX 10 give slot width 500 / 10 = 50. Height 300, fMin 0 and
        ' fMax 16 give 260 / 16 = 16.25 pixels per unit.
        fWidth = (Me.Width - mnXLeft - mnXRight) / (mnNumX - 0)
        fScale = (Me.Height - mnYBottom - mnYTop) / (fMax - fMin)
        fMaxRep = fWidth / 3
        ' Second-series bars are one pixel wide, so they read as thin marks over the wider filled
        ' primary bars.
        If bSecondAxis Then fMaxRep = 1
        Dim aoRectangle(0 To nCount - 1) As System.Drawing.RectangleF
        For nX = 1 To nCount
            With aoRectangle(nX - 1)
                ' Continuing the example: bar 1 has X = CInt(25 + 50 - 8.33) = 67, and a value of
                ' 8 gives Y = CInt(270 - 130) = 140 and Height = 270 - 140 = 130.
                .X = CInt((nX - 0.5) * fWidth + mnXLeft - fMaxRep / 2)
                fVal = afData(nX)
                .Y = CInt(Me.Height - mnYBottom - (fVal - fMin) * fScale)
                aoRectangle(nX - 1).Width = fMaxRep
                aoRectangle(nX - 1).Height = CInt(Me.Height - mnYBottom - aoRectangle(nX - 1).Y)
            End With
        Next

        If bSecondAxis Then
            oColor = System.Drawing.Color.Black
        Else
            oColor = IIf(mbShowlong, System.Drawing.Color.Green, System.Drawing.Color.Red)
        End If

        ' The outline is 1 pixel when there are more than 10 points and 2 pixels otherwise.
        oPen = New System.Drawing.Pen(oColor, IIf(mnNumX > mnYTop, 1, 2))
        oGraphics.DrawRectangles(oPen, aoRectangle)
        oPen.Dispose()

        ' Only the primary series is filled; second-series bars stay as outlines.
        If bSecondAxis = False Then
            oBrush = New System.Drawing.SolidBrush(oColor)
            oGraphics.FillRectangles(oBrush, aoRectangle)
            oBrush.Dispose()
        End If

    End Sub
    ''' <summary>
    ''' Joins the data points with straight segments, because DrawCurve is given tension 0. Each
    ''' point sits at a slot centre, matching the bar centres in DrawHistogram. At least two points
    ''' are needed.
    ''' </summary>
    Private Sub DrawCurve(ByVal oGraphics As System.Drawing.Graphics, _
                         ByVal oColor As System.Drawing.Color, _
                         ByVal nPenWidth As Integer, _
                         ByVal afData() As Single, _
                         ByVal nNumSamples As Integer, _
                         ByVal fMax As Single, _
                         ByVal fMin As Single)
        'PURPOSE: Draw a curve through the data points on the second axis scale
        'INPUT: Graphics object to draw in
        'OUTPUT: Nothing

        Dim nSample As Integer
        Dim fWidth As Double
        Dim fScale As Double
        Dim oPen As System.Drawing.Pen
        Dim fVal As Single

        If afData Is Nothing Then Return
        If afData.Length - 1 < nNumSamples Then nNumSamples = afData.Length - 1

        If nNumSamples <= 1 Then Exit Sub
        ' The fMax and fMin arguments are overwritten here, so the curve is always scaled to the
        ' right-axis range.
        fMin = mfMinScale2
        fMax = mfMaxScale2
        fWidth = (Me.Width - mnXLeft - mnXRight) / (mnNumX - 0)
        fScale = (Me.Height - mnYBottom - mnYTop) / (fMax - fMin)
        Dim aoPoint(0 To nNumSamples - 1) As System.Drawing.Point
        For nSample = 1 To nNumSamples
            fVal = afData(nSample)
            ' Slot centre: with slot width 50 and left margin 50, point 1 is at X = 75.
            aoPoint(nSample - 1).X = (nSample - 0.5) * fWidth + mnXLeft
            aoPoint(nSample - 1).Y = Me.Height - mnYBottom - (fVal - fMin) * fScale
        Next

        oPen = New System.Drawing.Pen(oColor, nPenWidth)
        oGraphics.DrawCurve(oPen, aoPoint, 0)
        oPen.Dispose()

    End Sub
    ''' <summary>
    ''' Draws one filled bar per slot from afDataMin(i) up to afDataMax(i), scaled from zero to
    ''' fScale. Colour and bar width follow the same rules as the primary histogram bars.
    ''' </summary>
    Private Sub DrawRange(ByVal oGraphics As System.Drawing.Graphics, _
                            ByVal afDataMin() As Single, _
                            ByVal afDataMax() As Single, _
                            ByVal fScale As Single)
        'PURPOSE: Draw the range bars from the minimum to the maximum values
        'INPUT: Graphics object to draw in
        'OUTPUT: Nothing

        Dim nX As Integer
        Dim fWidth As Double
        Dim fHScale As Double
        Dim fMaxRep As Single
        Dim oColor As Color
        Dim oBrush As System.Drawing.SolidBrush
        Dim oPen As System.Drawing.Pen

        If afDataMin Is Nothing Then Return
        If afDataMax Is Nothing Then Return
        Dim nCount As Integer = mnNumX
        If afDataMin.Length - 1 < nCount Then nCount = afDataMin.Length - 1
        If afDataMax.Length - 1 < nCount Then nCount = afDataMax.Length - 1


        If nCount < 1 Then Exit Sub

        ' Unlike DrawHistogram, the slot width divides by the clipped count, so a shorter array
        ' widens the slots.
        fWidth = (Me.Width - mnXLeft - mnXRight) / (nCount - 0)
        fHScale = (Me.Height - mnYBottom - mnYTop) / (fScale - 0)
        fMaxRep = fWidth / 3
        Dim aoRectangle(0 To nCount - 1) As System.Drawing.RectangleF
        For nX = 1 To nCount
            With aoRectangle(nX - 1)
                .X = CInt((nX - 0.5) * fWidth + mnXLeft - fMaxRep / 2)
                ' Example: fScale 16 on a 260-pixel plot gives 16.25 px per unit. Min 4 and max 12
                ' give Y = CInt(270 - 195) = 75 and Height = CInt(8 * 16.25) = 130.
                .Y = CInt(Me.Height - mnYBottom - (afDataMax(nX) - 0) * fHScale)
                aoRectangle(nX - 1).Width = fMaxRep
                aoRectangle(nX - 1).Height = CInt((afDataMax(nX) - afDataMin(nX)) * fHScale)
            End With
        Next

        oColor = IIf(mbShowlong, System.Drawing.Color.Green, System.Drawing.Color.Red)

        oPen = New System.Drawing.Pen(oColor, IIf(nCount > mnYTop, 1, 2))
        oGraphics.DrawRectangles(oPen, aoRectangle)
        oPen.Dispose()

        oBrush = New System.Drawing.SolidBrush(oColor)
        oGraphics.FillRectangles(oBrush, aoRectangle)
        oBrush.Dispose()

    End Sub
    ''' <summary>
    ''' Returns the top of a scale, rounded up to a step of 4, or of 0.04 below 1.
    ''' </summary>
    Private Function DetermineScale(ByVal afValues() As Single, ByVal bSecondAxis As Boolean) As Single
        'PURPOSE: Calculate maximum value for the plot scale
        'INPUT: Data array for the plot
        'OUTPUT: Maximum plot value
        Dim nIndex As Integer
        Dim fMax As Single = Single.NegativeInfinity

        If bSecondAxis Then
            ' For the second axis only the configured span matters, and it is at least 1; for
            ' example, min 10 and max 50 give 40.
            fMax = Math.Max(1.0F, mfMaxScale2 - mfMinScale2)
        Else
            fMax = mfMaxScale
            If afValues Is Nothing = False Then
                ' The search starts at index 1, matching the plotted range, and never lowers the
                ' result below mfMaxScale.
                For nIndex = 1 To UBound(afValues)
                    If afValues(nIndex) > fMax Then fMax = afValues(nIndex)
                Next
            End If
        End If
        ' Examples: 13 gives Ceiling(3.25) * 4 = 16. 0.37 gives Ceiling(9.25) * 4 / 100 = 0.4. A
        ' zero or negative maximum returns 0 or less, which CurvePlot treats as nothing to draw.
        If fMax < 1 Then Return (Math.Ceiling(fMax * 100 / mnStep) * mnStep / 100)
        Return (Math.Ceiling(fMax / mnStep) * mnStep)

    End Function

    ''' <summary>
    ''' Writes fValue0 at oP1 and then nLabels - 2 evenly spaced intermediate values toward fValue1.
    ''' No label is written at oP2 itself. With 5 labels on a 260-pixel span, labels sit 65 pixels
    ''' apart.
    ''' </summary>
    Private Sub YAxisLabels(ByVal oGraphics As System.Drawing.Graphics, ByVal oP1 As Point, _
                    ByVal oP2 As Point, ByVal fValue0 As Single, ByVal fValue1 As Single, _
                    ByVal nLabels As Integer, ByVal bSecondAxis As Boolean)
        'PURPOSE: Display Y Axis labels at regular intervals
        'INPUT: Graphics object to draw in
        '       oP1 is top left of YAxisLabel region
        '       oP2 is the bottom right of YAxisLabel region
        'OUTPUT: Nothing
        Dim nStep As Integer
        Dim nY, nHeight, nDec, nW As Integer
        Dim fY, fValStep As Single
        Dim oTextBrush As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        Dim oFont As New System.Drawing.Font("Arial", 8)
        Dim oP As Point
        Dim sDash As String = ""

        nStep = 0
        fY = 0

        oP = oP1
        ' The step is negative when called from CurvePlot, because fValue0 is the maximum; only
        ' its magnitude sets the decimals.
        fValStep = fValue1 - fValue0
        nHeight = oP2.Y - oP1.Y
        sDash = ""

        '-- set the number of decimals --
        nDec = 0
        ' Finds the decimals needed for the span to exceed 1, giving up past 4, then adds one more
        ' when the result is below 100. Example: span 16 gives nW 16 at nDec 0, then nDec 1. Span
        ' 0.4 gives nW 0, then 4 at nDec 1, then nDec 2.
        Do
            nW = Math.Abs(fValStep) * 10 ^ nDec
            If nW > 1 Then Exit Do
            nDec += 1
        Loop Until nDec > 4

        If nW < 100 Then nDec += 1
        ' The percent suffix follows the flag of whichever axis is being labelled.
        If IIf(bSecondAxis, mbPercent2, mbPerCent) Then sDash = " %"
        oGraphics.DrawString(CSng(Math.Round(fValue0, nDec)).ToString + sDash, oFont, oTextBrush, oP1.X, oP1.Y)
        ' Example: from 16 down to 0 with 5 labels, this writes 12, 8 and 4 below the top label
        ' 16.
        For nY = 1 To nLabels - 2
            nStep = nY * nHeight / (nLabels - 1)
            oP.Y = oP1.Y + nStep
            fY = Math.Round(fValue0 + fValStep * nY / (nLabels - 1), nDec)
            oGraphics.DrawString(fY.ToString + sDash, oFont, oTextBrush, oP.X, oP.Y)
        Next
        oTextBrush.Dispose()
        oFont.Dispose()
    End Sub

    ''' <summary>
    ''' Places one label per bar slot. CurvePlot passes 0 and mnNumX with mnNumX + 1 labels, so
    ''' label nX shows the value nX, or nX - 2 in bin mode. The label type can replace these numbers
    ''' with fixed words.
    ''' </summary>
    Private Sub XAxisLabels(ByVal oGraphics As System.Drawing.Graphics, ByVal oP1 As Point, _
                    ByVal oP2 As Point, ByVal fValue0 As Single, ByVal fValue1 As Single, _
                    ByVal nLabels As Integer)
        'PURPOSE: Display X Axis labels at regular intervals
        'INPUT: Graphics object to draw in
        '       oP1 is top left of XAxisLabel region
        '       oP2 is the bottom right of XAxisLabel region
        'OUTPUT: Nothing
        Dim nStep As Integer
        Dim nX, nWidth, nHalf As Integer
        Dim fX, fValStep As Single
        Dim sOut As String
        Dim oTextBrush As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        Dim oFont As New System.Drawing.Font("Arial", 8)
        Dim oP As Point

        nStep = 0
        fX = 0

        oP = oP1
        fValStep = fValue1 - fValue0
        nWidth = oP2.X - oP1.X
        ' nHalf is half a slot width; subtracting it from each slot's right edge gives the slot
        ' centre. With a 500-pixel width and 10 slots it is 25.
        nHalf = nWidth / (nLabels - 1) / 2
        For nX = 1 To nLabels - 1
            ' Example: slot 1 gives 50 - 25 = 25, so the label starts at 42 + 25 = 67.
            nStep = CInt(nX * nWidth / (nLabels - 1)) - nHalf
            oP.X = oP1.X + nStep
            fX = fValue0 + fValStep * nX / (nLabels - 1)
            ' With bin mode on, slots 1, 2 and 3 read -1, 0 and 1, and -1 is shown as "DC".
            If mbBin Then fX = fX - 2
            sOut = IIf(fX = -1, "DC", fX.ToString)
            ' In bin mode the words replace the values 0 and 1; otherwise they simply replace the
            ' text of slots 1 and 2. Type 2 does the same with three words.
            If mnType = 1 Then
                '-- Boolean --
                If IIf(mbBin, sOut = "0", nX = 1) Then sOut = "False"
                If IIf(mbBin, sOut = "1", nX = 2) Then sOut = "True"
                oGraphics.DrawString(sOut, oFont, oTextBrush, CInt(oP.X - nHalf / 10), oP.Y)
            ElseIf mnType = 2 Then
                If IIf(mbBin, sOut = "0", nX = 1) Then sOut = "No Signal"
                If IIf(mbBin, sOut = "1", nX = 2) Then sOut = "Long"
                If IIf(mbBin, sOut = "2", nX = 3) Then sOut = "Short"
                oGraphics.DrawString(sOut, oFont, oTextBrush, CInt(oP.X - nHalf / 5), oP.Y)
            Else
                ' Numeric labels appear on every slot while there are fewer than 30 labels. Beyond
                ' that, only every fifth slot is labelled, since IEEERemainder(nX, 5) is zero only
                ' on multiples of 5.
                If nLabels < mnYBottom OrElse CInt(Math.IEEERemainder(nX, mnGridY)) = 0 Then
                    oGraphics.DrawString(sOut, oFont, oTextBrush, oP.X, oP.Y)
                End If
            End If
        Next

        oTextBrush.Dispose()
        oFont.Dispose()

    End Sub

    ''' <summary>
    ''' Draws five horizontal lines from the top edge (oP1 to oP2) down to the bottom, then the left
    ''' and right borders. oP3 is the bottom-left corner. Example: a plot from y 10 to 270 gets
    ''' lines at 10, 75, 140, 205 and 270, matching the Y label spacing.
    ''' </summary>
    Private Sub DrawGrid(ByVal oGraphics As System.Drawing.Graphics, _
                            ByVal oPen As System.Drawing.Pen, _
                            ByVal oP1 As Point, ByVal oP2 As Point, _
                            ByVal oP3 As Point)
        'PURPOSE: Render a linear XY grid in the graph
        'INPUT: Graphics object to draw in
        '       XLine (from top left to bottom left)
        '       YLine (from bottom left to bottom right)
        'OUTPUT: Nothing
        Dim nY, nX, nY1, nX1 As Integer
        Dim nH, nW As Integer
        nY = 0
        nX = 0
        Dim oP As Point = oP1
        Dim oP0 As Point = oP2

        ' oP3 lies directly below oP1, so nW is 0 here and each grid step only moves the line
        ' downward.
        nW = oP3.X - oP1.X
        nH = oP3.Y - oP1.Y

        oGraphics.DrawLine(oPen, oP, oP0)
        For nX = 1 To mnGridY - 1
            nX1 = nX * nW / (mnGridY - 1)
            nY1 = nX * nH / (mnGridY - 1)
            oP.X = oP1.X + nX1
            oP.Y = oP1.Y + nY1
            oP0.X = oP2.X + nX1
            oP0.Y = oP2.Y + nY1
            oGraphics.DrawLine(oPen, oP, oP0)
        Next nX

        ' The left border runs from oP1 to oP3; the same segment shifted by the plot width becomes
        ' the right border.
        oP = oP1
        oP0 = oP3
        nW = oP2.X - oP1.X
        oGraphics.DrawLine(oPen, oP, oP0)
        oP.X = oP.X + nW
        oP0.X = oP0.X + nW
        oGraphics.DrawLine(oPen, oP, oP0)

    End Sub


    ''' <summary>
    ''' When True, the next paint shows only the white background. Setting it does not trigger a
    ''' repaint.
    ''' </summary>
    Public Property Clear() As Boolean
        Get
            Dim sStack As String = String.Empty

            Try

                Return mbClear

            Catch exc As Exception When modOTError.FilterNativeException( _
                    System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

                modOTError.LogError( _
                            exc, _
                            Err.Number, _
                            Err.Description, _
                            exc.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                            "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sStack, _
                            False)

            End Try

        End Get
        Set(ByVal Value As Boolean)

            mbClear = Value

        End Set
    End Property
    ''' <summary>
    ''' When True, Paint shows LabelMessage instead of the chart. Setting it does not trigger a
    ''' repaint.
    ''' </summary>
    Public Property CenterLabel() As Boolean
        Get
            Dim sStack As String = String.Empty

            Try

                Return mbCenterLabel

            Catch exc As Exception When modOTError.FilterNativeException( _
                    System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

                modOTError.LogError( _
                            exc, _
                            Err.Number, _
                            Err.Description, _
                            exc.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                            "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sStack, _
                            False)

            End Try

        End Get
        Set(ByVal Value As Boolean)

            mbCenterLabel = Value

        End Set
    End Property
    ''' <summary>
    ''' Text shown by Paint while CenterLabel is True.
    ''' </summary>
    Public Property LabelMessage() As String
        Get
            Dim sStack As String = String.Empty

            Try

                Return msLabelMessage

            Catch exc As Exception When modOTError.FilterNativeException( _
                    System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

                modOTError.LogError( _
                            exc, _
                            Err.Number, _
                            Err.Description, _
                            exc.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                            "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sStack, _
                            False)

            End Try

        End Get
        Set(ByVal Value As String)

            msLabelMessage = Value
        End Set
    End Property
End Class
