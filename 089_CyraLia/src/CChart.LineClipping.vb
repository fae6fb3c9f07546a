' Clipped drawing helpers for the chart: DrawBox and DrawLineWidth build thick rectangles and
' segments from several one-pixel DrawClipLine strokes, and ClipEllipseVT and ClipArc test an
' ellipse's bounding box against the device rectangle of a chart area. The area rectangles come
' from the class state matScales, passed through MakeScreenScale. The thickness of DrawLineWidth
' comes from the field mnLineWidth. ClipArc finds where the ellipse crosses the rectangle's sides
' through IntersectEllipse and rewrites the caller's start and sweep angles in place. For some
' crossing patterns it also draws one extra piece itself through DrawArcWithLineWidth.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports System.Math

Partial Public Class CChart
    Implements ZenveLor.IGalmeLia, ZenveLor.IOTGraph, ZenveLor.IOTDataNotify, ZenveLor.IOTAnalyzeNotify, ZenveLor.IOTPicture, ZenveLor.IOTGraphManager, ZenveLor.IOTGraphNotify, System.IDisposable

    ''' <summary>
    ''' Draws the outline of the rectangle spanned by two corners as four DrawClipLine segments in
    ''' lArea. An nLineWidth above 1 thickens each edge with repeated one-pixel passes. A width of
    ''' 1, 0 or below takes the single-pass branch. The Boolean returned by DrawClipLine is ignored,
    ''' so no stroke count comes back from this method.
    ''' </summary>
    Private Sub DrawBox(ByVal bAllowMargin As Boolean, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer, ByVal lArea As enuChartArea, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Integer)
        Dim fTemp As Single
        Dim nIndex As Integer
        Dim nHalfWidth As Integer
        Dim nHalfWidthRight As Integer

        If (nLineWidth > 1) Then
            ' The corners are sorted only on the thick path, so that fX1 and fY1 are the minimums.
            ' Subtracting an offset from them, or adding one to fX2 and fY2, then always moves an
            ' edge away from the box's interior. The thin path below uses the corners in the order
            ' they were given.
            If fX1 > fX2 Then
                fTemp = fX2
                fX2 = fX1
                fX1 = fTemp
            End If
            If (fY1 > fY2) Then
                fTemp = fY2
                fY2 = fY1
                fY1 = fTemp
            End If

            ' Each pass draws all four edges at one offset, and the offsets alternate around zero.
            ' Width 3 gives 0, +1, -1. Width 4 gives 0, +1, -1, +2, so an even width puts its
            ' extra stroke outside the box.
            For nIndex = 1 To nLineWidth
                If nIndex Mod 2 = 0 Then
                    nHalfWidth = nIndex \ 2
                    ' nHalfWidthRight is the same on both branches and for every pass: width \ 2,
                    ' for example 1 for width 3. It lengthens each stroke at both ends so that the
                    ' horizontal and vertical strokes reach across each other at the corners.
                    nHalfWidthRight = nLineWidth \ 2
                Else
                    nHalfWidth = -(nIndex \ 2)
                    nHalfWidthRight = nLineWidth \ 2
                End If

                ' Edge at the smaller y, moved outward by nHalfWidth and lengthened by
                ' nHalfWidthRight at both ends.
                DrawClipLine(bAllowMargin, fX1 - nHalfWidthRight, fY1 - nHalfWidth, fX2 + nHalfWidthRight, fY1 - nHalfWidth, lColor, lArea, nLineStyle)

                ' Edge at the larger y. Its right end gets one pixel more than the edge at the
                ' smaller y.
                DrawClipLine(bAllowMargin, fX1 - nHalfWidthRight, fY2 + nHalfWidth, fX2 + nHalfWidthRight + 1, fY2 + nHalfWidth, lColor, lArea, nLineStyle)

                ' Vertical edges follow the same offset pattern, at fX2 + nHalfWidth and fX1 -
                ' nHalfWidth, lengthened in y by nHalfWidthRight.
                DrawClipLine(bAllowMargin, fX2 + nHalfWidth, fY1 - nHalfWidthRight, fX2 + nHalfWidth, fY2 + nHalfWidthRight, lColor, lArea, nLineStyle)

                DrawClipLine(bAllowMargin, fX1 - nHalfWidth, fY1 - nHalfWidthRight, fX1 - nHalfWidth, fY2 + nHalfWidthRight, lColor, lArea, nLineStyle)
            Next nIndex
        Else
            ' Single pass: the four edges run exactly through the given corners, whichever order
            ' those corners come in.
            DrawClipLine(bAllowMargin, fX1, fY1, fX2, fY1, lColor, lArea, nLineStyle)
            DrawClipLine(bAllowMargin, fX1, fY2, fX2, fY2, lColor, lArea, nLineStyle)
            DrawClipLine(bAllowMargin, fX1, fY1, fX1, fY2, lColor, lArea, nLineStyle)
            DrawClipLine(bAllowMargin, fX2, fY1, fX2, fY2, lColor, lArea, nLineStyle)
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the full overload with bAllowMargin False. nNumLines is ByRef and keeps
    ''' accumulating from whatever value the caller passes in.
    ''' </summary>
    Private Sub DrawLineWidth(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer, ByVal lArea As enuChartArea, ByVal nLineStyle As ZenveLor.enuLineStyle, ByRef nNumLines As Integer)
        DrawLineWidth(False, fX1, fY1, fX2, fY2, lColor, lArea, nLineStyle, nNumLines)
    End Sub

    ''' <summary>
    ''' Draws a thick segment as a bundle of one-pixel strokes parallel to it. It steps outward on
    ''' both sides until a stroke's distance from the original start point passes half of
    ''' mnLineWidth. The width comes from the class field, not from a parameter. nNumLines is
    ''' incremented once for each stroke where DrawClipLine returns True, and it is never reset
    ''' here.
    ''' </summary>
    Private Sub DrawLineWidth(ByVal bAllowMargin As Boolean, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer, ByVal lArea As enuChartArea, ByVal nLineStyle As ZenveLor.enuLineStyle, ByRef nNumLines As Integer)
        Dim fLineSlope As Single
        Dim fLineIntercept As Single
        Dim tpLeft As tPoint
        Dim tpRight As tPoint
        Dim fDist As Single
        Dim nIndex As Integer

        ' Round these points to verticies of pixels
        fY1 = System.Math.Truncate(fY1)
        ' Math.Truncate drops the fraction toward zero rather than rounding to nearest, so 10.9
        ' becomes 10 and -2.7 becomes -2. The X coordinates stay fractional.
        fY2 = System.Math.Truncate(fY2)

        ' The slope is computed only when the segment is not vertical. For a vertical segment
        ' fLineSlope keeps its default of 0. fLineIntercept is the y-intercept b of y = mx + b
        ' through both points, since b = y1 - m*x1 reduces to this expression.
        If fX1 - fX2 <> 0 Then
            fLineSlope = (fY1 - fY2) / (fX1 - fX2) ' get slope
            fLineIntercept = (fX1 * fY2 - fX2 * fY1) / (fX1 - fX2)
        End If

        ' Segments with more rise than run step their parallel strokes along x. Shallow segments,
        ' those with equal rise and run, and zero-length segments take the Else branch and step
        ' along y. A vertical segment of nonzero length always lands here because its run is 0.
        If (Abs(fX1 - fX2) < Abs(fY1 - fY2)) Then
            'y= mx + b ==> x=(y-b)/m
            ' ==> x-x1=(y-y1)/m
            ' ==> x1 + (y - y1)/m = x
            If (fLineSlope <> 0) Then
                ' Replaces the slope with its perpendicular, so a shift of +1 in x and this slope
                ' in y moves a point at right angles to the segment; for example, slope 2 becomes
                ' -0.5. In this branch a slope of 0 can only come from a vertical segment. There
                ' the zero keeps the shift purely horizontal.
                fLineSlope = -1 / fLineSlope
            End If

            ' Each pass handles offset nIndex, starting at 0, once on the positive side and once
            ' on the negative side. The loop ends only through one of the two distance checks.
            ' Trace for a vertical segment with mnLineWidth 4 (half is 2): strokes land at x
            ' offsets 0, 0, +1, -1 and +2. The negative side at offset 2 then meets the >= test
            ' and stops.
            While (True)
                'Find points on surround lines (this first pair on the left)
                tpLeft.fX = fX1 + nIndex
                ' Both endpoints move by the same vector (nIndex, fLineSlope*nIndex), so the
                ' stroke stays parallel to the original segment.
                tpLeft.fY = fLineSlope * (tpLeft.fX - fX1) + fY1
                tpRight.fX = fX2 + nIndex
                tpRight.fY = fLineSlope * (tpRight.fX - fX2) + fY2

                'Test the distance of the surrounding lines from the original line, if too large then quit
                fDist = DistPointToLine(fX1, fY1, tpLeft.fX, tpLeft.fY, tpRight.fX, tpRight.fY)
                ' The distance from the original start point to the shifted stroke is truncated by
                ' Fix and compared with half of mnLineWidth. Because the test is a strict >, a
                ' stroke exactly at half the width is still drawn on this side.
                If Fix(fDist) > mnLineWidth / 2 Then
                    Exit While
                End If

                ' DrawClipLine's return value decides whether this stroke counts toward nNumLines.
                If (DrawClipLine(bAllowMargin, tpLeft.fX, tpLeft.fY, tpRight.fX, tpRight.fY, lColor, lArea, nLineStyle)) Then
                    nNumLines = nNumLines + 1
                End If

                ' Extra copies one pixel along y thicken the stroke. The +1 copy is skipped once
                ' Fix(fDist) + 1 reaches half the width; at width 4 only offset 0 gets it.
                If (Fix(fDist) + 1 < mnLineWidth / 2) Then
                    If (DrawClipLine(bAllowMargin, tpLeft.fX, tpLeft.fY + 1, tpRight.fX, tpRight.fY + 1, lColor, lArea, nLineStyle)) Then
                        nNumLines = nNumLines + 1
                    End If
                End If

                ' This condition always holds at this point, because the exit test above has
                ' already ensured that Fix(fDist) is at most half the width.
                If (Fix(fDist) - 1 < mnLineWidth / 2) Then
                    If (DrawClipLine(bAllowMargin, tpLeft.fX, tpLeft.fY - 1, tpRight.fX, tpRight.fY - 1, lColor, lArea, nLineStyle)) Then
                        nNumLines = nNumLines + 1
                    End If
                End If

                'Find points on surround lines (this second pair on the left)
                tpLeft.fX = fX1 - nIndex
                ' Mirror of the first pair at -nIndex. The >= in the exit test below, rather than
                ' >, stops this side one step earlier when the distance equals exactly half the
                ' width.
                tpLeft.fY = fLineSlope * (tpLeft.fX - fX1) + fY1
                tpRight.fX = fX2 - nIndex
                tpRight.fY = fLineSlope * (tpRight.fX - fX2) + fY2

                'Test the distance of the surrounding lines from the original line, if too large then quit
                fDist = DistPointToLine(fX1, fY1, tpLeft.fX, tpLeft.fY, tpRight.fX, tpRight.fY)
                If Fix(fDist) >= mnLineWidth / 2 Then
                    Exit While
                End If

                If (DrawClipLine(tpLeft.fX, tpLeft.fY, tpRight.fX, tpRight.fY, lColor, lArea, nLineStyle)) Then
                    nNumLines = nNumLines + 1
                End If

                If (Fix(fDist) - 1 < mnLineWidth / 2) Then
                    If (DrawClipLine(bAllowMargin, tpLeft.fX, tpLeft.fY - 1, tpRight.fX, tpRight.fY - 1, lColor, lArea, nLineStyle)) Then
                        nNumLines = nNumLines + 1
                    End If
                End If

                If (Fix(fDist) + 1 < mnLineWidth / 2) Then
                    If (DrawClipLine(bAllowMargin, tpLeft.fX, tpLeft.fY + 1, tpRight.fX, tpRight.fY + 1, lColor, lArea, nLineStyle)) Then
                        nNumLines = nNumLines + 1
                    End If
                End If

                ' Each step moves the strokes one pixel along x. The shift vector (1, slope) is at
                ' least that long, so at right angles the strokes are sqrt(1 + slope²) apart; with
                ' slope -0.5 that is about 1.12.
                nIndex = nIndex + 1
            End While
        Else
            ' Shallow branch: the same scheme with the roles of x and y swapped. Offsets step
            ' along y, and x moves by -fLineSlope*nIndex, which stays perpendicular to the
            ' direction (1, slope). A horizontal segment at y 10 with width 4 gives strokes at y
            ' 10, 10, 11, 9 and 12.
            While (True)
                'Find points on surround lines (this first pair on the top)

                tpLeft.fY = fY1 + nIndex
                ' fY1 - tpLeft.fY equals -nIndex here, so slope 0.5 with nIndex 2 shifts the
                ' stroke by (-1, +2).
                tpLeft.fX = fX1 + fLineSlope * (fY1 - tpLeft.fY)
                tpRight.fY = fY2 + nIndex
                tpRight.fX = fX2 + fLineSlope * (fY2 - tpRight.fY)

                'Test the distance of the surrounding lines from the original line, if too large then quit
                fDist = DistPointToLine(fX1, fY1, tpLeft.fX, tpLeft.fY, tpRight.fX, tpRight.fY)

                ' Same strict exit test as the steep branch, measured from the original start
                ' point.
                If Fix(fDist) > mnLineWidth / 2 Then
                    Exit While
                End If

                If (DrawClipLine(tpLeft.fX, tpLeft.fY, tpRight.fX, tpRight.fY, lColor, lArea, nLineStyle)) Then
                    nNumLines = nNumLines + 1
                End If

                ' The extra copies move one pixel along x, the main direction of a shallow
                ' segment, under the same thresholds as in the steep branch.
                If (Fix(fDist) + 1 < mnLineWidth / 2) Then
                    If (DrawClipLine(bAllowMargin, tpLeft.fX + 1, tpLeft.fY, tpRight.fX + 1, tpRight.fY, lColor, lArea, nLineStyle)) Then
                        nNumLines = nNumLines + 1
                    End If
                End If

                If (Fix(fDist) - 1 < mnLineWidth / 2) Then
                    If (DrawClipLine(bAllowMargin, tpLeft.fX - 1, tpLeft.fY, tpRight.fX - 1, tpRight.fY, lColor, lArea, nLineStyle)) Then
                        nNumLines = nNumLines + 1
                    End If
                End If

                'Find points on surround lines (this second pair on the bottom)
                tpLeft.fY = fY1 - nIndex
                ' Second pair at -nIndex in y, with the earlier >= exit below.
                tpLeft.fX = fX1 + fLineSlope * (fY1 - tpLeft.fY)
                tpRight.fY = fY2 - nIndex
                tpRight.fX = fX2 + fLineSlope * (fY2 - tpRight.fY)

                'Test the distance of the surrounding lines from the original line, if too large then quit
                fDist = DistPointToLine(fX1, fY1, tpLeft.fX, tpLeft.fY, tpRight.fX, tpRight.fY)

                If Fix(fDist) >= mnLineWidth / 2 Then
                    Exit While
                End If

                If (DrawClipLine(tpLeft.fX, tpLeft.fY, tpRight.fX, tpRight.fY, lColor, lArea, nLineStyle)) Then
                    nNumLines = nNumLines + 1
                End If

                If (Fix(fDist) + 1 < mnLineWidth / 2) Then
                    If (DrawClipLine(bAllowMargin, tpLeft.fX + 1, tpLeft.fY, tpRight.fX + 1, tpRight.fY, lColor, lArea, nLineStyle)) Then
                        nNumLines = nNumLines + 1
                    End If
                End If

                If (Fix(fDist) - 1 < mnLineWidth / 2) Then
                    If (DrawClipLine(bAllowMargin, tpLeft.fX - 1, tpLeft.fY, tpRight.fX - 1, tpRight.fY, lColor, lArea, nLineStyle)) Then
                        nNumLines = nNumLines + 1
                    End If
                End If

                ' The next pass widens both sides by one more pixel in y.
                nIndex = nIndex + 1
            End While
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when both corners of the ellipse's bounding box pass WithinArea for nArea.
    ''' In every other case, including an ellipse partly inside the area, it returns False. The
    ''' result rests on these two corner checks alone.
    ''' </summary>
    Private Function ClipEllipseVT(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal nArea As enuChartArea) As Boolean
        Dim tpVertex(4) As tPoint
        Dim tpTopLeft As tPoint, tpBottomRight As tPoint
        Dim bWithinArea1 As Boolean, bWithinArea2 As Boolean
        Dim tDrawArea As tScale

        tDrawArea = matScales(nArea).tDevScale
        MakeScreenScale(tDrawArea)

        'If the ellipse is completely within, return True
        tpTopLeft.fX = fLeft
        tpTopLeft.fY = fTop
        tpBottomRight.fX = fRight
        tpBottomRight.fY = fBottom
        bWithinArea1 = WithinArea(nArea, tpTopLeft.fX, tpTopLeft.fY, True)
        bWithinArea2 = WithinArea(nArea, tpBottomRight.fX, tpBottomRight.fY, True)
        If bWithinArea1 = True And bWithinArea2 = True Then
            ClipEllipseVT = True
            Return ClipEllipseVT
        End If

        ClipEllipseVT = False

        Return ClipEllipseVT
    End Function


    ''' <summary>
    ''' Decides whether an ellipse, or a half-ellipse arc with bounding box (fX1,fY1)-(fX2,fY2), has
    ''' anything to draw inside area lArea, and narrows fStartAngle and fSweepAngle in place.
    ''' bEllipse selects a full ellipse. Otherwise bArcUp selects which half of the box the arc
    ''' occupies. Some crossing patterns leave two visible pieces: one is drawn here in lColor
    ''' through DrawArcWithLineWidth, and the other goes back to the caller through the angles.
    ''' </summary>
    Private Function ClipArc(ByRef fSweepAngle As Single, ByRef fStartAngle As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lArea As enuChartArea, ByVal bArcUp As Boolean, ByVal bEllipse As Boolean, ByVal lColor As Integer) As Boolean

        Dim tpVertex(4) As tPoint
        Dim bIntersect As Boolean, bItersectNextSide As Boolean
        Dim tIntersectPointLeft As tPoint, tIntersectPointRight As tPoint
        Dim tCenter As tPoint
        Dim tDrawArea As tScale
        Dim lCount As Integer

        Dim tpTopLeft As tPoint, tpBottomRight As tPoint
        Dim bWithinLeft As Boolean, bWithinRight As Boolean
        Dim bIntersectLeft As Boolean, bIntersectRight As Boolean
        Dim bIntersectLeftCoord As Boolean, bIntersectRightCoord As Boolean
        Dim bIntersectBotCoord As Boolean
        Dim tIntersectTop As tPoint, tIntersectBot As tPoint
        Dim tTorLCoord As tPoint, tBorRCoord As tPoint
        Dim fTorL As Single, fBorR As Single, fCenter As Single


        ' The area's device rectangle, after MakeScreenScale, supplies the edges used by both the
        ' side intersections and the final rejection tests.
        tDrawArea = matScales(lArea).tDevScale
        MakeScreenScale(tDrawArea)

        'If the ellipse is completely within, return True
        tpTopLeft.fX = fX1
        tpTopLeft.fY = fY1
        tpBottomRight.fX = fX2
        tpBottomRight.fY = fY2
        bWithinLeft = WithinArea(lArea, tpTopLeft.fX, tpTopLeft.fY, True)
        bWithinRight = WithinArea(lArea, tpBottomRight.fX, tpBottomRight.fY, True)
        ' Fast path: with both bounding corners inside, no clipping is needed, and True is
        ' returned with the angles untouched.
        If bWithinLeft = True And bWithinRight = True Then
            ClipArc = True
            Return ClipArc
        End If

        ' The centre is the midpoint of the bounding box; corners (80, 20) and (120, 80) give
        ' (100, 50).
        tCenter.fX = (fX1 + fX2) / 2
        tCenter.fY = (fY1 + fY2) / 2

        'format the 4 points of box for chart screen
        tpVertex(0).fX = tDrawArea.fOriginX
        tpVertex(0).fY = tDrawArea.fOriginY

        ' The vertex order makes side 0 the vertical edge at fOriginX and side 1 the horizontal
        ' edge at fOriginY + fHeight. Side 2 is the vertical edge at fOriginX + fWidth and side 3
        ' the horizontal edge at fOriginY. The loop variable lCount below names these sides.
        tpVertex(1).fX = tDrawArea.fOriginX
        tpVertex(1).fY = tDrawArea.fOriginY + tDrawArea.fHeight

        tpVertex(2).fX = tDrawArea.fOriginX + tDrawArea.fWidth
        tpVertex(2).fY = tDrawArea.fOriginY + tDrawArea.fHeight

        tpVertex(3).fX = tDrawArea.fOriginX + tDrawArea.fWidth
        tpVertex(3).fY = tDrawArea.fOriginY

        'Duplicate the last Vertex to close the chart screen 
        tpVertex(4) = tpVertex(0)

        'check for the intersections between the ellipse and each side of the box
        For lCount = LBound(tpVertex) To UBound(tpVertex) - 1

            'True if an intersection is found
            bIntersect = IntersectEllipse(tpVertex(lCount), tpVertex(lCount + 1), tpTopLeft, tpBottomRight, tCenter, bArcUp, bEllipse, tIntersectPointRight, bItersectNextSide)

            ' Crossings reported without bItersectNextSide fill the first record. The first one
            ' becomes tIntersectTop, with bIntersectRight True if it lay on side 0 and False
            ' otherwise. A later one on side 2 becomes tIntersectBot. The point is read from
            ' tIntersectPointRight after each IntersectEllipse call.
            If (bIntersect And Not bItersectNextSide) Then

                If Not bIntersectRightCoord Then
                    ' tTorLCoord.fY below is the crossing's y reflected through the centre: centre
                    ' y 50 and crossing y 30 give 70.
                    tIntersectTop = tIntersectPointRight
                    bIntersectRightCoord = True
                    'point on top, right of the center, below the intersection of the top/right vertex
                    tTorLCoord.fY = 2 * tCenter.fY - tIntersectTop.fY
                    'top and above intersection
                    If (lCount = 0) Then
                        bIntersectRight = True
                    End If
                    'right and bellow intersection
                    If (lCount = 2) Then
                        bIntersectRight = False
                    End If
                ElseIf lCount = 2 Then
                    ' A second crossing on side 2 sets bIntersectBotCoord. Only the non-ellipse
                    ' path uses it below.
                    bIntersectBotCoord = True
                    'right and below
                    tIntersectBot = tIntersectPointRight
                End If

            End If

            ' Crossings flagged with bItersectNextSide fill the second record. The first one
            ' becomes tIntersectPointLeft, and its x reflected through the centre goes into
            ' tBorRCoord.fX; centre x 100 and crossing x 130 give 70. bIntersectLeft is False for
            ' side 1 and True for side 3, and it stays False for sides 0 and 2. Later crossings
            ' are ignored.
            If (bItersectNextSide) Then


                If (bIntersect) Then

                    If Not bIntersectLeftCoord Then
                        tIntersectPointLeft = tIntersectPointRight
                        bIntersectLeftCoord = True
                        'point on top, left of the center, below intersection of top/left vertex
                        tBorRCoord.fX = 2 * tCenter.fX - tIntersectPointLeft.fX
                        'left and below the intersection of the vertex top
                        If (lCount = 1) Then
                            bIntersectLeft = False
                        End If
                        'left and above the intersection of the vertex bot
                        If (lCount = 3) Then
                            bIntersectLeft = True
                        End If
                    End If
                End If
            End If
        Next lCount

        If bIntersectRightCoord And bIntersectLeftCoord Then

            ' fCenter and fTorL are the angles of the two crossings from the horizontal through
            ' the centre, each between 0 and π/2 because both differences are absolute. Centre
            ' (100, 50) with crossing (130, 80) gives Atan(30/30) = π/4. A crossing straight above
            ' or below the centre divides by zero, giving infinity, and Atan then returns π/2.
            fCenter = (Atan(Abs(tCenter.fY - tIntersectTop.fY) / Abs(tIntersectTop.fX - tCenter.fX)))
            fTorL = (Atan((Abs(tCenter.fY - tIntersectPointLeft.fY) / Abs(tIntersectPointLeft.fX - tCenter.fX))))

            If bEllipse Then
                ' For a full ellipse, most cases assign the angles outright from fCenter, fTorL
                ' and PI, overwriting the incoming values. An ellipse that also has a second
                ' crossing on side 2 matches no branch and keeps its incoming angles.
                If Not bIntersectBotCoord Then

                    'check inside range
                    If tIntersectTop.fY > tIntersectPointLeft.fY Then

                        'check if vertex is above F1 or above, F2
                        If tTorLCoord.fY > tIntersectPointLeft.fY Then
                            'top, over f1 is left
                            If tIntersectTop.fX < tBorRCoord.fX Then

                                ' The four combinations of bIntersectLeft and bIntersectRight,
                                ' meaning the sides where the two crossings fell, select the
                                ' angles. The False/False combination returns False without
                                ' touching them.
                                If bIntersectLeft = True And bIntersectRight = False Then
                                    fStartAngle = PI - fCenter
                                    fSweepAngle = PI + fCenter
                                ElseIf bIntersectLeft = False And bIntersectRight = False Then
                                    ClipArc = False
                                    Return ClipArc
                                ElseIf bIntersectLeft = True And bIntersectRight = True Then
                                    'Draw Inside Ellipse
                                    DrawArcWithLineWidth(fX1, fY1, fX2, fY2, PI - fTorL, PI - fCenter, lColor, 0, 0, 0)
                                    ' The piece between PI - fTorL and PI - fCenter has just been
                                    ' drawn. These assignments hand the caller the remaining
                                    ' piece.
                                    fStartAngle = PI + fCenter
                                    fSweepAngle = (fTorL)
                                Else
                                    fStartAngle = fTorL
                                    fSweepAngle = PI - fTorL
                                End If

                            Else
                                If bIntersectLeft = True And bIntersectRight = False Then
                                    ' This case also splits into two pieces: the call draws one
                                    ' from fCenter and fTorL, and the assignments after it return
                                    ' the other.
                                    DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fCenter, fTorL, lColor, 0, 0, 0)
                                    fStartAngle = PI - fTorL
                                    fSweepAngle = -fCenter
                                ElseIf bIntersectLeft = False And bIntersectRight = False Then
                                    fStartAngle = fTorL
                                    fSweepAngle = PI - fTorL
                                ElseIf bIntersectLeft = True And bIntersectRight = True Then
                                    fStartAngle = fCenter
                                    fSweepAngle = -fCenter
                                Else
                                    ClipArc = False
                                    Return ClipArc
                                End If
                            End If

                        Else
                            'under f1 is right
                            If tIntersectPointLeft.fY > tCenter.fY Then
                                If bIntersectLeft = True And bIntersectRight = False Then
                                    fStartAngle = (PI + fTorL)
                                    fSweepAngle = TIIf((tIntersectTop.fX > tCenter.fX), -(fCenter), CSng(PI + fCenter))
                                ElseIf bIntersectLeft = False And bIntersectRight = False Then
                                    fStartAngle = TIIf((tIntersectTop.fX > tCenter.fX), fCenter, CSng(PI - fCenter))
                                    fSweepAngle = (PI + fTorL)
                                ElseIf bIntersectLeft = True And bIntersectRight = True Then
                                    fStartAngle = TIIf((tIntersectTop.fX > tCenter.fX), -(fCenter), CSng(PI + fCenter))
                                    fSweepAngle = -fTorL
                                Else
                                    fStartAngle = -fTorL
                                    fSweepAngle = TIIf((tIntersectTop.fX > tCenter.fX), fCenter, CSng(PI - fCenter))
                                End If

                            Else
                                If bIntersectLeft = True And bIntersectRight = False Then
                                    fStartAngle = PI - fTorL
                                    fSweepAngle = TIIf((tIntersectTop.fX > tCenter.fX), -(fCenter), CSng(PI + fCenter))
                                ElseIf bIntersectLeft = False And bIntersectRight = False Then
                                    fStartAngle = TIIf((tIntersectTop.fX > tCenter.fX), fCenter, CSng(PI - fCenter))
                                    fSweepAngle = PI - fTorL
                                ElseIf bIntersectLeft = True And bIntersectRight = True Then
                                    fStartAngle = TIIf((tIntersectTop.fX > tCenter.fX), -(fCenter), CSng(PI + fCenter))
                                    fSweepAngle = fTorL
                                Else
                                    fStartAngle = fTorL
                                    fSweepAngle = TIIf((tIntersectTop.fX > tCenter.fX), fCenter, CSng(PI - fCenter))
                                End If
                            End If

                        End If

                    ElseIf bIntersectLeft = True And bIntersectRight = False Then
                        ' Reached when the top crossing's y is not larger than the left
                        ' crossing's. Here the x order of the two crossings decides the case.
                        If tIntersectTop.fX > tIntersectPointLeft.fX Then
                            fStartAngle = PI + fTorL
                            fSweepAngle = -fTorL
                        Else
                            ClipArc = False
                            Return ClipArc
                        End If

                    ElseIf bIntersectLeft = False And bIntersectRight = False Then
                        If tIntersectTop.fX > tIntersectPointLeft.fX Then
                            fStartAngle = fCenter
                            fSweepAngle = PI + fTorL
                            ' The piece between -fTorL and -fCenter is drawn immediately. The
                            ' caller receives the angles set just above.
                            DrawArcWithLineWidth(fX1, fY1, fX2, fY2, -fTorL, -fCenter, lColor, 0, 0, 0)
                        Else
                            fStartAngle = PI - fCenter
                            fSweepAngle = PI + fCenter
                        End If
                    ElseIf bIntersectLeft = True And bIntersectRight = True Then
                        If tIntersectTop.fX > tIntersectPointLeft.fX Then
                            ClipArc = False
                            Return ClipArc
                        End If
                        fStartAngle = PI + fTorL
                        fSweepAngle = -fTorL
                    Else
                        If tIntersectTop.fX > tIntersectPointLeft.fX Then
                            fStartAngle = fCenter
                            fSweepAngle = -fCenter
                        Else
                            ' Drawn from PI + fCenter and PI + fTorL before the caller receives
                            ' the other piece below.
                            DrawArcWithLineWidth(fX1, fY1, fX2, fY2, PI + fCenter, PI + fTorL, lColor, 0, 0, 0)

                            fStartAngle = -fTorL
                            fSweepAngle = PI - fCenter
                        End If
                    End If
                End If

            ElseIf bIntersectBotCoord Then
                ' Arc with a second crossing on side 2: fBorR is that crossing's angle, computed
                ' the same way as fCenter.
                fBorR = (Atan((Abs(tCenter.fY - tIntersectBot.fY) / Abs(tIntersectBot.fX - tCenter.fX))))
                ' In both directions one piece is drawn at offsets from the incoming fStartAngle,
                ' and the other is returned starting at PI - fTorL. The drawing call must come
                ' first because it reads fStartAngle before the assignment replaces it.
                If bArcUp Then
                    'if arc up
                    DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fStartAngle + fBorR, fStartAngle + fTorL, lColor, 0, 0, 0)
                    fStartAngle = PI - fTorL
                    fSweepAngle = PI - fCenter
                Else
                    DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fStartAngle + fCenter, fStartAngle + fTorL, lColor, 0, 0, 0)
                    fStartAngle = PI - fTorL
                    fSweepAngle = PI - fBorR
                End If
            ElseIf bIntersectRight Then
                ' From here on, arc angles are adjusted relative to the incoming values. Each
                ' change is the incoming start plus a crossing angle, or the incoming sweep minus
                ' one, so the result depends on the angles the caller passed.
                If bArcUp Then
                    'if it is an arc up
                    If tIntersectTop.fY <= tIntersectPointLeft.fY Then
                        If bIntersectLeft Then
                            fSweepAngle = fStartAngle + fTorL
                        Else
                            If tIntersectTop.fX > tCenter.fX Then
                                fSweepAngle = fStartAngle + fCenter
                            Else
                                fSweepAngle = fStartAngle + (PI - fCenter)
                            End If
                            ' fSweepAngle has already been built from the incoming fStartAngle.
                            ' Swapping these two assignments would change the sweep.
                            fStartAngle = fStartAngle + fTorL
                        End If
                    ElseIf bIntersectLeft Then
                        If tIntersectTop.fX < tBorRCoord.fX Then
                            'draw inside of circle
                            DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fSweepAngle - fTorL, fSweepAngle - fCenter, lColor, 0, 0, 0)
                            fSweepAngle = fStartAngle + fTorL
                        Else
                            If tIntersectTop.fX > tIntersectPointLeft.fX Then
                                fSweepAngle = fStartAngle + fCenter
                            Else
                                fSweepAngle = fStartAngle + fTorL
                            End If
                        End If
                    Else
                        ' An up arc whose top crossing has the larger y and lies right of the left
                        ' crossing returns False with its angles unchanged.
                        If tIntersectTop.fX > tIntersectPointLeft.fX Then
                            ClipArc = False
                            Return ClipArc
                        End If
                        fSweepAngle = fStartAngle + (PI - fTorL)
                        ' Same ordering as above: the sweep is taken from the original start
                        ' before the start moves.
                        fStartAngle = fStartAngle + fTorL

                    End If
                Else
                    ' Down arcs mirror the up-arc cases. They move fStartAngle back from the
                    ' incoming fSweepAngle, or move both angles forward from the incoming
                    ' fStartAngle.
                    If Not bIntersectLeft Then
                        If tIntersectTop.fY >= tIntersectPointLeft.fY Then
                            fStartAngle = fSweepAngle - fTorL
                        ElseIf tIntersectTop.fX < tBorRCoord.fX Then
                            DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fStartAngle + fCenter, fStartAngle + fTorL, lColor, 0, 0, 0)
                            fStartAngle = fSweepAngle - fTorL
                        Else
                            If tIntersectTop.fX > tIntersectPointLeft.fX Then
                                fStartAngle = fSweepAngle - fCenter
                            Else
                                fStartAngle = fSweepAngle - fTorL
                            End If
                        End If
                    Else
                        If tIntersectTop.fY > tIntersectPointLeft.fY Then
                            fSweepAngle = fStartAngle + (PI - fTorL)
                            ' fSweepAngle has already been changed when this False return happens.
                            If tIntersectTop.fX >= tIntersectPointLeft.fX Then
                                ClipArc = False
                                Return ClipArc
                            End If
                            ' Three bands for the top crossing's x: right of the centre, between
                            ' the reflected left point and the centre, or at or before the
                            ' reflection.
                            If tIntersectTop.fX > tCenter.fX Then
                                fStartAngle = fStartAngle + (PI - fCenter)
                            ElseIf tIntersectTop.fX > tBorRCoord.fX Then
                                fStartAngle = fStartAngle + fCenter
                            Else
                                fStartAngle = fStartAngle + fTorL
                            End If
                        Else
                            fSweepAngle = fStartAngle + (PI - fTorL)
                            fStartAngle = fStartAngle + fTorL
                        End If
                    End If
                End If

            Else
                ' Neither a side-2 second crossing nor a side-0 first crossing: this is the same
                ' structure as the block above, with the roles of fStartAngle and fSweepAngle
                ' exchanged.
                If bArcUp Then
                    If tIntersectTop.fY <= tIntersectPointLeft.fY Then
                        If bIntersectLeft Then
                            fStartAngle = fSweepAngle - fTorL
                        Else
                            If tCenter.fX < tIntersectTop.fX Then
                                fStartAngle = fStartAngle + fCenter
                            Else
                                fStartAngle = fStartAngle + (PI - fCenter)
                            End If
                            fSweepAngle = (PI - fTorL)
                        End If
                    Else
                        If bIntersectLeft Then
                            If tIntersectPointLeft.fX < tIntersectTop.fX Then
                                'draw inside ellipse
                                DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fStartAngle + fCenter, fStartAngle + fTorL, lColor, 0, 0, 0)
                                fStartAngle = fSweepAngle - fTorL
                            Else
                                If tBorRCoord.fX > tIntersectTop.fX Then
                                    fStartAngle = fSweepAngle - fCenter
                                Else
                                    fStartAngle = fSweepAngle - fTorL
                                End If
                            End If
                        Else
                            fSweepAngle = fStartAngle + (PI - fTorL)

                            ' Three positions for the top crossing's x: between the reflected left
                            ' point and the left crossing, beyond the left crossing, or before the
                            ' reflection, which returns False. When tIntersectTop.fX equals either
                            ' bound, no branch matches and only fSweepAngle changes.
                            If tIntersectTop.fX < tIntersectPointLeft.fX AndAlso tIntersectTop.fX > tBorRCoord.fX Then
                                fStartAngle = fStartAngle + fCenter
                            ElseIf tIntersectTop.fX > tIntersectPointLeft.fX Then
                                fStartAngle = fStartAngle + fTorL
                            ElseIf tIntersectTop.fX < tBorRCoord.fX Then
                                ClipArc = False
                                Return ClipArc
                            End If
                        End If
                    End If

                Else
                    If Not bIntersectLeft Then
                        If tIntersectTop.fY >= tIntersectPointLeft.fY Then
                            fSweepAngle = fStartAngle + fTorL
                        Else
                            If tIntersectPointLeft.fX < tIntersectTop.fX Then
                                DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fSweepAngle - fTorL, fSweepAngle - fCenter, lColor, 0, 0, 0)
                                fSweepAngle = fStartAngle + fTorL
                            Else
                                If tBorRCoord.fX > tIntersectTop.fX Then
                                    fSweepAngle = fStartAngle + fCenter
                                Else
                                    fSweepAngle = fStartAngle + fTorL
                                End If
                            End If
                        End If
                    Else
                        If tIntersectTop.fY >= tIntersectPointLeft.fY Then
                            ' On this path False is returned before any angle has changed.
                            If tIntersectTop.fX < tBorRCoord.fX Then
                                ClipArc = False
                                Return ClipArc
                            End If
                            If tIntersectTop.fX > tIntersectPointLeft.fX Then
                                fSweepAngle = fStartAngle + (PI - fTorL)
                            Else
                                If tIntersectTop.fX < tCenter.fX Then
                                    fSweepAngle = fStartAngle + fCenter
                                Else
                                    fSweepAngle = fStartAngle + (PI - fCenter)
                                End If
                            End If
                            ' The start moves after the sweep has read it.
                            fStartAngle = fStartAngle + fTorL
                        Else
                            fSweepAngle = fStartAngle + (PI - fTorL)
                            fStartAngle = fStartAngle + fTorL
                        End If
                    End If
                End If
            End If

        ElseIf bIntersectRightCoord Then
            ' Only the first record was filled, so the single crossing angle fCenter drives the
            ' result.
            fCenter = (Atan((Abs(tCenter.fY - tIntersectTop.fY) / Abs(tIntersectTop.fX - tCenter.fX))))
            If bEllipse Then
                If bIntersectRight Then
                    If tIntersectTop.fX < tCenter.fX Then
                        fSweepAngle = fStartAngle + (PI - fCenter)
                        ' The start becomes the negative of the new sweep, which was built from
                        ' the incoming fStartAngle one line earlier.
                        fStartAngle = -(fSweepAngle)
                    Else
                        fStartAngle = -fCenter
                        fSweepAngle = (fCenter)
                    End If
                Else
                    If tIntersectTop.fX < tCenter.fX Then
                        fStartAngle = PI - fCenter
                        fSweepAngle = PI + fCenter
                    Else
                        fStartAngle = fCenter
                        fSweepAngle = -fCenter
                    End If
                End If
            Else
                If bArcUp Then
                    If Not bIntersectRight Then
                        If tIntersectTop.fX <= tCenter.fX Then
                            fStartAngle = (PI - fCenter) + fStartAngle
                        Else
                            fStartAngle = fStartAngle + (fCenter)
                        End If
                    Else
                        ' An up arc whose recorded crossing has a y smaller than fOriginY is
                        ' rejected before any angle changes.
                        If tIntersectTop.fY < tDrawArea.fOriginY Then
                            ClipArc = False
                            Return ClipArc
                        End If
                        If tIntersectTop.fX <= tCenter.fX Then
                            fSweepAngle = (PI - fCenter) + fStartAngle
                        Else
                            fSweepAngle = fStartAngle + fCenter
                        End If
                    End If
                Else
                    If Not bIntersectRight Then
                        If tIntersectTop.fX > tCenter.fX Then
                            fSweepAngle = (PI - fCenter) + fStartAngle
                        Else
                            fSweepAngle = fStartAngle + fCenter
                        End If
                    Else
                        If tIntersectTop.fX > tCenter.fX Then
                            fStartAngle = (PI - fCenter) + fStartAngle
                        Else
                            fStartAngle = fStartAngle + fCenter
                        End If
                    End If
                End If
            End If

        ElseIf bIntersectLeftCoord Then
            ' Only the second record was filled. fCenter here is the left crossing's angle,
            ' computed the same way.
            fCenter = (Atan((Abs(tCenter.fY - tIntersectPointLeft.fY) / Abs(tIntersectPointLeft.fX - tCenter.fX))))

            If bEllipse Then
                If bIntersectLeft Then
                    If tIntersectPointLeft.fY < tCenter.fY Then
                        fSweepAngle = fSweepAngle + fCenter
                        fStartAngle = PI - fCenter
                    Else
                        fSweepAngle = -fCenter
                        fStartAngle = PI + fCenter
                    End If
                Else
                    If tIntersectPointLeft.fY < tCenter.fY Then
                        fStartAngle = fStartAngle + fCenter
                        fSweepAngle = PI - fCenter
                    Else
                        fStartAngle = -fCenter
                        fSweepAngle = PI + fCenter
                    End If
                End If
            Else
                If bArcUp Then
                    If Not bIntersectLeft Then
                        'To left and top line below intersection with top vert
                        fStartAngle = fStartAngle + (fCenter)
                        fSweepAngle = fSweepAngle - (fCenter)
                    Else
                        'To left and top line is above the intersection with top vert
                        DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fSweepAngle - fCenter, fSweepAngle, lColor, 0, 0, 0)
                        'left and below line
                        fSweepAngle = (fCenter)
                    End If
                Else
                    If bIntersectLeft Then
                        fStartAngle = fStartAngle + (fCenter)
                        fSweepAngle = fSweepAngle - (fCenter)
                    Else
                        ' A down arc is rejected before drawing if the centre's y, rounded up by
                        ' Ceiling, is at or past the area's far y edge; 99.2 becomes 100. The
                        ' final checks repeat the same test.
                        If (Ceiling(tCenter.fY) >= (tDrawArea.fOriginY + tDrawArea.fHeight)) Then
                            ClipArc = False
                            Return ClipArc
                        End If
                        ' The piece from the incoming start to start + fCenter is drawn now. The
                        ' start returned to the caller is the incoming sweep minus fCenter.
                        DrawArcWithLineWidth(fX1, fY1, fX2, fY2, fStartAngle, fStartAngle + (fCenter), lColor, 0, 0, 0)
                        fStartAngle = fSweepAngle - (fCenter)
                    End If
                End If
            End If
        End If

        ' These bounding-box tests run after the angle work. A False from here can therefore
        ' follow changed ByRef angles and a piece already drawn by DrawArcWithLineWidth. Exit
        ' Function returns the False already stored in ClipArc.
        If Min(fX1, fX2) >= tDrawArea.fOriginX + tDrawArea.fWidth Then
            ClipArc = False
            Exit Function
        ElseIf Max(fX1, fX2) <= tDrawArea.fOriginX Then
            ClipArc = False
            Exit Function
        End If

        If (bEllipse) Then
            ' Unlike the x tests, these comparisons are strict, so an ellipse whose box edge lies
            ' exactly on the area's y edge is kept.
            If Min(fY1, fY2) > tDrawArea.fOriginY + tDrawArea.fHeight Then
                ClipArc = False
                Exit Function
            ElseIf Max(fY1, fY2) < tDrawArea.fOriginY Then
                ClipArc = False
                Exit Function
            End If
        Else
            ' These tests treat an up arc as lying between the box's smaller y and the centre, and
            ' a down arc as lying between the centre and the larger y. The centre-based bound is
            ' the one that rejects each half.
            If (bArcUp) Then
                If (tCenter.fY <= tDrawArea.fOriginY) Then
                    ClipArc = False
                    Exit Function
                End If
                If (Min(fY1, fY2) >= tDrawArea.fOriginY + tDrawArea.fHeight) Then
                    ClipArc = False
                    Exit Function
                End If
            Else
                ' Ceiling rounds the centre's y up before the comparison, so a centre at 99.2
                ' against a far edge of 100 is rejected.
                If (Ceiling(tCenter.fY) >= tDrawArea.fOriginY + tDrawArea.fHeight) Then
                    ClipArc = False
                    Exit Function
                End If
                If (Max(fY1, fY2) <= tDrawArea.fOriginY) Then
                    ClipArc = False
                    Exit Function
                End If
            End If
        End If

        ' An arc that passes every test returns True with whatever angles the steps above left in
        ' fStartAngle and fSweepAngle.
        ClipArc = True

        Return ClipArc


    End Function
End Class
