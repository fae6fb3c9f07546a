' Implements the chart's drawing interface by taking calls in user coordinates, converting them to
' the screen scale of the active chart area, trimming or rejecting what falls outside it, and
' passing the result to the picture object held in moPicture. The shared state is the active scale
' (mlDrawScale, or mlGraphScale when mlDrawScale is the ZMin area), the per-area scales in
' matScales, the visible date range mlTBOLeftDate to mlTBORightDate, and the current line width
' and style. Every drawing entry point returns silently when moPicture is Nothing. Thick lines,
' arcs and sine waves are drawn as several one-pixel passes shifted around the original position.
' Each call that changes moPicture.LineStyle sets it from mnLineStyle first, and the polyline
' paths set it back to 0 when they finish.
Imports ZenveLor.modOTFunctions
Imports ZenveLor.modOTError
Imports VelnoMex.modUtility
Imports stdole
Imports ZenveLor.modOT

Partial Public Class CChart
#Region "Implement IOTPicture Interface"
    ''' <summary>
    ''' Draw a polyline with different colors for different segments
    ''' </summary>
    ''' <param name="afX">Array of horizontal position of the points.
    ''' Values are in User Coordinate.</param>
    ''' <param name="afY">Array of vertical position of the points.
    ''' Values are in User Coordinate.</param>
    ''' <param name="lNumPoints">number of points to draw.</param>
    ''' <param name="alColors">Array of colors.  Must be the same length as afX
    ''' and afY.   Each element specifies a color to the element with same index.
    ''' The elements at index i will apply to the segment connecting points
    ''' i to i+1.
    ''' </param>
    ''' <remarks></remarks>
    ''' 
    Private Sub ZenveLor_IOTPicture_PolyLineWithColors(ByRef afX() As Single, ByRef afY() As Single, ByVal lNumPoints As Integer, ByRef alColors() As Integer) Implements ZenveLor.IOTPicture.PolyLineWithColors
        ' Nothing is drawn and nothing fails while no picture object is attached.
        If moPicture Is Nothing Then Exit Sub

        ' nTestLabel records how far the method got, so the catch block can log the step that
        ' failed.
        Dim nTestLabel As Integer
        Dim fX() As Single
        Dim fY() As Single
        Dim nC() As Integer
        Dim bFlip As Boolean
        Dim i As Integer
        Dim nOffset As Integer
        Dim nIdxStart As Integer
        Dim nIdxEnd As Integer
        Dim nCrtIdx As Integer
        Dim nWorkIdx As Integer
        Dim fDrawBottom As Single
        Dim fDrawTop As Single

        Try
            nTestLabel = 14
            ' A segment needs at least two points, so fewer points draw nothing.
            If lNumPoints < 2 Then Exit Sub

            ' Start and end of the visible run stay at -1 until the scan below finds them; either
            ' one still at -1 means nothing is visible.
            nIdxStart = -1
            nIdxEnd = -1

            ' nIdxStart becomes the first point whose X is at or past the left date and whose Y
            ' lies strictly between FLT_FLOOR and FLT_CEIL; nIdxEnd becomes the last point from
            ' there on whose X is at or before the right date. For example, X values 5, 10, 15, 20
            ' with left date 8 and right date 16 give start 1 and end 2.
            For nCrtIdx = 0 To lNumPoints - 1
                If nIdxStart = -1 And afX(nCrtIdx) >= mlTBOLeftDate And _
                    afY(nCrtIdx) > FLT_FLOOR And _
                    afY(nCrtIdx) < FLT_CEIL Then nIdxStart = nCrtIdx
                If nIdxStart > -1 And afX(nCrtIdx) <= mlTBORightDate Then nIdxEnd = nCrtIdx
            Next nCrtIdx

            If nIdxStart = -1 Or nIdxEnd = -1 Then Exit Sub
            ' A visible run of one point can't make a segment, so it is dropped as well.
            If (nIdxEnd - nIdxStart + 1) < 2 Then Exit Sub

            nTestLabel = 1
            'temp change
            fDrawTop = matScales(mlDrawScale).tUserScale.fOriginY + matScales(mlDrawScale).tUserScale.fHeight
            nTestLabel = 11
            fDrawBottom = matScales(mlDrawScale).tUserScale.fOriginY

            nTestLabel = 12
            ' The work arrays are sized for every input point, but only the first i entries are
            ' filled and i is the count passed to the picture.
            ReDim fX(lNumPoints - 1)

            nTestLabel = 13
            ReDim fY(lNumPoints - 1)
            ReDim nC(lNumPoints - 1)

            nTestLabel = 2

            ' Only the visible run is converted, with i counting the packed output points from 0.
            For nCrtIdx = nIdxStart To nIdxEnd
                If afY(nCrtIdx) > fDrawTop Then
                    ConvertCoordinates(mlDrawScale, True, afX(nCrtIdx), fDrawTop, fX(i), fY(i))
                ElseIf afY(nCrtIdx) < fDrawBottom Then
                    ConvertCoordinates(mlDrawScale, True, afX(nCrtIdx), fDrawBottom, fX(i), fY(i))
                Else
                    ConvertCoordinates(mlDrawScale, True, afX(nCrtIdx), afY(nCrtIdx), fX(i), fY(i))
                End If
                ' With a thick line each Y is rounded to a whole pixel, so the whole-number
                ' offsets added in the width loop keep the extra passes on matching rows.
                If mnLineWidth > 1 Then
                    'snap to cell top
                    fY(i) = System.Math.Round(fY(i))
                End If
                ' The color for the segment starting at this point moves along with the point so
                ' colors stay aligned after the run is packed from index 0.
                nC(i) = alColors(nCrtIdx)
                i += 1
            Next nCrtIdx

            nTestLabel = 3

            moPicture.LineStyle = mnLineStyle
            nTestLabel = 4
            ' The first pass draws the line at its converted position.
            Call moPicture.PolyLineWithColors(fX, fY, i, nC)

            nTestLabel = 5
            ' Each extra pass for line width moves every point by nOffset, its direction chosen by
            ' bFlip, which is true for even offsets. fY is not reset between passes, so each shift
            ' adds onto the one before it.
            For nOffset = 1 To (mnLineWidth - 1)
                bFlip = ((nOffset Mod 2) = 0)
                For nWorkIdx = 0 To (i - 1)
                    fY(nWorkIdx) = fY(nWorkIdx) + TIIf(bFlip, nOffset, -nOffset)
                Next nWorkIdx
                Call moPicture.PolyLineWithColors(fX, fY, i, nC)
            Next nOffset

            nTestLabel = 6
            ' LineStyle goes back to 0 so later drawing calls don't inherit this line's style.
            moPicture.LineStyle = 0

            nTestLabel = 7

        Catch ex As Exception
            ' Logs the last reached step, the scan results and the active scale's Y range, then
            ' rethrows so the caller still sees the failure.
            Log("PolyLineWithColors: Label: " & nTestLabel)
            Log("PolyLineWithColors: " & lNumPoints & "; " & nIdxStart & "; " & nIdxEnd & "; " & i & "; " & _
                fDrawBottom & "; " & fDrawTop & "; " & mlDrawScale)

            Log("PolyLineWithColors: " & matScales(mlDrawScale).tUserScale.fOriginY & "; " & matScales(mlDrawScale).tUserScale.fHeight)
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Draw a polyline with constant color
    ''' </summary>
    ''' <param name="afX">Array of horizontal position of the points.  
    ''' Values are in User Coordinate.</param>
    ''' <param name="afY">Array of vertical position of the points.  
    ''' Values are in User Coordinate.</param>
    ''' <param name="nNumPoints">Number of points to draw</param>
    ''' <param name="nColor">Color to draw the polyline.  The AlphaChannel
    ''' may contain opacity information.  For example, the line is translucent
    ''' if the AlphaChannel contains the value 128, 50% transparent).</param>
    ''' <remarks></remarks>
    Private Sub ZenveLor_IOTPicture_PolyLineIntoMargin(ByRef afX() As Single, ByRef afY() As Single, ByVal nNumPoints As Integer, ByVal nColor As Integer) Implements ZenveLor.IOTPicture.PolyLineIntoMargin
        ' Lets the line run past the right date up to the margin limit computed in PolyLine.
        If moPicture Is Nothing Then Exit Sub
        PolyLine(True, afX, afY, nNumPoints, nColor)
    End Sub
    Private Sub ZenveLor_IOTPicture_PolyLine(ByRef afX() As Single, ByRef afY() As Single, ByVal nNumPoints As Integer, ByVal nColor As Integer) Implements ZenveLor.IOTPicture.PolyLine
        ' Keeps the line within the visible date range.
        If moPicture Is Nothing Then Exit Sub
        PolyLine(False, afX, afY, nNumPoints, nColor)
    End Sub
    ''' <summary>
    ''' Shared body of both polyline entry points: bAllowMargin selects which right-hand X limit
    ''' ends the visible run. The color has mlEXITCOLOR ORed in on every pass.
    ''' </summary>
    Private Sub PolyLine(ByVal bAllowMargin As Boolean, ByRef afX() As Single, ByRef afY() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer)
        Dim fX() As Single
        Dim fY() As Single
        Dim bFlip As Boolean
        Dim i As Integer
        Dim nOffset As Integer
        ' The margin limit starts at the right date; a negative mfAdjustDateOffsetLabmode is
        ' subtracted and so extends it, and the pixel-derived offset is taken off. For example,
        ' right date 100, adjustment -5 and pixel offset 3 give 100 + 5 - 3 = 102.
        Dim lMetaXLimit As Integer = mlTBORightDate - CInt(TIIf((mfAdjustDateOffsetLabmode < 0), _
                        mfAdjustDateOffsetLabmode, 0)) - DateOffsetPixelToTBO()
        Dim nIdxStart As Integer
        Dim nIdxEnd As Integer
        Dim nCrtIdx As Integer
        Dim fDrawBottom As Single
        Dim fDrawTop As Single
        If moPicture Is Nothing Then Exit Sub
        Try
            If lNumPoints < 2 Then Exit Sub

            nIdxStart = -1
            nIdxEnd = -1

            ' Same scan as the colored polyline: the first point inside the left date with a Y
            ' strictly between the sentinels starts the run, and the last later point within the
            ' chosen right limit ends it.
            For nCrtIdx = 0 To lNumPoints - 1
                If nIdxStart = -1 AndAlso afX(nCrtIdx) >= mlTBOLeftDate AndAlso _
                    afY(nCrtIdx) > FLT_FLOOR AndAlso _
                    afY(nCrtIdx) < FLT_CEIL Then nIdxStart = nCrtIdx

                If bAllowMargin Then
                    If nIdxStart > -1 AndAlso afX(nCrtIdx) <= lMetaXLimit Then nIdxEnd = nCrtIdx
                Else
                    If nIdxStart > -1 AndAlso afX(nCrtIdx) <= mlTBORightDate Then nIdxEnd = nCrtIdx
                End If
            Next nCrtIdx

            ' No visible start or end, or a run shorter than two points, draws nothing.
            If nIdxStart = -1 OrElse nIdxEnd = -1 Then Exit Sub
            If (nIdxEnd - nIdxStart + 1) < 2 Then Exit Sub

            'temp change 
            fDrawTop = matScales(mlDrawScale).tUserScale.fOriginY + matScales(mlDrawScale).tUserScale.fHeight
            fDrawBottom = matScales(mlDrawScale).tUserScale.fOriginY

            ReDim fX(lNumPoints - 1)
            ReDim fY(lNumPoints - 1)

            For nCrtIdx = nIdxStart To nIdxEnd
                If afY(nCrtIdx) > fDrawTop Then
                    ConvertCoordinates(mlDrawScale, True, afX(nCrtIdx), fDrawTop, fX(i), fY(i))
                ElseIf afY(nCrtIdx) < fDrawBottom Then
                    ConvertCoordinates(mlDrawScale, True, afX(nCrtIdx), fDrawBottom, fX(i), fY(i))
                Else
                    ConvertCoordinates(mlDrawScale, True, afX(nCrtIdx), afY(nCrtIdx), fX(i), fY(i))
                End If
                i = i + 1
            Next nCrtIdx

            moPicture.LineStyle = mnLineStyle

            ' The first pass draws at the converted position; the loop below adds one shifted copy
            ' for each extra unit of mnLineWidth.
            moPicture.PolyLine(fX, fY, i, lColor Or mlEXITCOLOR)

            For nOffset = 1 To (mnLineWidth - 1)
                bFlip = ((nOffset Mod 2) = 0)
                For nCrtIdx = 0 To i - 1
                    ' Offsets accumulate because fY is not reset between passes, and bFlip, true
                    ' for even offsets, decides each shift's direction.
                    fY(nCrtIdx) = fY(nCrtIdx) + TIIf(bFlip, nOffset, -nOffset)
                Next nCrtIdx
                moPicture.PolyLine(fX, fY, i, lColor Or mlEXITCOLOR)
            Next nOffset

            ' Resets the picture's line style so it does not carry over to other calls.
            moPicture.LineStyle = 0

        Catch ex As Exception
            ' Logs the counts, scan indexes and the active scale's Y range, then rethrows the
            ' exception.
            Log("PolyLine: " & lNumPoints & "; " & nIdxStart & "; " & nIdxEnd & "; " & i & "; " & _
                fDrawBottom & "; " & fDrawTop & "; " & mlDrawScale)
            Log("PolyLine: " & matScales(mlDrawScale).tUserScale.fOriginY & "; " & matScales(mlDrawScale).tUserScale.fHeight)

            Throw ex

        End Try
    End Sub
    ''' <summary>
    ''' Draws text at a user point, aligned by flag bits in nFormat; text that would cross the
    ''' active area's screen rectangle is cut down to the part inside before it reaches the picture
    ''' object.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_Text(ByVal sText As String, ByVal fX As Single, _
        ByVal fY As Single, ByVal fTextWidth As Single, ByVal fTextHeight As Single, _
        ByVal vColor As Object, ByVal vFont As Object, ByVal nFormat As ZenveLor.enuTextFormat) Implements ZenveLor.IOTPicture.Text

        If moPicture Is Nothing Then Exit Sub
        ' Empty text is skipped.
        If Len(sText) = 0 Then Exit Sub

        Dim bOut As Boolean
        Dim bOutL As Boolean
        Dim bOutR As Boolean
        Dim bOutT As Boolean
        Dim bOutB As Boolean

        Dim fUX As Single
        Dim fUY As Single
        Dim fLeft As Single
        Dim fRight As Single
        Dim fTop As Single
        Dim fBottom As Single

        Dim fRL As Single
        Dim fRR As Single
        Dim fRT As Single
        Dim fRB As Single

        Dim fXA As Single
        Dim fYA As Single

        Dim avTemp As ZenveLor.tScale

        ' A Color value is turned into an integer with ReverseColor, any other color has
        ' mlEXITCOLOR ORed in, and with no color the background decides. The background counts as
        ' dark when ORing the mask leaves it unchanged, which means that, after mlEXITCOLOR is
        ' subtracted, none of the high four bits of any of the three low bytes are set. A value
        ' such as &H00080808 passes and gets the light color &HFFF0F0F0. A lighter background
        ' leaves vColor as Nothing.
        Const nWhiteLimit As Integer = &HFF0F0F0F 'dark limit with the alpha channel set

        'Constant indicating unused color argument
        If Not vColor Is Nothing Then
            'The colors are inverted in Intellie for plotting. Invert back for drawing.
            If TypeOf vColor Is System.Drawing.Color Then
                vColor = VelnoMex.CUtility.ReverseColor(CType(vColor, System.Drawing.Color).ToArgb)
            Else
                'Mask the alphachannel
                vColor = CInt(vColor) Or mlEXITCOLOR
            End If
        Else
            If ((mlColorBackground - mlEXITCOLOR) Or nWhiteLimit) = nWhiteLimit Then ' background is dark
                vColor = &HFFF0F0F0
            End If
        End If

        Dim nA As enuChartArea
        Dim oFont As stdole.Font
        If vFont Is Nothing Then
            ' With no font given, the chart's own font moFont is used.
            oFont = moFont
        Else
            oFont = vFont
        End If

        ' A zero or too-small box is widened to the measured text size; the measurement uses the
        ' picture's own text sizing, not oFont.
        If fTextWidth = 0 Or fTextWidth < moPicture.TextWidth(sText) Then
            fTextWidth = moPicture.TextWidth(sText)
        End If

        If fTextHeight = 0 Or fTextHeight < moPicture.TextHeight(sText) Then
            fTextHeight = moPicture.TextHeight(sText)
        End If

        ' For the ZMin area the coordinates are taken as already on screen and clipping uses the
        ' graph scale; for any other area the point is converted with the active scale first.
        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            nA = mlDrawScale
            ConvertCoordinates(mlDrawScale, True, fX, fY, fUX, fUY)
        Else
            nA = mlGraphScale
            fUX = fX
            fUY = fY
        End If

        'Horizontal alignement
        If (nFormat And 2) = 2 Then
            fUX = fUX - fTextWidth
        ElseIf (nFormat And 1) = 1 Then
            fUX = fUX - fTextWidth / 2
        End If

        'Vertical alignement
        If (nFormat And 8) = 8 Then
            fUY = fUY - fTextHeight
        ElseIf (nFormat And 4) = 4 Then
            fUY = fUY - fTextHeight / 2
        End If

        'Get the drawing area, the screen area of the current active scale, and then detect whether text
        'has to be clipped BEFORE sending to the COM object.

        avTemp = matScales(nA).tDevScale
        MakeScreenScale(avTemp)

        fLeft = fUX
        fTop = fUY
        fRight = fLeft + fTextWidth
        fBottom = fTop + fTextHeight

        fRL = avTemp.fOriginX
        fRT = avTemp.fOriginY
        fRR = fRL + avTemp.fWidth
        fRB = fRT + avTemp.fHeight

        ' bOut is true when the text box crosses any side of the area; the four side flags pick
        ' the clipping case below.
        bOut = (fLeft < fRL) Or (fRight > fRR) Or (fTop < fRT) Or (fBottom > fRB)
        bOutL = (fLeft < fRL)
        bOutR = (fRight > fRR)
        bOutT = (fTop < fRT)
        bOutB = (fBottom > fRB)

        ' By default the clipped box starts at the aligned text position.
        fXA = fUX
        fYA = fTop

        'CASE: Defaults there remains an area within the screen area
        '      to draw the part of the text that can be seen
        If bOutL And Not bOutT And Not bOutR And Not bOutB Then
            fXA = fRL
            fTextWidth = fRight - fXA

        ElseIf Not bOutL And bOutT And Not bOutR And Not bOutB Then
            fYA = fRT
            fTextHeight = fBottom - fYA

        ElseIf Not bOutL And Not bOutT And bOutR And Not bOutB Then
            fTextWidth = fRR - fXA

        ElseIf Not bOutL And Not bOutT And Not bOutR And bOutB Then
            fTextHeight = fRB - fYA

        ElseIf bOutL And bOutT And Not bOutR And Not bOutB Then
            fXA = fRL
            fYA = fRT
            fTextWidth = fRight - fXA
            fTextHeight = fBottom - fYA

        ElseIf bOutL And Not bOutT And Not bOutR And bOutB Then
            fXA = fRL
            fTextWidth = fRight - fXA
            fTextHeight = fRB - fYA

        ElseIf Not bOutL And bOutT And bOutR And Not bOutB Then
            fYA = fRT
            fTextWidth = fRR - fXA
            fTextHeight = fBottom - fYA

        ElseIf Not bOutL And Not bOutT And bOutR And bOutB Then
            fTextWidth = fRR - fXA
            fTextHeight = fRB - fYA

        ElseIf Not bOutL And bOutT And bOutR And bOutB Then
            fXA = fUX
            fYA = fRT
            fTextWidth = fRR - fXA
            fTextHeight = fRB - fYA

        ElseIf bOutL And Not bOutT And bOutR And bOutB Then
            fXA = fRL
            fTextWidth = fRR - fXA
            fTextHeight = fRB - fYA

        ElseIf bOutL And bOutT And Not bOutR And bOutB Then
            fXA = fRL
            fYA = fRT
            fTextWidth = fRight - fXA
            fTextHeight = fRB - fYA

        ElseIf bOutL And bOutT And bOutR And Not bOutB Then
            fXA = fRL
            fYA = fRT
            fTextWidth = fRR - fXA
            fTextHeight = fBottom - fYA

        ElseIf Not bOutL And bOutT And Not bOutR And bOutB Then
            fXA = fUX
            fYA = fRT
            fTextWidth = fRight - fXA
            fTextHeight = fRB - fYA

        ElseIf bOutL AndAlso Not bOutT AndAlso bOutR AndAlso Not bOutB Then
            fXA = fRL
            fYA = fTop
            fTextWidth = fRR - fXA
            fTextHeight = fBottom - fYA

        End If

        'Draw the text in this scale (Area) even though some part of it can not be seen.
        If Not bOut Or (nFormat And TEXTURESIZE) = TEXTURESIZE Then
            moPicture.Text(sText, fUX, fUY, fRight - fLeft, fBottom - fTop, vColor, oFont, nFormat)

            'Now draw the part that can be seen: This might overwrite the last drawing, but it
            'seems to be not so important as fairly rare event, and drawing anyway in current scale
            'will cause a drawing beyond area limits and clipping after zoom at higher scale (like vliner)
        ElseIf fTextWidth >= 0 AndAlso fTextHeight >= 0 Then
            moPicture.Text(sText, fXA, fYA, fTextWidth, fTextHeight, vColor, oFont, nFormat)
        End If
    End Sub
    Private Sub ZenveLor_IOTPicture_Triangle(ByVal fX1 As Single, ByVal fY1 As Single, _
        ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, _
        ByVal fY3 As Single, ByVal lLineColor As Integer, _
        ByVal lFillColor As Integer) Implements ZenveLor.IOTPicture.Triangle

        ' Forwards straight to the picture object with no conversion or clipping.
        If moPicture Is Nothing Then Exit Sub
        Call moPicture.Triangle(fX1, fY1, fX2, fY2, fX3, fY3, lLineColor, lFillColor)
    End Sub
    ''' <summary>
    ''' Draws a polygon only if every vertex lies inside the active area's screen rectangle; the
    ''' coordinates are not converted, so they are compared as screen values.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_Polygon(ByRef afCoorX() As Single, ByRef afCoorY() As Single, _
        ByVal lNumPoints As Integer, _
        ByVal lLineColor As Integer, _
        ByVal lFillColor As Integer) _
        Implements ZenveLor.IOTPicture.Polygon

        If moPicture Is Nothing Then Exit Sub

        Dim i As Integer
        Dim Scl As ZenveLor.tScale
        Dim nA As Integer

        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            nA = mlDrawScale
        Else
            nA = mlGraphScale
        End If

        Scl = matScales(nA).tDevScale
        MakeScreenScale(Scl)

        ' Any vertex outside the area, or within 7 units of its right or bottom edge, cancels the
        ' whole polygon rather than clipping it. With zero points the loop does nothing and the
        ' call goes through.
        For i = 0 To lNumPoints - 1
            If afCoorX(i) < Scl.fOriginX Then Exit Sub
            If afCoorX(i) + 7 > Scl.fOriginX + Scl.fWidth Then Exit Sub
            If afCoorY(i) < Scl.fOriginY Then Exit Sub
            If afCoorY(i) + 7 > Scl.fOriginY + Scl.fHeight Then Exit Sub
        Next i

        Call moPicture.Polygon(afCoorX, afCoorY, lNumPoints, lLineColor, lFillColor)

    End Sub
    Private Sub ZenveLor_IOTPicture_ClipText(ByVal fX As Single, ByVal fY As Single, _
        ByVal lOptions As Integer, ByVal fLeft As Single, ByVal fRight As Single, _
        ByVal fTop As Single, ByVal fBottom As Single, _
        ByVal sText As String, ByVal lColor As Integer, _
        ByRef oFont As Object) _
        Implements ZenveLor.IOTPicture.ClipText
        ' Forwards the clip rectangle and text as given.
        If moPicture Is Nothing Then Exit Sub
        Call moPicture.ClipText(fX, fY, lOptions, fLeft, fRight, fTop, fBottom, sText, lColor, oFont)
    End Sub
    ''' <summary>
    ''' Draws a signal mark at a user point; the mark is skipped entirely when it does not fit in
    ''' the area.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_DrawSignal(ByVal nSignal As ZenveLor.enuSignals, _
        ByVal fX As Single, ByVal fY As Single) Implements ZenveLor.IOTPicture.DrawSignal


        Dim fUX As Single
        Dim fUY As Single

        If moPicture Is Nothing Then Exit Sub

        Dim Scl As ZenveLor.tScale
        Dim nA As Integer

        ' The ZMin area uses the point as given and clips against the graph scale; any other area
        ' converts it with the active scale first.
        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            nA = mlDrawScale
            ConvertCoordinates(mlDrawScale, True, fX, fY, fUX, fUY)
        Else
            nA = mlGraphScale
            fUX = fX
            fUY = fY
        End If

        Scl = matScales(nA).tDevScale
        MakeScreenScale(Scl)

        With Scl
            ' The converted point needs 7 units of room to the right and below inside the area,
            ' and its unconverted X must lie within the visible date range.
            If fUX < .fOriginX OrElse fUX + 7 > .fOriginX + .fWidth OrElse _
            fUY < .fOriginY OrElse fUY + 7 > .fOriginY + .fHeight OrElse _
            fX < mlTBOLeftDate OrElse fX > mlTBORightDate Then
                Exit Sub
            End If
        End With

        Call moPicture.DrawSignal(nSignal, fUX, fUY)

    End Sub
    ''' <summary>
    ''' Draws a vertical marker as two segments on the price area only, whatever area is active;
    ''' mnLineWidth chooses between the width-aware and the single clipped line routine.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_VerticalMarker(ByVal nFlags As Short, _
        ByVal fX1 As Single, ByVal fY1 As Single, _
        ByVal fX2 As Single, ByVal fY2 As Single, _
        ByVal lColor As Integer) Implements ZenveLor.IOTPicture.VerticalMarker

        Dim fTop As Single
        Dim fBottom As Single

        If moPicture Is Nothing Then Exit Sub

        'Temporary change.  Future indicators will require more sophisticated options
        'See YLine for the new processing.  This draws it on the price scale only 
        fTop = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY
        fBottom = matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight + mfOnePixelSizeY

        Dim nArea As enuChartArea = mlDrawScale
        Dim pt1 As tPoint
        Dim pt2 As tPoint
        ' Both ends are converted with the active area's scale at the same X, fX1, so the two
        ' segments share a column.
        ConvertCoordinates(nArea, True, fX1, fY1, pt1.fX, pt1.fY)
        ConvertCoordinates(nArea, True, fX1, fY2, pt2.fX, pt2.fY)

        'Draw only if something to draw
        If WithinArea(enuChartArea.enuChartAreaPrice, pt1.fX, fTop, False) And _
            WithinArea(enuChartArea.enuChartAreaPrice, pt2.fX, fBottom, False) Then

            ' Each converted Y is clamped into the price area's range before the segments are
            ' built.
            If pt1.fY < fBottom Then pt1.fY = fBottom
            If pt1.fY > fTop Then pt1.fY = fTop
            If pt2.fY < fBottom Then pt2.fY = fBottom
            If pt2.fY > fTop Then pt2.fY = fTop

            ' One segment runs from fBottom to one pixel short of the first end and the other from
            ' fTop to one pixel past the second end.
            If mnLineWidth > 1 Then
                DrawLineWidth(pt1.fX, fBottom, pt1.fX, pt1.fY - mfOnePixelSizeY, lColor, nArea, mnLineStyle, 0)
                DrawLineWidth(pt2.fX, fTop, pt2.fX, pt2.fY + mfOnePixelSizeY, lColor, nArea, mnLineStyle, 0)
            Else
                DrawClipLine(pt1.fX, fBottom, pt1.fX, pt1.fY - mfOnePixelSizeY, lColor, nArea, mnLineStyle)
                DrawClipLine(pt2.fX, fTop, pt2.fX, pt2.fY + mfOnePixelSizeY, lColor, nArea, mnLineStyle)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Converts the bounding box to screen units and draws only if ClipEllipseVT accepts it for the
    ''' active area.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_Ellipse(ByVal fLeft As Single, ByVal fTop As Single, _
        ByVal fRight As Single, ByVal fBottom As Single, ByVal lColor As Integer, _
        ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, _
        ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements ZenveLor.IOTPicture.Ellipse

        If moPicture Is Nothing Then Exit Sub

        'The  part that set up LineStyle should happens only once per call to Chart object.
        'It overwrites whatever the line style was previously from different call to a chart object.
        'This is the wrong place for the style processing, it belongs
        'in the indicator code where these calls are done, and occurs only ONCE! NOT inside every sub call
        lColor = lColor Or mlEXITCOLOR
        ' Both corners are converted in place, so from here on the four bounds hold screen values.
        ConvertCoordinates(mlDrawScale, True, fLeft, fTop, fLeft, fTop)
        ConvertCoordinates(mlDrawScale, True, fRight, fBottom, fRight, fBottom)

        moPicture.LineStyle = mnLineStyle

        ' A False result from the clip check cancels the ellipse.
        If Not ClipEllipseVT(fLeft, fTop, fRight, fBottom, mlDrawScale) Then Exit Sub

        Call moPicture.Ellipse(fLeft, fTop, fRight, fBottom, _
            lColor, lFillColor, fXOnePixelInUserScale, fYOnePixelInUserScale, nCount)

    End Sub

    ''' <summary>
    ''' Draws a sine wave in screen units, repeated to give it line width.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_SineWave(ByVal fLeft As Single, ByVal fTop As Single, _
        ByVal fRight As Single, ByVal fBottom As Single, ByVal fAmplitude As Single, _
        ByVal fFrequency As Single, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lColor As Integer, _
        ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, _
        ByRef nCount As Integer) Implements ZenveLor.IOTPicture.SineWave


        Dim i As Integer

        If moPicture Is Nothing Then Exit Sub

        'This causes transparency
        lColor = lColor Or mlEXITCOLOR

        ' Both corners of the bounding box are converted in place to screen units.
        ConvertCoordinates(mlDrawScale, True, fLeft, fTop, fLeft, fTop)
        ConvertCoordinates(mlDrawScale, True, fRight, fBottom, fRight, fBottom)

        moPicture.LineStyle = mnLineStyle

        ' Each pass draws the wave once shifted sideways and once shifted vertically, with shifts
        ' centered on zero: width 3 gives Fix(1.5) = 1, so shifts -1, 0 and 1, or six calls in
        ' all. nCount is passed by reference to every call.
        For i = 0 To mnLineWidth - 1
            Call moPicture.SineWave(fLeft + i - Fix(mnLineWidth / 2), fTop, fRight + i - Fix(mnLineWidth / 2), fBottom, _
                fAmplitude, fFrequency, nLineStyle, lColor, _
                fXOnePixelInUserScale, fYOnePixelInUserScale, nCount)

            Call moPicture.SineWave(fLeft, fTop + i - Fix(mnLineWidth / 2), fRight, fBottom + i - Fix(mnLineWidth / 2), _
                fAmplitude, fFrequency, nLineStyle, lColor, _
                fXOnePixelInUserScale, fYOnePixelInUserScale, nCount)
        Next i
    End Sub
    ''' <summary>
    ''' Draws an arc in screen units after matching its angles to the screen's Y direction and
    ''' clipping it against the active area.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_Arc(ByVal fLeft As Single, ByVal fTop As Single, _
        ByVal fRight As Single, ByVal fBottom As Single, _
        ByVal fStartAngle As Single, ByVal fSweepAngle As Single, _
        ByVal lColor As Integer, _
        ByVal fXOnePixelInUserScale As Single, _
        ByVal fYOnePixelInUserScale As Single, _
        ByRef nCount As Integer) _
        Implements ZenveLor.IOTPicture.Arc

        Dim bStartOfArc As Boolean
        Dim bEndOfArc As Boolean
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fY2 As Single
        'Find which arm is longer (user vs screen coordinates) and set a flag.
        Dim nArcDirection As Integer = 2

        If moPicture Is Nothing Then Exit Sub
        lColor = lColor Or mlEXITCOLOR

        ' The corners are converted into separate pixel variables so the user values stay
        ' available for the direction test below.
        ConvertCoordinates(mlDrawScale, True, fLeft, fTop, fX1, fY1)
        ConvertCoordinates(mlDrawScale, True, fRight, fBottom, fX2, fY2)
        'Values in Pixel

        If (fTop > fBottom) <> (fY1 > fY2) Then
            If fStartAngle > 0 Then fStartAngle = 2 * Math.PI - fStartAngle
            fSweepAngle = 2 * Math.PI - fSweepAngle
        End If

        moPicture.LineStyle = mnLineStyle

        ' The end flags tell ClipArc whether the arc starts at 0 and whether sweep minus start
        ' equals a full turn, within 0.001.
        If fStartAngle = 0 Then bStartOfArc = True
        If Math.Abs(fSweepAngle - fStartAngle - 2 * Math.PI) < 0.001 Then bEndOfArc = True

        ' A False result from ClipArc cancels the arc.
        If Not ClipArc(fSweepAngle, fStartAngle, fX1, fY1, fX2, fY2, mlDrawScale, bStartOfArc, bEndOfArc, lColor) Then Exit Sub

        DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fStartAngle, fSweepAngle, lColor, fXOnePixelInUserScale, fYOnePixelInUserScale, nCount)
    End Sub
    ''' <summary>
    ''' Repeats the arc once shifted sideways and once shifted vertically for each unit of
    ''' mnLineWidth, with shifts centered as in the sine wave; width 1 draws the same arc twice.
    ''' </summary>
    Private Sub DrawArcWithLineWidth(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, _
            ByVal fY2 As Single, ByVal fStartAngle As Single, ByVal fSweepAngle As Single, _
            ByVal lColor As Integer, ByVal fXOnePixelInUserScale As Single, _
            ByVal fYOnePixelInUserScale As Single, _
            ByRef nCount As Integer)

        Dim i As Integer

        If moPicture Is Nothing Then Exit Sub

        For i = 0 To mnLineWidth - 1
            moPicture.Arc(fX1 + i - Fix(mnLineWidth / 2), fY1, _
                   fX2 + i - Fix(mnLineWidth / 2), fY2, fStartAngle, fSweepAngle, lColor, _
                   fXOnePixelInUserScale, fYOnePixelInUserScale, nCount)

            moPicture.Arc(fX1, fY1 + i - Fix(mnLineWidth / 2), _
                    fX2, fY2 + i - Fix(mnLineWidth / 2), fStartAngle, fSweepAngle, lColor, _
                    fXOnePixelInUserScale, fYOnePixelInUserScale, nCount)
        Next i
    End Sub

    Private Function ZenveLor_IOTPicture_LoadTexture(ByVal sPath As String, _
        ByVal nBitmapPixelSize As Short, _
        ByVal lTransparentColor As Integer) As Integer Implements ZenveLor.IOTPicture.LoadTexture

        ' Returns 0 when there is no picture object; otherwise returns the picture's texture id.
        If moPicture Is Nothing Then Exit Function

        ZenveLor_IOTPicture_LoadTexture = moPicture.LoadTexture(sPath, nBitmapPixelSize, lTransparentColor)

    End Function
    ''' <summary>
    ''' Draws a rectangle of a texture, trimming both the screen box and the texture coordinates to
    ''' the active area so the visible part keeps its mapping.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_Texture(ByVal lTextureID As Integer, _
        ByVal lColor As Integer, _
        ByVal fTU1 As Single, ByVal fTV1 As Single, _
        ByVal fTU2 As Single, ByVal fTV2 As Single, _
        ByVal fOffsetX As Single, ByVal fOffsetY As Single, _
        ByVal fX As Single, ByVal fY As Single, _
        ByVal fWidth As Single, ByVal fHeight As Single) _
        Implements ZenveLor.IOTPicture.Texture

        Dim bOut As Boolean
        Dim fUX As Single
        Dim fUY As Single
        Dim fUW As Single
        Dim fUH As Single
        Dim Area As enuChartArea
        If moPicture Is Nothing Then Exit Sub

        ' For areas other than ZMin the origin and far corner are converted and the size is their
        ' difference; ZMin takes the values as screen units and clips against the graph scale.
        If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
            Area = mlDrawScale
            ConvertCoordinates(mlDrawScale, True, fX, fY, fUX, fUY)
            ConvertCoordinates(mlDrawScale, True, fX + fWidth, fY + fHeight, fUW, fUH)
            fUW = fUW - fUX
            fUH = fUH - fUY
        Else
            Area = mlGraphScale
            fUX = fX
            fUY = fY
            fUW = fWidth
            fUH = fHeight
        End If


        ' A zero width or height is skipped, which also prevents division by zero in the scaling
        ' below.
        If fUW = 0 Or fUH = 0 Then Exit Sub

        Dim avTemp As ZenveLor.tScale = matScales(Area).tDevScale
        MakeScreenScale(avTemp)
        With avTemp
            ' The texture is dropped when its box ends before the area's left or top edge or
            ' starts at or past its right or bottom edge.
            bOut = (fUX + fUW < .fOriginX) Or (fUY + fUH < .fOriginY) Or _
                    (.fOriginX + .fWidth - fUX <= 0) Or (.fOriginY + .fHeight - fUY <= 0)

            If bOut Then Exit Sub
            ' Trimming the left side moves TU1 by the trimmed share of the width. For example, fUX
            ' 90, origin 100, width 40 and TU from 0 to 1 give TU1 = 10/40 = 0.25, width 30 and
            ' fUX 100.
            If fUX < .fOriginX Then
                fTU1 = fTU1 + (fTU2 - fTU1) * (.fOriginX - fUX) / fUW
                fUW = fUW - (.fOriginX - fUX)
                fUX = .fOriginX
            End If

            ' The top side is trimmed the same way, moving TV1 by the trimmed share of the height.
            If fUY < .fOriginY Then
                fTV1 = fTV1 + (fTV2 - fTV1) * (.fOriginY - fUY) / fUH
                fUH = fUH - (.fOriginY - fUY)
                fUY = .fOriginY
            End If

            ' Trimming the right side sets TU2 to the share of the range that stays visible,
            ' measured from the already adjusted TU1.
            If fUX + fUW > .fOriginX + .fWidth Then
                fTU2 = fTU1 + (fTU2 - fTU1) * (.fOriginX + .fWidth - fUX) / fUW
                fUW = .fOriginX + .fWidth - fUX
            End If

            ' Trimming the bottom side sets TV2 in the same way from the adjusted TV1.
            If fUY + fUH > .fOriginY + .fHeight Then
                fTV2 = fTV1 + (fTV2 - fTV1) * (.fOriginY + .fHeight - fUY) / fUH
                fUH = .fOriginY + .fHeight - fUY
            End If
        End With

        moPicture.Texture(lTextureID, lColor, fTU1, fTV1, fTU2, fTV2, fOffsetX, fOffsetY, fUX, fUY, fUW, fUH)
    End Sub
    Private Function ZenveLor_IOTPicture_TextHeight(ByVal sText As String) As Single Implements ZenveLor.IOTPicture.TextHeight

        ' Returns 0 when there is no picture object.
        If moPicture Is Nothing Then Exit Function

        ZenveLor_IOTPicture_TextHeight = moPicture.TextHeight(sText)

    End Function
    Private Function ZenveLor_IOTPicture_TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single Implements ZenveLor.IOTPicture.TextHeightEx

        ' Returns 0 when there is no picture object; the measurement uses the given font.
        If moPicture Is Nothing Then Exit Function

        ZenveLor_IOTPicture_TextHeightEx = moPicture.TextHeightEx(sText, oFont)

    End Function
    Private Function ZenveLor_IOTPicture_TextWidth(ByVal sText As String) As Single Implements ZenveLor.IOTPicture.TextWidth

        ' Returns 0 when there is no picture object.
        If moPicture Is Nothing Then Exit Function

        ZenveLor_IOTPicture_TextWidth = moPicture.TextWidth(sText)

    End Function
    Private Function ZenveLor_IOTPicture_TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single Implements ZenveLor.IOTPicture.TextWidthEx

        ' Returns 0 when there is no picture object; the measurement uses the given font.
        If moPicture Is Nothing Then Exit Function

        ZenveLor_IOTPicture_TextWidthEx = moPicture.TextWidthEx(sText, oFont)

    End Function
    ''' <summary>
    ''' Returns the stored graph font; it works with or without a picture object.
    ''' </summary>
    Private Function ZenveLor_IOTPicture_GetGraphFont() As Object Implements ZenveLor.IOTPicture.GetGraphFont
        ZenveLor_IOTPicture_GetGraphFont = moGraphFont
    End Function

    ''' <summary>
    ''' Only stores the font; nothing is redrawn here.
    ''' </summary>
    Private Sub ZenveLor_IOTPicture_SetGraphFont(ByVal oFont As Object) Implements ZenveLor.IOTPicture.SetGraphFont
        moGraphFont = oFont
    End Sub

    ''' <summary>
    ''' Converts one device X to user X; the ZMin area uses the picture's own screen scaling and
    ''' every other area uses its chart scale. The Y input is fixed at 0 and its result is ignored.
    ''' </summary>
    Private Function ZenveLor_IOTPicture_XDevToUser(ByVal fDevX As Single, _
        ByVal lScale As Integer) As Single Implements ZenveLor.IOTPicture.XDevToUser

        Dim fDX As Single
        Dim fDY As Single
        Dim fUX As Single

        If moPicture Is Nothing Then Exit Function

        ' The FLT_CEIL and FLT_FLOOR sentinels, like a missing picture, return the default 0.
        If fDevX = FLT_CEIL OrElse fDevX = FLT_FLOOR Then Exit Function
        If lScale = enuChartArea.enuChartAreaZMin Then
            moPicture.ScaleScreenCoordinates(False, fDevX, 0, fDX, fDY)
        Else
            ConvertCoordinates(lScale, False, fDevX, 0, fDX, fDY)
        End If

        fUX = fDX

        ZenveLor_IOTPicture_XDevToUser = fUX

    End Function
    ''' <summary>
    ''' Converts one user X to device X in the same way, with the sentinels and a missing picture
    ''' returning 0.
    ''' </summary>
    Private Function ZenveLor_IOTPicture_XUserToDev(ByVal fUserX As Single, _
        ByVal lScale As Integer) As Single Implements ZenveLor.IOTPicture.XUserToDev

        Dim fDX As Single
        Dim fDY As Single
        Dim fWX As Single

        If moPicture Is Nothing Then Exit Function

        If fUserX = FLT_CEIL OrElse fUserX = FLT_FLOOR Then Exit Function
        If lScale = enuChartArea.enuChartAreaZMin Then
            moPicture.ScaleScreenCoordinates(True, fUserX, 0, fDX, fDY)
        Else
            ConvertCoordinates(lScale, True, fUserX, 0, fDX, fDY)
        End If

        fWX = fDX

        ZenveLor_IOTPicture_XUserToDev = fWX

    End Function
    ''' <summary>
    ''' Converts one device Y to user Y, with X fixed at 0; the sentinels and a missing picture
    ''' return 0.
    ''' </summary>
    Private Function ZenveLor_IOTPicture_YDevToUser(ByVal fDevY As Single, _
        ByVal lScale As Integer) As Single Implements ZenveLor.IOTPicture.YDevToUser

        Dim fDX As Single
        Dim fDY As Single
        Dim fUY As Single

        If moPicture Is Nothing Then Exit Function

        If fDevY = FLT_CEIL OrElse fDevY = FLT_FLOOR Then Exit Function
        If lScale = enuChartArea.enuChartAreaZMin Then
            moPicture.ScaleScreenCoordinates(False, 0, fDevY, fDX, fDY)
        Else
            ConvertCoordinates(lScale, False, 0, fDevY, fDX, fDY)
        End If

        fUY = fDY

        ZenveLor_IOTPicture_YDevToUser = fUY

    End Function
#End Region

End Class
