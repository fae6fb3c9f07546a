' Draws the chart's crosshairs and its price bars onto moPicture. On the crosshair path,
' DrawCrossHairsEx finds the record under the cursor and reports which chart area holds it.
' PlotCrosshairs then trims both lines around the data-values window with ComputeStartPoint and
' ComputeEndPoint, and DrawLinesCrosshairs draws them. On the bar path, DrawBars checks the scale,
' picks a buffer and a record range, and dispatches to a line, candle, bar or point-and-figure
' routine by chart type and periodicity. The bar routines fill anNumVertices and anNumLines as
' running totals, where entry n+1 holds the counts through record n, so each routine reads entry n
' before writing entry n+1.
Imports ZenveLor

Partial Public Class CChart
    Implements IGalmeLia, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

    ''' <summary>
    ''' Uses the stored cursor position mfCrosshairsX/mfCrosshairsY, not the passed box, to find the
    ''' record. It returns that record through lRec and lTBO, and the value under the cursor through
    ''' fValue. The result is True only when the cursor lies in the price, volume or full-plot area.
    ''' fX1..fY2 are the data-values window box, passed through to PlotCrosshairs.
    ''' </summary>
    Private Function DrawCrossHairsEx(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lNumRec As Int32, ByRef lTBO As Int32, ByRef lRec As Int32, ByRef bPrice As Boolean, ByRef bVolume As Boolean, ByRef fValue As Single, ByRef bRefresh As Boolean) As Boolean

        Dim fyValue As Single
        Dim fTBO As Single
        Dim bIsInRange As Boolean

        ' With crosshairs switched off, nothing is drawn and every ByRef output is left untouched.
        If mbCrosshairs = False Then DrawCrossHairsEx = False : Exit Function

        ' The adjusted x is written back into the field, so the record lookup, the area tests and
        ' PlotCrosshairs below all use the same x.
        mfCrosshairsX = GetPriceCrosshairsX(mfCrosshairsX)

        ' This fills lRec, fTBO and fyValue from the cursor. A negative lRec means no record lies
        ' under the cursor.
        GetCurrentRecordHighlightedTBO(mbLogScale, mfCrosshairsX, mfCrosshairsY, lRec, fTBO, fyValue)

        If lRec < 0 Then
            DrawCrossHairsEx = False
            Exit Function
        End If

        ' Only in Edit or Formula mode, a record dated past mdRightDate is pulled back to the
        ' record at mdRightDate, and its TBO replaces fTBO.
        If CType(moDP, CNSDPBase).Date(lRec) > mdRightDate And (VelnoMex.modUtilityMain.goGlobals.Mode = enuMode.Edit Or VelnoMex.modUtilityMain.goGlobals.Mode = enuMode.Formula) Then
            lRec = CType(moDP, CNSDPBase).FindRecordByDate(mdRightDate)
            If lRec < 0 Then
                ' The function result was never assigned on this path, so the Boolean default
                ' False is returned.
                Exit Function
            End If
            fTBO = moDP.TBO(lRec)
        End If

        ' CInt rounds to the nearest integer, with halves going to the even neighbour, so a fTBO
        ' of 12.5 gives 12 and 13.5 gives 14.
        lTBO = CInt(fTBO)

        ' Records at or beyond the caller's record count are rejected.
        If lRec >= lNumRec Then
            DrawCrossHairsEx = False
            Exit Function
        End If

        ' The tests run in order and the first match wins: price, then volume, then full plot. In
        ' the price branch bPrice keeps whatever the caller passed in, and fValue is the y value
        ' from the record lookup.
        If WithinArea(enuChartArea.enuChartAreaPrice, mfCrosshairsX, mfCrosshairsY, False) = True Then
            bIsInRange = True
            fValue = fyValue
            bVolume = False

        ElseIf WithinArea(enuChartArea.enuChartAreaVolume, mfCrosshairsX, mfCrosshairsY, False) = True Then
            bIsInRange = True
            bPrice = False
            bVolume = True
            ' The volume value comes from converting the cursor position into volume-scale units.
            ' This also overwrites fTBO, which was already copied into lTBO.
            ConvertCoordinates(enuChartArea.enuChartAreaVolume, False, mfCrosshairsX, mfCrosshairsY, fTBO, fValue)

        ElseIf WithinArea(enuChartArea.enuChartAreaFullPlot, mfCrosshairsX, mfCrosshairsY, False) = True Then
            bIsInRange = True
            bPrice = False
            bVolume = False
            ' In the full-plot area, the value comes from the first matching plot scale, or 0 when
            ' none matches.
            fValue = DetermineFullPlotCrosshair()

        Else
            bIsInRange = False
        End If

        ' The crosshairs are plotted even when the cursor is outside all three areas. The return
        ' value only reports whether the cursor is in range.
        PlotCrosshairs(True, bRefresh, fX1, fY1, fX2, fY2)

        DrawCrossHairsEx = bIsInRange

    End Function

    ''' <summary>
    ''' Picks where the horizontal line starts (fStartX) and where the vertical line starts
    ''' (fStartY). The aim is to keep the lines from crossing the data-values box
    ''' (fXLeftTop,fYLeftTop)-(fXRightBottom,fYRightBottom), depending on which corner
    ''' mnUseDataValuesWinPos puts the box in.
    ''' </summary>
    Private Sub ComputeStartPoint(ByVal fCrosshairsX As Single, ByVal fCrosshairsY As Single, ByVal fXLeftTop As Single, ByVal fYLeftTop As Single, ByVal fXRightBottom As Single, ByVal fYRightBottom As Single, ByRef fStartX As Single, ByRef fStartY As Single)

        Dim fUseDataBoxX1 As Single
        Dim fUseDataBoxY1 As Single

        ' The default start is the device origin of scale entry 1 for x and of scale entry 8 for
        ' y.
        fUseDataBoxX1 = matScales(1).tDevScale.fOriginX
        fUseDataBoxY1 = matScales(8).tDevScale.fOriginY

        Select Case mnUseDataValuesWinPos
            Case enuDataValuesWinPos.enuTopLeftWin
                ' For a top-left box, each line that would run through the box starts one unit
                ' past its right or bottom edge. If the cursor column lies inside the box's x
                ' span, the vertical line starts at fYRightBottom + 1. If the cursor row lies
                ' inside the box's y span, the horizontal line starts at fXRightBottom + 1.
                If fCrosshairsX < fXRightBottom And fCrosshairsY < fYRightBottom Then
                    fStartX = fXRightBottom + 1
                    fStartY = fYRightBottom + 1
                ElseIf fCrosshairsX < fXRightBottom And fCrosshairsY >= fYRightBottom Then
                    fStartX = fUseDataBoxX1
                    fStartY = fYRightBottom + 1
                ElseIf fCrosshairsX >= fXRightBottom And fCrosshairsY < fYRightBottom Then
                    fStartX = fXRightBottom + 1
                    fStartY = fUseDataBoxY1
                Else
                    fStartX = fUseDataBoxX1
                    fStartY = fUseDataBoxY1
                End If
            Case enuDataValuesWinPos.enuBottomLeftWin
                ' For a bottom-left box, only the horizontal line is moved, and only when the
                ' cursor y is at or past the box's top edge. The vertical line is trimmed by
                ' ComputeEndPoint instead.
                If fCrosshairsY >= fYLeftTop Then
                    fStartX = fXRightBottom + 1
                Else
                    fStartX = fUseDataBoxX1
                End If
                fStartY = fUseDataBoxY1
            Case enuDataValuesWinPos.enuTopRightWin
                fStartX = fUseDataBoxX1
                ' For a top-right box, only the vertical line is moved, starting below the box
                ' when the cursor x is at or past the box's left edge.
                If fCrosshairsX >= fXLeftTop Then
                    fStartY = fYRightBottom + 1
                Else
                    fStartY = fUseDataBoxY1
                End If
            ' For a bottom-right box, nothing is moved at the start. All trimming happens in
            ' ComputeEndPoint.
            Case enuDataValuesWinPos.enuBottomRightWin
                fStartX = fUseDataBoxX1
                fStartY = fUseDataBoxY1
        End Select

    End Sub

    ''' <summary>
    ''' Mirrors ComputeStartPoint for the far ends of the lines. fXEnd ends the horizontal line and
    ''' fYEnd ends the vertical line. By default these are the far edges of scale entries 1 (x) and
    ''' 0 (y).
    ''' </summary>
    Private Sub ComputeEndPoint(ByVal fCrosshairsX As Single, ByVal fCrosshairsY As Single, ByVal fXLeftTop As Single, ByVal fYLeftTop As Single, ByVal fXRightBottom As Single, ByVal fYRightBottom As Single, ByRef fXEnd As Single, ByRef fYEnd As Single)

        Dim fUseDataBoxX2 As Single
        Dim fUseDataBoxY2 As Single

        fUseDataBoxX2 = matScales(1).tDevScale.fOriginX + matScales(1).tDevScale.fWidth
        fUseDataBoxY2 = matScales(0).tDevScale.fOriginY + matScales(0).tDevScale.fHeight

        Select Case mnUseDataValuesWinPos
            ' A top-left box is fully handled by the start point, so both lines run to the far
            ' edges.
            Case enuDataValuesWinPos.enuTopLeftWin
                fXEnd = fUseDataBoxX2
                fYEnd = fUseDataBoxY2
            Case enuDataValuesWinPos.enuBottomLeftWin
                ' For a bottom-left box, the vertical line stops one unit before the box top when
                ' the cursor is left of the box's right edge and above its top.
                If fCrosshairsX < fXRightBottom And fCrosshairsY < fYLeftTop Then
                    fXEnd = fUseDataBoxX2
                    fYEnd = fYLeftTop - 1
                Else
                    fXEnd = fUseDataBoxX2
                    fYEnd = fUseDataBoxY2
                End If
            Case enuDataValuesWinPos.enuTopRightWin
                ' For a top-right box, the horizontal line stops one unit before the box's left
                ' edge when the cursor is left of the box and above its bottom.
                If fCrosshairsX < fXLeftTop And fCrosshairsY < fYRightBottom Then
                    fXEnd = fXLeftTop - 1
                Else
                    fXEnd = fUseDataBoxX2
                End If
                fYEnd = fUseDataBoxY2
            Case enuDataValuesWinPos.enuBottomRightWin
                ' For a bottom-right box, each line that would enter the box stops one unit before
                ' the box's left or top edge.
                If fCrosshairsX < fXLeftTop And fCrosshairsY < fYLeftTop Then
                    fXEnd = fUseDataBoxX2
                    fYEnd = fUseDataBoxY2
                ElseIf fCrosshairsX >= fXLeftTop And fCrosshairsY < fYLeftTop Then
                    fXEnd = fUseDataBoxX2
                    fYEnd = fYLeftTop - 1
                ElseIf fCrosshairsX < fXLeftTop And fCrosshairsY >= fYLeftTop Then
                    fXEnd = fXLeftTop - 1
                    fYEnd = fUseDataBoxY2
                Else
                    ' When the cursor is at or past both the left and top edges, both ends are set
                    ' to the box corner itself.
                    fXEnd = fXLeftTop
                    fYEnd = fYLeftTop
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Computes the trimmed extents for the current cursor position and the stored previous
    ''' position, then draws the current lines. bRefresh tells the caller whether anything was
    ''' drawn. The non-API and API paths choose the colour differently, and only the API path
    ''' records the previous position.
    ''' </summary>
    Private Sub PlotCrosshairs(ByVal bOKToDraw As Boolean, ByRef bRefresh As Boolean, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)

        Dim fX1a As Single
        Dim fY1a As Single
        Dim fX2a As Single
        Dim fY2a As Single
        Dim fX1b As Single
        Dim fY1b As Single
        Dim fX2b As Single
        Dim fY2b As Single
        Dim lColor As Int32

        ComputeStartPoint(mfCrosshairsX, mfCrosshairsY, fX1, fY1, fX2, fY2, fX1a, fY1a)
        ComputeEndPoint(mfCrosshairsX, mfCrosshairsY, fX1, fY1, fX2, fY2, fX2a, fY2a)
        ComputeStartPoint(mfCrosshairsPrevX, mfCrosshairsPrevY, fX1, fY1, fX2, fY2, fX1b, fY1b)
        ComputeEndPoint(mfCrosshairsPrevX, mfCrosshairsPrevY, fX1, fY1, fX2, fY2, fX2b, fY2b)

        ' This is cleared first, so any path that draws nothing reports no refresh.
        bRefresh = False

        If moPicture.API = False Then

            If mbCrosshairs = True And bOKToDraw = True Then
                ' XOR with white inverts the configured crosshair colour, and mlEXITCOLOR is OR-ed
                ' in on top.
                lColor = (mlColorCrossHairs Xor vbWhite) Or mlEXITCOLOR
                ' If background minus line colour has no bits outside &HFF0F0F0F, the high nibble
                ' of each colour byte is forced on. This pushes the line colour away from the
                ' background.
                If ((mlColorBackground - lColor) Or &HFF0F0F0F) = &HFF0F0F0F Then
                    lColor = lColor Or &HFFF0F0F0
                End If

                DrawLinesCrosshairs(mfCrosshairsX, mfCrosshairsY, fX1a, fX2a, fY1a, fY2a, lColor)

                bRefresh = True
            End If
        Else
            lColor = (mlColorCrossHairs Xor vbWhite) Or mlEXITCOLOR

            ' Drawing is routed into the data-values buffer before any line is drawn in API mode.
            moPicture.EnableBuffer(mlDataValuesBuffer, True, 0)

            'this color is the background color with a white barcode, so you will see the price change,
            'otherwise the background is white and the barcode is white and you won't see the drawing of the crosshairs
            lColor = (VelnoMex.CUtility.ReverseColor(mlColorBackground) Xor vbWhite) Or mlEXITCOLOR

            ' The same nibble check as above, applied to the colour built from the reversed
            ' background.
            If ((mlColorBackground - lColor) Or &HFF0F0F0F) = &HFF0F0F0F Then
                lColor = lColor Or &HFFF0F0F0
            End If

            If mbCrosshairs = True And bOKToDraw = True Then

                DrawLinesCrosshairs(mfCrosshairsX, mfCrosshairsY, fX1a, fX2a, fY1a, fY2a, lColor)

                bRefresh = True

                ' This marks that a crosshair is now on screen in API mode.
                mbCrosshairsPrevVisible = True

            End If

            ' The draw mode is restored to copy-pen whether or not lines were drawn.
            moPicture.DrawMode = enuPCDDrawMode.enuDrawCopyPen

            ' The current position becomes the previous position for the next call. This happens
            ' only on the API path.
            mfCrosshairsPrevX = mfCrosshairsX
            mfCrosshairsPrevY = mfCrosshairsY
        End If

    End Sub

    ''' <summary>
    ''' Draws the vertical line at fCrossX from fStartY to fEndY, then the horizontal line at
    ''' fCrossY from fStartX to fEndX. Note that the parameter order is x start, x end, y start, y
    ''' end.
    ''' </summary>
    Private Sub DrawLinesCrosshairs(ByVal fCrossX As Single, ByVal fCrossY As Single, ByVal fStartX As Single, ByVal fEndX As Single, ByVal fStartY As Single, ByVal fEndY As Single, ByVal lColor As Int32)

        moPicture.Line(0, fCrossX, fStartY, fCrossX, fEndY, lColor)
        moPicture.Line(0, fStartX, fCrossY, fEndX, fCrossY, lColor)

    End Sub

    ''' <summary>
    ''' Finds the value under the cursor in the full-plot area. It returns the y from the first
    ''' matching scale, or 0 when no visible plot area contains the cursor or no used scale belongs
    ''' to it.
    ''' </summary>
    Private Function DetermineFullPlotCrosshair() As Single

        Dim fY As Single
        Dim fX2 As Single
        Dim fY2 As Single
        Dim enuScaleView As enuChartArea
        Dim lScale As Int32

        ' Plot areas are scanned from enuChartAreaPlot1 up to area 32. Only visible areas that
        ' contain the cursor are searched.
        For enuScaleView = enuChartArea.enuChartAreaPlot1 To CType(32, enuChartArea)
            If matPlotInfo(enuScaleView).bVisible = True And WithinArea(enuScaleView, mfCrosshairsX, mfCrosshairsY, False) = True Then
                ' Scales are searched from index 67 upward. The first used scale whose chart zone
                ' equals the plot area is taken, and the GoTo leaves both loops at once.
                For lScale = 67 To mlNumScales - 1
                    If matScales(lScale).bUsed = True And CInt(matScales(lScale).nChartZone) = CInt(enuScaleView) Then
                        ConvertCoordinates(CType(lScale, enuChartArea), False, mfCrosshairsX, mfCrosshairsY, fX2, fY2)
                        fY = fY2
                        GoTo AllDone
                    End If
                Next lScale
            End If
        Next enuScaleView

AllDone:
        DetermineFullPlotCrosshair = fY

    End Function


    ''' <summary>
    ''' Prepares the buffer and the record range, then draws every visible bar, or only the last
    ''' one. Drawing is delegated by chart type, and point-and-figure periodicity overrides the
    ''' chart type in each case. The vertex and line count arrays are passed straight through to the
    ''' chosen routine.
    ''' </summary>
    Private Sub DrawBars(ByVal lEndTBO As Int32, ByVal lNumRec As Int32, ByVal bLastbar As Boolean, ByVal bAPI As Boolean, ByRef anNumVertices() As Int32, ByRef anNumLines() As Int32, ByRef anNumArcs() As Int32, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef adDate() As Date, ByRef alTBO() As Int32, ByVal fBarWidth As Single, ByVal oDPMulti As COTDPBase)

        Dim lBufferIndex As Int32
        Dim lStartRec As Int32
        Dim lEndRec As Int32

        ' Drawing is skipped when the price scale's device area is too small or its user extent is
        ' zero, and also when there are no records.
        If matScales(0).tDevScale.fWidth < 43.333332F Then Exit Sub
        If matScales(0).tDevScale.fHeight < 50 Then Exit Sub
        If matScales(0).tUserScale.fWidth = 0 Then Exit Sub
        If matScales(0).tUserScale.fHeight = 0 Then Exit Sub
        If lNumRec <= 0 Then Exit Sub

        If mnChartType = enuChartType.enuChartTypeAuto AndAlso CType(moDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodPointAndFigure Then
            lBufferIndex = mlBarScale
        Else
            lBufferIndex = mlBarScale
        End If

        ' In last-bar mode, only the record at lEndTBO is redrawn, into the second bar buffer,
        ' which is cleared first. A record that cannot be found, or one beyond lNumRec, stops the
        ' call after the buffer has been enabled.
        If bLastbar = True Then
            lStartRec = moDP.FindRecordByTBO(lEndTBO)
            lEndRec = lStartRec
            moPicture.ClearBuffer(mlBarBuffer2)
            moPicture.EnableBuffer(mlBarBuffer2, True, lBufferIndex)
            If lEndRec < 0 Or lEndRec > lNumRec Then Exit Sub
        Else
            mfLastBarWidth = fBarWidth
            lStartRec = 0
            ' A full redraw remembers the bar width and covers records 0 through lNumRec - 2 in
            ' the main bar buffer, which is cleared first.
            lEndRec = lNumRec - 2
            moPicture.ClearBuffer(mlBarBuffer)
            moPicture.EnableBuffer(mlBarBuffer, True, lBufferIndex)
        End If

        'exit early when scrolled off to the left
        If mlNumRec + mfAdjustDateScale < 0 Then
            Exit Sub
        End If

        ' For example, a candle chart on point-and-figure data goes to DrawBars_PointAndFigure,
        ' while a candle chart on any other periodicity goes to DrawBars_Candle.
        Select Case mnChartType
            Case enuChartType.enuChartTypeBar
                If CType(moDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodPointAndFigure Then
                    DrawBars_PointAndFigure(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, anNumArcs, alTBO, afOpen, afHigh, afLow, afClose, afOpenInt, adDate, oDPMulti)
                Else
                    DrawBars_Bar(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, alTBO, afOpen, afHigh, afLow, afClose, oDPMulti)
                End If
            Case enuChartType.enuChartTypeCandle
                If CType(moDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodPointAndFigure Then
                    DrawBars_PointAndFigure(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, anNumArcs, alTBO, afOpen, afHigh, afLow, afClose, afOpenInt, adDate, oDPMulti)
                Else
                    DrawBars_Candle(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, alTBO, afOpen, afHigh, afLow, afClose, adDate, oDPMulti)
                End If
            Case enuChartType.enuChartTypeLine
                If CType(moDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodPointAndFigure Then
                    DrawBars_PointAndFigure(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, anNumArcs, alTBO, afOpen, afHigh, afLow, afClose, afOpenInt, adDate, oDPMulti)
                Else
                    DrawBars_Line(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, alTBO, afOpen, afHigh, afLow, afClose, oDPMulti)
                End If
            Case enuChartType.enuChartTypeAuto
                If CType(moDP, CNSDPBase).Periodicity = enuPeriodicity.enuPeriodPointAndFigure Then
                    DrawBars_PointAndFigure(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, anNumArcs, alTBO, afOpen, afHigh, afLow, afClose, afOpenInt, adDate, oDPMulti)
                Else
                    ' In Auto mode, data without OHLC values is drawn as a line and data with OHLC
                    ' values is drawn as candles.
                    If CType(moDP, CNSDPBase).OHLC = False Then
                        DrawBars_Line(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, alTBO, afOpen, afHigh, afLow, afClose, oDPMulti)
                    Else
                        DrawBars_Candle(lStartRec, lEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, alTBO, afOpen, afHigh, afLow, afClose, adDate, oDPMulti)
                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Builds Heikin-Ashi arrays the same length as afOpen, filled from record 0 through lEndRec.
    ''' Each close is the mean of O, H, L and C. Each open is the mean of the previous HA open and
    ''' HA close. High and low extend the raw high and low to cover the HA open and close.
    ''' </summary>
    Private Sub CalculateHeikinAshi(ByVal lStartRec As Int32, ByVal lEndRec As Int32, ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByRef afHAOpen() As Single, ByRef afHAHigh() As Single, ByRef afHALow() As Single, ByRef afHAClose() As Single)

        Dim lIndex As Int32
        Dim lNumRecords As Int32

        ' When afOpen is Nothing, lNumRecords stays 0, and ReDim to -1 gives empty arrays.
        If afOpen IsNot Nothing Then lNumRecords = afOpen.Length

        ReDim afHAOpen(0 To lNumRecords - 1)
        ReDim afHAHigh(0 To lNumRecords - 1)
        ReDim afHALow(0 To lNumRecords - 1)
        ReDim afHAClose(0 To lNumRecords - 1)

        If lNumRecords > 0 Then
            ' Record 0 has no previous bar, so its HA open is the raw open. For example, O=10,
            ' H=12, L=9, C=11 gives an HA close of 10.5 and an HA open of 10.
            afHAClose(0) = (afOpen(0) + afHigh(0) + afLow(0) + afClose(0)) / 4
            afHAOpen(0) = afOpen(0)
            afHAHigh(0) = Math.Max(Math.Max(afHigh(0), afHAOpen(0)), afHAClose(0))
            afHALow(0) = Math.Min(Math.Min(afLow(0), afHAOpen(0)), afHAClose(0))
        End If

        ' Each bar depends on the one before it, so the loop must run forward from 1. Following
        ' the example above, the next HA open is (10 + 10.5) / 2 = 10.25.
        For lIndex = 1 To lEndRec
            afHAClose(lIndex) = (afOpen(lIndex) + afHigh(lIndex) + afLow(lIndex) + afClose(lIndex)) / 4
            afHAOpen(lIndex) = (afHAOpen(lIndex - 1) + afHAClose(lIndex - 1)) / 2
            afHAHigh(lIndex) = Math.Max(Math.Max(afHigh(lIndex), afHAOpen(lIndex)), afHAClose(lIndex))
            afHALow(lIndex) = Math.Min(Math.Min(afLow(lIndex), afHAOpen(lIndex)), afHAClose(lIndex))
        Next lIndex

    End Sub

    ''' <summary>
    ''' Returns half a bar width in price-area units, because the callers draw fBarWidth on each
    ''' side of a bar's TBO. The full width is one unit less two pixels, capped at 0.85 and raised
    ''' to at least 2.4 pixels. For example, a computed width of 1.2 is capped to 0.85 and returns
    ''' 0.425.
    ''' </summary>
    Private Function CalculateBarWidth() As Single

        Dim fUserValue As Single
        Dim fResult1 As Single
        Dim fResult2 As Single
        Dim fDevValue As Single
        Dim fWidthBarWidth As Single
        Dim fPixelBarWidth As Single
        Dim fNew As Single

        ' Converting x = 0 and x = 1 in the True direction gives the span of one unit. Two pixel
        ' widths are then taken off it to leave a gap between bars.
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, 0, fResult1, fResult2)
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 1, 0, fDevValue, fResult2)

        fUserValue = fDevValue - fResult1 - 2 * mfOnePixelSizeX

        ' The reduced span is mapped back in the False direction, measured from the mapped origin.
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, 0, 0, fResult1, fResult2)
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, fUserValue, 0, fNew, fResult2)

        fWidthBarWidth = fNew - fResult1

        If fWidthBarWidth > 0.85 Then
            fWidthBarWidth = 0.85F
        End If

        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, 0, 0, fResult1, fResult2)
        ' The minimum width is the size of 2.4 pixels mapped the same way, taken as an absolute
        ' value.
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, 2.4F * mfOnePixelSizeX, 0, fNew, fResult2)

        fPixelBarWidth = Math.Abs(fNew - fResult1)

        If fPixelBarWidth > fWidthBarWidth Then
            fWidthBarWidth = fPixelBarWidth
        End If

        CalculateBarWidth = fWidthBarWidth / 2

    End Function

    ''' <summary>
    ''' Draws a close-to-close line segment for each record, from the previous record's TBO to this
    ''' one's. Each record adds one line and no vertices to the running totals.
    ''' </summary>
    Private Sub DrawBars_Line(ByVal lStartRec As Int32, ByVal lEndRec As Int32, ByVal fBarWidth As Single, ByVal bAPI As Boolean, ByRef anNumVertices() As Int32, ByRef anNumLines() As Int32, ByRef alTBO() As Int32, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal oDPMulti As COTDPBase)

        Dim fPrice As Single
        Dim alColorArray() As Int32
        Dim bColorFound As Boolean
        Dim fCurClose As Single
        Dim fPreClose As Single
        Dim lColor As Int32
        Dim lIndex As Int32
        Dim fMin As Single
        Dim fMax As Single

        ' Record 0 has no previous close, so drawing starts at record 1, and record 1's totals are
        ' reset to zero. A range covering only record 0 then draws nothing.
        If lStartRec = 0 Then
            lStartRec = lStartRec + 1
            anNumVertices(1) = 0
            anNumLines(1) = 0
            If lStartRec > lEndRec Then Exit Sub
        End If

        fMin = matScales(1).tUserScale.fOriginY
        fMax = fMin + matScales(1).tUserScale.fHeight

        ' The starting close is always clamped to the scale's visible price range. Closes inside
        ' the loop are clamped only when the price scale is adjusted.
        fPreClose = afClose(lStartRec - 1)
        fPreClose = VelnoMex.modUtility.TIIf(fPreClose > fMax, fMax, VelnoMex.modUtility.TIIf(fPreClose < fMin, fMin, fPreClose))

        ' The template may supply a colour for each record. An entry of -1 keeps the default up or
        ' down colour.
        bColorFound = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartZonePricePlot, "Bar Edge", lStartRec, lEndRec, alColorArray)

        For lIndex = lStartRec To lEndRec

            fCurClose = fPreClose
            fPrice = afOpen(lIndex)
            fPreClose = afClose(lIndex)

            ' A record counts as up when its close is at or above its open, and this uses the
            ' unclamped values.
            If fPreClose >= fPrice Then
                lColor = mlColorPriceBarEdgeUp
            Else
                lColor = mlColorPriceBarEdgeDown
            End If

            If bColorFound = True AndAlso alColorArray(lIndex) <> -1 Then
                lColor = VelnoMex.CUtility.ReverseColor(alColorArray(lIndex))
            End If

            If mfAdjustPriceScale < 0 Or mfAdjustPriceOffset <> 0 Then
                fPreClose = VelnoMex.modUtility.TIIf(fPreClose > fMax, fMax, VelnoMex.modUtility.TIIf(fPreClose < fMin, fMin, fPreClose))
            End If

            ' fCurClose holds the previous record's close, which may be clamped. fPreClose now
            ' holds this record's close for the next segment.
            moPicture.Line(0, alTBO(lIndex - 1), fCurClose, alTBO(lIndex), fPreClose, lColor)

            ' Entry lIndex + 1 is the running total through record lIndex. The previous entry must
            ' already be filled, which the reset above guarantees when starting at 1.
            anNumVertices(lIndex + 1) = anNumVertices(lIndex) + 0
            anNumLines(lIndex + 1) = anNumLines(lIndex) + 1
        Next

    End Sub

    ''' <summary>
    ''' Draws a candle for each record. It can also overlay a second data set: coarser data is drawn
    ''' as a wide candle behind a group of records, and finer data as narrow candles side by side
    ''' inside each record's candle.
    ''' </summary>
    Private Sub DrawBars_Candle(ByVal lStartRec As Int32, ByVal lEndRec As Int32, ByVal fBarWidth As Single, ByVal bAPI As Boolean, ByRef anNumVertices() As Int32, ByRef anNumLines() As Int32, ByRef alTBO() As Int32, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef adDate() As Date, ByVal oDPMulti As COTDPBase)

        Dim lIndex As Int32
        Dim alColorArrayFill() As Int32
        Dim alColorArrayOutline() As Int32
        Dim bColorFillFound As Boolean
        Dim bColorOutlineFound As Boolean
        Dim fBarLeft As Single
        Dim fMin As Single
        Dim fMax As Single
        Dim afMultiOpen() As Single
        Dim afMultiHigh() As Single
        Dim afMultiLow() As Single
        Dim afMultiClose() As Single
        Dim aDateMulti() As Date
        Dim anTBOMulti() As Int32
        Dim lMultiStart As Int32
        Dim lMultiEnd As Int32
        Dim lTBO As Int32
        Dim lTBO2 As Int32
        Dim bMultiMode As Boolean
        Dim fTwoBarWidth As Single
        Dim fOffset As Single
        ' This remembers the highest coarse record drawn so far, so each coarse candle is drawn
        ' only once, at its first matching main record.
        Dim lMaxMultistart As Int32 = -1

        fMin = matScales(1).tUserScale.fOriginY
        fMax = fMin + matScales(1).tUserScale.fHeight

        bColorFillFound = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartZonePricePlot, "Bar", lStartRec, lEndRec, alColorArrayFill)
        bColorOutlineFound = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartZonePricePlot, "Bar Edge", lStartRec, lEndRec, alColorArrayOutline)

        If oDPMulti IsNot Nothing Then
            ' Multi mode means the second data set is coarser: a higher periodicity, or the same
            ' periodicity with a larger compression.
            bMultiMode = (CType(oDPMulti, CNSDPBase).Periodicity > Me.mnPeriodicity) OrElse (CType(oDPMulti, CNSDPBase).Periodicity = Me.mnPeriodicity AndAlso CType(oDPMulti, CNSDPBase).Compression > Me.mnCompression)
            afMultiOpen = CType(oDPMulti, CNSDPBase).ArrOpen()
            afMultiHigh = CType(oDPMulti, CNSDPBase).ArrHigh()
            afMultiLow = CType(oDPMulti, CNSDPBase).ArrLow()
            afMultiClose = CType(oDPMulti, CNSDPBase).ArrClose()
            anTBOMulti = oDPMulti.ArrTBO
            aDateMulti = CType(oDPMulti, CNSDPBase).ArrDate()
        End If

        For lIndex = lStartRec To lEndRec
            anNumVertices(lIndex + 1) = anNumVertices(lIndex)
            anNumLines(lIndex + 1) = anNumLines(lIndex)

            ' Each record's totals start from the previous record's. Every DrawBars_CandlePure
            ' call below for this record then adds to entry lIndex + 1.
            If bMultiMode AndAlso oDPMulti IsNot Nothing AndAlso CType(oDPMulti, CNSDPBase).NumRec > 0 AndAlso afMultiOpen IsNot Nothing Then

                ' Only a main record whose date exactly matches a coarse record starts a wide
                ' candle. A miss returns a negative number and is skipped.
                lMultiStart = Array.BinarySearch(aDateMulti, 0, CType(oDPMulti, CNSDPBase).NumRec, adDate(lIndex))
                If lMultiStart > lMaxMultistart AndAlso lMultiStart >= 0 Then
                    lMaxMultistart = lMultiStart

                    ' lMultiEnd becomes the last main record before the next coarse period starts.
                    ' An exact hit steps back one; a miss steps back one from the insertion point
                    ' given by the bitwise complement, clamped to the main data and to afOpen.
                    lMultiEnd = Array.BinarySearch(adDate, 0, lEndRec + 1, oDPMulti.TradePeriodPC.NextTradeDate(adDate(lIndex)))
                    If lMultiEnd < 0 Then
                        lMultiEnd = (lMultiEnd Xor -1) - 1
                        If lMultiEnd < 0 Then
                            lMultiEnd = 0
                        End If
                        If lMultiEnd > CType(moDP, CNSDPBase).NumRec - 1 Then
                            lMultiEnd = CType(moDP, CNSDPBase).NumRec - 1
                        End If
                        If lMultiEnd > afOpen.Length - 1 Then
                            lMultiEnd = afOpen.Length - 1
                        End If
                    Else
                        lMultiEnd -= 1
                    End If

                    ' draw candle bars evenly
                    fTwoBarWidth = fBarWidth + (alTBO(lMultiEnd) - alTBO(lIndex)) / 2.0F
                    fOffset = alTBO(lIndex) - fBarWidth + fTwoBarWidth

                    ' The wide candle is drawn before the main candle, so the main candle is
                    ' painted over it. It uses the multi colours and ignores the template colours.
                    DrawBars_CandlePure(fOffset, afMultiOpen(lMultiStart), afMultiHigh(lMultiStart), afMultiLow(lMultiStart), afMultiClose(lMultiStart), lIndex, fTwoBarWidth, fMin, fMax, mlMultiColorPriceUpBar, mlMultiColorPriceDownBar, mlMultiColorPriceBarEdgeUp, mlMultiColorPriceBarEdgeDown, False, Nothing, False, Nothing, bAPI, anNumVertices, anNumLines)
                End If
            End If

            DrawBars_CandlePure(alTBO(lIndex), afOpen(lIndex), afHigh(lIndex), afLow(lIndex), afClose(lIndex), lIndex, fBarWidth, fMin, fMax, mlColorPriceUpBar, mlColorPriceDownBar, mlColorPriceBarEdgeUp, mlColorPriceBarEdgeDown, bColorFillFound, alColorArrayFill, bColorOutlineFound, alColorArrayOutline, bAPI, anNumVertices, anNumLines)

            ' Without multi mode, a non-empty second data set is treated as finer, and its records
            ' falling in this record's period are drawn inside this candle.
            If bMultiMode = False AndAlso oDPMulti IsNot Nothing AndAlso CType(oDPMulti, CNSDPBase).NumRec > 0 AndAlso afMultiOpen IsNot Nothing Then
                ' lTBO is the fine record matching this date exactly. lTBO2 is then turned into
                ' the last fine record before the next trade date.
                lTBO = Array.BinarySearch(aDateMulti, adDate(lIndex))
                lTBO2 = Array.BinarySearch(aDateMulti, moDP.TradePeriodPC.NextTradeDate(adDate(lIndex)))

                ' A missed next date steps back one from its insertion point, clamped to the fine
                ' data. An exact hit steps back one. When lTBO itself missed, lTBO2 is only
                ' decremented, and the check below skips drawing.
                If lTBO >= 0 And lTBO2 < 0 Then
                    lTBO2 = (lTBO2 Xor -1) - 1
                    If lTBO2 < 0 Then
                        lTBO2 = 0
                    End If
                    If lTBO2 > CType(oDPMulti, CNSDPBase).NumRec - 1 Then
                        lTBO2 = CType(oDPMulti, CNSDPBase).NumRec - 1
                    End If
                    If lTBO2 > afMultiOpen.Length - 1 Then
                        lTBO2 = afMultiOpen.Length - 1
                    End If
                Else
                    lTBO2 = lTBO2 - 1
                End If

                ' With n fine records in the period, each gets a half-width of fBarWidth / n, so
                ' together they fill the main candle's full width.
                If lTBO >= 0 And lTBO2 >= 0 And lTBO2 >= lTBO Then
                    fOffset = fBarWidth / ((lTBO2 - lTBO) + 1)

                    For lMultiStart = lTBO To lTBO2
                        If lTBO2 - lTBO = 0 Then
                            fBarLeft = -fBarWidth + fOffset
                        Else
                            ' Centres are spaced evenly from -fBarWidth + fOffset to fBarWidth -
                            ' fOffset. For example, fBarWidth 0.6 and three records give fOffset
                            ' 0.2 and centres at -0.4, 0 and 0.4.
                            fBarLeft = -fBarWidth + fOffset + CSng((2 * fBarWidth - 2 * fOffset) * ((lMultiStart - lTBO) / (lTBO2 - lTBO)))
                        End If

                        ' Every fine candle is counted under the main record lIndex.
                        DrawBars_CandlePure(alTBO(lIndex) + fBarLeft, afMultiOpen(lMultiStart), afMultiHigh(lMultiStart), afMultiLow(lMultiStart), afMultiClose(lMultiStart), lIndex, fOffset, fMin, fMax, mlMultiColorPriceUpBar, mlMultiColorPriceDownBar, mlMultiColorPriceBarEdgeUp, mlMultiColorPriceBarEdgeDown, False, Nothing, False, Nothing, bAPI, anNumVertices, anNumLines)
                    Next lMultiStart
                End If
            End If
        Next lIndex
    End Sub

    ''' <summary>
    ''' Draws one candle centred at fTBO with half-width fBarWidth, and adds its vertices and lines
    ''' to entry nRec + 1 of the running totals. The caller must already have seeded that entry.
    ''' </summary>
    Private Sub DrawBars_CandlePure(ByVal fTBO As Single, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal nRec As Integer, ByVal fBarWidth As Single, ByVal fMin As Single, ByVal fMax As Single, ByVal nColorPriceUpBar As Integer, ByVal nColorPriceDownBar As Integer, ByVal nColorPriceBarEdgeUp As Integer, ByVal nColorPriceBarEdgeDown As Integer, ByVal bBarColorFound As Boolean, ByVal anFillColors() As Int32, ByVal bBarEdgeColorFound As Boolean, ByVal anOutlineColors() As Int32, ByVal bAPI As Boolean, ByRef anNumVertices() As Int32, ByRef anNumLines() As Int32)
        Dim lColorCandleFill As Integer
        Dim lColorOutline As Integer

        ' Up or down is decided by close at or above open before any clamping. A template colour
        ' other than -1 replaces the default fill and outline colours.
        lColorCandleFill = VelnoMex.modUtility.TIIf(fClose >= fOpen, nColorPriceUpBar, nColorPriceDownBar)
        If bBarColorFound = True AndAlso anFillColors(nRec) <> -1 Then
            lColorCandleFill = VelnoMex.CUtility.ReverseColor(anFillColors(nRec))
        End If

        lColorOutline = VelnoMex.modUtility.TIIf(fClose >= fOpen, nColorPriceBarEdgeUp, nColorPriceBarEdgeDown)
        If bBarEdgeColorFound = True AndAlso anOutlineColors(nRec) <> -1 Then
            lColorOutline = VelnoMex.CUtility.ReverseColor(anOutlineColors(nRec))
        End If

        ' Prices are clamped to fMin..fMax only when the price scale or offset is adjusted.
        If mfAdjustPriceScale < 0 Or mfAdjustPriceOffset <> 0 Then
            fOpen = VelnoMex.modUtility.TIIf(fOpen > fMax, fMax, VelnoMex.modUtility.TIIf(fOpen < fMin, fMin, fOpen))
            fHigh = VelnoMex.modUtility.TIIf(fHigh > fMax, fMax, VelnoMex.modUtility.TIIf(fHigh < fMin, fMin, fHigh))
            fLow = VelnoMex.modUtility.TIIf(fLow > fMax, fMax, VelnoMex.modUtility.TIIf(fLow < fMin, fMin, fLow))
            fClose = VelnoMex.modUtility.TIIf(fClose > fMax, fMax, VelnoMex.modUtility.TIIf(fClose < fMin, fMin, fClose))
        End If

        ' The upper wick runs from the higher of open and close to the high. The lower wick runs
        ' from the lower of the two to the low.
        moPicture.Line(0, fTBO, VelnoMex.modUtility.TIIf(fOpen > fClose, fOpen, fClose), fTBO, fHigh, lColorOutline)
        moPicture.Line(0, fTBO, VelnoMex.modUtility.TIIf(fOpen < fClose, fOpen, fClose), fTBO, fLow, lColorOutline)
        ' The body spans fTBO - fBarWidth to fTBO + fBarWidth between open and close. It is drawn
        ' first with the fill colour, then with the outline colour, each with its own first
        ' argument to Line.
        moPicture.Line(38, fTBO - fBarWidth, fOpen, fTBO + fBarWidth, fClose, lColorCandleFill)
        moPicture.Line(22, fTBO - fBarWidth, fOpen, fTBO + fBarWidth, fClose, lColorOutline)

        ' In API mode a candle adds no vertices and 4 lines. Otherwise it adds 2 vertices and 6
        ' lines.
        anNumVertices(nRec + 1) += VelnoMex.modUtility.TIIf(bAPI = True, 0, 2)
        anNumLines(nRec + 1) += VelnoMex.modUtility.TIIf(bAPI = True, 4, 6)
    End Sub

    ''' <summary>
    ''' Draws an OHLC bar for each record: a vertical low-to-high line, an open tick to the left and
    ''' a close tick to the right. Each record adds 3 lines to the running totals.
    ''' </summary>
    Private Sub DrawBars_Bar(ByVal lStartRec As Int32, ByVal lEndRec As Int32, ByVal fBarWidth As Single, ByVal bAPI As Boolean, ByRef anNumVertices() As Int32, ByRef anNumLines() As Int32, ByRef alTBO() As Int32, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal oDPMulti As COTDPBase)

        Dim lIndex As Int32
        Dim alColorArray() As Int32
        Dim bColorFound As Boolean
        Dim lColor As Int32
        Dim fOpen As Single
        Dim fHigh As Single
        Dim fLow As Single
        Dim fClose As Single
        Dim lTBO As Int32
        Dim fMin As Single
        Dim fMax As Single
        Dim fX1 As Single
        Dim fY As Single
        Dim fZeroPointX As Single
        Dim fPixelBarWidth As Single
        Dim fNew As Single

        fMin = matScales(1).tUserScale.fOriginY
        fMax = fMin + matScales(1).tUserScale.fHeight

        ' The origin is converted in the True direction, shifted by two pixels, and mapped back in
        ' the False direction. The result is used as the smallest allowed tick length.
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, True, 0, 0, fZeroPointX, fY)
        fX1 = fZeroPointX + 2 * mfOnePixelSizeX
        ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, fX1, 0, fNew, fY)

        ' The mapped value itself is the minimum, not its distance from a mapped origin.
        fPixelBarWidth = fNew

        If fPixelBarWidth > fBarWidth Then
            fBarWidth = fPixelBarWidth
        End If

        bColorFound = moTemplate.GetColorArray(moDP, enuPCDChartZone.enuChartZonePricePlot, "Bar Edge", lStartRec, lEndRec, alColorArray)

        For lIndex = lStartRec To lEndRec

            lTBO = alTBO(lIndex)
            fOpen = afOpen(lIndex)
            fHigh = afHigh(lIndex)
            fLow = afLow(lIndex)
            fClose = afClose(lIndex)

            If fClose >= fOpen Then
                lColor = mlColorPriceBarEdgeUp
            Else
                lColor = mlColorPriceBarEdgeDown
            End If

            If bColorFound = True AndAlso alColorArray(lIndex) <> -1 Then
                lColor = VelnoMex.CUtility.ReverseColor(alColorArray(lIndex))
            End If

            If mfAdjustPriceScale < 0 Or mfAdjustPriceOffset <> 0 Then
                fOpen = VelnoMex.modUtility.TIIf(fOpen > fMax, fMax, VelnoMex.modUtility.TIIf(fOpen < fMin, fMin, fOpen))
                fHigh = VelnoMex.modUtility.TIIf(fHigh > fMax, fMax, VelnoMex.modUtility.TIIf(fHigh < fMin, fMin, fHigh))
                fLow = VelnoMex.modUtility.TIIf(fLow > fMax, fMax, VelnoMex.modUtility.TIIf(fLow < fMin, fMin, fLow))
                fClose = VelnoMex.modUtility.TIIf(fClose > fMax, fMax, VelnoMex.modUtility.TIIf(fClose < fMin, fMin, fClose))
            End If

            ' Ticks reach fBarWidth to each side of the bar's TBO, which is the half-width that
            ' CalculateBarWidth returns.
            moPicture.Line(0, lTBO, fLow, lTBO, fHigh, lColor)
            moPicture.Line(0, lTBO - fBarWidth, fOpen, lTBO, fOpen, lColor)
            moPicture.Line(0, lTBO, fClose, lTBO + fBarWidth, fClose, lColor)

            ' As in the other routines, entry lIndex + 1 is the running total through this record
            ' and builds on entry lIndex.
            anNumVertices(lIndex + 1) = anNumVertices(lIndex) + 0
            anNumLines(lIndex + 1) = anNumLines(lIndex) + 3

        Next

    End Sub

End Class
